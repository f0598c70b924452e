' Builds a printable category list on an output sheet of the active Excel workbook from a source
' sheet. TaoDanhMuc reads sheet names, column numbers and labels from WorkbookConfig into fields,
' asks for a block code, loads the source sheet into one array and the LIST sheet into a
' code-to-suffix dictionary, then finds the block's rows and splits them into categories at
' green-filled cells. BuildItemArray turns each row marked "1" into a group of labelled rows, and
' WriteCategoryTables writes one table per category, each after a copy of the five-row header
' template at the top of the output sheet. The column fields are shared state read by every
' helper, so TaoDanhMuc sets them before any data is loaded.
Option Explicit On

Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.VisualBasic.Logging

Public Class ModuleDM
    ''' <summary>
    ''' Defaults only; TaoDanhMuc overwrites all three sheet names from the configuration before any
    ''' sheet is opened.
    ''' </summary>
    Private SheetNguon As String = "0.DMHS"
    Private SheetDich As String = "DM"
    Private SheetList As String = "LIST"

    ''' <summary>
    ''' Text labels written into column B of the output rows, plus the test-type codes that choose
    ''' which test label a row gets.
    ''' </summary>
    Private Structure DmConfig
        Public MaKhoi As String
        Public PYC As String
        Public NTCV As String
        Public RemoveText As String
        Public ChecklistPrefix As String
        Public TNdoK As String
        Public TNbt As String
        Public Matbang As String
        Public TestType1 As String
        Public TestType2 As String
        Public TestType3 As String
        Public TestType4 As String
        Public TestType5 As String
    End Structure

    ''' <summary>
    ''' Column numbers for up to seven checklist slots per source row; each array has room for index
    ''' 0, but only 1 to 7 are filled and read.
    ''' </summary>
    Private Class DmColumnMap
        Public BB(7) As Integer
        Public Ma(7) As Integer
        Public GiaTri(7) As Integer

        ''' <summary>
        ''' Reads keys DM.BB1..DM.BB7, DM.Ma1..DM.Ma7 and DM.GiaTri1..DM.GiaTri7, so slot k takes
        ''' its label, LIST code and value from three separately configured columns.
        ''' </summary>
        Public Shared Function FromConfig(common As WorkbookConfig) As DmColumnMap
            Dim map As New DmColumnMap()
            For i As Integer = 1 To 7
                map.BB(i) = common.Number("DM.BB" & CStr(i))
                map.Ma(i) = common.Number("DM.Ma" & CStr(i))
                map.GiaTri(i) = common.Number("DM.GiaTri" & CStr(i))
            Next
            Return map
        End Function
    End Class

    ''' <summary>
    ''' MaKhoi comes from the user's prompt answer, while every label comes from the shared
    ''' configuration.
    ''' </summary>
    Private Function LoadConfig(common As WorkbookConfig, block As String) As DmConfig
        Return New DmConfig With {
            .MaKhoi = block,
            .PYC = common.Value("DM.PYC"),
            .NTCV = common.Value("DM.NTCV"),
            .RemoveText = common.Value("DM.RemoveText"),
            .ChecklistPrefix = common.Value("DM.ChecklistPrefix"),
            .TNdoK = common.Value("DM.TNdoK"),
            .TNbt = common.Value("DM.TNbt"),
            .Matbang = common.Value("DM.Matbang"),
            .TestType1 = common.Value("DM.TestType1"),
            .TestType2 = common.Value("DM.TestType2"),
            .TestType3 = common.Value("DM.TestType3"),
            .TestType4 = common.Value("DM.TestType4"),
            .TestType5 = common.Value("DM.TestType5")
        }
    End Function

    ''' <summary>
    ''' Column numbers in the source sheet, used as 1-based indexes into the array that
    ''' LoadSourceData returns; defaults are replaced in TaoDanhMuc.
    ''' </summary>
    Private ColMaKhoi As Integer = 1
    Private ColDieuKien As Integer = 2
    Private ColRef As Integer = 11
    Private ColTen As Integer = 33
    Private ColPYCValue As Integer = 34
    Private ColNTCVValue As Integer = 35
    Private ColTestType As Integer = 38
    Private ColNguonLast As Integer = 41

    ''' <summary>
    ''' Entry point: configure, prompt, validate the block in three stages with a message at each
    ''' failure, then rewrite the output sheet and set its print area.
    ''' </summary>
    Public Sub TaoDanhMuc(xlApp As Application)
        Dim xlWorkbook As Workbook = xlApp.ActiveWorkbook
        Dim common As WorkbookConfig = WorkbookConfig.Require(xlWorkbook, "Danh mục")
        If common Is Nothing Then Return
        SheetNguon = common.SourceSheet
        SheetDich = common.Value("DM.OutputSheet")
        SheetList = common.Value("DM.ListSheet")
        ColMaKhoi = common.Number("DM.ColMaKhoi")
        ColDieuKien = common.Number("DM.ColDieuKien")
        ColRef = common.Number("DM.ColRef")
        ColTen = common.Number("DM.ColTen")
        ColPYCValue = common.Number("DM.ColPYCValue")
        ColNTCVValue = common.Number("DM.ColNTCVValue")
        ColTestType = common.Number("DM.ColTestType")
        ColNguonLast = common.Number("DM.ColNguonLast")
        Dim cols As DmColumnMap = DmColumnMap.FromConfig(common)
        ' Widens the read width to the largest column number among the group's column settings, so
        ' the array loaded below also covers the checklist columns and GetValue stays in range.
        Dim nguonLast As Integer = ColNguonLast
        For Each setting In WorkbookConfig.Settings
            If setting.Group = "Danh mục" AndAlso setting.Kind = "column" Then
                nguonLast = Math.Max(nguonLast, common.Number(setting.Key))
            End If
        Next
        ColNguonLast = nguonLast

        Dim wsNguon As Worksheet = WorkbookConfig.Sheet(xlWorkbook, SheetNguon)
        Dim wsDich As Worksheet = WorkbookConfig.Sheet(xlWorkbook, SheetDich)
        Dim wsList As Worksheet = WorkbookConfig.Sheet(xlWorkbook, SheetList)

        ' The last block code used is offered as the default, taken from cell H1 of the output
        ' sheet.
        Dim selectedMaKhoi As String = WorkbookConfig.PromptText("Tạo danh mục",
            "Nhập mã khối cần tạo danh mục.",
            Convert.ToString(wsDich.Range("H1").Value2))
        If String.IsNullOrWhiteSpace(selectedMaKhoi) Then Exit Sub

        ' The current Excel settings are saved so Finally can put them back; the Exit Sub
        ' statements inside the Try still pass through Finally.
        Dim prevScreenUpdating As Boolean = xlApp.ScreenUpdating
        Dim prevEnableEvents As Boolean = xlApp.EnableEvents
        Dim prevCalculation As XlCalculation = xlApp.Calculation
        Dim prevDisplayAlerts As Boolean = xlApp.DisplayAlerts

        xlApp.ScreenUpdating = False
        xlApp.EnableEvents = False
        xlApp.DisplayAlerts = False
        xlApp.Calculation = XlCalculation.xlCalculationManual

        Try
            Dim cfg As DmConfig = LoadConfig(common, selectedMaKhoi)
            ' Trimmed because TryFindMaKhoiBlock compares trimmed cell text ordinally, so case
            ' still matters.
            cfg.MaKhoi = cfg.MaKhoi.Trim()

            Dim dataNguon = LoadSourceData(wsNguon)
            Dim listDict = LoadListDictionary(wsList)

            Dim blockStart As Integer = 0
            Dim blockEndRaw As Integer = 0
            ' Fails when no row in the block-code column holds the code; the block then runs to
            ' just before the next different "Phase" marker.
            If Not TryFindMaKhoiBlock(dataNguon, cfg.MaKhoi, blockStart, blockEndRaw) Then
                MessageBox.Show(
                    "Không tìm thấy mã khối """ & cfg.MaKhoi & """ trong cột mã khối của sheet " & SheetNguon & "." & vbCrLf &
                    "Kiểm tra mã khối đã chọn và cột mã khối trong Cấu hình chung.",
                    "Thông báo", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Header colours are read from the live worksheet, not from the array, because the
            ' array holds values only.
            Dim categoryRanges As List(Of Tuple(Of Integer, Integer)) = BuildCategoryRanges(wsNguon, blockStart, blockEndRaw)
            If categoryRanges.Count = 0 Then
                MessageBox.Show(
                    "Không tìm thấy danh mục (hàng xanh #66FF66 cột A) trong vùng mã khối H1 = """ & cfg.MaKhoi & """." & vbCrLf &
                    "Vùng mã khối: dòng " & blockStart & "–" & (blockEndRaw - 2) & " trên " & SheetNguon & ".",
                    "Thông báo", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' Counted ahead of writing so an empty selection stops before the output sheet is
            ' cleared.
            Dim totalSelectableRows As Integer = CountSelectableRows(dataNguon, categoryRanges)
            If totalSelectableRows = 0 Then
                MessageBox.Show(
                    "Không có dòng nào có cột điều kiện = ""1"" trong phạm vi đã lọc." & vbCrLf & vbCrLf &
                    "Gợi ý kiểm tra:" & vbCrLf &
                    "• Mã khối = """ & cfg.MaKhoi & """ (dòng " & blockStart & "–" & (blockEndRaw - 2) & " trên " & SheetNguon & ")" & vbCrLf &
                    "• Hàng xanh #66FF66 ở cột mã khối có đúng vị trí danh mục không" & vbCrLf &
                    "• Dòng ẩn vẫn được đọc — nhưng cột điều kiện phải = 1 (số hoặc chữ)" & vbCrLf &
                    "• Số danh mục tách được: " & categoryRanges.Count,
                    "Không có dữ liệu", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' Existing output is cleared first; rows 1 to 5 stay as the header template that later
            ' tables copy.
            ClearTableDataOnly(wsDich)
            Dim lastRow As Integer = WriteCategoryTables(xlApp, wsDich, dataNguon, listDict, cfg, cols, categoryRanges)

            ' lastRow stays 0 when no category produced any rows, so no print area is set.
            If lastRow > 0 Then
                ClearRepeatPrintTitles(wsDich)
                ' Print area covers only columns A to F, so the dates that FillNtcvDates puts in
                ' column H are not printed.
                wsDich.PageSetup.PrintArea = wsDich.Range("A1:F" & lastRow).Address()
                FillNtcvDates(wsDich, lastRow, cfg.NTCV)
                Helper.ThongBao("Hoàn thành! Đã tạo " & totalSelectableRows & " công tác trong " & categoryRanges.Count & " danh mục.")
            Else
                MessageBox.Show("Không ghi được dữ liệu ra sheet DM.",
                                "Thông báo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

        Catch ex As Exception
            ' Any exception from loading, writing or formatting ends here with one generic
            ' message; the sheet may be partly written by then.
            MessageBox.Show("Hãy kiểm tra ngày Checklist của những công tác được chọn." & vbCrLf & vbCrLf & "Chi tiết lỗi: " & ex.Message, "THÔNG BÁO", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            xlApp.Calculation = prevCalculation
            xlApp.EnableEvents = prevEnableEvents
            xlApp.DisplayAlerts = prevDisplayAlerts
            xlApp.ScreenUpdating = prevScreenUpdating
        End Try

    End Sub

    ''' <summary>
    ''' Takes the deepest non-empty row over five key columns, since any single column may end
    ''' early; an empty column reports row 1.
    ''' </summary>
    Private Function GetSourceLastRow(ws As Worksheet) As Integer
        Dim lastRow As Integer = 1
        Dim checkCols As Integer() = {ColMaKhoi, ColDieuKien, ColRef, ColTen, ColNguonLast}
        For Each col In checkCols
            Dim r As Integer = ws.Cells(ws.Rows.Count, col).End(XlDirection.xlUp).Row
            If r > lastRow Then lastRow = r
        Next
        Return lastRow
    End Function

    Private Function LoadSourceData(wsNguon As Worksheet) As Array
        Dim nguonLastRow As Integer = GetSourceLastRow(wsNguon)
        If nguonLastRow < 1 Then nguonLastRow = 1
        ' The range starts at A1, so array indexes equal worksheet row and column numbers, which
        ' BuildCategoryRanges depends on when it mixes both.
        Return wsNguon.Range(wsNguon.Cells(1, 1), wsNguon.Cells(nguonLastRow, ColNguonLast)).Value
    End Function

    ''' <summary>
    ''' A row counts when its condition cell, trimmed, reads "1"; a numeric 1 from Excel also
    ''' converts to "1", while "01" or "1.5" do not.
    ''' </summary>
    Private Function IsSelectableRow(cellVal As Object) As Boolean
        If cellVal Is Nothing Then Return False
        Return Convert.ToString(cellVal).Trim() = "1"
    End Function

    ''' <summary>
    ''' Uses the same test as BuildItemArray, so the total matches the number of item groups
    ''' written.
    ''' </summary>
    Private Function CountSelectableRows(dataNguon As Array,
                                         categoryRanges As List(Of Tuple(Of Integer, Integer))) As Integer
        Dim total As Integer = 0
        For Each rng In categoryRanges
            For rowIdx = rng.Item1 To rng.Item2
                If IsSelectableRow(dataNguon.GetValue(rowIdx, ColDieuKien)) Then total += 1
            Next
        Next
        Return total
    End Function

    ''' <summary>
    ''' Maps LIST column C codes to the suffix in column E; column D is read but ignored.
    ''' </summary>
    Private Function LoadListDictionary(wsList As Worksheet) As Dictionary(Of String, String)
        Dim dict As New Dictionary(Of String, String)
        Dim lastRowList As Integer = wsList.Cells(wsList.Rows.Count, "C").End(XlDirection.xlUp).Row
        If lastRowList < 1 Then Return dict

        Dim rawData As Array = wsList.Range("C1:E" & lastRowList).Value
        Dim rowCount = rawData.GetLength(0)

        For i = 1 To rowCount
            Dim maKey As String = Convert.ToString(rawData.GetValue(i, 1))
            Dim refSuffix As String = Convert.ToString(rawData.GetValue(i, 3))
            ' Empty codes are skipped and the first row wins for a repeated code; keys match
            ' case-sensitively.
            If Not String.IsNullOrEmpty(maKey) AndAlso Not dict.ContainsKey(maKey) Then
                dict.Add(maKey, refSuffix)
            End If
        Next

        Return dict
    End Function

    ''' <summary>
    ''' Returns the first row holding the block code and, in blockEndRaw, the row just before the
    ''' next "Phase" marker that differs from the code. Example: code at row 12 and next marker at
    ''' row 50 give 12 and 49; with no later marker blockEndRaw is one past the last row.
    ''' </summary>
    Private Function TryFindMaKhoiBlock(dataNguon As Array, maKhoi As String,
                                        ByRef blockStart As Integer, ByRef blockEndRaw As Integer) As Boolean
        blockStart = 0
        blockEndRaw = 0
        Dim rowCount As Integer = dataNguon.GetLength(0)
        Dim maKhoiTrim As String = maKhoi.Trim()

        For i = 1 To rowCount
            If String.Equals(NormalizeCellText(dataNguon.GetValue(i, ColMaKhoi)), maKhoiTrim, StringComparison.Ordinal) Then
                blockStart = i
                Exit For
            End If
        Next
        If blockStart = 0 Then Return False

        ' A repeated cell equal to the code itself does not end the block.
        For i = blockStart + 1 To rowCount
            Dim cell As String = NormalizeCellText(dataNguon.GetValue(i, ColMaKhoi))
            If cell.StartsWith("Phase", StringComparison.Ordinal) AndAlso
               Not String.Equals(cell, maKhoiTrim, StringComparison.Ordinal) Then
                blockEndRaw = i - 1
                Return True
            End If
        Next

        blockEndRaw = rowCount + 1
        Return True
    End Function

    Private Function NormalizeCellText(value As Object) As String
        If value Is Nothing Then Return String.Empty
        Return Convert.ToString(value).Trim()
    End Function

    ''' <summary>
    ''' 6750054 is hex 66FF66, the green named in the message text; the value is the same in Excel's
    ''' BGR order because red and blue are equal.
    ''' </summary>
    Private Const CategoryGreenColor As Integer = 6750054

    ''' <summary>
    ''' Direct fill is checked first, then the displayed colour so conditional formatting also
    ''' counts; a mixed or unreadable colour throws and is treated as not green.
    ''' </summary>
    Private Function IsCategoryHeaderCell(cell As Range) As Boolean
        Try
            If CInt(cell.Interior.Color) = CategoryGreenColor Then Return True
            If CInt(cell.DisplayFormat.Interior.Color) = CategoryGreenColor Then Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Scans up to blockEndRaw - 2, which leaves out the two rows before the next marker. Each
    ''' green row starts a category that runs to the row before the next green row or to the block
    ''' end. Example: green rows 10 and 15 with end 30 give ranges 11–14 and 16–30; adjacent green
    ''' rows give no range.
    ''' </summary>
    Private Function BuildCategoryRanges(wsNguon As Worksheet, blockStart As Integer, blockEndRaw As Integer) As List(Of Tuple(Of Integer, Integer))
        Dim ranges As New List(Of Tuple(Of Integer, Integer))
        Dim blockEnd As Integer = blockEndRaw - 2
        If blockEnd < blockStart Then Return ranges

        Dim headerRows As New List(Of Integer)
        For r = blockStart To blockEnd
            If IsCategoryHeaderCell(wsNguon.Cells(r, ColMaKhoi)) Then headerRows.Add(r)
        Next

        If headerRows.Count = 0 Then Return ranges

        For i = 0 To headerRows.Count - 1
            Dim dataStart As Integer = headerRows(i) + 1
            Dim dataEnd As Integer = If(i < headerRows.Count - 1, headerRows(i + 1) - 1, blockEnd)
            If dataStart <= dataEnd Then ranges.Add(Tuple.Create(dataStart, dataEnd))
        Next

        Return ranges
    End Function

    ''' <summary>
    ''' Produces a 0-based n×4 array for one category: item number, label, reference, value. Item
    ''' numbers restart at 1 for each category because this runs once per range.
    ''' </summary>
    Private Function BuildItemArray(dataNguon As Array, dataStart As Integer, dataEnd As Integer,
                                    listDict As Dictionary(Of String, String),
                                    cfg As DmConfig, colMap As DmColumnMap) As Object(,)
        Dim rows As New List(Of Object())
        Dim idxRow As Integer = 1

        For r = dataStart To dataEnd
            If Not IsSelectableRow(dataNguon.GetValue(r, ColDieuKien)) Then Continue For

            Dim refValue As String = Convert.ToString(dataNguon.GetValue(r, ColRef))
            Dim tenText As String = Convert.ToString(dataNguon.GetValue(r, ColTen))

            If Not String.IsNullOrEmpty(cfg.RemoveText) Then
                tenText = tenText.Replace(cfg.RemoveText, "")
            End If

            ' Each group starts with item row, PYC row and NTCV row in that order;
            ' ApplyItemGroupFormat and FillNtcvDates rely on the NTCV row being two rows below the
            ' item row.
            rows.Add({idxRow, tenText, Nothing, Nothing})
            ' The PYC reference is the source reference with ".WA." turned into ".WIR."; a
            ' reference without that text is used unchanged.
            rows.Add({Nothing, cfg.PYC, refValue.Replace(".WA.", ".WIR."), dataNguon.GetValue(r, ColPYCValue)})
            rows.Add({Nothing, cfg.NTCV, refValue, dataNguon.GetValue(r, ColNTCVValue)})

            ' Only slots whose label cell is not blank add a row, so a group has between 0 and 7
            ' checklist rows.
            For k = 1 To 7
                Dim bbValue As String = Convert.ToString(dataNguon.GetValue(r, colMap.BB(k)))
                If bbValue.Trim() = "" Then Continue For

                Dim maValue As String = Convert.ToString(dataNguon.GetValue(r, colMap.Ma(k)))
                Dim referenceValue As Object = Nothing
                ' The reference is the row's reference followed by the LIST suffix; a code not in
                ' LIST leaves the reference cell empty.
                If listDict.ContainsKey(maValue) Then
                    referenceValue = refValue & listDict(maValue)
                End If

                rows.Add({Nothing, cfg.ChecklistPrefix & bbValue.ToLower(), referenceValue, dataNguon.GetValue(r, colMap.GiaTri(k))})
            Next

            ' TestType1 adds the TNdoK row, TestType2 to TestType5 add the TNbt row, and any other
            ' value adds no test row.
            Dim testTypeValue As String = Convert.ToString(dataNguon.GetValue(r, ColTestType))
            If testTypeValue = cfg.TestType1 Then
                rows.Add({Nothing, cfg.TNdoK, Nothing, Nothing})
            ElseIf testTypeValue = cfg.TestType2 OrElse testTypeValue = cfg.TestType3 OrElse
                   testTypeValue = cfg.TestType4 OrElse testTypeValue = cfg.TestType5 Then
                rows.Add({Nothing, cfg.TNbt, Nothing, Nothing})
            End If

            rows.Add({Nothing, cfg.Matbang, Nothing, Nothing})

            idxRow += 1
        Next

        ' Nothing tells WriteCategoryTables to skip this category, so no header or page break is
        ' made for it.
        If rows.Count = 0 Then Return Nothing

        Dim out(rows.Count - 1, 3) As Object
        For i = 0 To rows.Count - 1
            out(i, 0) = rows(i)(0)
            out(i, 1) = rows(i)(1)
            out(i, 2) = rows(i)(2)
            out(i, 3) = rows(i)(3)
        Next

        Return out
    End Function

    ''' <summary>
    ''' Writes categories one after another and returns the last written row, or 0 if none was
    ''' written. Example: a first category of 20 rows fills rows 6–25; the next gets a page break
    ''' and header at rows 26–30 and data from row 31.
    ''' </summary>
    Private Function WriteCategoryTables(xlApp As Application, wsDich As Worksheet, _
                                         dataNguon As Array,
                                         listDict As Dictionary(Of String, String),
                                         cfg As DmConfig,
                                         colMap As DmColumnMap,
                                         categoryRanges As List(Of Tuple(Of Integer, Integer))) As Integer

        Dim writeRow As Integer = 1
        Dim lastRow As Integer = 0

        For Each rng In categoryRanges
            Dim output = BuildItemArray(dataNguon, rng.Item1, rng.Item2, listDict, cfg, colMap)
            If output Is Nothing Then Continue For

            Dim numOutputRows As Integer = output.GetLength(0)
            ' The first table reuses the template header in rows 1 to 5, so only later tables get
            ' a page break and a copied header.
            If writeRow > 1 Then
                wsDich.HPageBreaks.Add(wsDich.Rows(writeRow))
                PasteHeaderFromTemplate(xlApp, wsDich, writeRow)
            End If

            Dim startRow As Integer = writeRow + HeaderRowCount
            Dim targetRange As Range = wsDich.Range(wsDich.Cells(startRow, 1), wsDich.Cells(startRow + numOutputRows - 1, 4))
            ' Merged cells in the target would reject the array write, so they are split first;
            ' errors are ignored.
            SafeUnmerge(targetRange)
            targetRange.Value = output

            Dim endRow As Integer = startRow + numOutputRows - 1
            ApplyTableFormat(wsDich, startRow, endRow)
            lastRow = endRow
            writeRow = endRow + 1
        Next

        Return lastRow
    End Function

    ''' <summary>
    ''' The header template spans rows 1 to 5 and columns A to F; the output data therefore begins
    ''' at row 6.
    ''' </summary>
    Private Const HeaderRowCount As Integer = 5
    Private Const TableFirstCol As Integer = 1
    Private Const TableLastCol As Integer = 6

    Private Function TableHeaderRange(ws As Worksheet, topRow As Integer) As Range
        Return ws.Range(ws.Cells(topRow, TableFirstCol), ws.Cells(topRow + HeaderRowCount - 1, TableLastCol))
    End Function

    Private Sub SafeUnmerge(rng As Range)
        Try
            rng.UnMerge()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns at least 5, so a sheet holding only the header reports no data rows.
    ''' </summary>
    Private Function GetDestinationDataLastRow(ws As Worksheet) As Integer
        Dim lastRow As Integer = 5
        For col = TableFirstCol To TableLastCol
            Dim r As Integer = ws.Cells(ws.Rows.Count, col).End(XlDirection.xlUp).Row
            If r > lastRow Then lastRow = r
        Next
        Return lastRow
    End Function

    ''' <summary>
    ''' Page breaks and print titles from the last run are removed before the old tables are erased.
    ''' </summary>
    Private Sub ClearTableDataOnly(wsDich As Worksheet)
        wsDich.ResetAllPageBreaks()
        ClearRepeatPrintTitles(wsDich)
        Dim lastDataRow As Integer = GetDestinationDataLastRow(wsDich)

        If lastDataRow > 5 Then
            Dim tableRange As Range = wsDich.Range(wsDich.Cells(DataStartRow, TableFirstCol), wsDich.Cells(lastDataRow, TableLastCol))
            SafeUnmerge(tableRange)
            tableRange.ClearContents()
            tableRange.ClearFormats()
            ResetRowHeights(wsDich, DataStartRow, lastDataRow)
            ' Columns G to O of the same rows are cleared as well, which removes the column H
            ' dates written by FillNtcvDates.
            wsDich.Range(wsDich.Cells(DataStartRow, ConfigFirstCol), wsDich.Cells(lastDataRow, ConfigLastCol)).Clear()
        End If
    End Sub

    Private Sub ClearRepeatPrintTitles(ws As Worksheet)
        Try
            ws.PageSetup.PrintTitleRows = String.Empty
            ws.PageSetup.PrintTitleColumns = String.Empty
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies the template header into rows destRow to destRow+4 with contents, formats and row
    ''' heights.
    ''' </summary>
    Private Sub PasteHeaderFromTemplate(xlApp As Application, wsDich As Worksheet, destRow As Integer)
        If destRow <= 1 Then Exit Sub

        Dim src As Range = TableHeaderRange(wsDich, 1)
        Dim dest As Range = TableHeaderRange(wsDich, destRow)

        SafeUnmerge(dest)
        dest.Clear()

        ' Pasting through the clipboard carries merges and formats; resetting CutCopyMode
        ' afterwards ends Excel's copy mode.
        src.Copy()
        dest.PasteSpecial(XlPasteType.xlPasteAll)
        xlApp.CutCopyMode = CType(0, XlCutCopyMode)

        CopyHeaderRowHeights(wsDich, destRow)
        ' Must run after the paste, which has already shifted the relative references of the
        ' copied row-2 formulas.
        FixCopiedHeaderRow2Formulas(xlApp, wsDich, destRow)
    End Sub

    Private Sub ResetRowHeights(ws As Worksheet, firstRow As Integer, lastRow As Integer)
        If lastRow < firstRow Then Exit Sub
        ws.Range(ws.Rows(firstRow), ws.Rows(lastRow)).RowHeight = ws.StandardHeight
    End Sub

    Private Sub CopyHeaderRowHeights(ws As Worksheet, headerTopRow As Integer)
        For offset As Integer = 0 To HeaderRowCount - 1
            ws.Rows(headerTopRow + offset).RowHeight = ws.Rows(1 + offset).RowHeight
        Next
    End Sub

    ''' <summary>
    ''' Rewrites each formula from template row 2 with absolute references based on the template
    ''' cell, so a copy points to the same cells as the template; a reference such as H1 becomes
    ''' $H$1.
    ''' </summary>
    Private Sub FixCopiedHeaderRow2Formulas(xlApp As Application, ws As Worksheet, headerTopRow As Integer)
        Dim copiedRow2 As Integer = headerTopRow + 1
        For col As Integer = TableFirstCol To TableLastCol
            Dim srcCell As Range = CType(ws.Cells(2, col), Range)
            If Not srcCell.HasFormula Then Continue For
            CType(ws.Cells(copiedRow2, col), Range).Formula = xlApp.ConvertFormula(
                CStr(srcCell.Formula), XlReferenceStyle.xlA1, XlReferenceStyle.xlA1, XlReferenceType.xlAbsolute, srcCell)
        Next
    End Sub

    ''' <summary>
    ''' A numeric value in column A marks an item row, and each group runs from one item row to the
    ''' row before the next.
    ''' </summary>
    Private Sub ApplyTableFormat(wsDich As Worksheet, dataStartRow As Integer, dataEndRow As Integer)
        If dataEndRow < dataStartRow Then Exit Sub

        Dim itemRowStart As Integer = 0
        ' Runs one row past the end so the last group is also formatted when the loop reaches that
        ' extra row.
        For r = dataStartRow To dataEndRow + 1
            Dim isItemRow As Boolean = False
            Dim cellVal As Object = If(r <= dataEndRow, wsDich.Cells(r, 1).Value, Nothing)

            If cellVal IsNot Nothing AndAlso IsNumeric(cellVal) AndAlso (Convert.ToString(cellVal) <> "") Then
                isItemRow = True
            End If

            If isItemRow Then
                If itemRowStart > 0 Then
                    ApplyItemGroupFormat(wsDich, itemRowStart, r - 1)
                End If
                itemRowStart = r
            Else
                If r = dataEndRow + 1 AndAlso itemRowStart > 0 Then
                    ApplyItemGroupFormat(wsDich, itemRowStart, r - 1)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Expects the layout of BuildItemArray: item row, PYC row, NTCV row, then checklist, test and
    ''' Matbang rows.
    ''' </summary>
    Private Sub ApplyItemGroupFormat(wsDich As Worksheet, startIdx As Integer, endIdx As Integer)
        wsDich.Rows(startIdx).Font.Bold = True

        ' Italic starts at the fourth row of the group, so only rows after the NTCV row are
        ' italic.
        If startIdx + 3 <= endIdx Then
            wsDich.Range(wsDich.Cells(startIdx + 3, 2), wsDich.Cells(endIdx, 6)).Font.Italic = True
        End If

        With wsDich.Range(wsDich.Cells(startIdx, 1), wsDich.Cells(endIdx, 6)).Borders
            .LineStyle = XlLineStyle.xlContinuous
            .Weight = XlBorderWeight.xlThin
        End With

        ' Inside lines of the range starting at the second row are dashed, so the line under the
        ' item row stays solid.
        If startIdx + 1 <= endIdx Then
            With wsDich.Range(wsDich.Cells(startIdx + 1, 1), wsDich.Cells(endIdx, 6)).Borders(XlBordersIndex.xlInsideHorizontal)
                .LineStyle = XlLineStyle.xlDash
                .Weight = XlBorderWeight.xlHairline
            End With
        End If

        With wsDich.Range(wsDich.Cells(startIdx, 1), wsDich.Cells(endIdx, 1))
            .HorizontalAlignment = XlHAlign.xlHAlignCenter
            .VerticalAlignment = XlVAlign.xlVAlignCenter
        End With

        With wsDich.Range(wsDich.Cells(startIdx, 4), wsDich.Cells(endIdx, 6))
            .HorizontalAlignment = XlHAlign.xlHAlignCenter
            .VerticalAlignment = XlVAlign.xlVAlignCenter
        End With

        wsDich.Range(wsDich.Cells(startIdx, 2), wsDich.Cells(endIdx, 3)).VerticalAlignment = XlVAlign.xlVAlignCenter
    End Sub

    ''' <summary>
    ''' Columns G to O and rows from 6 down are the area next to the tables that ClearTableDataOnly
    ''' wipes.
    ''' </summary>
    Private Const ConfigFirstCol As Integer = 7
    Private Const ConfigLastCol As Integer = 15
    Private Const DataStartRow As Integer = 6

    ''' <summary>
    ''' Column H receives the NTCV dates, so these values are removed again by the next
    ''' ClearTableDataOnly.
    ''' </summary>
    Private Sub FillNtcvDates(wsDich As Worksheet, lastRow As Integer, ntcvLabel As String)
        ' For each row whose label is the NTCV text, its date in column D goes to column H two
        ' rows up, which is the item row. Starting at row 7 keeps r - 2 at or above row 5.
        For r = DataStartRow + 1 To lastRow
            If Convert.ToString(wsDich.Cells(r, 2).Value) = ntcvLabel Then
                wsDich.Cells(r - 2, 8).Value = wsDich.Cells(r, 4).Value
            End If
        Next
    End Sub
End Class
