Imports System.Windows.Forms
Imports BelneLia

Public Class D_ConfigTests
    ''' <summary>
    ''' The order sets the expected suggested columns: STT is 1, Nội dung công việc 2, and so on up
    ''' to IPC at 7.
    ''' </summary>
    Private Shared ReadOnly DiaryHeader As Object() = {"STT", "Nội dung công việc", "Ngày bắt đầu", "Ngày kết thúc", "Ngày nghiệm thu", "Giấy phép HSE", "IPC"}

    <Fact>
    Public Sub Cau_hinh_chung_suggests_saves_to_Config_and_loads_back()
        Ui.Run(Sub()
                   ' The single data row gives the sheet content under the header, which the
                   ' suggestions read from.
                   Dim wb = Host.NewBook(DiaryHeader, New Object() {1, "Đổ bê tông", "01/03/2025", "02/03/2025", "03/03/2025", "HSE-1", 1})
                   CType(wb.Worksheets(1), Excel.Worksheet).Name = "DMHS"
                   Dim folder = IO.Path.GetTempPath()
                   ' The handler checks the form's suggested source sheet, types the PDF folder,
                   ' queues answers for the two boxes the form will open, and then clicks through
                   ' the tabs.
                   Ui.Answer(Sub(f)
                                 Dim frm = CType(f, Frm_Config)
                                 Assert.Equal("DMHS", frm.cbb_list1.Text)
                                 ' Only the pairs 1–2 and 2–3 are checked for overlap.
                                 Assert.False(frm.cbb_list1.Bounds.IntersectsWith(frm.cbb_list2.Bounds) OrElse frm.cbb_list2.Bounds.IntersectsWith(frm.cbb_list3.Bounds))
                                 frm.txt_pdf.Text = folder
                                 Ui.AnswerWith(DialogResult.OK) ' the folder box, on the folder typed
                                 Ui.Answer(Sub(box)
                                               Ui.AllControls(box).OfType(Of TextBox)().First().Text = "B2:C9"
                                               Ui.Press(box, DialogResult.OK)
                                           End Sub)
                                 ' Clicked from the form's own loop, so the range box it opens is answered in turn.
                                 f.BeginInvoke(New MethodInvoker(Sub()
                                                                     Ui.AllControls(f).OfType(Of TabControl)().First().SelectedIndex = 1 ' KCS
                                                                     frm.TabControlMain.SelectedIndex = 3                                 ' In / Xuất PDF
                                                                     frm.But_FolderPDF.PerformClick()
                                                                     frm.TabControlMain.SelectedIndex = 2                                 ' Ẩn hàng
                                                                     frm.But_selectrng.PerformClick()
                                                                     frm.Btn_Save.PerformClick()
                                                                 End Sub))
                             End Sub)
                   Ui.Shown.Clear()
                   ' The handlers above were queued before this click opens the form, and they run
                   ' in queue order.
                   Host.Click("But_Set")
                   Dim cfg = WorkbookConfig.Load(wb)
                   ' The three entries are the config form, the folder box and the range box.
                   Assert.Equal(3, Ui.Shown.Count)
                   Assert.Equal(1, cfg.Version)
                   Assert.Equal("DMHS", cfg.SourceSheet)
                   Assert.Equal(1, cfg.HeaderRow)
                   ' The test never sets these columns; they come from the suggestions that match
                   ' DiaryHeader, so NoiDung through IPC land on 2 through 7.
                   Assert.Equal({2, 3, 4, 5, 6, 7}, {"NoiDung", "NgayBD", "NgayKT", "NgayNT", "HSE", "IPC"}.Select(Function(k) cfg.Number("NK.Col_" & k)))
                   Assert.Equal("NKTC_KQ", cfg.Diary().OutputSheetName)
                   Assert.Equal(7, cfg.Diary().Col_IPC)
                   Dim cfgSheet = KCS2ConfigHelper.TryGetConfigSheet(wb)
                   Assert.Equal(folder, KCS2ConfigHelper.CellText(cfgSheet, "B5"))
                   ' The range typed as "B2:C9" is stored as an absolute address.
                   Assert.Equal("$B$2:$C$9", KCS2ConfigHelper.CellText(cfgSheet, "B6"))
                   Assert.Equal("DMHS", KCS2ConfigHelper.ReadIntoConfigData(cfgSheet).Sheet1)
                   Assert.NotNull(wb.Names.Item("Print_DMHS"))
                   ' Cấu hình NK opens on the diary tab with the saved columns.
                   Dim shownTab = "", shownColumn = False
                   ' shownColumn looks for a ComboBox whose text joins the column number and its
                   ' header title with " — ".
                   Ui.Answer(Sub(f)
                                 shownTab = Ui.AllControls(f).OfType(Of TabControl)().First().SelectedTab.Text
                                 shownColumn = Ui.AllControls(f).OfType(Of ComboBox)().Any(Function(c) c.Text = "2 — Nội dung công việc")
                                 Ui.Press(f, DialogResult.Cancel)
                             End Sub)
                   Host.Click("But_Tasksheet")
                   Assert.Equal("Nhật ký", shownTab)
                   Assert.True(shownColumn)
               End Sub)
    End Sub

    <Fact>
    Public Sub Suggestions_normalize_aliases_and_refuse_ties()
        ' Per the expected text, diacritics go (Đ becomes d), case is lowered, "!" is dropped and
        ' the double space is collapsed.
        Assert.Equal("ngay bd", ConfigSuggestions.Normalize("Ngày  BĐ!"))
        Assert.Equal("", ConfigSuggestions.Normalize(Nothing))
        ' Aliases are looked up by config key; DM.Ma8 gets none.
        Assert.Contains("Mã 3", ConfigSuggestions.Aliases("DM.Ma3"))
        Assert.Empty(ConfigSuggestions.Aliases("DM.Ma8"))
        ' A second argument is added after the built-in aliases, giving three entries here.
        Assert.Equal({"IPC", "Đợt IPC", "Cột IPC"}, ConfigSuggestions.Aliases("NK.Col_IPC", "Cột IPC"))
        Dim aliases = ConfigSuggestions.Aliases("NK.Col_NgayBD")
        ' BestMatch returns the zero-based index of the winning title; "ngay bat dau" is found
        ' among the aliases of NK.Col_NgayBD.
        Assert.Equal(1, ConfigSuggestions.BestMatch({"STT", "ngay bat dau", "Ghi chú"}, aliases))
        ' A whole-word hit of an alias of 6+ letters scores below an exact hit.
        Assert.Equal(2, ConfigSuggestions.BestMatch({"Ngày bắt đầu thi công", "x", "Từ ngày"}, aliases))
        ' Both titles score alike, and a tie gives -1 rather than either index.
        Assert.Equal(-1, ConfigSuggestions.BestMatch({"Ngày BĐ", "Bắt đầu"}, aliases))
        Assert.Equal(-1, ConfigSuggestions.BestMatch({"A", "B"}, aliases))
        ' The third argument True lets "01.DMHS" match the SourceSheet aliases; the same call
        ' without it finds nothing.
        Assert.Equal(1, ConfigSuggestions.BestMatch({"Config", "01.DMHS"}, ConfigSuggestions.Aliases("SourceSheet"), True))
        Assert.Equal(-1, ConfigSuggestions.BestMatch({"Config", "01.DMHS"}, ConfigSuggestions.Aliases("SourceSheet")))
    End Sub

    <Fact>
    Public Sub Legacy_layout_is_read_and_validation_names_the_first_problem()
        Ui.Run(Sub()
                   ' There is no Config sheet, only _NKTC_Config and DM, so Load reads the older
                   ' layout and reports version 0.
                   Dim wb = Host.NewBook(DiaryHeader)
                   Dim src As Excel.Worksheet = wb.Worksheets(1)
                   src.Name = "0.DMHS"
                   Dim nk As Excel.Worksheet = wb.Worksheets.Add(After:=src)
                   nk.Name = "_NKTC_Config"
                   ' B2, B8 and B13 feed NK.Col_NoiDung, NK.OutputSheetName and PrefixThiCong; the
                   ' empty B8 falls back to "NKTC_KQ".
                   nk.Range("B2").Value = "2"
                   nk.Range("B8").Value = ""
                   nk.Range("B13").Value = "Tiền tố"
                   Dim dm As Excel.Worksheet = wb.Worksheets.Add(After:=nk)
                   dm.Name = "DM"
                   ' DM!O1 feeds DM.PYC, while DM.ColRef, absent here, comes back as "11".
                   dm.Range("O1").Value = "Phiếu yêu cầu"
                   Dim cfg = WorkbookConfig.Load(wb)
                   Assert.Equal(0, cfg.Version)
                   Assert.Equal("0.DMHS", cfg.SourceSheet)
                   Assert.Equal(2, cfg.Number("NK.Col_NoiDung"))
                   Assert.Equal("NKTC_KQ", cfg.Value("NK.OutputSheetName"))
                   Assert.Equal("Tiền tố", cfg.Diary().PrefixThiCong)
                   Assert.True(cfg.Diary().CreateNewSheet)
                   Assert.Equal("Phiếu yêu cầu", cfg.Value("DM.PYC"))
                   Assert.Equal("11", cfg.Value("DM.ColRef"))

                   ' Validate returns only the first problem as text, and Nothing when the config
                   ' passes.
                   Assert.Equal("Chưa chọn hàng tiêu đề hợp lệ.", cfg.Validate(wb, "Nhật ký"))
                   cfg.HeaderRow = 1
                   ' NoiDung came from B2, so Ngày bắt đầu is the first column still unset.
                   Assert.Equal("Chưa cấu hình cột: Ngày bắt đầu", cfg.Validate(wb, "Nhật ký"))
                   For Each k In {"NgayBD", "NgayKT", "NgayNT", "HSE", "IPC"}
                       cfg.Values("NK.Col_" & k) = "3"
                   Next
                   Assert.Null(cfg.Validate(wb, "Nhật ký"))
                   ' "0.dmhs" clashes with the data sheet "0.DMHS", so names are compared without
                   ' regard to case.
                   cfg.Values("NK.OutputSheetName") = "0.dmhs"
                   Assert.Equal("Sheet kết quả phải khác sheet dữ liệu và cấu hình.", cfg.Validate(wb, "Nhật ký"))
                   cfg.Values("NK.CreateNewSheet") = "0"
                   ' With CreateNewSheet off, "A/B" is refused as a sheet name.
                   cfg.Values("NK.OutputSheetName") = "A/B"
                   Assert.Equal("Tên sheet kết quả không hợp lệ.", cfg.Validate(wb, "Nhật ký"))
                   ' This book has DM but no LIST sheet.
                   Assert.Equal("Thiếu sheet mẫu danh mục hoặc sheet tra cứu.", cfg.Validate(wb, "Danh mục"))
                   Assert.Equal("Chưa cấu hình cột: Công tác thí nghiệm", cfg.Validate(wb, "KQTN"))
                   ' A missing source sheet is reported ahead of the invalid output name still set
                   ' above.
                   cfg.SourceSheet = "Missing"
                   Assert.Equal("Chưa chọn sheet dữ liệu hợp lệ.", cfg.Validate(wb, "Nhật ký"))

                   ' Missing configuration: Require tells why and opens Cấu hình chung (cancelled here).
                   Ui.Shown.Clear()
                   ' Require loads from the workbook, where none of the edits above were saved, so
                   ' its first problem is again the header row. It returns Nothing after showing
                   ' the message and the cancelled form.
                   Assert.Null(WorkbookConfig.Require(wb, "Nhật ký"))
                   Assert.StartsWith("Cấu hình chung: Chưa chọn hàng tiêu đề hợp lệ.", Ui.Shown(0))
                   Assert.StartsWith("Cấu hình chung — ", Ui.Shown(1))

                   ' Other data in J:K of Config is never overwritten; a version other than 1 is refused.
                   Dim c As Excel.Worksheet = wb.Worksheets.Add()
                   c.Name = "Config"
                   c.Range("K5").Value = "user data"
                   ' Save is expected to throw rather than write, leaving K5 as it was.
                   Assert.Throws(Of InvalidOperationException)(Sub() WorkbookConfig.Save(wb, cfg, New KCS2ConfigHelper.KCS2ConfigSnapshot()))
                   Assert.Equal("user data", c.Range("K5").Value)
                   ' J1:K1 hold the version key and value; Load accepts 1 but throws on "2".
                   c.Range("J1").Value = "AlviVex.Config.Version"
                   c.Range("K1").Value = "2"
                   Assert.Throws(Of InvalidOperationException)(Function() WorkbookConfig.Load(wb))
               End Sub)
    End Sub

    <Fact>
    Public Sub Ipc_filter_takes_all_lists_and_ranges()
        ' all and ipc are output parameters, filled in on each call.
        Dim all As Boolean, ipc As HashSet(Of Integer) = Nothing
        ' A blank or whitespace-only filter parses and means every IPC.
        Assert.True(NhatKyThiCongHelper.TryParseIpcFilter("  ", all, ipc))
        Assert.True(all)
        Assert.True(NhatKyThiCongHelper.TryParseIpcFilter("1, 3", all, ipc))
        Assert.False(all)
        Assert.Equal({1, 3}, ipc.OrderBy(Function(x) x))
        ' "1-3" adds every number from 1 to 3 inclusive; each case in the loop below fails: a
        ' letter, a reversed range, two dashes, an empty item, a leading minus.
        Assert.True(NhatKyThiCongHelper.TryParseIpcFilter("1-3,5", all, ipc))
        Assert.Equal({1, 2, 3, 5}, ipc.OrderBy(Function(x) x))
        For Each bad In {"a", "3-1", "1-2-3", "1,,2", "-1"}
            Assert.False(NhatKyThiCongHelper.TryParseIpcFilter(bad, all, ipc), bad)
        Next
    End Sub
End Class
