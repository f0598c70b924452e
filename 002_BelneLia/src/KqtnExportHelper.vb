' Builds a per-test listing of sampled work items from the rows a user picks on a configured data
' sheet. It writes the listing to a "KQTN" sheet. RunExport asks for a Đợt filter and a row range,
' then reads the KCS checklist config to locate checklist columns. It scans the selected rows in
' 2000-row blocks and groups the surviving rows by test name. For "Đo K" tests, each row is
' expanded into one row per layer found in the checklist prefix cells. WriteOutputSheet then
' renders each group as its own small table, sorted by test name.
Imports Microsoft.Office.Interop
Imports System.Drawing
Imports System.Text.RegularExpressions
Public Class KqtnExportHelper

    ''' <summary>
    ''' Name of the sheet that receives the export; RunExport passes it to WorkbookConfig.Require,
    ''' and WriteOutputSheet reuses an existing sheet with this name or creates one.
    ''' </summary>
    Private Const OutputSheetName As String = "KQTN"

    ' Regex to detect "lớp N" pattern
    Private Shared ReadOnly LayerRegex As New Regex("lớp\s*(\d+)", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

    ''' <summary>
    ''' Entry point. Every prompt or lookup that yields Nothing, or finds nothing usable, ends the
    ''' export early with no changes to the output sheet.
    ''' </summary>
    Public Sub RunExport(app As Excel.Application)
        If app Is Nothing Then Return

        Dim wb As Excel.Workbook = app.ActiveWorkbook
        Dim cfg As WorkbookConfig = WorkbookConfig.Require(wb, OutputSheetName)
        If cfg Is Nothing Then Exit Sub

        Dim wsData As Excel.Worksheet = WorkbookConfig.Sheet(wb, cfg.SourceSheet)
        Dim lab As NKTCConfigHelper.KqtnConfigSnapshot = cfg.Lab()
        ' The column numbers in lab are used directly as 1-based indexes into the Value2 arrays
        ' read below.
        If lab Is Nothing OrElse Not lab.ColumnsValid() Then Exit Sub

        ' --- Prompt for Đợt filter ---
        Dim dotResult As Tuple(Of Boolean, HashSet(Of Integer)) = PromptDotFilter()
        ' Nothing means the user cancelled the Đợt prompt.
        If dotResult Is Nothing Then Exit Sub
        Dim includeAllDots As Boolean = dotResult.Item1
        Dim filterSet As HashSet(Of Integer) = dotResult.Item2

        Dim rng As Excel.Range = WorkbookConfig.PromptRows(app, wsData)
        If rng Is Nothing Then Exit Sub

        ' --- Read checklist config from KCS2 sheet ---
        Dim wsKcs As Excel.Worksheet = KCS2ConfigHelper.TryGetConfigSheet(wb)
        If wsKcs Is Nothing Then
            MessageBox.Show("Không tìm thấy sheet Config của KCS. Hãy cấu hình Print KCS trước.", "Xuất KQTN", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim config As ConfigData = KCS2ConfigHelper.ReadIntoConfigData(wsKcs)
        Dim allTitles() As String = KCS2ConfigHelper.ReadAllChecklistTitles(wsKcs)
        ' Each returned column is a checklist note column whose left neighbour holds the text that
        ' GetMaxLayerCount searches for a layer number.
        Dim checklistNameCols As List(Of Integer) = MapChecklistNameColumns(wsData, config, allTitles)

        If checklistNameCols.Count = 0 Then
            MessageBox.Show("Không tìm thấy cột checklist theo cấu hình KCS trên sheet hiện tại.", "Xuất KQTN", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim startRow As Integer = rng.Row
        Dim endRow As Integer = startRow + rng.Rows.Count - 1
        ' Clamps the selection to the used range so a whole-column selection does not scan empty
        ' rows; if the selection lies wholly below the used range, no rows are read and the "no
        ' data" message follows.
        Dim usedLastRow As Integer = wsData.UsedRange.Row + wsData.UsedRange.Rows.Count - 1
        If endRow > usedLastRow Then endRow = usedLastRow

        ' One Value2 read per block must cover every column looked up later, so the block width
        ' runs from column 1 to the largest configured or checklist column.
        Dim maxCol As Integer = MaxNeededColumn(lab, checklistNameCols)

        ' Grouping ignores case, so the first spelling seen for a test name becomes both its key
        ' and its displayed title.
        Dim groups As New Dictionary(Of String, List(Of KqtnRow))(StringComparer.OrdinalIgnoreCase)
        Dim displayNames As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Dim oldScreenUpdating As Boolean = app.ScreenUpdating
        app.ScreenUpdating = False

        Try
            ' Reads the rows in blocks of 2000, e.g. rows 5 to 4500 become blocks 5–2004,
            ' 2005–4004 and 4005–4500.
            For loadStart As Integer = startRow To endRow Step 2000
                Dim loadEnd As Integer = Math.Min(loadStart + 2000 - 1, endRow)
                ' The array is 1-based in both dimensions, so array row i is sheet row loadStart +
                ' i - 1 and array column c is sheet column c.
                Dim arr(,) As Object = CType(wsData.Range(wsData.Cells(loadStart, 1), wsData.Cells(loadEnd, maxCol)).Value2, Object(,))

                For i As Integer = 1 To arr.GetUpperBound(0)
                    Try
                        ' When the filter is "all", the Đợt cell is never parsed; otherwise a row
                        ' whose Đợt cannot be read as a number is dropped.
                        If Not includeAllDots AndAlso Not MatchesDotFilter(GetVal(arr, i, lab.Col_DotThiNghiem), filterSet) Then
                            Continue For
                        End If

                        Dim thiNghiem As String = Convert.ToString(GetVal(arr, i, lab.Col_ThiNghiem)).Trim()
                        If String.IsNullOrWhiteSpace(thiNghiem) Then Continue For

                        Dim congTac As String = Convert.ToString(GetVal(arr, i, lab.Col_CongTac)).Trim()
                        If String.IsNullOrWhiteSpace(congTac) Then Continue For

                        ' ParseDate returns MinValue for blank or unusable dates, so rows without
                        ' a valid sampling date are left out.
                        Dim ngayLayMau As DateTime = ParseDate(GetVal(arr, i, lab.Col_NgayLayMau))
                        If ngayLayMau = DateTime.MinValue Then Continue For

                        ' --- Layer detection for "Đo K" ---
                        Dim layerCount As Integer = 1
                        Dim hasLayers As Boolean = False

                        ' A maxLayer of 0 means no checklist note carried a "lớp N" prefix, so the
                        ' row is written once, unchanged.
                        If IsDoK(thiNghiem) Then
                            Dim maxLayer As Integer = GetMaxLayerCount(arr, i, checklistNameCols)
                            If maxLayer > 0 Then
                                layerCount = maxLayer
                                hasLayers = True
                            End If
                        End If

                        If Not groups.ContainsKey(thiNghiem) Then
                            groups(thiNghiem) = New List(Of KqtnRow)
                            displayNames(thiNghiem) = thiNghiem
                        End If

                        ' Add rows (expand layers if needed)
                        For lyr As Integer = 1 To layerCount
                            ' Example: congTac "X" with three layers gives "X - lớp 1" on the
                            ' sampling date, "X - lớp 2" one day earlier and "X - lớp 3" two days
                            ' earlier.
                            Dim congTacDisplay As String = congTac
                            Dim ngayDisplay As DateTime = ngayLayMau
                            If hasLayers Then
                                congTacDisplay = congTac & " - lớp " & lyr.ToString()
                                ' Decrement date by 1 for each layer above 1
                                ngayDisplay = ngayLayMau.AddDays(-(lyr - 1))
                            End If
                            groups(thiNghiem).Add(New KqtnRow With {
                                .CongTac = congTacDisplay,
                                .NgayLayMau = ngayDisplay
                            })
                        Next

                    Catch ex As Exception
                        ' Skip faulty rows
                    End Try
                Next

                ' Progress is reported after each block; the Finally below resets the status bar
                ' to Excel's default even if the scan fails.
                Helper.ThongBao("Đang xử lý dòng " & loadEnd & " / " & endRow)
            Next
        Finally
            app.ScreenUpdating = oldScreenUpdating
            app.StatusBar = False
        End Try

        If groups.Count = 0 Then
            MessageBox.Show("Không có dữ liệu hợp lệ để xuất.", "Xuất KQTN", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        WriteOutputSheet(app, wb, groups, displayNames)
    End Sub

    ' =========================================================================
    '  Đợt filter prompt
    ' =========================================================================
    Private Function PromptDotFilter() As Tuple(Of Boolean, HashSet(Of Integer))
        ' Repeats the prompt until the parser accepts the input or the user cancels.
        Do
            Dim input As String = WorkbookConfig.PromptText("Lọc Đợt thí nghiệm", "Đợt cần xuất (1,2,3 hoặc 1-3); để trống lấy tất cả.", "")
            ' A Nothing input is treated as cancel, and the Nothing result makes RunExport stop.
            If input Is Nothing Then Return Nothing

            Dim includeAll As Boolean
            Dim filterSet As HashSet(Of Integer) = Nothing
            If NhatKyThiCongHelper.TryParseIpcFilter(input, includeAll, filterSet) Then
                Return Tuple.Create(includeAll, filterSet)
            End If

            MessageBox.Show("Đợt không hợp lệ. Ví dụ hợp lệ:" & vbCrLf &
                            "- 1,2,3" & vbCrLf & "- 1-3", "Lỗi nhập", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Loop
    End Function

    ''' <summary>
    ''' Only numbers that appear in filterSet pass; empty or non-numeric Đợt cells never pass.
    ''' </summary>
    Private Shared Function MatchesDotFilter(dotValObj As Object, filterSet As HashSet(Of Integer)) As Boolean
        Dim dotNum As Integer
        If Not TryParseDotNumber(dotValObj, dotNum) Then Return False
        Return filterSet.Contains(dotNum)
    End Function

    ''' <summary>
    ''' Tries three readings in turn: a plain integer string, a whole non-negative numeric value,
    ''' and text with a leading "đợt" word removed, e.g. "Đợt 2" gives 2.
    ''' </summary>
    Private Shared Function TryParseDotNumber(dotValObj As Object, ByRef num As Integer) As Boolean
        num = 0
        If dotValObj Is Nothing OrElse IsDBNull(dotValObj) Then Return False

        Dim raw As String = Convert.ToString(dotValObj).Trim()
        If String.IsNullOrWhiteSpace(raw) Then Return False
        If Integer.TryParse(raw, num) Then Return True

        ' Handles numeric values whose string form is not a plain integer; fractional or negative
        ' values fall through to the text attempt.
        If IsNumeric(dotValObj) Then
            Try
                Dim d As Double = CDbl(dotValObj)
                If d >= 0 AndAlso Math.Truncate(d) = d Then
                    num = CInt(Math.Round(d))
                    Return True
                End If
            Catch ex As Exception
            End Try
        End If

        Return Integer.TryParse(Regex.Replace(raw, "^\s*đợt\s*", "", RegexOptions.IgnoreCase).Trim(), num)
    End Function

    ' =========================================================================
    '  Map checklist title columns (0-based config → 1-based Excel column)
    ' =========================================================================
    Friend Function MapChecklistNameColumns(ws As Excel.Worksheet, config As ConfigData, titles() As String) As List(Of Integer)
        Dim result As New List(Of Integer)
        If ws Is Nothing OrElse config Is Nothing Then Return result

        ' Row 4 is the fallback header row when the config holds no positive title row.
        Dim headerRow As Integer = If(config.TitleRow > 0, config.TitleRow, 4)
        ' The last header column is found by jumping left from the sheet's final column, so gaps
        ' inside the header row do not cut the scan short.
        Dim lastCol As Integer = CType(ws.Cells(headerRow, ws.Columns.Count), Excel.Range).End(Excel.XlDirection.xlToLeft).Column
        Dim headerVals As Object = ws.Range(ws.Cells(headerRow, 1), ws.Cells(headerRow, lastCol)).Value2

        Dim headerMap As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ' Value2 returns a 2-D array for a multi-cell range but a single value for one cell, hence
        ' the scalar branch below.
        If TypeOf headerVals Is Object(,) Then
            Dim arr As Object(,) = CType(headerVals, Object(,))
            For c As Integer = 1 To arr.GetUpperBound(1)
                Dim title As String = Convert.ToString(arr(1, c)).Trim()
                ' With duplicate header titles, the leftmost column wins.
                If Not String.IsNullOrEmpty(title) AndAlso Not headerMap.ContainsKey(title) Then
                    headerMap.Add(title, c)
                End If
            Next
        ElseIf Not headerVals Is Nothing Then
            Dim t As String = Convert.ToString(headerVals).Trim()
            If Not String.IsNullOrEmpty(t) Then headerMap(t) = 1
        End If

        ' Checklists 9 and 10 use files/live handling and should not be matched by title.
        If titles Is Nothing Then Return result

        ' Only the first eight configured titles (indexes 0 to 7) are mapped.
        For i As Integer = 0 To Math.Min(7, titles.Length - 1)
            Dim title As String = If(titles(i), "").Trim()
            If String.IsNullOrWhiteSpace(title) Then Continue For
            If IsChecklist9Or10(title, config) Then Continue For

            Dim idx As Integer
            ' The column must be at least 2, because its left neighbour is read as the layer
            ' prefix.
            If headerMap.TryGetValue(title, idx) AndAlso idx - 1 >= 1 Then
                result.Add(idx)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Blank config titles never match; comparisons ignore case.
    ''' </summary>
    Private Shared Function IsChecklist9Or10(title As String, config As ConfigData) As Boolean
        If Not String.IsNullOrWhiteSpace(config.Checklist9PdfTitle) AndAlso
           title.Equals(config.Checklist9PdfTitle, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        If Not String.IsNullOrWhiteSpace(config.Checklist10FieldTitle) AndAlso
           title.Equals(config.Checklist10FieldTitle, StringComparison.OrdinalIgnoreCase) Then
            Return True
        End If
        Return False
    End Function

    ' =========================================================================
    '  Layer detection & row counting
    ' =========================================================================
    Private Shared Function GetMaxLayerCount(dataArr(,) As Object, row As Integer, checklistCols As List(Of Integer)) As Integer
        ' Returns the highest N among "lớp N" prefixes next to non-empty, non-"0" notes. Example:
        ' prefixes "lớp 2" and "lớp 3" give 3, and no match gives 0.
        Dim maxLayer As Integer = 0

        For Each col As Integer In checklistCols
            Dim note As String = Convert.ToString(GetVal(dataArr, row, col)).Trim()
            If String.IsNullOrEmpty(note) OrElse note = "0" Then Continue For

            Dim prefixCol As Integer = col - 1
            Dim prefixVal As String = Convert.ToString(GetVal(dataArr, row, prefixCol)).Trim()

            Dim m As Match = LayerRegex.Match(prefixVal)
            If m.Success Then
                Dim layerNum As Integer
                If Integer.TryParse(m.Groups(1).Value, layerNum) AndAlso layerNum > maxLayer Then
                    maxLayer = layerNum
                End If
            End If
        Next

        Return maxLayer
    End Function

    ''' <summary>
    ''' Matches "đo k" anywhere in the name, or the same text typed without the diacritic, e.g. "do
    ''' k".
    ''' </summary>
    Private Shared Function IsDoK(thiNghiem As String) As Boolean
        If String.IsNullOrWhiteSpace(thiNghiem) Then Return False
        Return thiNghiem.IndexOf("đo k", StringComparison.CurrentCultureIgnoreCase) >= 0 OrElse
               thiNghiem.IndexOf("do k", StringComparison.OrdinalIgnoreCase) >= 0
    End Function
    ' =========================================================================
    '  Column sizing
    ' =========================================================================
    Private Shared Function MaxNeededColumn(config As NKTCConfigHelper.KqtnConfigSnapshot, checklistCols As List(Of Integer)) As Integer
        Dim maxCol As Integer = Math.Max(Math.Max(config.Col_CongTac, config.Col_NgayLayMau),
                                          Math.Max(config.Col_ThiNghiem, config.Col_DotThiNghiem))
        For Each col As Integer In checklistCols
            If col > maxCol Then maxCol = col
        Next
        Return maxCol
    End Function

    ' =========================================================================
    '  Write output sheet
    ' =========================================================================
    Private Sub WriteOutputSheet(app As Excel.Application, wb As Excel.Workbook, groups As Dictionary(Of String, List(Of KqtnRow)), displayNames As Dictionary(Of String, String))
        ' Looking up a missing sheet name throws, so the Catch creates the sheet instead.
        Dim ws As Excel.Worksheet
        Try
            ws = CType(wb.Worksheets(OutputSheetName), Excel.Worksheet)
        Catch ex As Exception
            ws = CType(wb.Worksheets.Add(), Excel.Worksheet)
            ws.Name = OutputSheetName
        End Try

        ws.Activate()

        ' Clear existing content and formatting
        Dim lastRow As Integer = Math.Max(CType(ws.Cells(ws.Rows.Count, 1), Excel.Range).End(Excel.XlDirection.xlUp).Row, 2)

        ' Group titles from a previous export are merged across A:E; unmerging first lets Clear
        ' reset the whole block.
        Try
            ws.Range("A1:E" & lastRow).UnMerge()
        Catch ex As Exception
        End Try

        ' Only columns A to E are cleared, down to the last used row in column A, with at least
        ' rows 1 and 2 cleared.
        ws.Range("A1:E" & lastRow).Clear()

        Dim row As Integer = 1
        ' Groups are written in current-culture, case-insensitive order of test name.
        Dim sortedKeys As New List(Of String)(groups.Keys)
        sortedKeys.Sort(StringComparer.CurrentCultureIgnoreCase)

        Dim oldScreenUpdating As Boolean = app.ScreenUpdating
        app.ScreenUpdating = False

        Try
            ' Each group takes a merged title row, a gray header row, one row per item and a blank
            ' spacer row. Groups of 3 and 2 items use rows 1–5 and 7–10.
            For Each key As String In sortedKeys
                Dim items As List(Of KqtnRow) = groups(key)
                Dim displayName As String = If(displayNames.ContainsKey(key), displayNames(key), key)

                ' Group header
                ws.Range(ws.Cells(row, 1), ws.Cells(row, 5)).Merge()
                ws.Cells(row, 1).Value = displayName
                ws.Cells(row, 1).Font.Bold = True
                ws.Cells(row, 1).HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft
                row += 1

                ' Column headers
                ws.Cells(row, 1).Value = "STT"
                ws.Cells(row, 2).Value = "Công tác"
                ws.Cells(row, 3).Value = "Ngày lấy mẫu"
                ws.Cells(row, 4).Value = "Ngày kết quả"
                ws.Cells(row, 5).Value = "Ghi chú"

                Dim hdr As Excel.Range = ws.Range(ws.Cells(row, 1), ws.Cells(row, 5))
                hdr.Font.Bold = True
                hdr.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                hdr.Interior.Color = ColorTranslator.ToOle(Drawing.Color.LightGray)

                row += 1
                Dim dataStart As Integer = row

                For idx As Integer = 0 To items.Count - 1
                    ws.Cells(row, 1).Value = idx + 1
                    ws.Cells(row, 2).Value = items(idx).CongTac
                    ws.Cells(row, 3).Value = items(idx).NgayLayMau
                    ' The result-date and note columns are left blank for the user to fill in.
                    ws.Cells(row, 4).Value = ""
                    ws.Cells(row, 5).Value = ""
                    row += 1
                Next

                ' An empty group has no data rows, so formatting is skipped to avoid addressing a
                ' reversed range.
                If items.Count > 0 Then
                    ws.Range(ws.Cells(dataStart, 3), ws.Cells(row - 1, 3)).NumberFormat = "dd/mm/yyyy"
                    ws.Range(ws.Cells(dataStart, 1), ws.Cells(row - 1, 1)).HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                End If

                row += 1
            Next

            ws.Columns("A:E").AutoFit()
        Finally
            app.ScreenUpdating = oldScreenUpdating
        End Try
    End Sub

    ' =========================================================================
    '  Helpers
    ' =========================================================================
    Private Shared Function GetVal(arr(,) As Object, row As Integer, col As Integer) As Object
        ' Cells beyond the array's upper bounds read as Nothing, which Convert.ToString turns into
        ' an empty string for the callers.
        If row <= arr.GetUpperBound(0) AndAlso col <= arr.GetUpperBound(1) Then
            Return arr(row, col)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Accepts DateTime values, OLE serial numbers and date text; anything else, or any failure,
    ''' gives DateTime.MinValue.
    ''' </summary>
    Private Shared Function ParseDate(obj As Object) As DateTime
        If obj Is Nothing OrElse IsDBNull(obj) OrElse
           Convert.ToString(obj).Trim() = "" Then Return DateTime.MinValue
        Try
            Dim dt As DateTime = DateTime.MinValue
            If TypeOf obj Is DateTime Then
                dt = CType(obj, DateTime)
            ElseIf IsNumeric(obj) Then
                Dim d As Double = CDbl(obj)
                ' Numbers below 1000 are rejected as too small to be sampling-date serials.
                If d < 1000 Then Return DateTime.MinValue
                dt = DateTime.FromOADate(d)
            ElseIf IsDate(obj) Then
                dt = CDate(obj)
            End If
            ' Dates before the year 2000 are rejected; this also catches text that is not a date,
            ' since dt stays at MinValue.
            If dt.Year < 2000 Then Return DateTime.MinValue
            Return dt
        Catch ex As Exception
            Return DateTime.MinValue
        End Try
    End Function

    ''' <summary>
    ''' One output line: the work item text, possibly suffixed with its layer, and the sampling date
    ''' shifted for that layer.
    ''' </summary>
    Private Structure KqtnRow
        Public CongTac As String
        Public NgayLayMau As DateTime
    End Structure

End Class
