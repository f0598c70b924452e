Imports System.Windows.Forms
Imports BelneLia

Public Class D_CatalogueTests
    ''' <summary>0.DMHS (a block "Phase 1" with green category rows), LIST, the DM template, and the saved configuration.</summary>
    Private Shared Function Book() As Excel.Workbook
        Dim wb = Host.NewBook(
            New Object() {"Mã khối", "Chọn", "Mã tham chiếu", "Tên công tác", "Giá trị PYC", "Giá trị NTCV", "Loại TN", "BB 1", "Mã 1", "Giá trị 1"},
            New Object() {"Phase 1"},
            New Object() {"Móng"},
            New Object() {Nothing, 1, "P1.WA.001", "Đào đất hố móng XX", "05/01/2025", "06/01/2025", "K", "Nghiệm thu cốt thép", "CT", "x"},
            New Object() {Nothing, 0, "P1.WA.009", "Không chọn"},
            New Object() {"Thân"},
            New Object() {Nothing, "1", "P1.WA.002", "Bê tông cột", "07/01/2025", "08/01/2025", "BT"},
            New Object() {Nothing, 1, "P1.WA.003", "Dòng cuối khối (không đọc)"},
            New Object() {Nothing},
            New Object() {"Phase 2"},
            New Object() {Nothing, 1, "P2.WA.001", "Khối khác"})
        Dim src As Excel.Worksheet = wb.Worksheets(1)
        src.Name = "0.DMHS"
        ' Only A3 and A6 get this fill, and the expected DM output has one table for each of these
        ' two rows, Móng and Thân.
        src.Range("A3").Interior.Color = 6750054
        src.Range("A6").Interior.Color = 6750054
        Dim list As Excel.Worksheet = wb.Worksheets.Add(After:=src)
        list.Name = "LIST"
        list.Range("C1").Value = "CT" : list.Range("E1").Value = ".CL01"
        Dim dm As Excel.Worksheet = wb.Worksheets.Add(After:=list)
        dm.Name = "DM"
        dm.Range("A1").Value = "DANH MỤC HỒ SƠ" : dm.Range("H1").Value = "Phase 1"
        dm.Range("B2").Formula = "=H1"
        dm.Range("A5").Value = "STT" : dm.Range("B5").Value = "Nội dung"
        Dim cfg = WorkbookConfig.Load(wb)
        cfg.SourceSheet = "0.DMHS" : cfg.HeaderRow = 1
        ' Column numbers are 1-based and follow the header above. RemoveText " XX" is what turns
        ' "Đào đất hố móng XX" into "Đào đất hố móng". TestType1 and TestType2 pair the codes K
        ' and BT with the TNdoK and TNbt titles.
        Dim values As New Dictionary(Of String, String) From {
            {"ColMaKhoi", "1"}, {"ColDieuKien", "2"}, {"ColRef", "3"}, {"ColTen", "4"}, {"ColPYCValue", "5"}, {"ColNTCVValue", "6"},
            {"ColTestType", "7"}, {"ColNguonLast", "7"}, {"BB1", "8"}, {"Ma1", "9"}, {"GiaTri1", "10"},
            {"PYC", "Phiếu yêu cầu"}, {"NTCV", "Biên bản NTCV"}, {"RemoveText", " XX"}, {"ChecklistPrefix", "Biên bản "},
            {"TNdoK", "Thí nghiệm độ K"}, {"TNbt", "Thí nghiệm bê tông"}, {"Matbang", "Mặt bằng"}, {"TestType1", "K"}, {"TestType2", "BT"},
            {"TestType3", "-"}, {"TestType4", "-"}, {"TestType5", "-"}}
        ' BB2–BB7, Ma2–Ma7 and GiaTri2–GiaTri7 all point at column 11, past the ten header
        ' columns, so only group 1 (BB 1, Mã 1, Giá trị 1) has data to give a checklist row.
        For i = 2 To 7
            For Each k In {"BB", "Ma", "GiaTri"}
                values(k & i) = "11"
            Next
        Next
        For Each kv In values
            ' Every setting is stored under a "DM." prefix, the same key form that
            ' cfg.Value("DM.PYC") reads in D_ConfigTests.
            cfg.Values("DM." & kv.Key) = kv.Value
        Next
        WorkbookConfig.Save(wb, cfg, New KCS2ConfigHelper.KCS2ConfigSnapshot())
        src.Activate()
        Return wb
    End Function

    ''' <summary>
    ''' Joins columns A–D of row r with "|", with empty cells as empty text, so a whole output row
    ''' is compared as one string such as "|Phiếu yêu cầu|P1.WIR.001|05/01/2025".
    ''' </summary>
    Private Shared Function Row(ws As Excel.Worksheet, r As Integer) As String
        Return String.Join("|", Enumerable.Range(1, 4).Select(Function(c) Convert.ToString(ws.Cells(r, c).Value)))
    End Function

    <Fact>
    Public Sub Tao_danh_muc_builds_one_table_per_category()
        Ui.Run(Sub()
                   Dim wb = Book()
                   Ui.AnswerWith(DialogResult.OK) ' the block code: H1 of DM, "Phase 1"
                   Host.Click("Button2")
                   Dim dm As Excel.Worksheet = wb.Worksheets("DM")
                   ' Worked row 4: the PYC reference P1.WIR.001 is P1.WA.001 with WA replaced and
                   ' takes the Giá trị PYC date. The checklist row joins ChecklistPrefix with BB 1
                   ' in lower case, and its reference adds ".CL01", which LIST row 1 pairs with
                   ' the Mã 1 code CT. Its value "x" comes from Giá trị 1, and test type K gives
                   ' "Thí nghiệm độ K".
                   Assert.Equal({"1|Đào đất hố móng||", "|Phiếu yêu cầu|P1.WIR.001|05/01/2025", "|Biên bản NTCV|P1.WA.001|06/01/2025",
                                 "|Biên bản nghiệm thu cốt thép|P1.WA.001.CL01|x", "|Thí nghiệm độ K||", "|Mặt bằng||"},
                                Enumerable.Range(6, 6).Select(Function(r) Row(dm, r)))
                   ' The second category: a page break, the template header copied (row-2 formulas kept on H1), then its table.
                   Assert.Equal("DANH MỤC HỒ SƠ", dm.Range("A12").Value)
                   ' The template's "=H1" in B2 is expected back as "=$H$1" one row below the
                   ' copied title, so the copied header still reads the block code in H1.
                   Assert.Equal("=$H$1", dm.Range("B13").Formula)
                   ' 11 is the last row of the first table (rows 6–11); the copied header starts
                   ' at row 12.
                   Assert.Contains(11, dm.Xl.PageSetup.RowBreaks)
                   ' Thân has test type BT and no BB 1, so its table has no checklist row and its
                   ' last line, row 21, is also the print area's last row.
                   Assert.Equal({"1|Bê tông cột||", "|Phiếu yêu cầu|P1.WIR.002|07/01/2025", "|Biên bản NTCV|P1.WA.002|08/01/2025",
                                 "|Thí nghiệm bê tông||", "|Mặt bằng||", "|||"},
                                Enumerable.Range(17, 6).Select(Function(r) Row(dm, r)))
                   ' The NTCV date goes beside each item; the print area covers the tables.
                   Assert.Equal("06/01/2025", dm.Range("H6").Value)
                   Assert.Equal("08/01/2025", dm.Range("H17").Value)
                   Assert.Equal("$A$1:$F$21", dm.PageSetup.PrintArea)
                   Assert.True(CBool(dm.Range("A6").Font.Bold))
                   ' The two items counted are rows 4 and 7; row 5 (Chọn 0) and row 8 (the last
                   ' row of the block) are not.
                   Assert.Equal("Hoàn thành! Đã tạo 2 công tác trong 2 danh mục.", Host.App().StatusBar)
               End Sub)
    End Sub

    <Fact>
    Public Sub Tao_danh_muc_explains_a_missing_block_category_or_selection()
        Ui.Run(Sub()
                   Dim wb = Book()
                   Dim src As Excel.Worksheet = wb.Worksheets("0.DMHS")
                   ' Queues a handler for the next prompt that types the given block code into its
                   ' first TextBox and presses OK.
                   Dim answer = Sub(code As String) Ui.Answer(Sub(f)
                                                                 Ui.AllControls(f).OfType(Of TextBox)().First().Text = code
                                                                 Ui.Press(f, DialogResult.OK)
                                                             End Sub)
                   ' Indexes count from this test's first entry. Messages are read at 1, 3 and 5,
                   ' so each click is expected to add its prompt and then its message.
                   Ui.Shown.Clear()
                   answer("Phase 9")
                   Host.Click("Button2")
                   ' No coloured row lies under Phase 2, so its only item has no category.
                   answer("Phase 2")
                   Host.Click("Button2")
                   ' B4 = 0 and B7 = "x" leave no selected row that is read in Phase 1, since B8
                   ' is the block's last row.
                   src.Range("B4").Value = 0 : src.Range("B7").Value = "x"
                   answer("Phase 1")
                   Host.Click("Button2")
                   Assert.Contains("Không tìm thấy mã khối ""Phase 9""", Ui.Shown(1))
                   Assert.Contains("Không tìm thấy danh mục", Ui.Shown(3))
                   Assert.Contains("Không có dòng nào có cột điều kiện", Ui.Shown(5))
                   ' None of the three failed runs may write a table into DM.
                   Assert.Null(CType(wb.Worksheets("DM"), Excel.Worksheet).Range("A6").Value)
               End Sub)
    End Sub
End Class
