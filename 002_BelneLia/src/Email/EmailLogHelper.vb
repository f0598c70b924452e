Imports Excel = Microsoft.Office.Interop.Excel
Namespace Email
''' <summary>
''' Helper ghi status ra sheet cấu hình + tạo sheet "Mail_Log" ở cuối workbook.
''' </summary>
Public Module EmailLogHelper

    Private Const LogSheetName As String = "Mail_Log"

    Private Const StatusSent As String = "✅ Đã gửi"
    Private Const StatusFailed As String = "❌ Lỗi"
    Private Const StatusSkipped As String = "⏭️ Bỏ qua"
    Private Const StatusPending As String = "⏳ Chờ"

    ''' <summary>
    ''' Map enum status sang text hiển thị.
    ''' </summary>
    Public Function StatusText(status As EmailRowStatus, errorMsg As String) As String
        Select Case status
            Case EmailRowStatus.Sent
                Return StatusSent
            Case EmailRowStatus.Failed
                ' The log sheet passes an empty message, which gives "❌ Lỗi: ". The error text
                ' goes in its own column there.
                Return $"{StatusFailed}: {errorMsg}"
            Case EmailRowStatus.Skipped
                Return StatusSkipped
            Case Else
                Return StatusPending
        End Select
    End Function

    ''' <summary>
    ''' Ghi trạng thái 1 row ra Excel cell.
    ''' </summary>
    Public Sub WriteStatusToExcel(ws As Excel.Worksheet, row As EmailRow, statusColumnIndex As Integer)
        ' A column index of 0 is FindColumnIndex's not-found result, so a missing status column
        ' writes nothing.
        If ws Is Nothing OrElse statusColumnIndex <= 0 Then Return
        Try
            ' RowIndex is used directly as the 1-based sheet row.
            Dim cell As Excel.Range = CType(ws.Cells(row.RowIndex, statusColumnIndex), Excel.Range)
            cell.Value = StatusText(row.Status, row.ErrorMessage)

            ' Màu nền theo status
            Select Case row.Status
                Case EmailRowStatus.Sent
                    cell.Interior.Color = RGB(198, 239, 206)
                    cell.Font.Color = RGB(0, 97, 0)
                Case EmailRowStatus.Failed
                    cell.Interior.Color = RGB(255, 199, 206)
                    cell.Font.Color = RGB(156, 0, 6)
                Case EmailRowStatus.Skipped
                    cell.Interior.Color = RGB(255, 235, 156)
                    cell.Font.Color = RGB(156, 87, 0)
                ' Idle clears the fill and font colour, so colours from an earlier run do not
                ' stay on the cell.
                Case Else
                    cell.Interior.ColorIndex = Excel.XlColorIndex.xlColorIndexNone
                    cell.Font.ColorIndex = Excel.XlColorIndex.xlColorIndexAutomatic
            End Select
        Catch ex As Exception
            ' Ignore
        End Try
    End Sub

    ''' <summary>
    ''' Tìm cột theo tên header. Return vị trí cột (1-based), 0 nếu không tìm thấy.
    ''' </summary>
    Public Function FindColumnIndex(ws As Excel.Worksheet, headerRow As Integer, columnName As String) As Integer
        If ws Is Nothing OrElse String.IsNullOrEmpty(columnName) Then Return 0
        Try
            Dim used = ws.UsedRange
            ' This is the absolute index of the used range's right edge. For example, a used range
            ' of C1:F10 gives 3 + 4 - 1 = 6. Scanning starts at column 1, so headers left of the
            ' used range are found too.
            Dim lastCol = used.Column + used.Columns.Count - 1
            For c = 1 To lastCol
                Dim v = CType(ws.Cells(headerRow, c), Excel.Range).Value
                ' The cell text is trimmed but columnName is not. Matching ignores case, and the
                ' first match wins.
                If v IsNot Nothing AndAlso String.Compare(v.ToString().Trim(), columnName, StringComparison.OrdinalIgnoreCase) = 0 Then
                    Return c
                End If
            Next
        Catch ex As Exception
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Tạo hoặc ghi đè sheet Mail_Log với bảng tổng hợp kết quả batch send.
    ''' </summary>
    Public Sub WriteLogSheet(wb As Excel.Workbook, rows As List(Of EmailRow))
        If wb Is Nothing OrElse rows Is Nothing Then Return
        Try
            Dim ws As Excel.Worksheet = Nothing

            ' Xoá sheet cũ nếu tồn tại
            For Each sh In wb.Sheets
                ' This is an exact, case-sensitive name match.
                If sh.Name = LogSheetName Then
                    ws = CType(sh, Excel.Worksheet)
                    Exit For
                End If
            Next
            If ws IsNot Nothing Then
                ' This stops Excel's delete confirmation from blocking the batch.
                wb.Application.DisplayAlerts = False
                ws.Delete()
                wb.Application.DisplayAlerts = True
            End If

            ' Tạo sheet mới cuối workbook
            ws = CType(wb.Sheets.Add(After:=wb.Sheets(wb.Sheets.Count)), Excel.Worksheet)
            ws.Name = LogSheetName

            ' Header
            Dim headers As String() = {"STT", "Email", "Trạng thái", "File đính kèm", "Ghi chú lỗi", "Thời gian"}
            For c = 0 To headers.Length - 1
                Dim cell As Excel.Range = CType(ws.Cells(1, c + 1), Excel.Range)
                cell.Value = headers(c)
                cell.Font.Bold = True
                cell.Interior.Color = RGB(31, 73, 125)
                cell.Font.Color = RGB(255, 255, 255)
            Next

            ' Data rows
            For i = 0 To rows.Count - 1
                Dim r As EmailRow = rows(i)
                ' Row 1 holds the headers, so rows(i) goes to sheet row i + 2 and its STT is i +
                ' 1.
                Dim targetRow = i + 2

                ' Only file names are logged, not full paths.
                Dim attText As String = If(r.Attachments IsNot Nothing AndAlso r.Attachments.Count > 0,
                                          String.Join("; ", r.Attachments.Select(Function(f) IO.Path.GetFileName(f))),
                                          "")

                CType(ws.Cells(targetRow, 1), Excel.Range).Value = i + 1
                CType(ws.Cells(targetRow, 2), Excel.Range).Value = r.ToAddress
                CType(ws.Cells(targetRow, 3), Excel.Range).Value = StatusText(r.Status, "")
                CType(ws.Cells(targetRow, 4), Excel.Range).Value = attText
                CType(ws.Cells(targetRow, 5), Excel.Range).Value = r.ErrorMessage
                ' This is the time the log is written, not the send time. It is stored as text in
                ' dd/MM/yyyy HH:mm:ss format.
                CType(ws.Cells(targetRow, 6), Excel.Range).Value = DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")

                ' Màu nền theo status
                Dim rowRange As Excel.Range = ws.Range(ws.Cells(targetRow, 1), ws.Cells(targetRow, 6))
                ' Idle rows get no fill.
                Select Case r.Status
                    Case EmailRowStatus.Sent
                        rowRange.Interior.Color = RGB(235, 251, 238)
                    Case EmailRowStatus.Failed
                        rowRange.Interior.Color = RGB(255, 245, 245)
                    Case EmailRowStatus.Skipped
                        rowRange.Interior.Color = RGB(255, 253, 235)
                End Select
            Next

            ws.UsedRange.Columns.AutoFit()
        Catch ex As Exception
            ' A failed delete must not leave Excel's alerts off.
            wb.Application.DisplayAlerts = True
            Helper.ThongBao("Lỗi ghi sheet " & LogSheetName & ": " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Trả về thông tin thống kê: tổng, success, failed, skipped.
    ''' </summary>
    Public Function SummaryText(rows As List(Of EmailRow)) As String
        ' Idle rows count in the total but in none of the three groups, so the three counts can
        ' add up to less than the total.
        If rows Is Nothing Then Return ""
        Dim total = rows.Count
        Dim ok = rows.AsEnumerable().Count(Function(r) r.Status = EmailRowStatus.Sent)
        Dim fail = rows.AsEnumerable().Count(Function(r) r.Status = EmailRowStatus.Failed)
        Dim skip = rows.AsEnumerable().Count(Function(r) r.Status = EmailRowStatus.Skipped)
        Return $"Tổng: {total} | ✅ Đã gửi: {ok} | ❌ Lỗi: {fail} | ⏭️ Bỏ qua: {skip}"
    End Function

End Module
End Namespace
