' Exports workbook records as PDF files from an Excel add-in, with HTML and PDF previews of single
' records. LoadConfig reads settings, and ScanForPreviewItems turns matching rows of Sheet1 into
' PreviewItem records. RunBatchProcess, CreateTempPreviewPDF and ShowHtmlPreview each take a
' record through the same chain: write its code to Sheet2!I1, recalculate, hide rows with HideRow,
' then export. RunBatchProcess fills the shared ExportedPDFList, which MergePDFs reads afterwards,
' so a merge only reflects the most recent batch. WritePerfLog keeps a filtered text log beside
' the workbook and in the temp folder.
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports BelneLia.KCS2ConfigHelper

Module KcsExportService

    ''' <summary>
    ''' Picks the log file: "&lt;workbook name&gt;_perf_log.txt" in the workbook's folder when that
    ''' folder exists, otherwise the same name in the temp folder. With no application, no active
    ''' workbook or any exception, it uses a fixed name in the temp folder. An unsaved workbook has
    ''' an empty Path, so its log also goes to the temp folder.
    ''' </summary>
    Private Function GetPerfLogPath() As String
        Try
            Dim app = Globals.ThisAddIn.Application
            If app Is Nothing Then
                Return Path.Combine(Path.GetTempPath(), "AlviVex_perf_log.txt")
            End If

            Dim wb = app.ActiveWorkbook
            If wb Is Nothing Then
                Return Path.Combine(Path.GetTempPath(), "AlviVex_perf_log.txt")
            End If

            Dim folder As String = wb.Path
            Dim baseName As String = Path.GetFileNameWithoutExtension(wb.Name)
            If String.IsNullOrWhiteSpace(baseName) Then baseName = "Workbook"

            If Not String.IsNullOrWhiteSpace(folder) AndAlso Directory.Exists(folder) Then
                Return Path.Combine(folder, baseName & "_perf_log.txt")
            End If

            Return Path.Combine(Path.GetTempPath(), baseName & "_perf_log.txt")
        Catch ex As Exception
            Return Path.Combine(Path.GetTempPath(), "AlviVex_perf_log.txt")
        End Try
    End Function

    ''' <summary>
    ''' Only messages containing "[Error]", "[Warn]", "Batch done" or "RunBatchProcess" are written;
    ''' all others, including "[Perf]" lines without that method name, are dropped at once. Each
    ''' line gets a millisecond timestamp and goes to the workbook log and also to a second copy in
    ''' the temp folder. Every write failure is swallowed, so logging never interrupts an export.
    ''' </summary>
    Private Sub WritePerfLog(message As String)
        If message Is Nothing Then Return
        If message.IndexOf("[Error]", StringComparison.Ordinal) < 0 AndAlso
           message.IndexOf("[Warn]", StringComparison.Ordinal) < 0 AndAlso
           message.IndexOf("Batch done", StringComparison.Ordinal) < 0 AndAlso
           message.IndexOf("RunBatchProcess", StringComparison.Ordinal) < 0 Then Return
        ' Example line: "<yyyy-MM-dd HH:mm:ss.fff> | [Warn] ..." followed by a newline, appended
        ' as UTF-8.
        Dim nowLine = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} | {1}{2}",
                                    DateTime.Now,
                                    message,
                                    Environment.NewLine)
        Dim logPath = GetPerfLogPath()
        ' The second copy is always attempted unless it is the same file as the primary log, which
        ' keeps a readable trail when the workbook folder cannot be written to.
        Dim fallbackPath = Path.Combine(Path.GetTempPath(), "AlviVex_KCS2_perf_log.txt")
        Try
            File.AppendAllText(logPath, nowLine, System.Text.Encoding.UTF8)
        Catch exLog As Exception
            Try
                ' Used only when the primary path throws, such as a read-only folder; this file is
                ' separate from the second copy written below.
                Dim alt = Path.Combine(Path.GetTempPath(), "AlviVex_perf_log_fallback.txt")
                File.AppendAllText(alt, nowLine, System.Text.Encoding.UTF8)
            Catch

            End Try
        End Try
        Try
            ' Compared case-insensitively because Windows paths are, so the same file is not
            ' appended twice.
            If Not String.Equals(logPath, fallbackPath, StringComparison.OrdinalIgnoreCase) Then
                File.AppendAllText(fallbackPath, nowLine, System.Text.Encoding.UTF8)
            End If
        Catch exLog As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Accepts a plain number or a cell reference and returns its row, which must be positive. "12"
    ''' gives 12; "$B$7" and "B7" give 7 through the letters-then-digits pattern; "row 5" fails that
    ''' pattern because a space follows the letters, so the digits-only pattern yields 5. "0" and
    ''' "-3" parse but return False, and rowNumber is left at the parsed value.
    ''' </summary>
    Friend Function TryExtractRowNumber(ByVal input As String, ByRef rowNumber As Integer) As Boolean
        rowNumber = 0
        ' Null input becomes an empty string, so null, empty and blank input all return False with
        ' rowNumber 0.
        Dim s As String = (If(input, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(s) Then Return False

        If Integer.TryParse(s, rowNumber) Then
            Return rowNumber > 0
        End If

        Dim m As System.Text.RegularExpressions.Match =
            System.Text.RegularExpressions.Regex.Match(s, "\$?[A-Za-z]+\$?(\d+)")
        If m.Success AndAlso Integer.TryParse(m.Groups(1).Value, rowNumber) Then
            Return rowNumber > 0
        End If

        m = System.Text.RegularExpressions.Regex.Match(s, "\$?(\d+)")
        If m.Success AndAlso Integer.TryParse(m.Groups(1).Value, rowNumber) Then
            Return rowNumber > 0
        End If

        Return False
    End Function

    ''' <summary>
    ''' Falls back to the folder part of FullName when Path is blank; for an unsaved workbook both
    ''' are usually empty and the result is "".
    ''' </summary>
    Private Function GetWorkbookFolder(ByVal wb As Excel.Workbook) As String
        Dim folder As String = (If(wb.Path, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(folder) AndAlso Not String.IsNullOrWhiteSpace(wb.FullName) Then
            folder = Path.GetDirectoryName(wb.FullName)
        End If
        Return (If(folder, String.Empty)).Trim()
    End Function

    ''' <summary>
    ''' Turns a cell value from the checklist 9 column into the path of an existing PDF, or "" when
    ''' the value is blank, "0", the workbook has no folder, or no candidate file exists. Relative
    ''' values are looked up under the workbook's folder. "A12" tries "&lt;folder&gt;\A12.pdf" and
    ''' then "&lt;folder&gt;\A12\A12.pdf". "sub/A12" tries "&lt;folder&gt;\sub\A12.pdf" and then
    ''' "&lt;folder&gt;\sub\A12\A12.pdf".
    ''' </summary>
    Private Function BuildChecklist9PdfPath(ByVal wb As Excel.Workbook, ByVal fileStem As String) As String
        Dim raw As String = (If(fileStem, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(raw) OrElse raw = "0" Then Return String.Empty

        Dim folder As String = GetWorkbookFolder(wb)
        If String.IsNullOrWhiteSpace(folder) Then Return String.Empty

        ' Both slash kinds are normalised so values typed with either separator take the
        ' relative-path branch below.
        raw = raw.Replace("/"c, Path.DirectorySeparatorChar).Replace("\"c, Path.DirectorySeparatorChar)

        Try
            ' A rooted value is checked as-is, with ".pdf" added when it has no extension; no
            ' folder search is done. Any exception from the path checks returns "".
            If Path.IsPathRooted(raw) Then
                Dim absolutePath As String = If(Path.HasExtension(raw), raw, raw & ".pdf")
                Return If(File.Exists(absolutePath), absolutePath, String.Empty)
            End If
        Catch ex As Exception

            Return String.Empty
        End Try

        Dim candidates As New List(Of String)
        ' A value with a separator is treated as a path under the workbook folder, and its last
        ' segment also names a subfolder for the nested candidate. With an extension, both
        ' candidates are the same path.
        If raw.IndexOf(Path.DirectorySeparatorChar) >= 0 Then
            Dim relativePath As String = Path.Combine(folder, raw)
            If Not Path.HasExtension(relativePath) Then relativePath &= ".pdf"
            candidates.Add(relativePath)

            Dim nestedRelativePath As String = If(Path.HasExtension(Path.Combine(folder, raw)),
                                                 Path.Combine(folder, raw),
                                                 Path.Combine(folder, raw, Path.GetFileName(raw) & ".pdf"))
            candidates.Add(nestedRelativePath)
        Else
            candidates.Add(Path.Combine(folder, raw & ".pdf"))
            candidates.Add(Path.Combine(folder, raw, raw & ".pdf"))
        End If

        ' The first existing candidate wins, so a flat file takes precedence over the same name
        ' inside a subfolder.
        For Each candidate In candidates
            If File.Exists(candidate) Then Return candidate
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Title matching is case-insensitive and never matches when the configured title is blank, so
    ''' an unset option does not claim any column. The same rule holds for the checklist 10 field
    ''' below.
    ''' </summary>
    Private Function IsChecklist9PdfColumn(ByVal title As String, ByVal config As ConfigData) As Boolean
        Return Not String.IsNullOrWhiteSpace(config.Checklist9PdfTitle) AndAlso
               title.Equals(config.Checklist9PdfTitle, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function IsChecklist10FieldColumn(ByVal title As String, ByVal config As ConfigData) As Boolean
        Return Not String.IsNullOrWhiteSpace(config.Checklist10FieldTitle) AndAlso
               title.Equals(config.Checklist10FieldTitle, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Returns the PDF to append for checklist 9, or "" when the record has no path or the file has
    ''' gone. With a Cong tac NT value, it writes that value into the form field of a new temp copy
    ''' and returns the copy. If the fill fails, it logs a warning and falls back to the unfilled
    ''' source file.
    ''' </summary>
    Private Function ResolveChecklist9PdfForExport(ByVal item As PreviewItem, ByVal config As ConfigData) As String
        If String.IsNullOrWhiteSpace(item.Checklist9PdfPath) OrElse Not File.Exists(item.Checklist9PdfPath) Then
            Return String.Empty
        End If

        If String.IsNullOrWhiteSpace(item.CongTacNtValue) Then
            Return item.Checklist9PdfPath
        End If

        ' Code plus clock ticks keeps two fills of the same code apart, such as
        ' "CL9_ABC_<ticks>.pdf".
        Dim filledPath As String = Path.Combine(Path.GetTempPath(),
                                                $"CL9_{SanitizeFileNamePart(item.Code)}_{DateTime.Now.Ticks}.pdf")

        If PdfFormHelper.FillAcroFormField(item.Checklist9PdfPath, PdfFormHelper.FieldCongTacNt, item.CongTacNtValue, filledPath) Then
            Return filledPath
        End If

        WritePerfLog($"[Warn] Fill Cong_tac_NT failed: Code={item.Code} | Source={item.Checklist9PdfPath}")
        Return item.Checklist9PdfPath
    End Function

    ''' <summary>
    ''' Replaces each character Windows forbids in file names with "_". A null or blank value
    ''' becomes "item", so a generated name always has a non-empty stem.
    ''' </summary>
    Private Function SanitizeFileNamePart(ByVal value As String) As String
        Dim cleaned As String = (If(value, String.Empty)).Trim()
        If String.IsNullOrEmpty(cleaned) Then Return "item"

        For Each invalidChar In Path.GetInvalidFileNameChars()
            cleaned = cleaned.Replace(invalidChar, "_"c)
        Next

        Return cleaned
    End Function

    ''' <summary>
    ''' Shared across calls: RunBatchProcess clears it at the start of each batch and adds each
    ''' output path in item order, each followed by that item's checklist 9 PDF. MergePDFs then
    ''' reads it in that same order.
    ''' </summary>
    Public ExportedPDFList As New List(Of String)

    ''' <summary>
    ''' Returns Nothing after showing a message when no config sheet is found or reading it throws,
    ''' so callers must check for Nothing.
    ''' </summary>
    Public Function LoadConfig(Optional workbook As Excel.Workbook = Nothing) As ConfigData
        Dim app = Globals.ThisAddIn.Application
        ' An explicit workbook wins; otherwise the active workbook at call time is used.
        Dim ws As Excel.Worksheet = TryGetConfigSheet(If(workbook, app.ActiveWorkbook))
        If ws Is Nothing Then
            Helper.ThongBao("Không tìm thấy sheet 'Config'!")
            Return Nothing
        End If

        Try
            ' --- Dùng Shared Config Helper ---
            Dim data As ConfigData = KCS2ConfigHelper.ReadIntoConfigData(ws)
            ' Records the workbook that owns the config sheet, so later scans and exports use that
            ' workbook even if the user switches windows.
            data.SourceWorkbook = DirectCast(ws.Parent, Excel.Workbook)

            '  Đảm bảo thư mục Output tồn tại
            If Not Directory.Exists(data.OutputFolder) AndAlso Not String.IsNullOrEmpty(data.OutputFolder) Then
                ' Creates the output folder up front so later File.Copy and the merge Save calls
                ' have a target.
                Directory.CreateDirectory(data.OutputFolder)
            End If

            Return data
        Catch ex As Exception
            Helper.ThongBao("Lỗi đọc Config: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads Sheet1 into memory with two Value2 reads and returns one PreviewItem for each data row
    ''' whose condition column equals ConditionValue, ignoring case, and whose column A code is not
    ''' empty. It shows a message and returns an empty list when the condition column is missing or
    ''' any exception occurs.
    ''' </summary>
    Public Function ScanForPreviewItems(config As ConfigData) As List(Of PreviewItem)
        Dim app = Globals.ThisAddIn.Application
        ' Falls back to the active workbook when the config has no SourceWorkbook.
        Dim wb = If(config.SourceWorkbook, app.ActiveWorkbook)
        Dim resultList As New List(Of PreviewItem)

        Try
            ' Sheet1 is looked up by its configured name; a missing sheet throws into the outer
            ' Catch.
            Dim ws1 = CType(wb.Sheets(config.Sheet1), Excel.Worksheet)

            ' --- 1. TỐI ƯU HÓA: Đọc tiêu đề và dữ liệu vào RAM ---
            Dim lastCol As Integer = ws1.Cells(config.TitleRow, ws1.Columns.Count).End(Excel.XlDirection.xlToLeft).Column
            ' The last column comes from scanning left along the title row, and the last row from
            ' scanning up column A. Rows below the last code in column A are never read, even if
            ' other columns hold data.
            Dim lastRow As Integer = ws1.Cells(ws1.Rows.Count, 1).End(Excel.XlDirection.xlUp).Row

            ' Đọc Bbox: Header (Title) -> Cuối (lastCol) VÀ Data (Dòng đầu dữ liệu) -> Cuối (lastCol)
            Dim titles As Object(,) = ws1.Range(ws1.Cells(config.TitleRow, 1), ws1.Cells(config.TitleRow, lastCol)).Value2
            ' Value2 arrays are 1-based, so dataArr(1, c) is the first row below the titles and
            ' column indexes match sheet column numbers.
            Dim dataArr As Object(,) = ws1.Range(ws1.Cells(config.TitleRow + 1, 1), ws1.Cells(lastRow, lastCol)).Value2

            ' --- 2. Xác định cột ---
            Dim idxColCondition As Integer = -1
            ' Both indexes stay -1 until found. A later matching title overwrites an earlier one,
            ' so the rightmost match wins for the condition and date columns.
            Dim idxColDate As Integer = -1
            ' Maps each configured checklist title to its column. Only the first column carrying a
            ' given title is kept, ignoring case.
            Dim sheetListDict As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

            ' Set check nhanh nếu đã config
            Dim configuredSheets As New HashSet(Of String)(config.ChecklistTitles, StringComparer.OrdinalIgnoreCase)

            ' Convert.ToString turns an empty cell into "", so Trim is safe on blank titles.
            For c As Integer = 1 To lastCol
                Dim txt As String = Convert.ToString(titles(1, c)).Trim()
                If Not String.IsNullOrEmpty(txt) Then
                    If txt.Equals(config.ConditionTitle, StringComparison.OrdinalIgnoreCase) Then idxColCondition = c
                    ' Tìm cột Ngày Nhận (chứa "Ngày NT" hoặc tương tự)
                    If txt.IndexOf("ngày nt", StringComparison.OrdinalIgnoreCase) >= 0 Then idxColDate = c

                    ' Keeps the first column for a checklist title; later duplicates of the same
                    ' title are ignored.
                    If configuredSheets.Contains(txt) AndAlso Not sheetListDict.ContainsKey(txt) Then
                        sheetListDict.Add(txt, c)
                    End If
                End If
            Next

            If idxColCondition = -1 Then
                MessageBox.Show($"Không tìm thấy cột điều kiện: '{config.ConditionTitle}' tại dòng {config.TitleRow}")
                Return resultList
            End If

            ' --- 3. Duyệt dữ liệu trên RAM ---
            If dataArr IsNot Nothing Then
                ' Each row is matched only on the condition column. Other rows are skipped without
                ' further reads.
                For r As Integer = 1 To UBound(dataArr, 1)
                    ' Kiểm tra điều kiện
                    Dim condVal As String = Convert.ToString(dataArr(r, idxColCondition)).Trim()

                    If condVal.Equals(config.ConditionValue, StringComparison.OrdinalIgnoreCase) Then

                        ' Lấy thông tin dòng
                        Dim realRowIdx As Integer = config.TitleRow + r ' Vì r bắt đầu từ 1 tương ứng hàng đầu tiên của data
                        ' Column A holds the record code; it is not trimmed here, and an empty
                        ' code drops the row below.
                        Dim codeVal As String = Convert.ToString(dataArr(r, 1))
                        Dim dateVal As String = "N/A"

                        ' With no date column found, the record date stays "N/A".
                        If idxColDate > 0 Then dateVal = GetFormattedDate(dataArr(r, idxColDate))

                        ' Quét các cột SheetList
                        Dim validSheetList As New List(Of String)
                        Dim validSheetDates As New Dictionary(Of String, String)
                        Dim validSheetNames As New Dictionary(Of String, String)
                        Dim checklist9PdfPath As String = String.Empty
                        Dim congTacNtValue As String = String.Empty

                        ' Each checklist column can carry a sheet name. A blank cell or "0" means
                        ' that checklist does not apply to the row.
                        For Each kvp In sheetListDict
                            Dim colIndex As Integer = kvp.Value
                            Dim cellValue As String = Convert.ToString(dataArr(r, colIndex)).Trim()
                            Dim tenCValue As String = ""

                            If Not String.IsNullOrEmpty(cellValue) AndAlso cellValue <> "0" Then
                                ' The checklist 9 and 10 columns carry a PDF path and a form value
                                ' rather than sheet names, so they never add to SheetNames.
                                If IsChecklist9PdfColumn(kvp.Key, config) Then
                                    checklist9PdfPath = BuildChecklist9PdfPath(wb, cellValue)
                                ElseIf IsChecklist10FieldColumn(kvp.Key, config) Then
                                    congTacNtValue = cellValue
                                Else
                                    Dim sheetNameVal As String = cellValue
                                    validSheetList.Add(sheetNameVal)

                                    Dim dateSheetVal As String = "N/A"
                                    ' The edge checks avoid reading outside the array when the
                                    ' checklist column is the first or last read column; the date
                                    ' then stays "N/A" and the name "".
                                    If colIndex + 1 <= lastCol Then
                                        dateSheetVal = GetFormattedDate(dataArr(r, colIndex + 1))
                                    End If

                                    If colIndex - 1 >= 1 Then
                                        tenCValue = Convert.ToString(dataArr(r, colIndex - 1)).Trim()
                                    End If

                                    ' Gán tên vào Dictionary
                                    validSheetNames(sheetNameVal) = tenCValue

                                    ' Dùng sheetNameVal làm Key, gán ngày tháng
                                    validSheetDates(sheetNameVal) = dateSheetVal
                                End If
                            End If
                        Next

                        ' ChecklistCount counts every sheet name added, repeats included, while
                        ' the two dictionaries keep one entry per name, the last one written.
                        If Not String.IsNullOrEmpty(codeVal) Then
                            resultList.Add(New PreviewItem With {
                                .RowIndex = realRowIdx,
                                .Code = codeVal,
                                .DateValue = dateVal, ' Ngày tổng
                                .ChecklistCount = validSheetList.Count,
                                .SheetNames = validSheetList,
                                .SheetDates = validSheetDates, ' Ngày tháng riêng cho từng sheet
                                .TenC = validSheetNames,
                                .Checklist9PdfPath = checklist9PdfPath,
                                .CongTacNtValue = congTacNtValue
                            })
                        End If
                    End If
                Next
            End If

            Return resultList

        Catch ex As Exception
            ' Any failure, such as a missing sheet or an unexpected cell shape, yields an empty
            ' list after the message, which callers treat as no matching records.
            MessageBox.Show("Lỗi quét dữ liệu: " & ex.Message)
            Return New List(Of PreviewItem)()
        End Try
    End Function

    ''' <summary>
    ''' Turns a cell value into dd/MM/yyyy text. Excel serial numbers, DateTime values and numeric
    ''' strings are converted. Null or blank becomes "N/A", and any other text, such as "abc", is
    ''' returned trimmed but unchanged.
    ''' </summary>
    Private Function GetFormattedDate(ByVal cellValue As Object) As String
        If cellValue Is Nothing Then Return "N/A"

        ' Xử lý Double (Ngày Excel)
        If TypeOf cellValue Is Double Then
            Return DateTime.FromOADate(CDbl(cellValue)).ToString("dd/MM/yyyy")
        End If

        ' Xử lý Date Object
        If TypeOf cellValue Is DateTime Then
            Return DirectCast(cellValue, DateTime).ToString("dd/MM/yyyy")
        End If

        ' Xử lý String
        Dim dateStr As String = Convert.ToString(cellValue).Trim()
        If String.IsNullOrEmpty(dateStr) Then Return "N/A"

        ' Thử Parse String sang Double (Ngày tính theo số serial Excel)
        Dim oaValue As Double
        ' Double.TryParse uses the current culture. A number outside the OLE Automation date range
        ' makes FromOADate throw; that is caught, and the original text is returned.
        If Double.TryParse(dateStr, oaValue) Then
            Try
                Return DateTime.FromOADate(oaValue).ToString("dd/MM/yyyy")
            Catch ex As Exception
            End Try
        End If

        Return dateStr ' Trả về nguyên gốc nếu không format được
    End Function

    ''' <summary>
    ''' Entry point for the preview: scans with a status bar message, then opens the preview form
    ''' modally with the items. With no matches, it shows a message and opens no form.
    ''' </summary>
    Public Sub GetValuesBasedOnCondition(config As ConfigData)
        Dim app = Globals.ThisAddIn.Application
        app.StatusBar = "Đang quét dữ liệu..."

        ' Gọi hàm quét dữ liệu chính
        Dim items As List(Of PreviewItem) = ScanForPreviewItems(config)
        ' Setting StatusBar to False hands the status bar back to Excel.
        app.StatusBar = False

        If items.Count = 0 Then
            MessageBox.Show($"Không tìm thấy hồ sơ nào thỏa điều kiện '{config.ConditionValue}'.", "Thông báo")
            Return
        End If

        ' Mở Form Preview
        Dim f As New Frm_KCS2_Preview(items, config)
        ' ShowDialog blocks until the form closes; batch export and previews are started from that
        ' form with these items and config.
        f.ShowDialog()
    End Sub


    ''' <summary>
    ''' Exports each item to its own PDF in config.OutputFolder, with Excel settings switched for
    ''' speed and restored in Finally. Per item, it writes the code to Sheet2!I1, recalculates only
    ''' the sheets involved, hides rows, makes the sheets visible, exports to a temp file and copies
    ''' it to the final name. A failing item is logged and counted, and the loop moves on. Merging
    ''' runs only when requested and the user did not stop the batch.
    ''' </summary>
    Public Sub RunBatchProcess(items As List(Of PreviewItem), config As ConfigData, isMerge As Boolean, scope As PrintScope)
        ' Luôn lưu PDF

        Dim app = Globals.ThisAddIn.Application
        ' Sheet2 and Sheet3 are looked up before any setting changes, so a missing sheet throws
        ' before Excel's state is touched.
        Dim wb = If(config.SourceWorkbook, app.ActiveWorkbook)

        Dim ws2 = CType(wb.Sheets(config.Sheet2), Excel.Worksheet)
        Dim ws3 = CType(wb.Sheets(config.Sheet3), Excel.Worksheet)

        ' Times the whole batch, including setup and teardown, for the Total log line written in
        ' Finally.
        Dim exportSw As Stopwatch = Stopwatch.StartNew()

        ' --- TĂNG TỐC ĐỘ ---
        app.ScreenUpdating = False
        ' Alerts and events are turned off so overwrite prompts and workbook event handlers do not
        ' run during each export; Finally sets both back to True.
        app.DisplayAlerts = False
        app.EnableEvents = False
        ' The previous calculation mode is kept so Finally can restore it exactly; manual mode
        ' stops every cell write from recalculating the workbook.
        Dim prevCalculation As Excel.XlCalculation = app.Calculation
        app.Calculation = Excel.XlCalculation.xlCalculationManual
        ' Returns a disposable scope; it is disposed in Finally after the other settings are
        ' restored.
        Dim formatStaleValuesScope = ExcelExportCalcHelper.SuspendFormatStaleValues(app)
        ' Each optional setting below is read and changed inside its own Try. PrintCommunication,
        ' Interactive and EnableAnimations also keep a changed flag, so Finally only writes back
        ' what was really changed.
        Dim prevDisplayStatusBar As Boolean = True
        Try
            prevDisplayStatusBar = app.DisplayStatusBar
            app.DisplayStatusBar = False
        Catch ex As Exception

        End Try

        Dim prevPrintCommunication As Boolean = True
        Dim changedPrintCommunication As Boolean = False
        Try
            prevPrintCommunication = app.PrintCommunication
            app.PrintCommunication = False
            changedPrintCommunication = True
        Catch ex As Exception

        End Try

        Dim prevInteractive As Boolean = True
        Dim changedInteractive As Boolean = False
        Try
            prevInteractive = app.Interactive
            app.Interactive = False
            changedInteractive = True
        Catch ex As Exception

        End Try
        Dim prevEnableAnimations As Boolean = True
        Dim changedEnableAnimations As Boolean = False
        Try
            prevEnableAnimations = app.EnableAnimations
            app.EnableAnimations = False
            changedEnableAnimations = True
        Catch ex As Exception

        End Try
        ' These two scopes switch to a local PDF printer and suppress page breaks for this
        ' workbook. Both are disposed in Finally.
        Dim printerScope = ExcelExportCalcHelper.SwitchToLocalPdfPrinter(app)
        Dim pageBreakScope = ExcelExportCalcHelper.SuppressPageBreaks(wb)
        ' -------------------

        ExportedPDFList.Clear()
        ' count is successful exports. errorTaggedCount adds both exports tagged for a hide error
        ' and items that threw. processedRows numbers every item tried and drives the file name
        ' prefix.
        Dim count As Integer = 0
        Dim errorTaggedCount As Integer = 0
        Dim processedRows As Integer = 0
        ' Built once per batch; sheets added or removed during the batch are not seen.
        Dim sheetNames As HashSet(Of String) = BuildWorkbookSheetNameSet(wb)
        ' Exports go first to a shared temp subfolder, then are copied to the output folder.
        Dim tempFolder As String = Path.Combine(System.IO.Path.GetTempPath(), "KCS2_Export")
        Directory.CreateDirectory(tempFolder)

        ' Kept outside the Try so Finally can close the progress form and stop the dialog hider
        ' even when setup fails part way.
        Dim progressForm As Frm_KCS2_Progress = Nothing
        Dim wasStopped As Boolean = False
        Dim publishDialogHider As ExcelPublishDialogHider = Nothing
        Dim totalCalcMs As Long = 0
        Dim totalHideMs As Long = 0
        Dim totalExportMs As Long = 0
        Dim slowestCode As String = ""
        Dim slowestMs As Long = 0
        ' Each item's own errors are caught inside the loop. This outer Try only catches setup,
        ' merge or other failures outside a single item.
        Try
            ' Cleared at the start of each batch so cached sheet preparation from an earlier run
            ' is not reused.
            ExcelExportCalcHelper.ResetPreparedSheetCache()

            ' The progress form is shown non-modally and checked for a stop request before and
            ' after each item's progress report.
            progressForm = New Frm_KCS2_Progress("KCS2 — Đang xuất PDF", True)
            progressForm.Show()
            progressForm.BeginBatch(If(items Is Nothing, 0, items.Count))

            ' Watches Excel's main window while the batch runs and is stopped in Finally.
            publishDialogHider = New ExcelPublishDialogHider()
            publishDialogHider.Start(app.Hwnd)

            Try
                ' Ghi rõ tên máy in mặc định dùng lúc này
                WritePerfLog($"[Perf] RunBatchProcess printer: {app.ActivePrinter}")
            Catch ex As Exception
            End Try

            ' A stop request before the counter is raised exits without counting the item; a stop
            ' request after the report exits with it counted but not exported.
            For Each item As PreviewItem In items
                ' This check runs before processedRows increases, so a stop here leaves the
                ' counter at the number of items already tried.
                If progressForm.CheckStopRequested() Then
                    wasStopped = True
                    Exit For
                End If

                ' Raised before any work, so items that fail still take a number. The third item
                ' is prefixed "03." even if the second failed.
                processedRows += 1
                Dim hasHideError As Boolean = False

                ' --- printing: dùng luôn luồng xuất PDF ổn định ---
                Dim itemSw As Stopwatch = Stopwatch.StartNew()
                ' sw is restarted around each phase, while itemSw covers the whole item for the
                ' slowest-item figure.
                Dim sw As Stopwatch = Stopwatch.StartNew()
                Dim calcMs As Long = 0
                Dim hideMs As Long = 0
                Dim exportOnlyMs As Long = 0
                Try
                    ' Reports progress with the item code before any sheet work, so the user sees
                    ' which record is being processed.
                    progressForm.Report(processedRows, items.Count, item.Code)
                    If progressForm.CheckStopRequested() Then
                        wasStopped = True
                        Exit For
                    End If

                    Dim sheetsToPrint As New List(Of String)
                    Dim sheetsToRefresh As New List(Of String)

                    ' sheetsToPrint lists the sheets exported into this item's PDF;
                    ' sheetsToRefresh lists the sheets recalculated first, in order. With the
                    ' default scope, Sheet2 and Sheet3 are exported first, followed by the item's
                    ' checklist sheets.
                    Select Case scope
                        Case PrintScope.OnlySheet2
                            sheetsToPrint.Add(config.Sheet2)
                            sheetsToRefresh.AddRange(sheetsToPrint)

                        ' Only Sheet3 is exported, but Sheet2 is recalculated before it because
                        ' the code is written to Sheet2!I1.
                        Case PrintScope.OnlySheet3
                            sheetsToPrint.Add(config.Sheet3)
                            If Not String.IsNullOrWhiteSpace(config.Sheet2) Then
                                sheetsToRefresh.Add(config.Sheet2)
                            End If
                            sheetsToRefresh.AddRange(sheetsToPrint)

                        ' Checklist sheets are recalculated after Sheet1 and Sheet2. An item with
                        ' no sheet names ends with nothing to print and throws below, counting as
                        ' an error.
                        Case PrintScope.OnlyChecklist
                            If item.SheetNames IsNot Nothing Then
                                sheetsToPrint.AddRange(item.SheetNames)
                            End If

                            If Not String.IsNullOrWhiteSpace(config.Sheet1) Then
                                sheetsToRefresh.Add(config.Sheet1)
                            End If
                            If Not String.IsNullOrWhiteSpace(config.Sheet2) Then
                                sheetsToRefresh.Add(config.Sheet2)
                            End If
                            sheetsToRefresh.AddRange(sheetsToPrint)

                        ' Covers AllSheets and any other value.
                        Case Else
                            sheetsToPrint.Add(config.Sheet2)
                            sheetsToPrint.Add(config.Sheet3)
                            If item.SheetNames IsNot Nothing Then
                                sheetsToPrint.AddRange(item.SheetNames)
                            End If
                            sheetsToRefresh.AddRange(sheetsToPrint)
                    End Select

                    ' An empty selection raises an exception, which the per-item Catch logs and
                    ' counts as an error.
                    If sheetsToPrint.Count = 0 Then
                        Throw New Exception($"Hồ sơ {item.Code} không có sheet phù hợp với tùy chọn in.")
                    End If

                    ' B. Nhập Code vào Sheet 2 (I1)
                    ws2.Range("I1").Value = item.Code

                    ' C. Tính toán: chỉ tính các sheet thuộc batch hiện tại
                    sw.Restart()
                    ' The empty sheet2Name skips the helper's leading-sheet slot, so only
                    ' sheetsToRefresh is used, deduplicated and limited to existing sheets.
                    CalculateSheetsForItem(wb, sheetNames, "", sheetsToRefresh)
                    calcMs = sw.ElapsedMilliseconds

                    ' Rows are hidden only on printed sheets that are also in config.SheetListSet.
                    ' For the OnlySheet2 scope with Sheet2 absent from that set, no rows are
                    ' hidden.
                    Dim hideSheetNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    For Each sheetName As String In sheetsToPrint
                        If config.SheetListSet IsNot Nothing AndAlso config.SheetListSet.Contains(sheetName) Then
                            hideSheetNames.Add(sheetName)
                        End If
                    Next

                    ' showErrorDialog is False, so a Q19 named-range error does not stop the
                    ' batch; it only tags the file name with "[Lỗi] " and is logged by HideRow.
                    If hideSheetNames.Count > 0 Then
                        sw.Restart()
                        Dim hideErrorSheets As List(Of String) = HideRow(app, wb, hideSheetNames.ToList(), config, item.Code, False)
                        hideMs = sw.ElapsedMilliseconds
                        hasHideError = hideErrorSheets IsNot Nothing AndAlso hideErrorSheets.Count > 0
                    End If

                    ' Row 28 on Sheet3 is autofitted after recalculation and hiding so its height
                    ' matches the new content; this runs only when Sheet3 is printed.
                    If sheetsToPrint.Any(Function(s) String.Equals(s, config.Sheet3, StringComparison.OrdinalIgnoreCase)) Then
                        ws3.Rows("28:28").EntireRow.AutoFit()
                    End If

                    ' D. Chuẩn bị chỉ các sheet trong batch hiện tại
                    Dim sheetsReadyAndVisible As New List(Of String)

                    ' Sheets must be visible to be selected for export. Names not in the workbook
                    ' are skipped rather than failing the item.
                    For Each sheetName As String In sheetsToPrint
                        If Not String.IsNullOrWhiteSpace(sheetName) AndAlso sheetNames.Contains(sheetName) Then
                            CType(wb.Sheets(sheetName), Excel.Worksheet).Visible = Excel.XlSheetVisibility.xlSheetVisible
                            sheetsReadyAndVisible.Add(sheetName)
                        End If
                    Next

                    ' Reached when every chosen sheet name is missing from the workbook.
                    If sheetsReadyAndVisible.Count = 0 Then
                        Throw New Exception($"Hồ sơ {item.Code} không có sheet hợp lệ để in.")
                    End If

                    ' E. Xuất PDF
                    ' Thêm [Lỗi] nếu có lỗi HideRow
                    Dim namePart As String = If(hasHideError, "[Lỗi] ", "")
                    ' processedRows counts every item tried, failed ones included, so the number
                    ' prefix follows list position and failed items leave gaps. Example: third
                    ' item, code ABC, hide error gives "03. [Lỗi] ABC.pdf"; a code "A/B" gives "A_B".
                    Dim safeCode As String = SanitizeFileNamePart(item.Code)
                    Dim baseFileName As String = $"{processedRows:00}. {namePart}{safeCode}.pdf"
                    Dim finalOutputPath As String = Path.Combine(config.OutputFolder, baseFileName)

                    ' Avoids overwriting earlier output. If "03. ABC.pdf" exists, the loop tries
                    ' "03. ABC_v1.pdf", then "03. ABC_v2.pdf", until a free name is found.
                    Dim counter As Integer = 1
                    While File.Exists(finalOutputPath)
                        baseFileName = $"{processedRows:00}. {namePart}{safeCode}_v{counter}.pdf"
                        finalOutputPath = Path.Combine(config.OutputFolder, baseFileName)
                        counter += 1
                    End While

                    ' A GUID name keeps each temp export unique.
                    Dim tempPdfPath As String = Path.Combine(tempFolder, Guid.NewGuid().ToString("N") & ".pdf")

                    ' Xuất PDF
                    sw.Restart()
                    ' Exported to temp first; the copy then writes the final name. The overwrite
                    ' flag only matters if a file appeared after the name check.
                    ExportSheetGroupToPdf(wb, sheetsReadyAndVisible, tempPdfPath)
                    ' exportOnlyMs covers both the export and the copy.
                    File.Copy(tempPdfPath, finalOutputPath, True)
                    exportOnlyMs = sw.ElapsedMilliseconds
                    Try
                        If File.Exists(tempPdfPath) Then File.Delete(tempPdfPath)
                    Catch ex As Exception
                    End Try

                    ' Added before the checklist 9 PDF, so a merge keeps each item's own pages
                    ' followed by its attached checklist.
                    ExportedPDFList.Add(finalOutputPath)

                    ' An item that exported but hit a hide error still counts as a success in
                    ' count, and also raises errorTaggedCount.
                    If hasHideError Then
                        errorTaggedCount += 1
                    End If
                    totalCalcMs += calcMs
                    totalHideMs += hideMs
                    totalExportMs += exportOnlyMs
                    ' Only successful items reach this point, so the slowest figure ignores failed
                    ' ones.
                    itemSw.Stop()
                    If itemSw.ElapsedMilliseconds > slowestMs Then
                        slowestMs = itemSw.ElapsedMilliseconds
                        slowestCode = item.Code
                    End If

                    ' A failed form fill still yields the original checklist 9 file. Only a
                    ' missing file is logged here, and the item still counts as exported.
                    Dim checklist9PdfPath As String = ResolveChecklist9PdfForExport(item, config)
                    If Not String.IsNullOrWhiteSpace(checklist9PdfPath) Then
                        ExportedPDFList.Add(checklist9PdfPath)
                    ElseIf Not String.IsNullOrWhiteSpace(item.Checklist9PdfPath) Then
                        WritePerfLog($"[Warn] Checklist 9 PDF not found: Code={item.Code} | Path={item.Checklist9PdfPath}")
                    End If

                    ' count only rises after the export, copy and checklist handling all succeed.
                    count += 1

                Catch ex As Exception
                    ' Logged with the item code. The loop continues with the next item, and the
                    ' label shown on the progress form marks the failure.
                    WritePerfLog($"[Error] RunBatchProcess Item: Code={item.Code} | {ex.Message}")
                    errorTaggedCount += 1
                    ' Log lỗi nhưng không tắt báo lỗi đi
                    If progressForm IsNot Nothing Then progressForm.Report(processedRows, items.Count, "Lỗi: " & item.Code)
                End Try
            Next

            ' A stop request after the last item still counts as stopped, which also skips the
            ' merge.
            wasStopped = wasStopped OrElse progressForm.CheckStopRequested()

            If progressForm IsNot Nothing Then
                Dim doneLabel As String = $"{If(wasStopped, "Đã dừng", "Hoàn tất")} {count}/{items.Count} file"
                progressForm.SetDone(doneLabel & If(errorTaggedCount > 0, $" ({errorTaggedCount} lỗi)", ""))
            End If

            ' E. Merge (Nếu cần)
            If Not wasStopped Then
                ' Merges the files in ExportedPDFList into one set file; nothing is merged when no
                ' file was exported.
                If isMerge AndAlso ExportedPDFList.Count > 0 Then
                    MergePDFs(config)
                End If
            End If

            ' Contains "Batch done", so it passes the log filter despite the "[Info]" tag.
            WritePerfLog($"[Info] Batch done: Exported={count} | ErrorTagged={errorTaggedCount} | Stopped={wasStopped}")

        Catch ex As Exception
            WritePerfLog($"[Error] RunBatchProcess fatal: {ex.Message}")
            MessageBox.Show("Lỗi nghiêm trọng: " & ex.Message, "KCS2", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' Each restore step has its own Try so one failure does not block the rest of the
            ' cleanup.
            Try
                publishDialogHider?.StopHider()
            Catch ex As Exception
            End Try
            If progressForm IsNot Nothing Then
                Try
                    progressForm.Close()
                    progressForm.Dispose()
                Catch ex As Exception
                End Try
            End If
            exportSw.Stop()
            WritePerfLog($"[Perf] RunBatchProcess Total: Items={items.Count} | Exported={count} | ErrorTagged={errorTaggedCount} | Merge={isMerge} | Scope={scope} | {exportSw.ElapsedMilliseconds} ms")
            WritePerfLog($"[Perf] RunBatchProcess breakdown: Calc={totalCalcMs}ms Hide={totalHideMs}ms Export={totalExportMs}ms | Slowest={slowestCode} {slowestMs}ms")

            ' Selecting Sheet1 at the end ungroups any sheet group left from a multi-sheet export
            ' and returns the user to the data sheet.
            Try
                wb.Sheets(config.Sheet1).Select()
            Catch ex As Exception
            End Try

            ' --- KHÔI PHỤC TỐC ĐỘ ---
            If changedPrintCommunication Then
                Try
                    app.PrintCommunication = prevPrintCommunication
                Catch ex As Exception
                End Try
            End If
            If changedInteractive Then
                Try
                    app.Interactive = prevInteractive
                Catch ex As Exception
                End Try
            End If
            If changedEnableAnimations Then
                Try
                    app.EnableAnimations = prevEnableAnimations
                Catch ex As Exception
                End Try
            End If
            ' The page break and printer scopes are disposed before the status bar and calculation
            ' settings are restored.
            Try
                pageBreakScope.Dispose()
            Catch ex As Exception
            End Try
            Try
                printerScope.Dispose()
            Catch ex As Exception
            End Try
            Try
                app.DisplayStatusBar = prevDisplayStatusBar
            Catch ex As Exception
            End Try
            ' Disposed outside any Try, so an exception here would skip the remaining restores
            ' below it; calculation mode is restored last, after events.
            formatStaleValuesScope.Dispose()
            app.ScreenUpdating = True
            app.DisplayAlerts = True
            app.EnableEvents = True
            app.Calculation = prevCalculation
            app.StatusBar = False
        End Try

        ' The message appears after Finally has restored Excel's settings, so the dialog is not
        ' blocked by the non-interactive state.
        If wasStopped Then
            MessageBox.Show($"Đã dừng xuất KCS. Đã xuất {count}/{items.Count} hồ sơ." &
                            Environment.NewLine & "Các PDF đã xuất được giữ trong thư mục đầu ra. Không ghép PDF khi dừng.",
                            "Print KCS", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ' --- Cập nhật hàm Tính toán & Ẩn dòng ---
    Private Sub CalculateSheetsForItem(wb As Excel.Workbook, existingSheets As HashSet(Of String), sheet2Name As String, relatedSheets As List(Of String))
        ' Builds an ordered list without repeats, ignoring case, holding only sheets present in
        ' existingSheets. When given, sheet2Name comes first. For input {"Sheet2", "sheet2",
        ' "Missing", "CL1"}, with Missing absent, it passes ["Sheet2", "CL1"] to
        ' PrepareSheetsBeforeExport.
        Dim sheetsToPrepare As New List(Of String)
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If Not String.IsNullOrWhiteSpace(sheet2Name) AndAlso existingSheets.Contains(sheet2Name) Then
            sheetsToPrepare.Add(sheet2Name)
            seen.Add(sheet2Name)
        End If

        If relatedSheets IsNot Nothing Then
            For Each sheetName In relatedSheets
                If Not String.IsNullOrWhiteSpace(sheetName) AndAlso
                   existingSheets.Contains(sheetName) AndAlso
                   seen.Add(sheetName) Then
                    sheetsToPrepare.Add(sheetName)
                End If
            Next
        End If

        ExcelExportCalcHelper.PrepareSheetsBeforeExport(wb, sheetsToPrepare)
    End Sub

    ''' <summary>
    ''' Sheet names are collected into a set that ignores case, matching how Excel compares sheet
    ''' names. A sheet whose name cannot be read is skipped.
    ''' </summary>
    Private Function BuildWorkbookSheetNameSet(wb As Excel.Workbook) As HashSet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each ws In wb.Sheets
            Try
                Dim sheetName As String = Convert.ToString(ws.Name)
                If Not String.IsNullOrWhiteSpace(sheetName) Then
                    result.Add(sheetName)
                End If
            Catch ex As Exception

            End Try
        Next
        Return result
    End Function

    ''' <summary>
    ''' Writes the named sheets to one PDF at outputPath and throws ArgumentException when the list
    ''' is empty. All sheets must be visible, since both paths select them first.
    ''' </summary>
    Private Sub ExportSheetGroupToPdf(wb As Excel.Workbook, sheetNames As List(Of String), outputPath As String)
        If sheetNames Is Nothing OrElse sheetNames.Count = 0 Then
            Throw New ArgumentException("Không có sheet để xuất PDF.")
        End If

        ' Một sheet: xuất bằng Worksheet.ExportAsFixedFormat.
        If sheetNames.Count = 1 Then
            ' A single sheet is exported through the Worksheet object directly.
            Dim ws As Excel.Worksheet = CType(wb.Sheets(sheetNames(0)), Excel.Worksheet)
            ' Selected alone first: a sheet group left selected by an earlier item would export whole.
            ws.Select()
            ws.ExportAsFixedFormat(
                Excel.XlFixedFormatType.xlTypePDF,
                outputPath,
                Excel.XlFixedFormatQuality.xlQualityStandard,
                False, False, Type.Missing, Type.Missing, False)
            Return
        End If

        ' Với nhóm nhiều sheet, tạo selection tạm rồi để COM tự quyết định ActiveSheet.
        wb.Worksheets(sheetNames.ToArray).Select()
        ' With a group selected, exporting the active sheet writes every selected sheet into one
        ' PDF, in workbook tab order rather than list order.
        wb.ActiveSheet.ExportAsFixedFormat(Type:=Excel.XlFixedFormatType.xlTypePDF,
                                           Filename:=outputPath,
                                           Quality:=Excel.XlFixedFormatQuality.xlQualityStandard,
                                           IncludeDocProperties:=False,
                                           IgnorePrintAreas:=False,
                                           OpenAfterPublish:=False)
    End Sub

    ''' <summary>
    ''' Prefers the cell's displayed text, which keeps number formatting. If that is empty or
    ''' throws, it uses the raw Value2, and "" on any further failure.
    ''' </summary>
    Private Function GetCellDisplayText(cell As Excel.Range) As String
        If cell Is Nothing Then Return ""

        Try
            Dim textValue As String = Convert.ToString(cell.Text).Trim()
            If Not String.IsNullOrEmpty(textValue) Then
                Return textValue
            End If
        Catch ex As Exception

        End Try

        Try
            Return Convert.ToString(cell.Value2).Trim()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Case-insensitive substring test. A null cell or empty marker gives False, and a blank cell
    ''' gives False.
    ''' </summary>
    Private Function CellContainsHideMarker(cellValue As Object, hideMarker As String) As Boolean
        If String.IsNullOrEmpty(hideMarker) OrElse cellValue Is Nothing Then Return False

        ' Numeric cells are converted with the current culture before the search, so a marker can
        ' also match part of a number's text.
        Dim text As String = Convert.ToString(cellValue).Trim()
        If text.Length = 0 Then Return False

        Return text.IndexOf(hideMarker, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Text that a formula in Q19 shows when a named range is missing; HideRow looks for it after
    ''' hiding rows.
    ''' </summary>
    Private Const HideRowNamedRangeErrorText As String = "Name range không tồn tại"
    ''' <summary>
    ''' Number of row blocks joined into one Range address per call. For example, 95 blocks are
    ''' hidden in three calls of 40, 40 and 15.
    ''' </summary>
    Private Const HideRowUnionChunkSize As Integer = 40

    ''' <summary>
    ''' Substring match ignoring case, so extra text around the error text in Q19 still counts as an
    ''' error.
    ''' </summary>
    Private Function IsHideRowNamedRangeError(cellValue As Object) As Boolean
        If cellValue Is Nothing Then Return False

        Return Convert.ToString(cellValue).IndexOf(HideRowNamedRangeErrorText, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Shows one warning listing every sheet with the Q19 error; does nothing when the list is null
    ''' or empty.
    ''' </summary>
    Private Sub NotifyHideRowNamedRangeErrors(documentCode As String, errorSheets As List(Of String))
        If errorSheets Is Nothing OrElse errorSheets.Count = 0 Then Return

        Dim codeText As String = If(String.IsNullOrWhiteSpace(documentCode), "(không xác định)", documentCode.Trim())
        Dim sheetText As String = String.Join(", ", errorSheets)
        Dim message As String = $"Lỗi ""{HideRowNamedRangeErrorText}"" tại ô Q19.{Environment.NewLine}" &
                                $"Mã hồ sơ: {codeText}{Environment.NewLine}" &
                                $"Sheet: {sheetText}"

        MessageBox.Show(message, "Lỗi HideRow", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

    ''' <summary>
    ''' For each named sheet, unhides every row of config.RangeAddress, then hides each row whose
    ''' first-column cell does not contain config.HideMarker. It returns the sheets whose Q19 shows
    ''' the named-range error, optionally with a dialog. Any exception on one sheet is logged and
    ''' the next sheet is still processed.
    ''' </summary>
    Public Function HideRow(app As Excel.Application, wb As Excel.Workbook, sheetNames As List(Of String), config As ConfigData, Optional documentCode As String = "", Optional showErrorDialog As Boolean = False) As List(Of String)
        Dim errorSheets As New List(Of String)

        For Each sName In sheetNames
            Try
                Dim ws = CType(wb.Sheets(sName), Excel.Worksheet)
                ' The range address is read with the same config on every sheet, so each sheet
                ' must lay out its marker column at the same address.
                Dim rng As Excel.Range = ws.Range(config.RangeAddress)
                ' Mở tất cả dòng trước khi xử lý
                rng.EntireRow.Hidden = False
                ' Value2 of a range of more than one cell is a 1-based 2-D array; only column 1 is
                ' read for markers.
                Dim data As Object = rng.Value2
                ' rng.Row is the first sheet row of the range, used to turn array index r into
                ' sheet row firstRow + r - 1.
                Dim firstRow As Integer = rng.Row
                Dim rowsToHide As New List(Of String)
                Dim blockStart As Integer = -1
                Dim hideMarker As String = (If(config.HideMarker, String.Empty)).Trim()

                ' Consecutive rows to hide are grouped into "start:end" blocks. For range A10:A15
                ' with cells X, "", "", X, "", X and marker X, rows 11 to 12 and 14 to 14 are
                ' hidden, giving "11:12" and "14:14".
                For r As Integer = 1 To UBound(data, 1)
                    Dim rowValue = data(r, 1)
                    ' With an empty marker, no row is hidden, but the unhide above still runs, so
                    ' every row of the range ends up visible.
                    Dim shouldHide As Boolean = hideMarker.Length > 0 AndAlso
                                                Not CellContainsHideMarker(rowValue, hideMarker)
                    Dim currentRow As Integer = firstRow + r - 1

                    If shouldHide Then
                        If blockStart = -1 Then blockStart = currentRow
                    Else
                        ' A kept row closes any open block at the row before it.
                        If blockStart <> -1 Then
                            Dim blockEnd As Integer = currentRow - 1
                            rowsToHide.Add($"{blockStart}:{blockEnd}")
                            blockStart = -1
                        End If
                    End If
                Next

                ' A block still open after the loop runs to the last row of the range. With the
                ' last two rows of A10:A15 hidden, it closes as "14:15".
                If blockStart <> -1 Then
                    Dim blockEnd As Integer = firstRow + UBound(data, 1) - 1
                    rowsToHide.Add($"{blockStart}:{blockEnd}")
                End If

                ' Hidden before Q19 is read, so the check sees the sheet after hiding.
                HideRowBlocks(ws, rowsToHide)

                ' Kiểm tra Q19 có lỗi Name range không tồn tại
                Dim cellValue As Object = Nothing
                ' A failed read leaves cellValue Nothing, which never counts as an error.
                Try
                    cellValue = ws.Range("Q19").Value2
                Catch ex As Exception
                End Try
                If IsHideRowNamedRangeError(cellValue) Then
                    errorSheets.Add(sName)
                    WritePerfLog($"[Warn] HideRow Q19 named range error: Code={documentCode} | Sheet={sName} | Value={Convert.ToString(cellValue)}")
                End If
            Catch ex As Exception
                WritePerfLog($"[Error] HideRow Sheet: {sName} | {ex.Message}")
            End Try
        Next

        ' RunBatchProcess, CreateTempPreviewPDF and ShowHtmlPreview all pass False, so there the
        ' errors only reach the return value and the log.
        If showErrorDialog Then
            NotifyHideRowNamedRangeErrors(documentCode, errorSheets)
        End If

        Return errorSheets
    End Function

    ''' <summary>
    ''' Hides the given "start:end" blocks in chunks of up to HideRowUnionChunkSize. Each chunk is
    ''' tried as one union range with Excel's list separator, then with the other of "," and ";",
    ''' and finally one block at a time.
    ''' </summary>
    Private Sub HideRowBlocks(ws As Excel.Worksheet, rangesToHide As List(Of String))
        If ws Is Nothing OrElse rangesToHide Is Nothing OrElse rangesToHide.Count = 0 Then Return

        ' The union address must use the separator Excel's locale expects, such as ";" where the
        ' comma is the decimal mark.
        Dim unionSeparator As String = GetExcelListSeparator(ws)
        Dim alternateSeparator As String = If(unionSeparator = ";", ",", ";")

        For startIndex As Integer = 0 To rangesToHide.Count - 1 Step HideRowUnionChunkSize
            ' The last chunk may be shorter: with 45 blocks, the chunks hold 40 and then 5.
            Dim count As Integer = Math.Min(HideRowUnionChunkSize, rangesToHide.Count - startIndex)
            Dim chunk(count - 1) As String
            For i As Integer = 0 To count - 1
                chunk(i) = rangesToHide(startIndex + i)
            Next

            If TryHideRowUnion(ws, chunk, unionSeparator) Then
                Continue For
            End If

            If TryHideRowUnion(ws, chunk, alternateSeparator) Then
                Continue For
            End If

            ' Hidden one block at a time when neither separator worked. An exception here is not
            ' caught in this method and reaches HideRow's per-sheet Catch.
            For i As Integer = 0 To count - 1
                HideOneRowBlock(ws, chunk(i))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns Excel's list separator only when it is "," or ";", and "," for any other value or
    ''' any error, so callers always get one of those two.
    ''' </summary>
    Private Function GetExcelListSeparator(ws As Excel.Worksheet) As String
        Try
            Dim separator As String = Convert.ToString(ws.Application.International(Excel.XlApplicationInternational.xlListSeparator))
            If separator = "," OrElse separator = ";" Then Return separator
        Catch ex As Exception
        End Try

        Return ","
    End Function

    ''' <summary>
    ''' Returns True when the whole chunk is hidden in one Range call, and False when Excel rejects
    ''' the joined address. An empty array counts as done. A single block skips the union and is
    ''' hidden directly, so its errors are thrown rather than returned as False.
    ''' </summary>
    Private Function TryHideRowUnion(ws As Excel.Worksheet, parts() As String, separator As String) As Boolean
        If parts Is Nothing OrElse parts.Length = 0 Then Return True

        If parts.Length = 1 Then
            HideOneRowBlock(ws, parts(0))
            Return True
        End If

        Try
            ' For example, parts {"11:12", "14:14"} with "," produce the address "11:12,14:14".
            ws.Range(String.Join(separator, parts)).EntireRow.Hidden = True
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Expects exactly "start:end" with whole numbers, as built by HideRow. Other text makes
    ''' Integer.Parse throw.
    ''' </summary>
    Private Sub HideOneRowBlock(ws As Excel.Worksheet, block As String)
        Dim bounds = block.Split(":"c)
        Dim startRow As Integer = Integer.Parse(bounds(0))
        Dim endRow As Integer = Integer.Parse(bounds(1))

        ' Builds the range from the two row objects rather than parsing an address string, so it
        ' does not depend on the list separator.
        ws.Range(ws.Rows(startRow), ws.Rows(endRow)).EntireRow.Hidden = True
    End Sub

    ''' <summary>
    ''' Returns True when the name resolves through wb.Sheets, and False when the lookup throws.
    ''' </summary>
    Private Function IsSheetExists(wb As Excel.Workbook, sheetName As String) As Boolean
        Try
            Dim s = wb.Sheets(sheetName)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Searches the given row for a cell whose whole content equals title and returns its column,
    ''' or -1 when none is found.
    ''' </summary>
    Private Function FindColumnIndex(ws As Excel.Worksheet, row As Integer, title As String) As Integer
        Dim rng As Excel.Range = ws.Rows(row).Find(title, LookAt:=Excel.XlLookAt.xlWhole)
        If rng IsNot Nothing Then Return rng.Column
        Return -1
    End Function

    ' --- KHỐI LỆNH CUỐI CÙNG: MergePDFs ---
    Public Sub MergePDFs(config As ConfigData)
        ' Kiểm tra danh sách file đầu vào
        If ExportedPDFList Is Nothing OrElse ExportedPDFList.Count = 0 Then
            ' With no exported files, it returns without any message and leaves the status bar
            ' untouched.
            Return
        End If

        ' Copies every page of each existing file in ExportedPDFList into one new document in list
        ' order, and saves it in the output folder under a timestamped name. Missing files are
        ' skipped. Any failure is reported through Helper.ThongBao, and the status bar is handed
        ' back in Finally.
        Dim app = Globals.ThisAddIn.Application

        Helper.ThongBao("Đang gộp các file PDF... Vui lòng đợi.")

        Try
            ' Khởi tạo document đích mới cho việc gộp PDF
            Using targetDoc As New PdfSharp.Pdf.PdfDocument()

                ' 1. Lặp qua danh sách file PDF đã tạo
                For Each pdfPath In ExportedPDFList
                    ' Import mode is required for copying pages from a source document into
                    ' another PdfSharp document.
                    If File.Exists(pdfPath) Then
                        ' Mở file PDF gốc bằng PdfReader
                        Using sourceDoc As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(pdfPath, PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)

                            For i As Integer = 0 To sourceDoc.PageCount - 1
                                targetDoc.AddPage(sourceDoc.Pages(i))
                            Next
                        End Using
                    End If
                Next

                '  Định dạng tên file gộp theo cú pháp "AlviVex_SET_Ngày tháng năm giờ.pdf"
                Dim ts As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")
                ' The timestamp is second-precision, for example "..._SET_<yyyyMMdd_HHmmss>.pdf";
                ' two merges in the same second target the same name.
                Dim setFileName As String = $"AlviVex_SET_{ts}.pdf"
                Dim mergeOut As String = Path.Combine(config.OutputFolder, setFileName)

                ' Lưu file gộp
                targetDoc.Save(mergeOut)
                ' The count shown is the number of entries in the list.
                Helper.ThongBao($"Đã gộp {ExportedPDFList.Count} file thành công!" & "," & "File gộp: " & setFileName)
            End Using
        Catch ex As Exception
            Helper.ThongBao("Lỗi khi gộp PDF: " & ex.Message)
        Finally
            app.StatusBar = False
        End Try
    End Sub

    ''' <summary>
    ''' Builds a one-record preview PDF in the temp folder from Sheet2, Sheet3 and the record's
    ''' checklist sheets, and returns its path, or "" when no sheet exists or any step throws. Rows
    ''' are unhidden on those sheets again after export, and screen updating, calculation mode and
    ''' the stale-format scope are restored in Finally.
    ''' </summary>
    Public Function CreateTempPreviewPDF(item As PreviewItem, config As ConfigData) As String
        Dim app = Globals.ThisAddIn.Application
        Dim wb = If(config.SourceWorkbook, app.ActiveWorkbook)
        Dim ws2 = CType(wb.Sheets(config.Sheet2), Excel.Worksheet)
        Dim ws3 = CType(wb.Sheets(config.Sheet3), Excel.Worksheet)

        ' Code plus clock ticks makes each preview file name unique, such as
        ' "Preview_ABC_<ticks>.pdf".
        Dim tmpPath As String = Path.Combine(System.IO.Path.GetTempPath(), $"Preview_{SanitizeFileNamePart(item.Code)}_{DateTime.Now.Ticks}.pdf")

        ' Tăng tốc
        Dim oldScreen = app.ScreenUpdating
        ' Saved so Finally can restore the user's calculation mode after manual mode is forced for
        ' the preview.
        Dim oldCalc = app.Calculation
        Dim formatStaleValuesScope = ExcelExportCalcHelper.SuspendFormatStaleValues(app)
        Try
            app.ScreenUpdating = False
            app.Calculation = Excel.XlCalculation.xlCalculationManual

            ' Writing the code to Sheet2!I1 is what changes the preview's content; the sheets are
            ' then prepared below.
            ws2.Range("I1").Value = item.Code

            Dim requiredSheets As New List(Of String) From {config.Sheet2, config.Sheet3}
            If item.SheetNames IsNot Nothing Then requiredSheets.AddRange(item.SheetNames)
            ' Unlike the batch path, the list is passed without removing missing sheets or
            ' repeats.
            ExcelExportCalcHelper.PrepareSheetsBeforeExport(wb, requiredSheets)

            ' Every checklist sheet of the record gets rows hidden, while Sheet2 and Sheet3 only
            ' do when they are in SheetListSet.
            Dim hideSheetNames As New HashSet(Of String)()
            If item.SheetNames IsNot Nothing Then
                For Each sheetName As String In item.SheetNames
                    hideSheetNames.Add(sheetName)
                Next
            End If

            If config.SheetListSet IsNot Nothing AndAlso config.SheetListSet.Contains(config.Sheet2) Then
                hideSheetNames.Add(config.Sheet2)
            End If
            If config.SheetListSet IsNot Nothing AndAlso config.SheetListSet.Contains(config.Sheet3) Then
                hideSheetNames.Add(config.Sheet3)
            End If
            ' Named-range errors in Q19 are not shown or returned here; they only reach the log
            ' through HideRow.
            If hideSheetNames.Count > 0 Then
                HideRow(app, wb, hideSheetNames.ToList(), config, item.Code, False)
            End If

            ' Row 28 of Sheet3 is autofitted after the hiding step, matching the batch export.
            ws3.Rows("28:28").EntireRow.AutoFit() ' AutoFit trước

            ' Only existing sheets are made visible and exported; a repeated name in
            ' requiredSheets is added twice.
            Dim sheetsToPrint As New List(Of String)
            For Each sheetName As String In requiredSheets
                If IsSheetExists(wb, sheetName) Then
                    CType(wb.Sheets(sheetName), Excel.Worksheet).Visible = Excel.XlSheetVisibility.xlSheetVisible
                    sheetsToPrint.Add(sheetName)
                End If
            Next

            ' Returns "" without exporting when none of the required sheets exists.
            If sheetsToPrint.Count = 0 Then
                Return ""
            End If

            ExportSheetGroupToPdf(wb, sheetsToPrint, tmpPath)

            ' Unhides every row on the printed sheets so hiding done for the preview does not stay
            ' in the workbook.
            For Each sheetName As String In requiredSheets
                If IsSheetExists(wb, sheetName) Then
                    wb.Sheets(sheetName).Rows.Hidden = False
                End If
            Next
            ' Selecting Sheet1 ungroups the sheets selected for export.
            wb.Sheets(config.Sheet1).Select()

            Return tmpPath
        Catch ex As Exception
            WritePerfLog("[Error] CreateTempPreviewPDF: " & ex.Message)
            Return ""
        Finally
            ' Finally restores screen updating and calculation from the saved values rather than
            ' forcing fixed ones.
            formatStaleValuesScope.Dispose()
            app.ScreenUpdating = oldScreen
            app.Calculation = oldCalc
        End Try
    End Function

    ''' <summary>
    ''' Chooses which sheets RunBatchProcess exports and which sheet ShowHtmlPreview shows:
    ''' AllSheets covers Sheet2, Sheet3 and the checklists; the others export one part each.
    ''' </summary>
    Public Enum PrintScope
        AllSheets = 0
        OnlySheet2 = 1
        OnlySheet3 = 2
        OnlyChecklist = 3
    End Enum

    ''' <summary>
    ''' Navigates the WebView2 control to a local HTML file. If the control's core is ready,
    ''' navigation is immediate. Otherwise a one-shot handler waits for initialization to complete
    ''' and navigates on the UI thread. This method does not start initialization itself.
    ''' </summary>
    Private Sub NavigateKcs2WebView(ByVal webBrowser As Microsoft.Web.WebView2.WinForms.WebView2,
                                    ByVal htmlPath As String)
        If webBrowser Is Nothing OrElse webBrowser.IsDisposed Then Return

        Dim targetUri As New Uri(htmlPath)
        If webBrowser.CoreWebView2 IsNot Nothing Then
            webBrowser.Source = targetUri
            Return
        End If

        ' Declared as Nothing first so the lambda can refer to itself and unsubscribe.
        Dim initHandler As EventHandler(Of Microsoft.Web.WebView2.Core.CoreWebView2InitializationCompletedEventArgs) = Nothing
        initHandler =
            Sub(s, e)
                Try
                    ' Removed at the start so the handler runs once, even if initialization
                    ' completes again later.
                    RemoveHandler webBrowser.CoreWebView2InitializationCompleted, initHandler
                Catch ex As Exception
                End Try

                ' A failed initialization or a control disposed meanwhile leaves the view without
                ' navigation.
                If webBrowser.IsDisposed OrElse e Is Nothing OrElse Not e.IsSuccess Then Return

                Dim navigateAction As System.Action =
                    Sub()
                        If webBrowser.IsDisposed OrElse Not webBrowser.IsHandleCreated Then Return
                        webBrowser.Source = targetUri
                    End Sub

                ' BeginInvoke posts navigation to the control's thread when the event arrives on
                ' another thread.
                If webBrowser.InvokeRequired Then
                    webBrowser.BeginInvoke(navigateAction)
                Else
                    navigateAction()
                End If
            End Sub

        AddHandler webBrowser.CoreWebView2InitializationCompleted, initHandler
    End Sub

    ''' <summary>
    ''' Shows one sheet of the record as static HTML in the given WebView2. It picks the sheet,
    ''' writes the code to Sheet2!I1, hides rows, recalculates, then publishes the print area or
    ''' used range to a temp .htm file and navigates to it. It returns the file path, or "" on any
    ''' failure, and reselects the previously active sheet in Finally.
    ''' </summary>
    Public Function ShowHtmlPreview(item As PreviewItem, config As ConfigData, webBrowser As Microsoft.Web.WebView2.WinForms.WebView2,
                                    Optional targetSheetName As String = "",
                                    Optional scope As PrintScope = PrintScope.AllSheets) As String
        Dim app = Globals.ThisAddIn.Application
        Dim wb = If(config.SourceWorkbook, app.ActiveWorkbook)

        Dim oldScreen = app.ScreenUpdating
        Dim oldAlert = app.DisplayAlerts

        ' The previously active sheet is kept so Finally can select it again after publishing.
        Dim oldActiveSheet As Object = Nothing
        Dim sheetToPreview As Excel.Worksheet = Nothing
        ' Clock ticks make each preview file unique in the temp folder, such as
        ' "Preview_<ticks>.htm".
        Dim tmpHtmlPath As String = Path.Combine(System.IO.Path.GetTempPath(), $"Preview_{DateTime.Now.Ticks}.htm")

        ' Sheet selection runs in its own Try with nothing changed in the workbook yet, so an
        ' early return there needs no restore.
        Try
            Try
                oldActiveSheet = wb.ActiveSheet
            Catch ex As Exception
            End Try

            ' An explicit sheet name overrides the scope. A missing name shows a message and
            ' returns "" rather than falling back.
            If Not String.IsNullOrEmpty(targetSheetName) Then
                Try
                    sheetToPreview = CType(wb.Sheets(targetSheetName), Excel.Worksheet)
                Catch ex As Exception
                    MessageBox.Show($"Không tìm thấy sheet có tên: {targetSheetName}")
                    Return ""
                End Try
            Else
                Select Case scope
                    Case PrintScope.OnlySheet2
                        Try
                            sheetToPreview = CType(wb.Sheets(config.Sheet2), Excel.Worksheet)
                        Catch ex As Exception
                        End Try
                    Case PrintScope.OnlySheet3
                        Try
                            sheetToPreview = CType(wb.Sheets(config.Sheet3), Excel.Worksheet)
                        Catch ex As Exception
                        End Try
                    ' The first checklist sheet that exists is shown; with none, the result stays
                    ' Nothing and "" is returned.
                    Case PrintScope.OnlyChecklist
                        For Each sName In item.SheetNames
                            If IsSheetExists(wb, sName) Then
                                sheetToPreview = CType(wb.Sheets(sName), Excel.Worksheet)
                                Exit For
                            End If
                        Next
                    ' With AllSheets, Sheet3 is preferred and Sheet2 used when Sheet3 is missing.
                    Case Else
                        Try
                            sheetToPreview = CType(wb.Sheets(config.Sheet3), Excel.Worksheet)
                        Catch ex As Exception
                        End Try
                        If sheetToPreview Is Nothing Then
                            Try
                                sheetToPreview = CType(wb.Sheets(config.Sheet2), Excel.Worksheet)
                            Catch ex As Exception
                            End Try
                        End If
                End Select
            End If

            If sheetToPreview Is Nothing Then Return ""
        Catch ex As Exception
            WritePerfLog("[Error] ShowHtmlPreview SelectSheet: " & ex.Message)
            Return ""
        End Try

        ' From here the workbook is changed, so the Finally below restores the active sheet and
        ' the alert and screen settings.
        Try
            app.ScreenUpdating = False
            app.DisplayAlerts = False

            Dim ws2 = CType(wb.Sheets(config.Sheet2), Excel.Worksheet)
            ws2.Range("I1").Value = item.Code

            ' Same hiding rule as CreateTempPreviewPDF: all checklist sheets of the record, plus
            ' Sheet2 and Sheet3 when they are in SheetListSet.
            Dim hideSheetNames As New HashSet(Of String)()
            For Each sheetName As String In item.SheetNames
                hideSheetNames.Add(sheetName)
            Next

            If config.SheetListSet IsNot Nothing AndAlso config.SheetListSet.Contains(config.Sheet2) Then
                hideSheetNames.Add(config.Sheet2)
            End If
            If config.SheetListSet IsNot Nothing AndAlso config.SheetListSet.Contains(config.Sheet3) Then
                hideSheetNames.Add(config.Sheet3)
            End If
            If hideSheetNames.Count > 0 Then
                HideRow(app, wb, hideSheetNames.ToList(), config, item.Code, False)
                ' Calculate runs after hiding so formulas that depend on the I1 code or on visible
                ' rows are current before publishing; with no sheets to hide, no recalculation is
                ' requested.
                app.Calculate()
            End If

            ' Row 28 is autofitted on whichever sheet is previewed, and any error is ignored.
            Try
                sheetToPreview.Rows("28:28").EntireRow.AutoFit() ' AutoFit trước
            Catch ex As Exception

            End Try

            ' Logic PrintArea
            Dim targetRange As String = ""
            ' A set print area limits the HTML to what would print; with none, the used range is
            ' published.
            Dim pArea As String = ""
            Try
                pArea = sheetToPreview.PageSetup.PrintArea
            Catch ex As Exception
                ' Một số sheet/printer state có thể làm đọc PrintArea lỗi; preview vẫn có thể dùng UsedRange.
            End Try

            If Not String.IsNullOrEmpty(pArea) Then
                targetRange = pArea
            Else
                targetRange = sheetToPreview.UsedRange.Address()
            End If

            ' A static range publish writes a snapshot of the range to tmpHtmlPath; it does not
            ' update with later changes.
            Dim pubObj As Excel.PublishObject = wb.PublishObjects.Add(
                Excel.XlSourceType.xlSourceRange, tmpHtmlPath, sheetToPreview.Name, targetRange, Excel.XlHtmlType.xlHtmlStatic)

            pubObj.Publish(True)

            ' Deleting the publish object keeps the workbook's PublishObjects from growing with
            ' every preview; failures are ignored.
            Try
                pubObj.Delete()
            Catch ex As Exception
            End Try

            ' The file is checked before navigation, so a publish that wrote nothing shows a
            ' message and returns "" instead of loading a missing page.
            If File.Exists(tmpHtmlPath) Then
                NavigateKcs2WebView(webBrowser, tmpHtmlPath)
                Return tmpHtmlPath
            Else
                MessageBox.Show("Không tạo được file Preview!")
                Return ""
            End If

        Catch ex As Exception
            WritePerfLog("[Error] ShowHtmlPreview: " & ex.Message)
            Return ""
        Finally
            ' Reselecting the old sheet can fail when it was a chart or has been closed; that is
            ' ignored so the settings below are still restored.
            Try
                If oldActiveSheet IsNot Nothing Then
                    CType(oldActiveSheet, Excel.Worksheet).Select()
                End If
            Catch ex As Exception
            End Try
            ' Only screen updating and alerts are restored here. Rows hidden for the preview stay
            ' hidden, and I1 keeps the record code.
            app.ScreenUpdating = oldScreen
            app.DisplayAlerts = oldAlert
        End Try
    End Function


End Module
