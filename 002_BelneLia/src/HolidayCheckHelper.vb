Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Ngày lễ: so khớp các ngày của vùng chọn với bảng lễ 2 cột (Ngày | Tên lễ) giữ dưới Name
''' AlviVex_NgayLe. Ô trùng được ghi comment tên lễ và dòng của bảng, rồi được chọn.
''' </summary>
Friend NotInheritable Class HolidayCheckHelper
    Friend Const TableName As String = "AlviVex_NgayLe"

    Friend Shared Sub Run(app As Excel.Application)
        If app Is Nothing OrElse app.ActiveWorkbook Is Nothing Then Return
        Dim rng As Range = TryCast(app.Selection, Range)
        If Not Helper.InputR(rng, "Chọn cột hoặc vùng (Ctrl nhiều cột) chứa ngày cần kiểm tra") Then Return

        Dim table As Range = GetTable(app)
        If table Is Nothing Then Return
        Dim holidays = ReadTable(table)

        Dim ws As Worksheet = rng.Worksheet
        Dim matched As Range = Nothing
        For Each area As Range In rng.Areas
            Dim rowCount As Integer = area.Rows.Count
            ' Cột nguyên: chỉ quét tới dòng dữ liệu cuối của sheet.
            If rowCount = ws.Rows.Count Then
                Dim used As Range = ws.UsedRange
                rowCount = used.Row + used.Rows.Count - 1
            End If
            For j As Integer = 1 To area.Columns.Count
                For i As Integer = 1 To rowCount
                    Dim cell As Range = CType(area.Cells(i, j), Range)
                    Dim dt As Date
                    If Not Helper.TryCoerceExcelDate(cell.Value2, dt) Then Continue For
                    Dim hit As Tuple(Of String, Integer) = Nothing
                    If Not holidays.TryGetValue(dt.Date, hit) Then Continue For
                    cell.ClearComments()
                    cell.AddComment(hit.Item1 & " (dòng " & hit.Item2 & " bảng lễ)")
                    matched = If(matched Is Nothing, cell, app.Union(matched, cell))
                Next
            Next
        Next

        If matched Is Nothing Then
            MessageBox.Show("Không có ngày nào trùng ngày lễ.", "Ngày lễ", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        matched.Select()
        Helper.ThongBao("Đã đánh dấu " & matched.Count & " ô trùng ngày lễ.")
    End Sub

    ''' <summary>
    ''' The table the Name refers to; when the Name is missing (or names no range) the user picks
    ''' a 2-column table, which the Name then keeps.
    ''' </summary>
    Private Shared Function GetTable(app As Excel.Application) As Range
        Dim wb As Workbook = app.ActiveWorkbook
        Try
            Return wb.Names.Item(TableName).RefersToRange
        Catch ex As Exception
        End Try
        Dim picked As Object = app.InputBox("Chọn bảng ngày lễ 2 cột (Ngày | Tên lễ):", "Bảng ngày lễ", Type:=8)
        If Not TypeOf picked Is Range Then Return Nothing
        Dim table As Range = CType(picked, Range)
        If table.Columns.Count <> 2 Then
            MessageBox.Show("Bảng ngày lễ phải có đúng 2 cột: Ngày | Tên lễ.", "Ngày lễ", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return Nothing
        End If
        wb.Names.Add(TableName, table)
        Return table
    End Function

    ''' <summary>Date → (holiday name, sheet row of the table); rows without a date (headers) are skipped.</summary>
    Friend Shared Function ReadTable(table As Range) As Dictionary(Of Date, Tuple(Of String, Integer))
        Dim result As New Dictionary(Of Date, Tuple(Of String, Integer))
        Dim ws As Worksheet = table.Worksheet
        Dim lastRow As Integer = Math.Min(table.Row + table.Rows.Count - 1, ws.UsedRange.Row + ws.UsedRange.Rows.Count - 1)
        For r As Integer = table.Row To lastRow
            Dim dt As Date
            If Not Helper.TryCoerceExcelDate(CType(ws.Cells(r, table.Column), Range).Value2, dt) Then Continue For
            If Not result.ContainsKey(dt.Date) Then
                result(dt.Date) = Tuple.Create(Convert.ToString(CType(ws.Cells(r, table.Column + 1), Range).Value2), r)
            End If
        Next
        Return result
    End Function
End Class
