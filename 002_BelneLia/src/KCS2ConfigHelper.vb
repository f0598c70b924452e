Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>Đọc / ghi phần KCS của sheet Config.</summary>
''' <remarks>
''' Cells: B1 source sheet, B2 PYC sheet, B3 BBNT sheet, B5 PDF folder, B6 check range, D6 keep marker,
''' B7 repeated title, D7 threshold, H1 header row, E1 condition value, E2 condition column,
''' G1:G10 the ten checklist titles (G9 the checklist-9 PDF column, G10 the Công tác field),
''' I1 down the sheets whose rows KCS hides (one name a cell, to the first empty cell).
''' </remarks>
Public Module KCS2ConfigHelper

    ''' <summary>
    ''' Checklist titles live in G1 to G10. Both ReadAllChecklistTitles and SaveToWorksheet build
    ''' addresses from this letter.
    ''' </summary>
    Private Const TitleColumn As String = "G"
    ''' <summary>
    ''' Column I, kept as a number because it is passed to ws.Cells(row, column).
    ''' </summary>
    Private Const HideListColumn As Integer = 9

    ''' <summary>Ảnh chụp cấu hình KCS từ form.</summary>
    Public Class KCS2ConfigSnapshot
        ''' <summary>
        ''' Every property is written to the sheet as text by SaveToWorksheet. TitleRow and
        ''' RowTitleThreshold are only parsed into numbers when ReadIntoConfigData reads them back.
        ''' </summary>
        Public Property Sheet1 As String
        Public Property Sheet2 As String
        Public Property Sheet3 As String
        Public Property OutputFolder As String
        Public Property RangeAddress As String
        Public Property HideMarker As String
        Public Property RepeatTitle As String
        Public Property RowTitleThreshold As String
        Public Property SheetList As List(Of String)
        Public Property TitleRow As String
        ''' <summary>
        ''' Only the first ten entries are saved. A shorter array, or Nothing, leaves the remaining
        ''' G cells blank.
        ''' </summary>
        Public Property ChecklistTitles As String()
        Public Property ConditionValue As String
        Public Property ConditionTitle As String
    End Class

    Public Function TryGetConfigSheet(wb As Excel.Workbook) As Excel.Worksheet
        Return WorkbookConfig.Sheet(wb, "Config")
    End Function

    ''' <summary>
    ''' Worksheets.Add makes the new sheet active, so the sheet that was active before is activated
    ''' again afterwards.
    ''' </summary>
    Public Function GetOrCreateConfigSheet(wb As Excel.Workbook) As Excel.Worksheet
        Dim ws = TryGetConfigSheet(wb)
        If ws IsNot Nothing Then Return ws
        Dim active = wb.ActiveSheet
        ws = CType(wb.Worksheets.Add(After:=wb.Worksheets(wb.Worksheets.Count)), Excel.Worksheet)
        ws.Name = "Config"
        If active IsNot Nothing Then CType(active, Excel.Worksheet).Activate()
        Return ws
    End Function

    ''' <summary>
    ''' Value2 is converted with the invariant culture, so 2.5 reads as "2.5" whatever the locale.
    ''' An empty cell gives "".
    ''' </summary>
    Public Function CellText(ws As Excel.Worksheet, address As String) As String
        Return Convert.ToString(ws.Range(address).Value2, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Text is the formatted value Excel shows, so B7 is read as displayed rather than as its raw
    ''' value.
    ''' </summary>
    Public Function CellDisplayText(ws As Excel.Worksheet, address As String) As String
        Return Convert.ToString(ws.Range(address).Text)
    End Function

    ''' <summary>
    ''' Reading stops at the first cell that is blank after trimming. For example, I1 "A", I2 "" and
    ''' I3 "B" give only ["A"].
    ''' </summary>
    Public Function ReadHideSheetList(ws As Excel.Worksheet) As List(Of String)
        Dim list As New List(Of String)
        Dim r = 1
        Do
            Dim name = CellText(ws, ws.Cells(r, HideListColumn).Address).Trim()
            If name = "" Then Exit Do
            list.Add(name)
            r += 1
        Loop
        Return list
    End Function

    ''' <summary>
    ''' Blank cells are kept, so index i always maps to row i + 1 and the result always has ten
    ''' entries.
    ''' </summary>
    Public Function ReadAllChecklistTitles(ws As Excel.Worksheet) As String()
        Dim titles(9) As String
        For i = 0 To 9
            titles(i) = CellText(ws, TitleColumn & CStr(i + 1)).Trim()
        Next
        Return titles
    End Function

    ''' <summary>
    ''' Blank titles are dropped from ChecklistTitles. Checklist9PdfTitle and Checklist10FieldTitle
    ''' are taken from the unfiltered array, so they still come from G9 and G10. HideMarker and
    ''' ConditionValue are not trimmed.
    ''' </summary>
    Public Function ReadIntoConfigData(ws As Excel.Worksheet) As ConfigData
        Dim titles = ReadAllChecklistTitles(ws)
        Dim sheets = ReadHideSheetList(ws)
        Dim data As New ConfigData With {
            .Sheet1 = CellText(ws, "B1").Trim(),
            .Sheet2 = CellText(ws, "B2").Trim(),
            .Sheet3 = CellText(ws, "B3").Trim(),
            .OutputFolder = CellText(ws, "B5").Trim(),
            .RangeAddress = CellText(ws, "B6").Trim(),
            .HideMarker = CellText(ws, "D6"),
            .RepeatTitle = CellDisplayText(ws, "B7"),
            .SheetList = sheets,
            .SheetListSet = New HashSet(Of String)(sheets, StringComparer.OrdinalIgnoreCase),
            .ChecklistTitles = titles.Where(Function(t) t <> "").ToList(),
            .ConditionValue = CellText(ws, "E1"),
            .ConditionTitle = CellText(ws, "E2").Trim(),
            .Checklist9PdfTitle = titles(8),
            .Checklist10FieldTitle = titles(9)}
        Dim row As Integer
        ' data.TitleRow is assigned only when TryExtractRowNumber returns True. Otherwise it keeps
        ' its initial value.
        If KcsExportService.TryExtractRowNumber(CellText(ws, "H1"), row) Then data.TitleRow = row
        ' Passing a property ByRef copies the result back. A non-numeric D7 therefore sets
        ' RowTitle to 0, because TryParse outputs 0 on failure.
        Integer.TryParse(CellText(ws, "D7").Trim(), data.RowTitle)
        Return data
    End Function

    Public Sub SaveToWorksheet(ws As Excel.Worksheet, snapshot As KCS2ConfigSnapshot)
        Dim cells As New Dictionary(Of String, String) From {
            {"B1", snapshot.Sheet1}, {"B2", snapshot.Sheet2}, {"B3", snapshot.Sheet3},
            {"B5", snapshot.OutputFolder}, {"B6", snapshot.RangeAddress}, {"D6", snapshot.HideMarker},
            {"B7", snapshot.RepeatTitle}, {"D7", snapshot.RowTitleThreshold}, {"H1", snapshot.TitleRow},
            {"E1", snapshot.ConditionValue}, {"E2", snapshot.ConditionTitle}}
        ' All ten title cells are always written, so titles removed on the form are cleared from
        ' the sheet.
        For i = 0 To 9
            Dim t = If(snapshot.ChecklistTitles IsNot Nothing AndAlso i < snapshot.ChecklistTitles.Length, snapshot.ChecklistTitles(i), "")
            cells(TitleColumn & CStr(i + 1)) = t
        Next
        For Each kv In cells
            ' The "@" text format is set before writing, so input such as "007" or "1/2" stays
            ' text and is not turned into a number or date. Nothing is written as "".
            ws.Range(kv.Key).NumberFormat = "@"
            ws.Range(kv.Key).Value2 = If(kv.Value, "")
        Next
        ' The old list is measured and cleared before the new one is written. If the new list is
        ' shorter, no old names are left below it.
        Dim oldCount = ReadHideSheetList(ws).Count
        If oldCount > 0 Then ws.Range(ws.Cells(1, HideListColumn), ws.Cells(oldCount, HideListColumn)).ClearContents()
        Dim sheets = If(snapshot.SheetList, New List(Of String))
        For i = 0 To sheets.Count - 1
            ws.Cells(i + 1, HideListColumn).NumberFormat = "@"
            ws.Cells(i + 1, HideListColumn).Value2 = sheets(i)
        Next
    End Sub

    ''' <summary>Tạo name Print_DMHS trỏ tới vùng dữ liệu đang dùng của sheet nguồn (B1).</summary>
    Public Function EnsurePrintDmhsNamedRange(wb As Excel.Workbook, ws As Excel.Worksheet, ByRef status As String) As Boolean
        ' B1 is read from the sheet itself, not from a snapshot, so SaveToWorksheet must run first
        ' for new settings to apply.
        Dim source = WorkbookConfig.Sheet(wb, CellText(ws, "B1").Trim())
        If source Is Nothing Then
            status = "Không tìm thấy sheet dữ liệu để tạo vùng in Print_DMHS."
            Return False
        End If
        ' Apostrophes in the sheet name are doubled inside the quotes, so It's gives
        ' 'It''s'!$A$1:$F$20.
        wb.Names.Add("Print_DMHS", "='" & source.Name.Replace("'", "''") & "'!" & source.UsedRange.Address())
        status = "Đã tạo vùng in Print_DMHS."
        Return True
    End Function

End Module
