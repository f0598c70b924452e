' Stand-in for Excel's Application: InputBox, WorksheetFunction, copy mode and ConvertFormula.
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Application
        ''' <summary>The range marked by Range.Copy for the next PasteSpecial.</summary>
        Friend CopiedRange As Range
        Private _cutCopyMode As Object = False

        ''' <summary>Setting False (or 0) ends copy mode.</summary>
        Public Property CutCopyMode As Object
            Get
                Return _cutCopyMode
            End Get
            Set(value As Object)
                _cutCopyMode = value
                If value Is Nothing OrElse (TypeOf value Is Boolean AndAlso Not CBool(value)) OrElse (IsNumeric(value) AndAlso CInt(value) = 0) Then
                    _cutCopyMode = False
                    CopiedRange = Nothing
                End If
            End Set
        End Property

        Public ReadOnly Property WorksheetFunction As WorksheetFunction
            Get
                Return New WorksheetFunction()
            End Get
        End Property

        ''' <summary>A modal box with one text field. Cancel gives False; Type 8 gives the Range typed (default: the selection).</summary>
        Public Function InputBox(Prompt As String, Optional Title As Object = Nothing, Optional [Default] As Object = Nothing, Optional Left As Object = Nothing, Optional Top As Object = Nothing, Optional HelpFile As Object = Nothing, Optional HelpContextID As Object = Nothing, Optional Type As Object = Nothing) As Object
            Dim isRange = Type IsNot Nothing AndAlso Type IsNot System.Type.Missing AndAlso CInt(Type) = 8
            Dim initial = If([Default] Is Nothing OrElse [Default] Is System.Type.Missing, "", Convert.ToString([Default]))
            If isRange AndAlso initial = "" AndAlso TypeOf Selection Is Range Then initial = CType(Selection, Range).Address()
            Using f As New Form With {.Text = If(Title Is Nothing OrElse Title Is System.Type.Missing, "Input", CStr(Title)),
                                      .ClientSize = New Drawing.Size(400, 110), .FormBorderStyle = FormBorderStyle.FixedDialog,
                                      .StartPosition = FormStartPosition.CenterScreen}
                Dim l As New Label With {.Text = Prompt, .Left = 10, .Top = 8, .Width = 380, .Height = 32}
                Dim t As New TextBox With {.Text = initial, .Left = 10, .Top = 44, .Width = 380}
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Left = 230, .Top = 76}
                Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Left = 315, .Top = 76}
                f.Controls.AddRange({l, t, ok, cancel}) : f.AcceptButton = ok : f.CancelButton = cancel
                If f.ShowDialog() <> DialogResult.OK Then Return False
                If Not isRange Then Return t.Text
                Return ActiveWorkbook.Resolve(t.Text, TryCast(ActiveSheet, Worksheet))
            End Using
        End Function

        ''' <summary>A1 to A1 only: with xlAbsolute every cell reference outside quotes gets $ on row and column.</summary>
        Public Function ConvertFormula(Formula As Object, FromReferenceStyle As XlReferenceStyle, Optional ToReferenceStyle As Object = Nothing, Optional ToAbsolute As Object = Nothing, Optional RelativeTo As Object = Nothing) As Object
            Dim kind = If(ToAbsolute Is Nothing OrElse ToAbsolute Is System.Type.Missing, XlReferenceType.xlRelative, CType(CInt(ToAbsolute), XlReferenceType))
            Dim parts = CStr(Formula).Split(""""c)
            For i = 0 To parts.Length - 1 Step 2
                parts(i) = Regex.Replace(parts(i), "(?<![A-Za-z0-9_.$])\$?([A-Za-z]{1,3})\$?(\d+)(?![A-Za-z0-9_(])",
                    Function(m) If(kind = XlReferenceType.xlAbsolute OrElse kind = XlReferenceType.xlRelRowAbsColumn, "$", "") & m.Groups(1).Value &
                                If(kind = XlReferenceType.xlAbsolute OrElse kind = XlReferenceType.xlAbsRowRelColumn, "$", "") & m.Groups(2).Value)
            Next
            Return String.Join("""", parts)
        End Function
    End Class
End Namespace
