' Converts the Vietnamese text encoding or the letter case of the selected cells in the active
' Excel sheet. ConvertFont clips the selection to the used range and turns off screen updating and
' automatic calculation. It then passes each rectangular area to ConvertFontArea, which reads the
' area's formulas in one call. Each non-empty string goes through ConvertOne, which picks a
' converter from the shared codekind value and applies Changecase with casekind. Afterwards, if
' changefont_bln is set, the font name that matches codekind is applied to the whole range, and
' the saved Excel settings are restored even when an error occurs.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Partial Module Module_ConvertFont
    ''' <summary>
    ''' Selects the conversion in ConvertOne and the font name in TargetFontName, so both must use
    ''' the same codes.
    ''' </summary>
    Public codekind As Byte
    Public changefont_bln As Boolean
    Public casekind As Byte
    ''' <summary>
    ''' When set, any cell whose formula text begins with "=" is left untouched.
    ''' </summary>
    Public keepmyF_bln As Boolean
    Public cot As Long
    Public socot As Long
    Public hang As Long
    Public sohang As Long
    Public Sub ConvertFont()
        Dim app As Excel.Application = Globals.ThisAddIn.Application
        If app Is Nothing Then Return

        ' Saved before the Try so that the Finally block restores the user's own settings rather
        ' than fixed defaults.
        Dim screenUpdating As Boolean = app.ScreenUpdating
        Dim calcMode As XlCalculation = app.Calculation
        Try
            Dim sel As Excel.Range = TryCast(app.Selection, Excel.Range)
            If sel Is Nothing Then Exit Sub

            Dim ws As Excel.Worksheet = TryCast(app.ActiveSheet, Excel.Worksheet)
            If ws Is Nothing Then Exit Sub

            ' Convert only within UsedRange to avoid treating a full-column selection as 1,048,576 rows
            Dim target As Excel.Range = app.Intersect(sel, ws.UsedRange)
            If target Is Nothing Then Exit Sub

            ' Speed up Excel during conversion
            app.ScreenUpdating = False
            app.Calculation = Excel.XlCalculation.xlCalculationManual

            ' Convert font on each area separately
            For Each area As Excel.Range In target.Areas
                ConvertFontArea(area)
            Next

            ' Standardize font name after conversion
            If changefont_bln Then
                Dim newFontName As String = TargetFontName(codekind)
                ' Codes 1 and 2 and any unknown code give an empty name, so the font stays as it
                ' was; code 9 gives Times new roman.
                If newFontName.Length > 0 Then
                    target.Font.Name = newFontName ' Apply new font name to the target range
                End If
            End If

        Catch ex As Exception
            MsgBox("Lỗi chuyển font: " & ex.Message, vbExclamation, "AlviVex")
        Finally
            ' Restore original state
            app.Calculation = calcMode
            app.ScreenUpdating = screenUpdating
        End Try
    End Sub

    ' Fast array conversion: avoid one-by-one Range assignment
    Private Sub ConvertFontArea(area As Excel.Range)
        Dim v = area.Formula
        If v Is Nothing Then Return

        If Not IsArray(v) Then
            ' Scalar: single cell
            Dim s As String = Convert.ToString(v)
            If keepmyF_bln AndAlso s.StartsWith("=") Then Exit Sub
            area.Formula = ConvertOne(s)
            Return
        End If

        ' Array
        Dim arr As Array = CType(v, Array)
        Dim changed As Boolean = False

        If arr.Rank = 1 Then
            ' 1D array
            Dim lb = arr.GetLowerBound(0)
            Dim count = arr.GetLength(0)
            Dim isRow As Boolean = (area.Columns.Count = 1) ' Nếu chỉ có 1 cột thì là row, ngược lại là col
            For i As Integer = 0 To count - 1
                Dim it = arr.GetValue(lb + i)
                If it Is Nothing Then Continue For
                Dim s As String = Convert.ToString(it)
                If s.Length = 0 Then Continue For
                If keepmyF_bln AndAlso s.StartsWith("=") Then Continue For
                Dim t As String = ConvertOne(s)
                ' Only changed cells are written, each with its own call to Excel.
                If t <> s Then
                    If isRow Then
                        ' With one column, index i maps to row i+1; otherwise it maps to column
                        ' i+1 of the first row.
                        CType(area.Cells(i + 1, 1), Excel.Range).Formula = t
                    Else
                        ' Nếu là cột thì lấy cột đầu tiên
                        CType(area.Cells(1, i + 1), Excel.Range).Formula = t
                    End If
                End If
            Next
        Else
            ' 2D array - only rewrite the area once
            Dim rows = CType(v, Object(,))
            ' Excel arrays are normally 1-based, so A1:B3 gives rows 1 to 3 and columns 1 to 2,
            ' but the bounds are read rather than assumed.
            Dim lr = rows.GetLowerBound(0)
            Dim ur = rows.GetUpperBound(0)
            Dim lc = rows.GetLowerBound(1)
            Dim uc = rows.GetUpperBound(1)
            For i As Integer = lr To ur
                For j As Integer = lc To uc
                    Dim it = rows(i, j)
                    If it Is Nothing Then Continue For
                    Dim s As String = Convert.ToString(it)
                    If s.Length = 0 Then Continue For
                    If keepmyF_bln AndAlso s.StartsWith("=") Then Continue For
                    Dim t As String = ConvertOne(s)
                    If t <> s Then
                        rows(i, j) = t
                        changed = True
                    End If
                Next
            Next
            ' One write replaces the whole area with the array, including unchanged and skipped
            ' cells; nothing is written when no cell changed.
            If changed Then area.Formula = rows
        End If
    End Sub
    Private Function ConvertOne(ByVal st As String) As String
        If String.IsNullOrEmpty(st) Then Return st

        ' Codes 4 and 5 return the converted text without Changecase, codes 6, 8, 9 and 10 apply
        ' casekind after converting, and codes 1 and 2 only change case.
        Select Case codekind
            Case 1, 2
                Return Changecase(st, casekind)
            Case 4
                Return VNItoTCVN3(st)
            Case 5
                Return UNICODEtoTCVN3(st)
            Case 6 ' TCVN3 to VNI
                Return Changecase(TCVN3toVNI(st), casekind)
            Case 8 ' UNICODE to VNI
                Return Changecase(UNICODEtoVNI(st), casekind)
            Case 9 ' TCVN3 to UNICODE
                Return Changecase(TCVN3toUNICODE(st), casekind)
            Case 10 ' VNI to UNICODE
                Return Changecase(VNItoUNICODE(st), casekind)
            Case Else
                Return st
        End Select
    End Function
    ' Standardize font name after conversion
    Private Function TargetFontName(ByVal kind As Byte) As String
        Select Case kind
            Case 4, 5 : Return ".vntime" 'TCVN3
            Case 6, 8 : Return "VNI-times" 'VNI
            Case 9, 10 : Return "Times new roman" 'Unicode
            Case Else : Return ""
        End Select
    End Function
    ' Check if character has VNI tone mark
    Private Function IsVniToneMark(ByVal c As String) As Boolean
        ' The whole string is compared, so only a one-character string can match one of the listed
        ' characters.
        Select Case c
            Case "ù", "ø", "û", "õ", "ï", "ê", "é", "è", "ú", "ü", "ë", "â", "á", "à", "å", "ã", "ä",
                 "Ù", "Ø", "Û", "Õ", "Ï", "Ê", "É", "È", "Ú", "Ü", "Ë", "Â", "Á", "À", "Å", "Ã", "Ä"
                Return True
        End Select
        Return False ' false = not vietnamese tone
    End Function
End Module
