Imports System.IO
Imports System.Windows.Forms
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports BelneLia

Public Class F_KcsTests
    ''' <summary>An empty folder under the temp folder.</summary>
    Friend Shared Function Fresh(name As String) As String
        ' Any earlier folder of that name is deleted with its contents first, so the output counts
        ' start from nothing.
        Dim folder = Path.Combine(Path.GetTempPath(), name)
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' A saved KCS workbook: DMHS (records, condition "Trạng thái" = "Đạt"), PYC, BBNT, checklist CL1
    ''' (rows kept by "x" in A1:A6) and Config; A01's checklist-9 PDF HS01.pdf beside it.
    ''' </summary>
    Friend Shared Function KcsBook(folder As String) As Excel.Workbook
        ' A01 is "Đạt" with checklist CL1; A02 is "Chưa"; A03 is " đạt " with checklist "0" and a
        ' text date. 45000 and 45001 are date serials, read back as 15/03/2023 and 16/03/2023 in
        ' the scan test.
        Dim wb = Host.NewBook(
            New Object() {"Mã", "Ngày NT", "Trạng thái", "Tên C", "Checklist 1", "Ngày CL1", "CL9 PDF", "Công tác"},
            New Object() {"A01", 45000, "Đạt", "Cốt thép", "CL1", 45001, "HS01", "Đổ bê tông"},
            New Object() {"A02", 45000, "Chưa", "", "CL1", 45001, "", ""},
            New Object() {"A03", "12/05/2024", " đạt ", "", "0", "", "", ""})
        CType(wb.Worksheets(1), Excel.Worksheet).Name = "DMHS"
        ' Each array alternates cell address and value. In Config, B5 is the output folder
        ' (OutFiles reads it), B6 and D6 give the A1:A6 range and its marker "x", E1 and E2 the
        ' condition value and title, and the G cells the column titles.
        Dim cells As New Dictionary(Of String, Object()) From {
            {"PYC", {"A1", "Phiếu", "B1", "=I1"}},
            {"BBNT", {"A1", "Biên bản", "A28", "Dòng 28"}},
            {"CL1", {"A1", "x", "A4", "x", "A6", "x", "B2", "ẩn"}},
            {"Config", {"B1", "DMHS", "B2", "PYC", "B3", "BBNT", "B5", Path.Combine(folder, "out"), "B6", "A1:A6", "D6", "x",
                        "E1", "Đạt", "E2", "Trạng thái", "H1", 1, "G1", "Checklist 1", "G9", "CL9 PDF", "G10", "Công tác",
                        "I1", "CL1", "J1", "AlviVex.Config.Version", "K1", 1}}}
        ' Each sheet is added after the current last one, in dictionary order.
        For Each kv In cells
            Dim ws As Excel.Worksheet = wb.Worksheets.Add(After:=wb.Worksheets(wb.Worksheets.Count))
            ws.Name = kv.Key
            For i = 0 To kv.Value.Length - 1 Step 2
                ws.Range(kv.Value(i)).Value = kv.Value(i + 1)
            Next
        Next
        ' Saving in the folder puts HS01.pdf, written next, beside kcs.xlsx, where the scan looks
        ' for it first.
        wb.SaveAs(Path.Combine(folder, "kcs.xlsx"))
        FormPdf(Path.Combine(folder, "HS01.pdf"))
        CType(wb.Worksheets(1), Excel.Worksheet).Activate()
        Return wb
    End Function

    ''' <summary>A one-page PDF with an empty text field Cong_tac_NT.</summary>
    Friend Shared Sub FormPdf(file As String)
        ' Builds the form by hand: a text-field widget dictionary, listed both in the page's
        ' /Annots and in the /Fields of an /AcroForm dictionary that the catalog points to.
        Using doc As New PdfDocument()
            Dim page = doc.AddPage()
            Dim field As New PdfDictionary(doc)
            field.Elements("/FT") = New PdfName("/Tx")
            field.Elements("/T") = New PdfString("Cong_tac_NT")
            field.Elements("/Subtype") = New PdfName("/Widget")
            ' The field's rectangle in page units: x 50–300, y 700–720.
            field.Elements("/Rect") = New PdfArray(doc, New PdfInteger(50), New PdfInteger(700), New PdfInteger(300), New PdfInteger(720))
            doc.Internals.AddObject(field)
            page.Elements("/Annots") = New PdfArray(doc, field.Reference)
            Dim form As New PdfDictionary(doc)
            form.Elements("/Fields") = New PdfArray(doc, field.Reference)
            doc.Internals.AddObject(form)
            doc.Internals.Catalog.Elements("/AcroForm") = form.Reference
            doc.Save(file)
        End Using
    End Sub

    Friend Shared Function Pages(file As String) As Integer
        ' Import mode is enough to read the page count.
        Using doc = PdfReader.Open(file, PdfDocumentOpenMode.Import)
            Return doc.PageCount
        End Using
    End Function

    Friend Shared Function OutFiles(folder As String) As String()
        ' Returns the bare file names in "out", sorted, so tests can compare them by position.
        Return Directory.GetFiles(Path.Combine(folder, "out")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    <Fact>
    Public Sub Print_KCS_exports_the_checked_records_and_the_merged_set()
        Ui.Run(Sub()
                   Dim folder = Fresh("F_print")
                   Dim wb = KcsBook(folder)
                   Ui.Answer(Sub(f)
                                 Dim p = CType(f, Frm_KCS2_Preview)
                                 ' Two records: A01 with CL1, and A03 with no checklist.
                                 Assert.Equal("Đã chọn: 2 hồ sơ · 1 checklist", p.lblCount.Text)
                                 ' Node 1 is A03, so only A01 is exported.
                                 p.tvItems.Nodes(1).Checked = False
                                 p.chkMerge.Checked = True
                                 p.btnExport.PerformClick()
                             End Sub)
                   Host.Click("But_PrintKCS2")
                   Dim files = OutFiles(folder)
                   Assert.Equal("01. A01.pdf", files(0))
                   Assert.Equal(2, files.Length)
                   Assert.StartsWith("AlviVex_SET_", files(1))
                   ' The merged set is expected to have exactly one page more than A01's own PDF.
                   Assert.Equal(Pages(Path.Combine(folder, "out", files(0))) + 1, Pages(Path.Combine(folder, "out", files(1))))
                   ' A one-sheet PDF right after a sheet group holds its own sheet only.
                   Dim config = KcsExportService.LoadConfig(wb)
                   ' Each call scans afresh and gives new items, so adding BBNT to one item or
                   ' changing another's code does not touch the others.
                   Dim group = KcsExportService.ScanForPreviewItems(config)(0)
                   group.SheetNames.Add("BBNT")
                   Dim slash = KcsExportService.ScanForPreviewItems(config)(0)
                   slash.Code = "A/01"
                   ' The output names 02. and 03. follow each item's position in this list; no
                   ' merged set is made.
                   KcsExportService.RunBatchProcess({group, KcsExportService.ScanForPreviewItems(config)(0), slash}.ToList(), config, False, KcsExportService.PrintScope.OnlyChecklist)
                   Assert.Equal(1, Pages(Path.Combine(folder, "out", "02. A01.pdf")))
                   Assert.True(File.Exists(Path.Combine(folder, "out", "03. A_01.pdf"))) ' a code's slash is no folder
               End Sub)
    End Sub

    <Fact>
    Public Sub In_hang_loat_lists_hides_rows_of_a_record_and_prints_with_error_tag_and_versions()
        Ui.Run(Sub()
                   Dim folder = Fresh("F_batch")
                   Dim wb = KcsBook(folder)
                   Dim cl1 As Excel.Worksheet = wb.Worksheets("CL1")
                   ' The "#Name" text in Q19 is expected to make HideRow report an error, which
                   ' tags A01's PDFs with "[Lỗi]"; A03 has no checklist, so its PDFs stay
                   ' untagged.
                   cl1.Range("Q19").Value = "#Name range không tồn tại"
                   Host.Click("But_PrintKCS")
                   Dim f = Frm_Inhangloat.Instance
                   ' Lets the form finish loading its list before it is read.
                   Ui.Pump(300)
                   Assert.Equal(2, f.lstItems.CheckedItems.Count)
                   f.lstItems.SelectedIndex = 0
                   f.HideSelected()
                   Assert.StartsWith("Lỗi HideRow", Ui.Shown.Last())
                   ' Rows 2, 3 and 5 have no "x" in A1:A6 and are hidden.
                   Assert.Equal({False, True, True, False, True, False}, Enumerable.Range(1, 6).Select(Function(r) cl1.Xl.Row(r).IsHidden))
                   f.PrintChecked()
                   ' The second print writes alongside the first with a "_v1" suffix instead of
                   ' overwriting.
                   f.PrintChecked()
                   Assert.Equal({"01. [Lỗi] A01.pdf", "01. [Lỗi] A01_v1.pdf", "02. A03.pdf", "02. A03_v1.pdf"}, OutFiles(folder))
                   f.Close()
                   ' Once the form is closed, Instance gives a new form rather than the closed
                   ' one.
                   Assert.NotSame(f, Frm_Inhangloat.Instance)
               End Sub)
    End Sub

    <Fact>
    Public Sub Records_are_chosen_by_the_condition_column_with_their_checklists()
        Ui.Run(Sub()
                   Dim folder = Fresh("F_scan")
                   Dim config = KcsExportService.LoadConfig(KcsBook(folder))
                   Dim items = KcsExportService.ScanForPreviewItems(config)
                   ' A02 ("Chưa") drops out, while A03's " đạt " still meets the condition despite
                   ' spaces and case.
                   Assert.Equal({"A01", "A03"}, items.Select(Function(i) i.Code))
                   Dim a = items(0)
                   Assert.Equal({"15/03/2023", "16/03/2023", "Cốt thép", "Đổ bê tông"}, {a.DateValue, a.SheetDates("CL1"), a.TenC("CL1"), a.CongTacNtValue})
                   Assert.Equal({"CL1"}, a.SheetNames)
                   Assert.Equal(Path.Combine(folder, "HS01.pdf"), a.Checklist9PdfPath)
                   ' A03's text date is kept as written, and its checklist "0" gives no sheets.
                   Assert.Equal("12/05/2024", items(1).DateValue)
                   Assert.Empty(items(1).SheetNames)
                   ' Not beside the workbook: in a folder of its name; nowhere: none.
                   Directory.CreateDirectory(Path.Combine(folder, "HS01"))
                   File.Move(Path.Combine(folder, "HS01.pdf"), Path.Combine(folder, "HS01", "HS01.pdf"))
                   Assert.Equal(Path.Combine(folder, "HS01", "HS01.pdf"), KcsExportService.ScanForPreviewItems(config)(0).Checklist9PdfPath)
                   File.Delete(Path.Combine(folder, "HS01", "HS01.pdf"))
                   Assert.Equal("", KcsExportService.ScanForPreviewItems(config)(0).Checklist9PdfPath)
                   ' With a condition title no header has, the scan returns nothing and shows a
                   ' message.
                   config.ConditionTitle = "Không có"
                   Assert.Empty(KcsExportService.ScanForPreviewItems(config))
                   Assert.StartsWith(": Không tìm thấy cột điều kiện", Ui.Shown.Last())
               End Sub)
    End Sub

    <Fact>
    Public Sub Rows_without_the_marker_are_hidden_whatever_the_list_separator()
        Ui.Run(Sub()
                   Dim wb = KcsBook(Fresh("F_hide"))
                   Dim config = KcsExportService.LoadConfig(wb)
                   Dim cl1 As Excel.Worksheet = wb.Worksheets("CL1")
                   ' "có X" must still count as the marker "x", so case is ignored and the marker
                   ' only needs to appear in the cell.
                   cl1.Range("A4").Value = "có X"
                   Dim culture = Threading.Thread.CurrentThread.CurrentCulture
                   Try
                       ' The two cultures use different list separators; HideRow must give the
                       ' same rows under each.
                       For Each name In {"en-US", "de-DE"}
                           Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo(name)
                           cl1.Rows.Hidden = False
                           Assert.Empty(KcsExportService.HideRow(Host.App(), wb, New List(Of String) From {"CL1"}, config))
                           Assert.Equal({False, True, True, False, True, False}, Enumerable.Range(1, 6).Select(Function(r) cl1.Xl.Row(r).IsHidden))
                       Next
                   Finally
                       ' The thread culture is put back even when an assertion fails, so later
                       ' tests are not affected.
                       Threading.Thread.CurrentThread.CurrentCulture = culture
                   End Try
                   ' With an empty marker, row 2, hidden by the loop, must be shown again.
                   config.HideMarker = ""
                   KcsExportService.HideRow(Host.App(), wb, New List(Of String) From {"CL1"}, config)
                   Assert.False(cl1.Xl.Row(2).IsHidden)
               End Sub)
    End Sub

    <Fact>
    Public Sub The_Cong_tac_NT_field_is_filled_in_a_copy()
        Ui.Run(Sub() Host.App())
        Dim folder = Fresh("F_form")
        Dim src = Path.Combine(folder, "cl9.pdf"), out = Path.Combine(folder, "filled.pdf")
        FormPdf(src)
        ' The field name is matched without regard to case; the filled copy goes to out.
        Assert.True(PdfFormHelper.FillAcroFormField(src, "cong_tac_nt", "Đổ bê tông", out))
        Using doc = PdfReader.Open(out, PdfDocumentOpenMode.Import)
            Assert.Equal("Đổ bê tông", CType(doc.AcroForm.Fields("Cong_tac_NT"), PdfSharp.Pdf.AcroForms.PdfTextField).Text)
        End Using
        ' An unknown field name and a missing source file both give False.
        Assert.False(PdfFormHelper.FillAcroFormField(src, "Khac", "x", out))
        Assert.False(PdfFormHelper.FillAcroFormField(Path.Combine(folder, "none.pdf"), "Cong_tac_NT", "x", out))
    End Sub

    <Fact>
    Public Sub Preview_keeps_checks_locks_checklists_by_scope_and_shows_html()
        Ui.Run(Sub()
                   Dim config = KcsExportService.LoadConfig(KcsBook(Fresh("F_preview")))
                   Using p As New Frm_KCS2_Preview(KcsExportService.ScanForPreviewItems(config), config)
                       p.Show()
                       Dim child = p.tvItems.Nodes(0).Nodes(0)
                       Assert.Equal("CL1 - Cốt thép - 16/03/2023", child.Text)
                       ' Switching chkName off rebuilds the node text without the name, yet the
                       ' unchecked state is kept.
                       child.Checked = False
                       p.chkName.Checked = False
                       child = p.tvItems.Nodes(0).Nodes(0)
                       Assert.Equal({"CL1 - 16/03/2023", "False"}, {child.Text, child.Checked.ToString()})
                       ' Under OnlySheet2 the checklist nodes are locked: checking one is undone.
                       p.cboScope.SelectedIndex = KcsExportService.PrintScope.OnlySheet2
                       p.tvItems.Nodes(0).Nodes(0).Checked = True
                       Assert.False(p.tvItems.Nodes(0).Nodes(0).Checked)
                       p.tvItems.SelectedNode = p.tvItems.Nodes(0)
                       ' Selecting a record node writes the HTML preview to a local file, which
                       ' webPreview shows.
                       Dim html = File.ReadAllText(p.webPreview.Source.LocalPath)
                       Assert.Contains("<td>A01</td>", html)
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub Dung_stops_the_batch_keeps_its_PDFs_and_merges_nothing()
        Ui.Run(Sub()
                   Dim folder = Fresh("F_stop")
                   Dim config = KcsExportService.LoadConfig(KcsBook(folder))
                   Dim items = KcsExportService.ScanForPreviewItems(config)
                   ' Eleven copies of the scanned items in all, so the run outlasts several timer
                   ' ticks.
                   items.AddRange(Enumerable.Repeat(items, 10).SelectMany(Function(x) x).ToList()) ' long enough for the stop timer to tick
                   ' Every 10 ms the timer clicks Dừng on any open progress form.
                   Dim stopper As New Timer With {.Interval = 10}
                   AddHandler stopper.Tick, Sub()
                                                For Each f In Application.OpenForms.OfType(Of Frm_KCS2_Progress)()
                                                    Ui.AllControls(f).OfType(Of Button)().First(Function(b) b.Text = "Dừng").PerformClick()
                                                Next
                                            End Sub
                   stopper.Start()
                   ' Merging is on, so the assertions check that a stopped run leaves out the set
                   ' file.
                   KcsExportService.RunBatchProcess(items, config, True, KcsExportService.PrintScope.OnlySheet2)
                   stopper.Dispose()
                   Assert.StartsWith("Print KCS: Đã dừng xuất KCS", Ui.Shown.Last())
                   Assert.True(OutFiles(folder).Length < items.Count)
                   Assert.DoesNotContain(OutFiles(folder), Function(f) f.StartsWith("AlviVex_SET_"))
               End Sub)
    End Sub
End Class
