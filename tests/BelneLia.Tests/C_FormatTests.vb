Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Each test builds a book, selects cells, clicks a ribbon button through Host.Click and then
''' checks values, formats or the messages collected in Ui.Shown.
''' </summary>
Public Class C_FormatTests
    <Fact>
    Public Sub Text_case_four_kinds_skip_formulas()
        Ui.Run(Sub()
                   ' A2 holds a formula that yields text. Its formula must survive every case
                   ' button untouched.
                   Dim ws = Sheet1(Host.NewBook(New Object() {"hà NỘI việt nam"}, New Object() {"=""abc"""}))
                   ws.Range("A1:A2").Select()
                   Dim results As New List(Of Object)
                   ' The four buttons act on the same cell in turn, each starting from the
                   ' previous result. This gives all caps, all lower case, only the first letter
                   ' capital, and then every word capitalised.
                   For Each b In {"ButTxt_Up", "ButTxt_Nor", "ButTxt_Pro", "ButTxt_Pro2"}
                       Host.Click(b)
                       results.Add(ws.Range("A1").Value)
                   Next
                   Assert.Equal({"HÀ NỘI VIỆT NAM", "hà nội việt nam", "Hà nội việt nam", "Hà Nội Việt Nam"}, results)
                   Assert.Equal("=""abc""", ws.Range("A2").Formula)
               End Sub)
    End Sub

    <Fact>
    Public Sub Center_across_merge_by_row_and_merge_toggle()
        Ui.Run(Sub()
                   Dim ws = Sheet1(Host.NewBook(New Object() {"a", "b", "c"}, New Object() {1, 2, 3}))
                   ws.Range("A1:C1").Select()
                   Host.Click("But_Across")
                   ' Centre-across is checked on B1, a cell other than the first, and vertical
                   ' centring is set as well.
                   Assert.Equal(CInt(XlHAlign.xlHAlignCenterAcrossSelection), ws.Range("B1").HorizontalAlignment)
                   Assert.Equal(CInt(XlVAlign.xlVAlignCenter), ws.Range("C1").VerticalAlignment)

                   ws.Range("A1:C2").Select()
                   ' Each row of the two-row selection is merged on its own and keeps its left
                   ' value. The merged ranges are read from the ClosedXML workbook and sorted, so
                   ' their order does not matter.
                   Host.Click("But_MergeRow")
                   Assert.Equal({"A1:C1", "A2:C2"}, ws.Xl.MergedRanges.Select(Function(m) m.RangeAddress.ToStringRelative()).OrderBy(Function(s) s).ToArray())
                   Assert.Equal("a", ws.Range("A1").Value)
                   ws.Range("A1:C2").UnMerge()
                   ws.Range("B1:C1").Value = "b"

                   ws.Range("A1:C1").Select()
                   ' Merging joins the non-empty texts with single spaces, giving "a b b" once
                   ' B1:C1 hold "b". A second click on the already merged range unmerges it.
                   Host.Click("But_Merge")
                   Assert.True(CBool(ws.Range("A1:C1").MergeCells))
                   Assert.Equal("a b b", ws.Range("A1").Value)
                   Host.Click("But_Merge")
                   Assert.False(CBool(ws.Range("A1:C1").MergeCells))
                   ' The Cancel answer is queued before the click. A2:B2 is already merged, so
                   ' centre-across shows a message about the merged area instead of acting.
                   Ui.AnswerWith(DialogResult.Cancel)
                   ws.Range("A2:B2").Merge()
                   ws.Range("A2:B2").Select()
                   Host.Click("But_Across")
                   Assert.Contains("Vùng đang được gộp", LastShown())
               End Sub)
    End Sub

    <Fact>
    Public Sub Swap_values_formats_and_both()
        Ui.Run(Sub()
                   Dim ws = Sheet1(Host.NewBook(New Object() {1, Nothing, "=2*10"}, New Object() {1500000, Nothing, 20}))
                   Dim app = Host.App()
                   ws.Range("A1").Font.Bold = True
                   ' The two areas hold two cells each. sBut_swap moves formulas and values but
                   ' not formatting, so bold stays on A1 and the moved 1500000 is still a number
                   ' in C2.
                   app.Union(ws.Range("A1:A2"), ws.Range("C1:C2")).Select()
                   Host.Click("sBut_swap")
                   Assert.Equal({"=2*10", "20", "1", "1500000"}, {ws.Range("A1").Formula, ws.Range("A2").Formula, ws.Range("C1").Formula, ws.Range("C2").Formula})
                   Assert.IsType(Of Double)(ws.Range("C2").Value)
                   Assert.True(CBool(ws.Range("A1").Font.Bold))
                   ' But_swap then swaps only the formats, moving bold from A1 to C1. The workbook
                   ' is left with its single sheet.
                   Host.Click("But_swap")
                   Assert.Equal({False, True}, {CBool(ws.Range("A1").Font.Bold), CBool(ws.Range("C1").Font.Bold)})
                   Assert.Equal(1, ws.Parent.Worksheets.Count)
                   ' One rectangle two columns wide is treated as two side-by-side areas. A1 and
                   ' B1 trade contents, and the sheet stays active.
                   ws.Range("A1:B2").Select() ' two columns side by side
                   Host.Click("But_VaF")
                   Assert.Equal({"", "=2*10"}, {ws.Range("A1").Formula, ws.Range("B1").Formula})
                   Assert.Same(ws, app.ActiveSheet)
               End Sub)
    End Sub

    <Fact>
    Public Sub Swap_needs_two_areas_of_equal_count_not_overlapping()
        Ui.Run(Sub()
                   Dim ws = Sheet1(Host.NewBook(New Object() {1, 2, 3}, New Object() {4, 5, 6}, New Object() {7, 8, 9}))
                   Dim app = Host.App()
                   ' Each selection breaks one rule: three areas, a single area, areas of 2 and 3
                   ' cells, and areas overlapping at B2. The last four messages are checked in
                   ' that order, and A1 still holds 1.
                   For Each sel In {app.Union(ws.Range("A1"), ws.Range("B1"), ws.Range("C1")), ws.Range("A1:C3"),
                                    app.Union(ws.Range("A1:A2"), ws.Range("C1:C3")), app.Union(ws.Range("A1:B2"), ws.Range("B2:C3"))}
                       sel.Select()
                       Host.Click("sBut_swap")
                   Next
                   Assert.Contains("Vui lòng chọn đúng 2 vùng", Ui.Shown(Ui.Shown.Count - 4))
                   Assert.Contains("Vui lòng chọn đúng 2 vùng", Ui.Shown(Ui.Shown.Count - 3))
                   Assert.Contains("không cùng số ô", Ui.Shown(Ui.Shown.Count - 2))
                   Assert.Contains("chồng lấn", LastShown())
                   Assert.Equal(1.0, ws.Range("A1").Value)
               End Sub)
    End Sub

    <Fact>
    Public Sub Page_setup_a4_margins()
        Ui.Run(Sub()
                   Dim ws = Sheet1(Host.NewBook(New Object() {1}))
                   Host.Click("But_SetPage")
                   ' A4 paper, the margins and a scale of 100 are read back from the ClosedXML
                   ' page setup.
                   Assert.Equal(ClosedXML.Excel.XLPaperSize.A4Paper, ws.Xl.PageSetup.PaperSize)
                   Assert.Equal({0.3, 0.2, 0.25, 0.0}, {ws.Xl.PageSetup.Margins.Left, ws.Xl.PageSetup.Margins.Right, ws.Xl.PageSetup.Margins.Top, ws.Xl.PageSetup.Margins.Header})
                   Assert.Equal(100, ws.Xl.PageSetup.Scale)
               End Sub)
    End Sub
End Class
