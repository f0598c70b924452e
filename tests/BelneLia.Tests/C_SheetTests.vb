Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' The sheet, row, column and name buttons raise confirmation and input dialogs. Answers queued
''' with Ui.AnswerWith and Reply before each click decide how those dialogs are answered.
''' </summary>
Public Class C_SheetTests
    <Fact>
    Public Sub Sheets_hide_unhide_and_delete_the_others()
        Ui.Run(Sub()
                   Dim wb = Host.NewBook(New Object() {1})
                   wb.Worksheets.Add(After:=wb.Worksheets(1))
                   wb.Worksheets.Add(After:=wb.Worksheets(2))
                   Dim keep As Worksheet = wb.Worksheets(2)
                   keep.Activate()
                   ' With the middle sheet active, hiding leaves only that sheet visible. Deleting
                   ' the others later keeps that same sheet object as the sole sheet.
                   Host.Click("ButSh_Hide")
                   Assert.Equal({XlSheetVisibility.xlSheetHidden, XlSheetVisibility.xlSheetVisible, XlSheetVisibility.xlSheetHidden},
                                wb.Worksheets.Cast(Of Worksheet)().Select(Function(w) w.Visible).ToArray())
                   Host.Click("ButSh_Unhide")
                   Assert.All(wb.Worksheets.Cast(Of Worksheet)(), Sub(w) Assert.Equal(XlSheetVisibility.xlSheetVisible, w.Visible))
                   Host.Click("ButSh_Del")
                   Assert.Equal(1, wb.Worksheets.Count)
                   Assert.Same(keep, wb.Worksheets(1))
               End Sub)
    End Sub

    <Fact>
    Public Sub Hidden_rows_and_columns_unhide_and_delete_from_the_back()
        Ui.Run(Sub()
                   Dim ws = Sheet1(Host.NewBook(New Object() {1, 2, 3, 4, 5, 6}, New Object() {2}, New Object() {3}, New Object() {4}, New Object() {5}, New Object() {6}))
                   ws.Range("2:3").Hidden = True
                   ws.Range("B:C").EntireColumn.Hidden = True
                   ' Rows 2 to 3 and columns B to C are hidden, and the two unhide buttons must
                   ' restore every one of them.
                   Host.Click("ButSh_UnRow")
                   Host.Click("ButSh_UnCol")
                   Assert.False(CBool(ws.Range("1:6").Hidden))
                   Assert.False(CBool(ws.Range("A:F").EntireColumn.Hidden))

                   ws.Range("2:3").Hidden = True
                   ws.Range("5:5").Hidden = True
                   ws.Range("B:C").EntireColumn.Hidden = True
                   ws.Range("E:E").EntireColumn.Hidden = True
                   ws.Range("A1").Select()
                   Ui.AnswerWith(DialogResult.Yes)
                   ' Rows 2, 3 and 5 are hidden, so the confirmation reports 3. After Yes, rows
                   ' holding 1, 4 and 6 close up into A1:A3 and A4 is empty.
                   Host.Click("ButSh_DelHiddenRow")
                   Assert.Contains("Tìm thấy 3 dòng", LastShown())
                   Assert.Equal({1.0, 4.0, 6.0, Nothing}, {ws.Range("A1").Value, ws.Range("A2").Value, ws.Range("A3").Value, ws.Range("A4").Value})
                   ' No cancels the column deletion, leaving B1 unchanged. Yes then removes
                   ' columns B, C and E, so 1, 4 and 6 land in A1 to C1 and no column is left
                   ' hidden.
                   Ui.AnswerWith(DialogResult.No)
                   Host.Click("ButSh_DelHiddenCol")
                   Assert.Equal(2.0, ws.Range("B1").Value)
                   Ui.AnswerWith(DialogResult.Yes)
                   Host.Click("ButSh_DelHiddenCol")
                   Assert.Equal({1.0, 4.0, 6.0}, {ws.Range("A1").Value, ws.Range("B1").Value, ws.Range("C1").Value})
                   Assert.False(CBool(ws.Range("A:F").EntireColumn.Hidden))
               End Sub)
    End Sub

    <Fact>
    Public Sub Names_unhide_delete_hidden_and_broken()
        Ui.Run(Sub()
                   Dim wb = Host.NewBook(New Object() {1})
                   wb.Names.Add("ok", "=Sheet1!$A$1")
                   ' The third argument false adds "an" as a hidden name. "loi" refers to #REF!
                   ' and "na" to #N/A, the two broken kinds.
                   wb.Names.Add("an", "=Sheet1!$A$1", False)
                   wb.Names.Add("loi", "=#REF!")
                   wb.Names.Add("na", "=#N/A")
                   Dim names = Function() wb.Names.Cast(Of Name)().Select(Function(n) n.Name).OrderBy(Function(s) s).ToArray()

                   Ui.AnswerWith(DialogResult.Yes)
                   ' After Yes, only the hidden name "an" is deleted, and the three visible names
                   ' stay.
                   Host.Click("ButName_DelHide")
                   Assert.Equal({"loi", "na", "ok"}, names())
                   wb.Names.Add("an", "=Sheet1!$A$1", False)
                   Host.Click("ButName_Unhide")
                   Assert.True(wb.Names.Item("an").Visible)

                   Host.Click("ButName_Del") ' no answer: No
                   ' The confirmation lists each broken name on a "- name" line. Without a Yes
                   ' nothing is deleted, so the count stays 4. With Yes, both the #REF! and #N/A
                   ' names go.
                   Assert.Contains("- loi", LastShown())
                   Assert.Equal(4, wb.Names.Count)
                   Ui.AnswerWith(DialogResult.Yes)
                   Host.Click("ButName_Del")
                   Assert.Equal({"an", "ok"}, names())
               End Sub)
    End Sub

    <Fact>
    Public Sub Name_manager_adds_edits_and_deletes()
        Ui.Run(Sub()
                   Dim wb = Host.NewBook(New Object() {1, 2})
                   ' The name manager is a single, non-modal form. Its first text box takes the
                   ' name and its second the reference.
                   Host.Click("But_CreNames")
                   Dim f = BelneLia.FrmNameManager.Instance
                   Assert.True(f.Visible)
                   Dim boxes = Ui.AllControls(f).OfType(Of TextBox)().ToList()
                   Dim press = Sub(t As String) Ui.AllControls(f).OfType(Of Button)().First(Function(b) b.Text = t).PerformClick()
                   ' The reference is typed without a leading "=", and the stored RefersTo gains
                   ' one.
                   boxes(0).Text = "tong" : boxes(1).Text = "Sheet1!$A$1:$B$1"
                   press("Thêm")
                   Assert.Equal("=Sheet1!$A$1:$B$1", wb.Names.Item("tong").RefersTo)
                   Dim list = Ui.AllControls(f).OfType(Of ListView)().First()
                   ' Activated again after another workbook became active, it lists that workbook's names.
                   ' (Xvfb has no window manager to activate it, so the activation is raised here.)
                   Dim activated = Sub() GetType(Form).GetMethod("OnActivated", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {EventArgs.Empty})
                   ' A new, empty book becomes active, so the reactivated list is empty.
                   ' Reactivating wb brings its one name back as item 0.
                   Host.NewBook()
                   activated()
                   Assert.Equal(0, list.Items.Count)
                   wb.Activate()
                   activated()
                   ' Editing acts on the selected list item. The new reference points at B1, which
                   ' holds 2.
                   list.Items(0).Selected = True
                   boxes(1).Text = "=Sheet1!$B$1"
                   press("Sửa")
                   Assert.Equal(2.0, wb.Names.Item("tong").RefersToRange.Value)
                   list.Items(0).Selected = True
                   Ui.AnswerWith(DialogResult.Yes)
                   ' Deleting asks first, and the queued Yes confirms it, leaving the workbook
                   ' with no names.
                   press("Xoá")
                   Assert.Equal(0, wb.Names.Count)
                   ' A name typed with a sheet prefix is created as a sheet-level name on Sheet1,
                   ' not in the workbook's collection.
                   boxes(0).Text = "Sheet1!rieng" : boxes(1).Text = "Sheet1!$A$1"
                   press("Thêm")
                   Assert.Equal("Sheet1!rieng", CType(wb.Worksheets(1), Worksheet).Names.Item(1).Name)
                   ' Closing the form clears the single instance, so Instance yields a new form
                   ' afterwards.
                   f.Close()
                   Assert.NotSame(f, BelneLia.FrmNameManager.Instance)
               End Sub)
    End Sub

    <Fact>
    Public Sub Empty_rows_and_columns_hide_and_delete()
        Ui.Run(Sub()
                   ' Inside A1:C3, row 2 and column B are empty. Row 3 has data only in A and C.
                   Dim ws = Sheet1(Host.NewBook(New Object() {1, Nothing, 3}, New Object() {Nothing}, New Object() {4, Nothing, 6}))
                   ws.Range("A1:C3").Select()
                   ' Only the fully empty row 2 and column B are hidden, and row 3 stays visible.
                   Host.Click("But_HideRow")
                   Host.Click("But_HideCol")
                   Assert.Equal({True, False, True}, {CBool(ws.Range("2:2").Hidden), CBool(ws.Range("3:3").Hidden), CBool(ws.Range("B:B").EntireColumn.Hidden)})
                   ' Everything is unhidden first, so the delete buttons work on a plain sheet.
                   ws.Cells.Hidden = False
                   ws.Cells.EntireColumn.Hidden = False
                   ' Deleting empty row 2 moves 4 up to A2. Deleting empty column B moves 3 and 6
                   ' into column B.
                   Host.Click("But_DelRow")
                   Assert.Equal(4.0, ws.Range("A2").Value)
                   Host.Click("But_DelCol")
                   Assert.Equal({3.0, 6.0}, {ws.Range("B1").Value, ws.Range("B2").Value})
                   Assert.Equal("Đã xoá 1 cột trống trong vùng chọn.", Host.App().StatusBar)
                   ' Two areas: only the first area's columns are looked at (C, between them, stays).
                   ws.Range("D1").Value = 9
                   Host.App().Union(ws.Range("B1:B2"), ws.Range("D1:D2")).Select()
                   Host.Click("But_DelCol")
                   ' If column C had been deleted, the 9 would have shifted to C1. Its staying in
                   ' D1 is the proof.
                   Assert.Equal(9.0, ws.Range("D1").Value)
               End Sub)
    End Sub

    <Fact>
    Public Sub Highlight_formulas_duplicates_and_searched_value()
        Ui.Run(Sub()
                   ' A1 is a formula. "x" in B1 and " X" in A2 match once trimmed and compared
                   ' without case. The 5 in C1 and the 5 in B2 match, and "y" has no partner.
                   Dim ws = Sheet1(Host.NewBook(New Object() {"=1+1", "x", 5}, New Object() {" X", 5, "y"}))
                   ws.Range("A1:C2").Select()
                   Host.Click("HL_Formula")
                   ' Formula cells turn light yellow. A cell with no fill reads 16777215, which is
                   ' white.
                   Assert.Equal(CDbl(RGB(255, 255, 153)), ws.Range("A1").Interior.Color)
                   Assert.Equal(16777215.0, ws.Range("B1").Interior.Color)
                   Host.Click("HL_Dup")
                   ' Trimmed, case-blind groups, each its own palette colour; single values stay.
                   Assert.Equal({CDbl(RGB(255, 204, 204)), CDbl(RGB(255, 204, 204)), CDbl(RGB(204, 255, 204)), CDbl(RGB(204, 255, 204)), 16777215.0},
                                {"B1", "A2", "C1", "B2", "C2"}.Select(Function(a) CDbl(ws.Range(a).Interior.Color)).ToArray())
                   ' With Yes and the reply "C2", only C2 ends up yellow. With No and the reply
                   ' "x", B1 and the trimmed, case-blind " X" in A2 both match, the two cells the
                   ' status bar reports.
                   Ui.AnswerWith(DialogResult.Yes)
                   Reply("C2")
                   Host.Click("HL_Search")
                   Assert.Equal(CDbl(RGB(255, 255, 0)), ws.Range("C2").Interior.Color)
                   Ui.AnswerWith(DialogResult.No)
                   Reply("x")
                   Host.Click("HL_Search")
                   Assert.Equal(CDbl(RGB(255, 255, 0)), ws.Range("A2").Interior.Color)
                   Assert.Contains("Tìm thấy 2 ô", CStr(Host.App().StatusBar))
               End Sub)
    End Sub
End Class
