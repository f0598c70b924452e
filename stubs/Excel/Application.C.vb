' Stand-in for Excel's Application: InputBox (a WinForms dialog), InchesToPoints, WorksheetFunction, CutCopyMode.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Application
        ''' <summary>The range last copied, for PasteSpecial; Nothing when copy mode is off.</summary>
        Friend Copied As Range

        Public Function InchesToPoints(Inches As Double) As Double
            Return Inches * 72
        End Function

        ''' <summary>
        ''' Asks in a dialog; Type 8 answers a Range from a typed address ("B2:B9", "Sheet1!A1"), other
        ''' types the text. Returns False on Cancel; a bad address asks again.
        ''' </summary>
        Public Function InputBox(Prompt As String, Optional Title As Object = Nothing, Optional [Default] As Object = Nothing, Optional Left As Object = Nothing, Optional Top As Object = Nothing, Optional HelpFile As Object = Nothing, Optional HelpContextID As Object = Nothing, Optional Type As Object = Nothing) As Object
            Dim text = If([Default] Is Nothing OrElse [Default] Is System.Type.Missing, "", CStr([Default]))
            Do
                Using f As New Form With {.Text = If(Title Is Nothing OrElse Title Is System.Type.Missing, "Input", CStr(Title)), .ClientSize = New Size(360, 120),
                                          .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen, .MinimizeBox = False, .MaximizeBox = False}
                    Dim box As New TextBox With {.Text = text, .Bounds = New Rectangle(10, 50, 340, 24)}
                    Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Bounds = New Rectangle(190, 84, 75, 26)}
                    Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Bounds = New Rectangle(275, 84, 75, 26)}
                    f.Controls.AddRange({New Label With {.Text = Prompt, .Bounds = New Rectangle(10, 8, 340, 40)}, box, ok, cancel})
                    f.AcceptButton = ok
                    f.CancelButton = cancel
                    If f.ShowDialog() <> DialogResult.OK Then Return False
                    text = box.Text
                End Using
                If Type Is Nothing OrElse Type Is System.Type.Missing OrElse CInt(Type) <> 8 Then Return text
                Try
                    Return Range(text)
                Catch ex As Exception
                    MessageBox.Show("The reference you typed is not valid.", "Microsoft Excel")
                End Try
            Loop
        End Function

        Public ReadOnly Property WorksheetFunction As WorksheetFunction
            Get
                Return New WorksheetFunction()
            End Get
        End Property

        ''' <summary>1 (xlCopy) while a copied range waits for pasting, else False; setting False or 0 ends it.</summary>
        Public Property CutCopyMode As Object
            Get
                Return If(Copied Is Nothing, CObj(False), 1)
            End Get
            Set(value As Object)
                If Not CBool(value) Then Copied = Nothing
            End Set
        End Property
    End Class
End Namespace
