Imports System.Text.RegularExpressions
''' <summary>
''' Nhật ký thi công: builds the result sheet (NKTC_KQ: A Ngày, B Thi công, C Nghiệm thu,
''' D Giấy phép HSE, one row per date) and fills the NKTC form (N4 the date, B6 thi công, B7
''' nghiệm thu) from it.
''' </summary>
Partial Public Class NhatKyThiCongHelper

    Private Const FormSheetName As String = "NKTC"

    ' Parts of a concrete element's work, in the order they are named when merged.
    Private Shared ReadOnly BetongParts() As String = {"cốt thép", "ván khuôn", "bê tông"}

    ''' <summary>Writes, per date, the works under way and the works accepted.</summary>
    Public Sub RunSmartExport(app As Excel.Application)
        Dim wb As Excel.Workbook = app.ActiveWorkbook
        Dim cfg As WorkbookConfig = WorkbookConfig.Require(wb, "Nhật ký")
        If cfg Is Nothing Then Exit Sub
        Dim nk As NKTCConfigHelper.NktcConfigSnapshot = cfg.Diary()

        Dim includeAll As Boolean
        Dim ipcSet As HashSet(Of Integer) = Nothing
        Do
            Dim input As String = WorkbookConfig.PromptText("Lọc IPC", "IPC cần xuất (1,2,3 hoặc 1-3); để trống lấy tất cả.", "")
            If input Is Nothing Then Exit Sub
            If TryParseIpcFilter(input, includeAll, ipcSet) Then Exit Do
            MessageBox.Show("IPC không hợp lệ. Ví dụ hợp lệ:" & vbCrLf & "- 1,2,3" & vbCrLf & "- 1-3", "Lỗi nhập", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Loop

        Dim src As Excel.Worksheet = WorkbookConfig.Sheet(wb, cfg.SourceSheet)
        Dim lastRow As Integer = src.UsedRange.Row + src.UsedRange.Rows.Count - 1
        Dim cols() As Integer = {nk.Col_NoiDung, nk.Col_NgayBD, nk.Col_NgayKT, nk.Col_NgayNT, nk.Col_HSE, nk.Col_IPC}
        Dim thiCong As New SortedDictionary(Of Date, List(Of String))
        Dim nghiemThu As New SortedDictionary(Of Date, List(Of String))
        Dim hse As New SortedDictionary(Of Date, List(Of String))
        Dim ruleKeys() As String = {nk.RuleKey1, nk.RuleKey2}, ruleValues() As String = {nk.RuleValue1, nk.RuleValue2}
        If lastRow > cfg.HeaderRow Then
            Dim rows As Integer = lastRow - cfg.HeaderRow
            Dim arr As Array = Helper.ToExcel2DArray(src.Range(src.Cells(cfg.HeaderRow + 1, 1), src.Cells(lastRow, cols.Max())).Value2, rows, cols.Max())
            For i As Integer = 1 To rows
                Dim v = Function(c As Integer) arr.GetValue(i, c)
                Dim work As String = Convert.ToString(v(nk.Col_NoiDung)).Trim()
                If work = "" Then Continue For
                If Not includeAll AndAlso Not ipcSet.Contains(IpcNumber(v(nk.Col_IPC))) Then Continue For
                For k As Integer = 0 To 1
                    If ruleKeys(k) <> "" Then work = Replace(work, ruleKeys(k), ruleValues(k), Compare:=CompareMethod.Text)
                Next
                ' A row with only one of its two work dates works on that day alone.
                Dim bd, kt, nt As Date
                Dim hasBd As Boolean = Helper.TryCoerceExcelDate(v(nk.Col_NgayBD), bd)
                Dim hasKt As Boolean = Helper.TryCoerceExcelDate(v(nk.Col_NgayKT), kt)
                If hasBd OrElse hasKt Then
                    If Not hasBd Then bd = kt
                    If Not hasKt OrElse kt < bd Then kt = bd
                    Dim permit As String = Convert.ToString(v(nk.Col_HSE)).Trim()
                    For n As Integer = 0 To (kt.Date - bd.Date).Days
                        Dim d As Date = bd.Date.AddDays(n)
                        Add(thiCong, d, work)
                        If permit <> "" AndAlso Not (hse.ContainsKey(d) AndAlso hse(d).Contains(permit)) Then Add(hse, d, permit)
                    Next
                End If
                If Helper.TryCoerceExcelDate(v(nk.Col_NgayNT), nt) Then Add(nghiemThu, nt.Date, work)
            Next
        End If

        Dim dates As List(Of Date) = thiCong.Keys.Union(nghiemThu.Keys).OrderBy(Function(d) d).ToList()
        If dates.Count = 0 Then
            MessageBox.Show("Không có dữ liệu hợp lệ để xuất.", "Nhật ký TC", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim data(dates.Count, 3) As Object
        data(0, 0) = "Ngày" : data(0, 1) = "Thi công" : data(0, 2) = "Nghiệm thu" : data(0, 3) = "Giấy phép HSE"
        For i As Integer = 0 To dates.Count - 1
            Dim d As Date = dates(i)
            data(i + 1, 0) = d
            data(i + 1, 1) = Lines(thiCong, d, nk.EnableBetongRule, nk.PrefixThiCong, nk.SuffixThiCong)
            data(i + 1, 2) = Lines(nghiemThu, d, nk.EnableBetongRule, nk.PrefixNghiemThu, nk.SuffixNghiemThu)
            data(i + 1, 3) = Lines(hse, d, False, "", "")
        Next
        ' Validate allowed a missing output sheet only with CreateNewSheet on.
        Dim outWs As Excel.Worksheet = WorkbookConfig.Sheet(wb, nk.OutputSheetName)
        If outWs Is Nothing Then
            outWs = wb.Worksheets.Add(After:=wb.Worksheets(wb.Worksheets.Count))
            outWs.Name = nk.OutputSheetName
        End If
        outWs.UsedRange.ClearContents()
        outWs.Range("A1").Resize(dates.Count + 1, 4).Value = data
        outWs.Range("A2").Resize(dates.Count, 1).NumberFormat = DateFormat(nk.DateFormatMode)
        outWs.Activate()
        MessageBox.Show("Đã xuất " & dates.Count & " ngày ra sheet " & outWs.Name & ".", "Nhật ký TC", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>Asks for a date of NKTC_KQ, puts it in NKTC!N4 and fills the form for it.</summary>
    Public Shared Sub FillNktcFormFromKqSheet(app As Excel.Application)
        Dim wb As Excel.Workbook = app.ActiveWorkbook
        If wb Is Nothing Then MessageBox.Show("Không có workbook đang mở.") : Exit Sub
        Dim kq As Excel.Worksheet = KqSheet(wb)
        Dim form As Excel.Worksheet = WorkbookConfig.Sheet(wb, FormSheetName)
        If kq Is Nothing OrElse form Is Nothing Then
            MessageBox.Show("Cần sheet kết quả nhật ký (chạy Nhật ký TC trước) và sheet form NKTC.", "Điền form NKTC", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim dates As New List(Of Date)
        For Each d In KqDates(kq).Keys
            dates.Add(d)
        Next
        If dates.Count = 0 Then
            MessageBox.Show("Sheet " & kq.Name & " chưa có ngày nào.", "Điền form NKTC", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim picked As Date
        Using f As New Form With {.Text = "Điền form NKTC", .ClientSize = New Size(300, 100),
                                  .StartPosition = FormStartPosition.CenterScreen,
                                  .FormBorderStyle = FormBorderStyle.FixedDialog,
                                  .MinimizeBox = False, .MaximizeBox = False}
            Dim list As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Left = 12, .Top = 12, .Width = 276}
            list.Items.AddRange(dates.Select(Function(d) CObj(d.ToString("dd/MM/yyyy"))).ToArray())
            list.SelectedIndex = 0
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Left = 122, .Top = 60}
            Dim cancel As New Button With {.Text = "Hủy", .DialogResult = DialogResult.Cancel, .Left = 209, .Top = 60}
            f.Controls.AddRange({list, ok, cancel}) : f.AcceptButton = ok : f.CancelButton = cancel
            If f.ShowDialog() <> DialogResult.OK Then Exit Sub
            picked = dates(list.SelectedIndex)
        End Using

        ' Written with events on, so the auto-fill also takes this date as the last one it filled.
        form.Range("N4").Value = picked
        FillNktcFormForDate(app, form, picked)
        form.Activate()
    End Sub

    ''' <summary>Fills the form ws for date d from NKTC_KQ; a date without a row empties B6:B7.</summary>
    Public Shared Sub FillNktcFormForDate(app As Excel.Application, ws As Excel.Worksheet, d As Date)
        Dim kq As Excel.Worksheet = KqSheet(ws.Parent)
        If kq Is Nothing Then Exit Sub
        Dim row As Integer
        Dim found As Boolean = KqDates(kq).TryGetValue(d.Date, row)
        ws.Range("B6").Value = If(found, kq.Cells(row, 2).Value2, Nothing)
        ws.Range("B7").Value = If(found, kq.Cells(row, 3).Value2, Nothing)
    End Sub

    ' ---- helpers ----

    Private Shared Sub Add(map As SortedDictionary(Of Date, List(Of String)), d As Date, item As String)
        If Not map.ContainsKey(d) Then map(d) = New List(Of String)
        map(d).Add(item)
    End Sub

    ''' <summary>The first whole number in an IPC cell ("3", 3.0, "IPC 3"); -1 when none.</summary>
    Private Shared Function IpcNumber(value As Object) As Integer
        Dim m As Match = Regex.Match(Convert.ToString(value), "\d+")
        Return If(m.Success, CInt(m.Value), -1)
    End Function

    ''' <summary>One line per work of date d: merged by concrete element when on, then prefix and suffix.</summary>
    Private Shared Function Lines(map As SortedDictionary(Of Date, List(Of String)), d As Date, betong As Boolean, prefix As String, suffix As String) As String
        If Not map.ContainsKey(d) Then Return Nothing
        Dim works As List(Of String) = If(betong, MergeBetong(map(d)), map(d))
        Return String.Join(vbLf, works.Select(Function(w) String.Join(" ", {prefix, w, suffix}.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Select(Function(x) x.Trim()))))
    End Function

    ''' <summary>
    ''' Concrete rule: "Cốt thép X", "Ván khuôn X", "Bê tông X" of one element X become one work
    ''' "Cốt thép, ván khuôn, bê tông X" (the parts present), where the first of them stood.
    ''' </summary>
    Private Shared Function MergeBetong(works As List(Of String)) As List(Of String)
        Dim result As New List(Of String)
        Dim slot As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim parts As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each w In works
            Dim part As String = BetongParts.FirstOrDefault(Function(p) w.StartsWith(p & " ", StringComparison.OrdinalIgnoreCase))
            If part Is Nothing Then result.Add(w) : Continue For
            Dim element As String = w.Substring(part.Length).Trim()
            If Not slot.ContainsKey(element) Then
                slot(element) = result.Count : result.Add("") : parts(element) = New HashSet(Of String)
            End If
            parts(element).Add(part)
            Dim named As String = String.Join(", ", BetongParts.Where(Function(p) parts(element).Contains(p))) & " " & element
            result(slot(element)) = Char.ToUpper(named(0)) & named.Substring(1)
        Next
        Return result
    End Function

    ''' <summary>NumberFormat of the dates of NKTC_KQ by DateFormatMode (0 Thứ + dd/MM/yyyy, 1 dd/MM/yyyy, 2 dd/MM).</summary>
    Private Shared Function DateFormat(mode As Integer) As String
        Select Case mode
            Case 0 : Return "[$-42A]dddd, dd/mm/yyyy"
            Case 2 : Return "dd/mm"
            Case Else : Return "dd/mm/yyyy"
        End Select
    End Function

    Private Shared Function KqSheet(wb As Excel.Workbook) As Excel.Worksheet
        Return WorkbookConfig.Sheet(wb, WorkbookConfig.Load(wb).Diary().OutputSheetName)
    End Function

    ''' <summary>Dates in column A of NKTC_KQ (below the title row) and their rows.</summary>
    Private Shared Function KqDates(kq As Excel.Worksheet) As SortedDictionary(Of Date, Integer)
        Dim result As New SortedDictionary(Of Date, Integer)
        Dim lastRow As Integer = kq.UsedRange.Row + kq.UsedRange.Rows.Count - 1
        For r As Integer = 2 To lastRow
            Dim d As Date
            If Helper.TryCoerceExcelDate(kq.Cells(r, 1).Value2, d) AndAlso Not result.ContainsKey(d.Date) Then result(d.Date) = r
        Next
        Return result
    End Function
End Class
