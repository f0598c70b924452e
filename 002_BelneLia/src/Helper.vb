Imports System.Globalization
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Messages and range helpers shared by the ribbon handlers and the forms.
''' </summary>
Public Module Helper

    ''' <summary>
    ''' Shows a status message in Excel's status bar; callers hand the bar back with
    ''' Application.StatusBar = False.
    ''' </summary>
    Public Sub ThongBao(message As String)
        Try
            Globals.ThisAddIn.Application.StatusBar = message
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Shows an error message.
    ''' </summary>
    Public Sub BaoLoi(message As String)
        MessageBox.Show(message, "Lỗi", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    ''' <summary>
    ''' True when a range is selected; otherwise tells the user to select one.
    ''' </summary>
    Public Function KiemTraVungChon(rng As Range) As Boolean
        If rng Is Nothing Then
            BaoLoi("Vui lòng chọn vùng dữ liệu.")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Merges the cells of each row of the range separately (Merge Across).
    ''' </summary>
    Public Sub MergeRangeByRow(rng As Range)
        rng.Merge(True)
    End Sub

    ''' <summary>
    ''' True when the cell holds something other than blank text.
    ''' </summary>
    Public Function CellHasValue(cell As Range) As Boolean
        Dim v = cell.Value2
        Return v IsNot Nothing AndAlso Convert.ToString(v).Trim() <> ""
    End Function

    ''' <summary>
    ''' Lets the user pick a range (Application.InputBox with Type 8), starting from rng.
    ''' Returns False when the user cancels; rng then keeps its value.
    ''' </summary>
    Public Function InputR(ByRef rng As Range, prompt As String) As Boolean
        Dim app As Excel.Application = Globals.ThisAddIn.Application
        Dim defaultAddress As Object = Type.Missing
        If rng IsNot Nothing Then defaultAddress = rng.Address(External:=True)
        Dim picked As Object = app.InputBox(prompt, "Chọn vùng", defaultAddress, Type:=8)
        If TypeOf picked Is Range Then
            rng = CType(picked, Range)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads a cell value as a date: a Date, an Excel serial number or a date text (d/M/yyyy).
    ''' </summary>
    Public Function TryCoerceExcelDate(value As Object, ByRef dt As Date) As Boolean
        If value Is Nothing Then Return False
        If TypeOf value Is Date Then
            dt = CDate(value)
            Return True
        End If
        If TypeOf value Is Double OrElse TypeOf value Is Integer OrElse TypeOf value Is Decimal Then
            Dim serial As Double = Convert.ToDouble(value)
            ' Excel's serial dates run from 1 (1900-01-01) to 2958465 (9999-12-31).
            If serial < 1 OrElse serial > 2958465 Then Return False
            dt = Date.FromOADate(serial)
            Return True
        End If
        Dim text As String = TryCast(value, String)
        If String.IsNullOrWhiteSpace(text) Then Return False
        Return Date.TryParse(text.Trim(), CultureInfo.GetCultureInfo("vi-VN"), DateTimeStyles.None, dt)
    End Function

    ''' <summary>
    ''' Copies Value/Formula data into a new writable 1-based rows x cols array; a scalar or Nothing
    ''' (a single cell) is wrapped at (1, 1).
    ''' </summary>
    Public Function ToExcel2DArray(data As Object, rows As Integer, cols As Integer) As System.Array
        Dim result As System.Array = System.Array.CreateInstance(GetType(Object), New Integer() {rows, cols}, New Integer() {1, 1})
        Dim src As System.Array = TryCast(data, System.Array)
        If src Is Nothing OrElse src.Rank <> 2 Then
            result.SetValue(data, 1, 1)
            Return result
        End If
        For r As Integer = 0 To Math.Min(rows, src.GetLength(0)) - 1
            For c As Integer = 0 To Math.Min(cols, src.GetLength(1)) - 1
                result.SetValue(src.GetValue(src.GetLowerBound(0) + r, src.GetLowerBound(1) + c), r + 1, c + 1)
            Next
        Next
        Return result
    End Function
End Module
