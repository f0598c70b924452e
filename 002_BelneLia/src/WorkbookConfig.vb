' Defines the shared workbook settings, loads their values into a case-insensitive dictionary,
' checks them for each feature and writes them back. Load starts every declared key at its
' default, then reads key/value pairs from columns J:K of the Config sheet when J1 holds the
' version marker. Otherwise it reads fixed cells on the "_NKTC_Config" and "DM" sheets. Require
' repeats Load and Validate, opening the config form until the values are valid at version 1 or
' the user cancels. Save and SaveValuesOnly write the sorted pairs under the marker row with
' events off, and put the previous formulas back if any step throws.
Imports System.Drawing
Imports System.Windows.Forms

Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>Logic bench chung của Alvivex.</summary>
Friend NotInheritable Class WorkbookConfig

    ''' <summary>Khai báo một ô trong sheet Config sẽ được tạo tự động.</summary>
    Friend Class Setting
        ''' <summary>
        ''' Dictionary key in Values and text written to column J, prefixed by the setting's group
        ''' ("NK.", "KQ." or "DM.").
        ''' </summary>
        Public Key As String
        Public Label As String
        Public Group As String
        ''' <summary>
        ''' One of "column", "text", "sheet", "sheetEditable", "bool" or "date"; Validate checks
        ''' only "column" settings against the source width, and the legacy read treats "text"
        ''' differently.
        ''' </summary>
        Public Kind As String
        Public DefaultValue As String
        ''' <summary>
        ''' Cell address read from the old-format sheets; empty means the setting has no legacy
        ''' source and keeps its default there.
        ''' </summary>
        Public LegacyCell As String

        ''' <summary>
        ''' Default value and legacy cell are optional and fall back to empty strings.
        ''' </summary>
        Public Sub New(k As String, labelText As String, g As String, t As String,
                       Optional d As String = "", Optional cell As String = "")
            Key = k
            Label = labelText
            Group = g
            Kind = t
            DefaultValue = d
            LegacyCell = cell
        End Sub
    End Class

    ''' <summary>Danh sách setting dùng chung.</summary>
    Friend Shared ReadOnly Settings As List(Of Setting) = CreateSettings()

    ''' <summary>Khai báo từng key của sheet Config.</summary>
    Private Shared Function CreateSettings() As List(Of Setting)
        Dim s As New List(Of Setting)
        ' nkCol and nkColLabel are parallel arrays, so index i pairs a key with its label; the
        ' same holds for each key/label pair below.
        Dim nkCol() As String = {"Col_NoiDung", "Col_NgayBD", "Col_NgayKT",
                                 "Col_NgayNT", "Col_HSE", "Col_IPC"}
        Dim nkColLabel() As String = {"Nội dung công việc", "Ngày bắt đầu", "Ngày kết thúc",
                                      "Ngày nghiệm thu", "Giấy phép HSE", "IPC"}
        ' Diary columns get legacy cells B2 to B7 (i = 0 gives B2, i = 5 gives B7) and an empty
        ' default, so an unset column reads as 0 through Number.
        For i = 0 To nkCol.Length - 1
            s.Add(New Setting("NK." & nkCol(i), nkColLabel(i), "Nhật ký", "column", "",
                              "B" & CStr(i + 2)))
        Next
        Dim nkOption() As String = {"OutputSheetName", "RuleKey1", "RuleValue1", "RuleKey2",
                                    "RuleValue2", "PrefixThiCong", "SuffixThiCong",
                                    "PrefixNghiemThu", "SuffixNghiemThu", "CreateNewSheet",
                                    "EnableBetongRule", "DateFormatMode"}
        Dim nkOptionLabel() As String = {"Sheet kết quả", "Từ khóa quy tắc 1",
                                         "Thay thế quy tắc 1", "Từ khóa quy tắc 2",
                                         "Thay thế quy tắc 2", "Tiền tố thi công",
                                         "Hậu tố thi công", "Tiền tố nghiệm thu",
                                         "Hậu tố nghiệm thu", "Cho phép tạo sheet mới",
                                         "Áp dụng quy tắc bê tông", "Định dạng ngày"}
        For i = 0 To nkOption.Length - 1
            ' Kind follows the position in nkOption: index 0 is the output sheet, 9 and 10 are bools,
            ' 11 is the date mode, and the rest are text.
            Dim settingKind As String = If(i = 0, "sheetEditable", If(i = 9 OrElse i = 10, "bool", If(i = 11, "date", "text")))
            ' Only index 0 gets "NKTC_KQ" and indexes 9 to 11 get "1"; for example i = 11
            ' (DateFormatMode) becomes kind "date", default "1", legacy cell B19.
            Dim defaultValue As String = If(i = 0, "NKTC_KQ", If(i >= 9, "1", ""))
            ' Legacy cells B8 to B19 follow directly after the six column cells B2 to B7.
            s.Add(New Setting("NK." & nkOption(i), nkOptionLabel(i), "Nhật ký", settingKind, defaultValue,
                              "B" & CStr(i + 8)))
        Next
        Dim kqCol() As String = {"Col_CongTac", "Col_NgayLayMau", "Col_ThiNghiem",
                                 "Col_DotThiNghiem"}
        Dim kqColLabel() As String = {"Công tác thí nghiệm", "Ngày lấy mẫu", "Thí nghiệm",
                                      "Đợt thí nghiệm"}
        ' Lab columns read legacy cells B21 to B24.
        For i = 0 To kqCol.Length - 1
            s.Add(New Setting("KQ." & kqCol(i), kqColLabel(i), "KQTN", "column", "",
                              "B" & CStr(i + 21)))
        Next
        ' Neither sheet setting has a legacy cell, so each keeps its default unless J:K lists it.
        s.Add(New Setting("DM.OutputSheet", "Sheet danh mục (có mẫu sẵn)",
                          "Danh mục", "sheet", "DM"))
        s.Add(New Setting("DM.ListSheet", "Sheet tra cứu", "Danh mục", "sheet",
                          "LIST"))
        Dim dmText() As String = {"PYC", "NTCV", "RemoveText", "ChecklistPrefix",
                                  "TNdoK", "TNbt", "Matbang", "TestType1", "TestType2",
                                  "TestType3", "TestType4", "TestType5"}
        Dim dmTextLabel() As String = {"Tên phiếu yêu cầu", "Tên biên bản nghiệm thu",
                                       "Chuỗi bỏ khỏi tên công tác",
                                       "Tiền tố checklist", "Tên thí nghiệm độ K",
                                       "Tên thí nghiệm bê tông", "Tên mặt bằng",
                                       "Loại thí nghiệm 1", "Loại thí nghiệm 2",
                                       "Loại thí nghiệm 3", "Loại thí nghiệm 4",
                                       "Loại thí nghiệm 5"}
        ' Parallel to dmText; because the group is "Danh mục", the legacy read takes these cells
        ' from the DM sheet, not from _NKTC_Config.
        Dim legacyTextCell() As String = {"O1", "O2", "O3", "N1", "N2", "N3", "N4",
                                          "M1", "M2", "M3", "M4", "M5"}
        For i = 0 To dmText.Length - 1
            s.Add(New Setting("DM." & dmText(i), dmTextLabel(i), "Danh mục", "text", "",
                              legacyTextCell(i)))
        Next
        Dim colKey() As String = {"ColMaKhoi", "ColDieuKien", "ColRef", "ColTen",
                                  "ColPYCValue", "ColNTCVValue", "ColTestType",
                                  "ColNguonLast"}
        Dim colLabel() As String = {"Mã khối / hàng phân nhóm",
                                    "Điều kiện chọn (= 1)", "Mã tham chiếu",
                                    "Tên công tác danh mục", "Giá trị PYC",
                                    "Giá trị NTCV", "Loại thí nghiệm danh mục",
                                    "Cột dò dòng cuối bổ sung"}
        ' Parallel to colKey and stored as text, since Values holds only strings.
        Dim colDefault() As Integer = {1, 2, 11, 33, 34, 35, 38, 41}
        For i = 0 To colKey.Length - 1
            s.Add(New Setting("DM." & colKey(i), colLabel(i), "Danh mục", "column",
                              colDefault(i).ToString()))
        Next
        ' Each checklist takes three adjacent columns: 11+3i-2, 11+3i-1 and 11+3i. For i = 1 that
        ' gives 12, 13 and 14; for i = 7 it gives 30, 31 and 32.
        For i = 1 To 7
            s.Add(New Setting("DM.BB" & CStr(i), "Checklist " & CStr(i) & " — biên bản",
                              "Danh mục", "column", (11 + i * 3 - 2).ToString()))
            s.Add(New Setting("DM.Ma" & CStr(i), "Checklist " & CStr(i) & " — mã",
                              "Danh mục", "column", (11 + i * 3 - 1).ToString()))
            s.Add(New Setting("DM.GiaTri" & CStr(i), "Checklist " & CStr(i) & " — giá trị",
                              "Danh mục", "column", (11 + i * 3).ToString()))
        Next
        Return s
    End Function

    ''' <summary>Giá trị chung của workbook hiện tại.</summary>
    Friend ReadOnly Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Sheet dữ liệu nguồn.</summary>
    Friend SourceSheet As String = ""

    ''' <summary>Hàng tiêu đề dữ liệu nguồn.</summary>
    Friend HeaderRow As Integer

    ''' <summary>Phiên bản cấu hình hiện tại.</summary>
    Friend Version As Integer

    ''' <summary>Lấy chuỗi cấu hình chung.</summary>
    Friend Function Value(key As String) As String
        Dim v As String = Nothing
        ' A missing key yields "", so callers can compare the result directly.
        If Values.TryGetValue(key, v) Then Return v
        Return ""
    End Function

    ''' <summary>Lấy số cấu hình chung.</summary>
    Friend Function Number(key As String) As Integer
        Dim v As Integer
        ' A failed parse leaves 0: "" or "abc" give 0, "12" gives 12.
        Integer.TryParse(Value(key), v)
        Return v
    End Function

    ''' <summary>Tìm worksheet theo tên không phân biệt hoa thường.</summary>
    Friend Shared Function Sheet(wb As Excel.Workbook, name As String) As Excel.Worksheet
        If wb Is Nothing OrElse String.IsNullOrWhiteSpace(name) Then Return Nothing
        ' Returns the first sheet whose name matches ignoring case, or Nothing when none does.
        For Each x As Excel.Worksheet In wb.Worksheets
            If String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase) Then Return x
        Next
        Return Nothing
    End Function

    ''' <summary>Đọc cấu hình chung từ sheet Config hoặc workbook legacy.</summary>
    Friend Shared Function Load(wb As Excel.Workbook) As WorkbookConfig
        Dim cfg As New WorkbookConfig
        ' Defaults go in first, so keys absent from the sheet keep them.
        For Each s In Settings
            cfg.Values(s.Key) = s.DefaultValue
        Next
        Dim cfgSheet = Sheet(wb, "Config")
        If cfgSheet IsNot Nothing Then
            cfg.SourceSheet = KCS2ConfigHelper.CellText(cfgSheet, "B1")
            KcsExportService.TryExtractRowNumber(
                KCS2ConfigHelper.CellText(cfgSheet, "H1"), cfg.HeaderRow)
            ' The marker in J1 decides between the key/value format and the legacy cells.
            If Convert.ToString(cfgSheet.Range("J1").Value2) = "AlviVex.Config.Version" Then
                Integer.TryParse(Convert.ToString(cfgSheet.Range("K1").Value2), cfg.Version)
                ' A missing or unparseable K1 leaves Version at 0, so it throws just like any
                ' version other than 1.
                If cfg.Version <> 1 Then Throw New InvalidOperationException(
                    "Phiên bản cấu hình chưa được hỗ trợ.")
                ' Last non-empty row in column J (column 10), searching up from the bottom of the
                ' sheet.
                Dim lastKv As Integer = cfgSheet.Cells(cfgSheet.Rows.Count, 10).End(
                    Excel.XlDirection.xlUp).Row
                If lastKv >= 2 Then
                    ' J:K spans two columns, so Value2 always returns a 1-based two-dimensional
                    ' array, even when only row 2 is used; that is why the loop starts at 1.
                    Dim kv As Object(,) = cfgSheet.Range(
                        "J2:K" & CStr(lastKv)).Value2
                    For i = 1 To kv.GetLength(0)
                        Dim key = Convert.ToString(kv(i, 1))
                        ' Rows with a blank key are skipped, a later duplicate overwrites an
                        ' earlier one, and keys not declared in Settings are kept as well.
                        If key.Length > 0 Then cfg.Values(key) = Convert.ToString(kv(i, 2))
                    Next
                End If
                ' The marker format returns here, so the "0.DMHS" fallback for SourceSheet is not
                ' applied to it.
                Return cfg
            End If
        End If

        ' Backward-compatibility for workbook config generated before the redesign.
        Dim nkInternal = Sheet(wb, "_NKTC_Config")
        Dim dm = Sheet(wb, "DM")
        For Each s In Settings
            ' "Danh mục" settings read from the DM sheet, all others from _NKTC_Config; a missing
            ' sheet skips the setting.
            Dim legacySheet = If(s.Group = "Danh mục", dm, nkInternal)
            If legacySheet Is Nothing OrElse s.LegacyCell = "" Then Continue For
            Dim v As String = Convert.ToString(legacySheet.Range(s.LegacyCell).Value2)
            ' A blank legacy cell keeps the default except for "text" settings. For example, a
            ' blank B8 keeps "NKTC_KQ" for OutputSheetName, while a blank O1 stores "" for DM.PYC.
            If v <> "" OrElse s.Kind = "text" Then cfg.Values(s.Key) = v
        Next
        If cfg.SourceSheet = "" AndAlso Sheet(wb, "0.DMHS") IsNot Nothing Then
            cfg.SourceSheet = "0.DMHS"
        End If
        Return cfg
    End Function

    ''' <summary>Tạo snapshot cấu hình nhật ký thi công.</summary>
    Friend Function Diary() As NKTCConfigHelper.NktcConfigSnapshot
        Dim snapshot As New NKTCConfigHelper.NktcConfigSnapshot
        ' Reflection pairs each public field of the snapshot with the key "NK." plus the field
        ' name; fields without such a key keep their initial value.
        For Each fi In snapshot.GetType().GetFields()
            Dim k = "NK." & fi.Name
            If Values.ContainsKey(k) Then
                If fi.FieldType Is GetType(Integer) Then
                    ' Integer fields take Number, Boolean fields are true only for "1", and other
                    ' fields receive the raw string.
                    fi.SetValue(snapshot, Number(k))
                ElseIf fi.FieldType Is GetType(Boolean) Then
                    fi.SetValue(snapshot, Value(k) = "1")
                Else
                    fi.SetValue(snapshot, Value(k))
                End If
            End If
        Next
        Return snapshot
    End Function

    ''' <summary>Tạo snapshot cấu hình thí nghiệm hiện tại.</summary>
    Friend Function Lab() As NKTCConfigHelper.KqtnConfigSnapshot
        ' Maps explicitly; a blank or non-numeric value becomes 0.
        Return New NKTCConfigHelper.KqtnConfigSnapshot With
               {.Col_CongTac = Number("KQ.Col_CongTac"),
                .Col_NgayLayMau = Number("KQ.Col_NgayLayMau"),
                .Col_ThiNghiem = Number("KQ.Col_ThiNghiem"),
                .Col_DotThiNghiem = Number("KQ.Col_DotThiNghiem")}
    End Function

    ''' <summary>Lưu cấu hình chung và các checklist dưới dạng formula.</summary>
    Friend Shared Sub Save(wb As Excel.Workbook, cfg As WorkbookConfig, kcs As KCS2ConfigHelper.KCS2ConfigSnapshot)
        ' All guards run before any write, so a read-only or protected workbook is left unchanged.
        Dim cfgSheet = Sheet(wb, "Config")
        If wb.ReadOnly Then Throw New InvalidOperationException("Workbook đang ở chế độ chỉ đọc.")
        If cfgSheet Is Nothing AndAlso wb.ProtectStructure Then
            Throw New InvalidOperationException(
                "Cấu trúc workbook đang được bảo vệ.")
        End If
        If cfgSheet IsNot Nothing AndAlso cfgSheet.ProtectContents Then
            Throw New InvalidOperationException(
                "Sheet Config đang được bảo vệ.")
        End If
        ' Refuses to overwrite J:K when they hold data but J1 lacks the marker, since the clear
        ' below would erase it.
        If cfgSheet IsNot Nothing AndAlso
           Convert.ToString(cfgSheet.Range("J1").Value2) <>
           "AlviVex.Config.Version" AndAlso
           wb.Application.WorksheetFunction.CountA(
               cfgSheet.Range("J:K")) > 0 Then
            Throw New InvalidOperationException(
                "Cột J:K của Config đang có dữ liệu khác. " &
                "Hãy chuyển dữ liệu đó sang vị trí khác trước khi lưu.")
        End If
        If cfgSheet Is Nothing Then cfgSheet = KCS2ConfigHelper.GetOrCreateConfigSheet(wb)
        ' The cleared height is the largest of 100, the value count plus one, and the last used
        ' rows of columns B and J. For example, 70 values, B ending at row 12 and J at row 150
        ' give 150.
        Dim clearTo = Math.Max(Math.Max(100, cfg.Values.Count + 1),
                               Math.Max(CInt(cfgSheet.Cells(cfgSheet.Rows.Count, 2).End(
                                            Excel.XlDirection.xlUp).Row),
                                        CInt(cfgSheet.Cells(cfgSheet.Rows.Count, 10).End(
                                            Excel.XlDirection.xlUp).Row)))
        ' Formulas of A1:K up to clearTo are kept for the rollback in the Catch block.
        Dim topFormulaBackup = cfgSheet.Range("A1:K" & CStr(clearTo)).Formula
        ' SaveToWorksheet may change F2, so its formula is put back right after.
        Dim f2FormulaBackup = cfgSheet.Range("F2").Formula
        Dim eventsPrevious = wb.Application.EnableEvents
        Try
            ' Events stay off during the bulk writes and are restored in Finally, whether the save
            ' succeeds or fails.
            wb.Application.EnableEvents = False
            ' The KCS snapshot takes its sheet and title row from this config before it is
            ' written.
            kcs.Sheet1 = cfg.SourceSheet
            kcs.TitleRow = cfg.HeaderRow.ToString()
            KCS2ConfigHelper.SaveToWorksheet(cfgSheet, kcs)
            cfgSheet.Range("F2").Formula = f2FormulaBackup
            ' Sorting by key gives a stable row order on every save.
            Dim sortedValues = cfg.Values.OrderBy(Function(x) x.Key).ToList()
            ' VB array bounds are upper bounds, so (count, 1) gives count+1 rows by 2 columns: row
            ' 0 holds the marker and version 1, and the rest hold the pairs. For example, 70
            ' values fill J1:K71.
            Dim payload(sortedValues.Count, 1) As Object
            payload(0, 0) = "AlviVex.Config.Version" : payload(0, 1) = 1
            For i = 0 To sortedValues.Count - 1
                payload(i + 1, 0) = sortedValues(i).Key
                payload(i + 1, 1) = sortedValues(i).Value
            Next
            ' Clearing first removes stale pairs below the new last row.
            cfgSheet.Range("J1:K" & CStr(Math.Max(clearTo, sortedValues.Count + 1))).ClearContents()
            Dim valueRange = cfgSheet.Range("J1:K" & CStr(sortedValues.Count + 1))
            ' Text format keeps values such as column numbers stored as entered rather than
            ' converted by Excel.
            valueRange.NumberFormat = "@"
            valueRange.Value2 = payload

            Dim printDmhs As Excel.Name = Nothing
            Try
                ' Names.Item throws when the name is absent; the empty Catch leaves printDmhs as
                ' Nothing.
                printDmhs = wb.Names.Item("Print_DMHS")
            Catch ex As Exception
            End Try
            If printDmhs Is Nothing Then
                Dim printStatus As String = Nothing
                ' The named range is created only when absent; a failure message becomes an
                ' exception, so the rollback below runs.
                If Not KCS2ConfigHelper.EnsurePrintDmhsNamedRange(
                    wb, cfgSheet, printStatus) Then
                    Throw New InvalidOperationException(printStatus)
                End If
            End If

            ' Set only after every write has succeeded.
            cfg.Version = 1
        Catch ex As Exception
            ' Rollback clears the written area, including any pairs past clearTo, then restores
            ' the saved formulas and rethrows the original exception.
            cfgSheet.Range("A1:K" & CStr(Math.Max(clearTo, cfg.Values.Count + 1))).ClearContents()
            cfgSheet.Range("A1:K" & CStr(clearTo)).Formula = topFormulaBackup
            Throw
        Finally
            wb.Application.EnableEvents = eventsPrevious
        End Try
    End Sub

    ''' <summary>Lưu cấu hình nguồn/cột/quy tắc mà không ghi giá trị checklist.</summary>
    Friend Shared Sub SaveValuesOnly(wb As Excel.Workbook, cfg As WorkbookConfig)
        Dim cfgSheet = Sheet(wb, "Config")
        If wb.ReadOnly Then Throw New InvalidOperationException("Workbook đang ở chế độ chỉ đọc.")
        If cfgSheet Is Nothing AndAlso wb.ProtectStructure Then
            Throw New InvalidOperationException(
                "Cấu trúc workbook đang được bảo vệ.")
        End If
        If cfgSheet IsNot Nothing AndAlso cfgSheet.ProtectContents Then
            Throw New InvalidOperationException(
                "Sheet Config đang được bảo vệ.")
        End If
        If cfgSheet IsNot Nothing AndAlso
           Convert.ToString(cfgSheet.Range("J1").Value2) <>
           "AlviVex.Config.Version" AndAlso
           wb.Application.WorksheetFunction.CountA(
               cfgSheet.Range("J:K")) > 0 Then
            Throw New InvalidOperationException(
                "Cột J:K của Config đang có dữ liệu khác. " &
                "Hãy chuyển dữ liệu đó sang vị trí khác trước khi lưu.")
        End If
        If cfgSheet Is Nothing Then cfgSheet = KCS2ConfigHelper.GetOrCreateConfigSheet(wb)
        ' Unlike Save, the height ignores column B because only J:K change.
        Dim clearTo = Math.Max(100, cfg.Values.Count + 1)
        Dim lastKv = Math.Max(clearTo, CInt(cfgSheet.Cells(cfgSheet.Rows.Count, 10).End(
            Excel.XlDirection.xlUp).Row))
        ' Backup used by the Catch block to restore J:K.
        Dim formulaBackup = cfgSheet.Range("J1:K" & CStr(lastKv)).Formula

        Dim eventsPrevious = wb.Application.EnableEvents
        Try
            wb.Application.EnableEvents = False
            Dim sortedValues = cfg.Values.OrderBy(Function(x) x.Key).ToList()
            Dim payload(sortedValues.Count, 1) As Object
            payload(0, 0) = "AlviVex.Config.Version" : payload(0, 1) = 1
            For i = 0 To sortedValues.Count - 1
                payload(i + 1, 0) = sortedValues(i).Key
                payload(i + 1, 1) = sortedValues(i).Value
            Next
            cfgSheet.Range("J1:K" & CStr(Math.Max(lastKv, sortedValues.Count + 1))).ClearContents()
            Dim valueRange = cfgSheet.Range("J1:K" & CStr(sortedValues.Count + 1))
            valueRange.NumberFormat = "@"
            valueRange.Value2 = payload
            cfg.Version = 1
        Catch ex As Exception
            ' Rollback mirrors Save's, limited to J:K.
            cfgSheet.Range("J1:K" & CStr(Math.Max(lastKv, cfg.Values.Count + 1))).ClearContents()
            cfgSheet.Range("J1:K" & CStr(lastKv)).Formula = formulaBackup
            Throw
        Finally
            wb.Application.EnableEvents = eventsPrevious
        End Try
    End Sub

    ''' <summary>Kiểm tra cấu hình chung theo chức năng đang chạy.</summary>
    Friend Function Validate(wb As Excel.Workbook, feature As String) As String
        ' Returns the first problem found as a message, or Nothing when valid. Source sheet and
        ' header row are checked before anything feature-specific.
        Dim source = Sheet(wb, SourceSheet)
        If source Is Nothing Then Return "Chưa chọn sheet dữ liệu hợp lệ."
        If HeaderRow < 1 OrElse HeaderRow > source.Rows.Count Then
            Return "Chưa chọn hàng tiêu đề hợp lệ."
        End If
        ' Only "column" settings whose group equals the feature are checked; "KCS" matches no
        ' group. With its default "", NK.Col_NoiDung reads 0 and fails until it is set.
        For Each s In Settings.Where(
            Function(x) x.Kind = "column" AndAlso x.Group = feature)
            If Number(s.Key) < 1 OrElse Number(s.Key) > source.Columns.Count Then
                Return "Chưa cấu hình cột: " & s.Label
            End If
        Next
        Dim outputName = ""
        If feature = "Nhật ký" Then outputName = Value("NK.OutputSheetName")
        ' KQTN always writes to a sheet named "KQTN".
        If feature = "KQTN" Then outputName = "KQTN"
        If feature = "Danh mục" Then
            outputName = Value("DM.OutputSheet")
            If Sheet(wb, outputName) Is Nothing OrElse Sheet(wb, Value("DM.ListSheet")) Is Nothing Then
                Return "Thiếu sheet mẫu danh mục hoặc sheet tra cứu."
            End If
            If String.Equals(outputName, Value("DM.ListSheet"),
                             StringComparison.OrdinalIgnoreCase) Then
                Return "Sheet kết quả phải khác sheet tra cứu."
            End If
        End If
        If feature <> "KCS" Then
            ' Excel sheet-name limits: not blank, at most 31 characters, and none of : \ / ? * [
            ' ].
            If String.IsNullOrWhiteSpace(outputName) OrElse outputName.Length > 31 OrElse
               outputName.IndexOfAny(":\/?*[]".ToCharArray()) >= 0 Then
                Return "Tên sheet kết quả không hợp lệ."
            End If
            If String.Equals(outputName, SourceSheet, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(outputName, "Config", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(outputName, "_NKTC_Config", StringComparison.OrdinalIgnoreCase) Then
                Return "Sheet kết quả phải khác sheet dữ liệu và cấu hình."
            End If
            Dim outputSheet = Sheet(wb, outputName)
            If outputSheet Is Nothing AndAlso wb.ProtectStructure Then
                Return "Workbook đang bảo vệ cấu trúc, không thể tạo sheet kết quả."
            End If
            ' A missing output sheet is rejected for the diary unless NK.CreateNewSheet is "1";
            ' for KQTN it may be created unless the structure is protected.
            If feature = "Nhật ký" AndAlso outputSheet Is Nothing AndAlso
               Value("NK.CreateNewSheet") <> "1" Then
                Return "Sheet nhật ký chưa tồn tại. Hãy chọn sheet có sẵn hoặc cho phép tạo mới."
            End If
            If outputSheet IsNot Nothing AndAlso outputSheet.ProtectContents Then
                Return "Sheet kết quả đang được bảo vệ."
            End If
        End If
        If feature = "KCS" OrElse feature = "KQTN" Then
            Dim cfgSheet = Sheet(wb, "Config")
            If cfgSheet Is Nothing Then Return "Chưa có cấu hình KCS/checklist."
            Dim titles = KCS2ConfigHelper.ReadAllChecklistTitles(cfgSheet)
            ' KQTN looks only at the first eight checklist titles; KCS uses all of them.
            Dim checklistCandidates As IEnumerable(Of String) =
                If(feature = "KQTN", titles.Take(8), titles.AsEnumerable())
            Dim selectedTitles = checklistCandidates.Where(
                Function(t) Not String.IsNullOrWhiteSpace(t)).ToList()
            If selectedTitles.Count = 0 Then Return "Chưa chọn tiêu đề checklist."
            If feature = "KCS" Then
                ' B2 and B3 must each name an existing sheet.
                For Each cell In New String() {"B2", "B3"}
                    If Sheet(wb, KCS2ConfigHelper.CellText(cfgSheet, cell)) Is Nothing Then
                        Return "Chưa chọn sheet PYC / BBNT hợp lệ."
                    End If
                Next
                If String.IsNullOrWhiteSpace(KCS2ConfigHelper.CellText(cfgSheet, "B5")) Then
                    Return "Chưa chọn thư mục PDF."
                End If
                Dim hidden = KCS2ConfigHelper.ReadHideSheetList(cfgSheet)
                If hidden.Count > 0 AndAlso
                   String.IsNullOrWhiteSpace(KCS2ConfigHelper.CellText(cfgSheet, "D6")) Then
                    Return "Chưa nhập ký tự giữ hàng KCS."
                End If
                ' Each listed sheet must exist, and the B6 address must resolve on it; ws.Range
                ' throws for an address Excel cannot parse.
                For Each name In hidden
                    Dim ws = Sheet(wb, name)
                    If ws Is Nothing Then Return "Không tìm thấy sheet xử lý KCS: " & name
                    Dim checkAddress = KCS2ConfigHelper.CellText(cfgSheet, "B6")
                    If checkAddress = "" Then Return "Chưa chọn vùng kiểm tra ẩn hàng KCS."
                    Try
                        Dim probe = ws.Range(checkAddress)
                    Catch ex As Exception
                        Return "Vùng kiểm tra ẩn hàng KCS không hợp lệ."
                    End Try
                Next
                Dim conditionHeader = KCS2ConfigHelper.CellText(cfgSheet, "E2")
                If conditionHeader = "" Then Return "Chưa chọn cột điều kiện KCS."
                ' The condition header must also appear in the source header row, so it joins the
                ' title check.
                selectedTitles.Add(conditionHeader)
            End If
            ' The last header column is found by searching left from the sheet's final column
            ' along HeaderRow.
            Dim lastCol = CInt(source.Cells(HeaderRow, source.Columns.Count).End(
                Excel.XlDirection.xlToLeft).Column)
            Dim headers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For c = 1 To lastCol
                ' Headers are trimmed and compared ignoring case; an empty cell adds "".
                headers.Add(Convert.ToString(source.Cells(HeaderRow, c).Value2).Trim())
            Next
            For Each title In selectedTitles
                If Not headers.Contains(title.Trim()) Then Return "Không tìm thấy tiêu đề trên sheet nguồn: " & title
            Next
            ' KQTN also needs at least one checklist whose name column can be mapped from the
            ' titles.
            If feature = "KQTN" AndAlso
                    New KqtnExportHelper().MapChecklistNameColumns(source,
                        KCS2ConfigHelper.ReadIntoConfigData(cfgSheet), titles).Count = 0 Then
                Return "Chưa chọn checklist 1–8 hợp lệ (cần có cột tên ở bên trái)."
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>Yêu cầu cấu hình hợp lệ hoặc mở form cấu hình chung.</summary>
    Friend Shared Function Require(wb As Excel.Workbook, feature As String) As WorkbookConfig
        If wb Is Nothing Then MessageBox.Show("Không có workbook đang mở.") : Return Nothing
        ' Each pass reloads from the workbook, so changes made in the form are checked again.
        Do
            Dim cfg = Load(wb)
            Dim issue = cfg.Validate(wb, feature)
            ' A legacy config (version 0) that validates still falls through and opens the form,
            ' but without a message.
            If cfg.Version = 1 AndAlso issue Is Nothing Then Return cfg
            If issue IsNot Nothing Then
                MessageBox.Show(issue, "Cấu hình chung",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Dim configTab = feature
            ' The tab is chosen from Validate's message text, so rewording "cột:", "hàng tiêu đề",
            ' "checklist" or "tiêu đề trên" there changes which tab opens.
            If Sheet(wb, cfg.SourceSheet) Is Nothing OrElse cfg.HeaderRow < 1 OrElse
               (issue IsNot Nothing AndAlso
                (issue.Contains("cột:") OrElse issue.Contains("hàng tiêu đề"))) Then
                configTab = "Dữ liệu chung"
            End If
            If feature = "KQTN" AndAlso issue IsNot Nothing AndAlso
               (issue.Contains("checklist") OrElse issue.Contains("tiêu đề trên")) Then
                configTab = "KCS"
            End If
            Using frm As New Frm_Config(wb, configTab)
                ' Cancelling the form ends the loop with Nothing; OK repeats the load and check.
                If frm.ShowDialog() <> DialogResult.OK Then Return Nothing
            End Using
        Loop
    End Function

    ''' <summary>Hiển thị hộp nhập văn bản tối giản.</summary>
    Friend Shared Function PromptText(title As String, prompt As String, Optional initial As String = "") As String
        ' Returns the trimmed text, or Nothing when the dialog is cancelled or closed.
        Using f As New Form With {.Text = title, .ClientSize = New Size(490, 135),
                                  .StartPosition = FormStartPosition.CenterScreen,
                                  .FormBorderStyle = FormBorderStyle.FixedDialog,
                                  .MinimizeBox = False, .MaximizeBox = False}
            Dim l As New Label With {.Text = prompt, .Left = 12, .Top = 12,
                                     .Width = 466, .Height = 38}
            Dim t As New TextBox With {.Text = initial, .Left = 12, .Top = 54, .Width = 466}
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Left = 312, .Top = 96}
            Dim cancel As New Button With {.Text = "Hủy", .DialogResult = DialogResult.Cancel, .Left = 399, .Top = 96}
            ' Enter triggers OK and Esc triggers Hủy.
            f.Controls.AddRange({l, t, ok, cancel}) : f.AcceptButton = ok : f.CancelButton = cancel
            If f.ShowDialog() <> DialogResult.OK Then Return Nothing
            Return t.Text.Trim()
        End Using
    End Function

    ''' <summary>Kiểm tra vùng chọn có đúng sheet nguồn hay không.</summary>
    Friend Shared Function IsSourceRange(selected As Excel.Range, source As Excel.Worksheet) As Boolean
        If selected Is Nothing OrElse source Is Nothing Then Return False
        Dim selectedSheet = selected.Worksheet
        ' True only for a single-area selection on a sheet with the source's name in the same
        ' workbook object.
        Return selectedSheet.Parent Is source.Parent AndAlso
               selectedSheet.Name = source.Name AndAlso
               selected.Areas.Count = 1
    End Function

    ''' <summary>Chọn vùng dòng nguồn bằng vòng lặp.</summary>
    Friend Shared Function PromptRows(app As Excel.Application, source As Excel.Worksheet) As Excel.Range
        Do
            ' The workbook and then the sheet are activated so that the input box opens on the
            ' source sheet.
            source.Parent.Activate() : source.Activate()
            Dim selected As Excel.Range = Nothing
            Try
                ' Type 8 asks for a range; on cancel InputBox returns a non-range value, so
                ' TryCast yields Nothing, and an exception also ends the prompt.
                selected = TryCast(app.InputBox(
                    "Chọn vùng dòng cần xuất trên sheet " & source.Name & ".",
                    "Chọn dữ liệu", Type:=8), Excel.Range)
            Catch ex As Exception
                Return Nothing
            End Try
            If selected Is Nothing Then Return Nothing
            If IsSourceRange(selected, source) Then Return selected
            ' Any other selection shows this message and prompts again.
            MessageBox.Show("Hãy chọn một vùng liên tục trên đúng sheet dữ liệu " &
                            "của workbook đang xử lý.")
        Loop
    End Function

End Class
