Imports System.Windows.Forms
Imports BelneLia
Imports Microsoft.Office.Interop.Excel

Public Class C_UtilityTests
    ''' <summary>
    ''' The comment is read through the ClosedXML cell. Nothing is returned when the cell has no
    ''' comment.
    ''' </summary>
    Private Shared Function Note(ws As Worksheet, a As String) As String
        Dim c = ws.Xl.Cell(a)
        Return If(c.HasComment, c.GetComment().Text, Nothing)
    End Function

    <Fact>
    Public Sub Weekend_dates_get_comments()
        Ui.Run(Sub()
                   ' In 2024, 1 June is a Saturday, 2 June a Sunday and 3 June a Monday. The text
                   ' "8/6/2024" read day first is 8 June, a Saturday, so it gets a comment too.
                   Dim ws = Sheet1(Host.NewBook(New Object() {#6/1/2024#}, New Object() {#6/2/2024#}, New Object() {#6/3/2024#}, New Object() {"8/6/2024"}))
                   ws.Range("A1:A4").Select()
                   Ui.AnswerWith(DialogResult.OK)
                   Host.Click("But_EndW")
                   Assert.Equal({"Thứ 7", "Chủ nhật", Nothing, "Thứ 7"}, {"A1", "A2", "A3", "A4"}.Select(Function(a) Note(ws, a)).ToArray())
                   Ui.AnswerWith(DialogResult.OK)
                   Host.Click("But_EndW") ' again: old comments are cleared first
                   Assert.Equal("Thứ 7", Note(ws, "A1"))
               End Sub)
    End Sub

    <Fact>
    Public Sub Holidays_match_from_the_named_table()
        Ui.Run(Sub()
                   ' Column A holds the dates to check. C1:D3 is the holiday table with a header
                   ' row. A3 is the text "01/05/2024", read day first as 1 May.
                   Dim wb = Host.NewBook(New Object() {#9/2/2024#, Nothing, "Ngày", "Tên lễ"},
                                         New Object() {#6/3/2024#, Nothing, #9/2/2024#, "Quốc khánh"},
                                         New Object() {"01/05/2024", Nothing, #5/1/2024#, "Quốc tế lao động"})
                   Dim ws = Sheet1(wb)
                   Dim app = Host.App()
                   ws.Range("A:A").Select()
                   Ui.AnswerWith(DialogResult.OK)
                   Reply("C1:D3")
                   Host.Click("But_Holiday")
                   ' The row numbers in each note count the table's header as row 1, so 2
                   ' September is row 2 and 1 May is row 3. Empty cells of the selected column get
                   ' no note.
                   Assert.Equal({"Quốc khánh (dòng 2 bảng lễ)", Nothing, "Quốc tế lao động (dòng 3 bảng lễ)", Nothing},
                                {"A1", "A2", "A3", "A4"}.Select(Function(a) Note(ws, a)).ToArray())
                   ' The matched cells become the selection, here A1 and A3.
                   Assert.Equal("$A$1,$A$3", CType(app.Selection, Range).Address)
                   ' The table's address is saved as a workbook Name, so a later run reuses it
                   ' without asking for the table again.
                   Assert.Equal("=Sheet1!$C$1:$D$3", wb.Names.Item(HolidayCheckHelper.TableName).RefersTo)

                   ws.Range("A2").Select()
                   Ui.AnswerWith(DialogResult.OK)
                   Host.Click("But_Holiday") ' the Name is kept: no table asked
                   ' A2 holds 3 June, which is not in the table, so the message says no date
                   ' matched.
                   Assert.Contains("Không có ngày nào", LastShown())
                   wb.Names.Item(HolidayCheckHelper.TableName).Delete()
                   Ui.AnswerWith(DialogResult.OK)
                   ' Once the Name is deleted the table is asked for again. No reply is queued, so
                   ' the prompt is cancelled and its text is the last message.
                   Host.Click("But_Holiday") ' table asked again; cancelled
                   Assert.StartsWith("Bảng ngày lễ", LastShown())
               End Sub)
    End Sub

    <Fact>
    Public Sub Screen_capture_saves_a_png()
        Ui.Run(Sub()
                   ' The file is deleted first so that a picture left by an earlier run cannot
                   ' pass the check.
                   Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "C_cap.png")
                   IO.File.Delete(path)
                   Ui.Answer(Sub(f As Form)
                                 ' The editable combo box is the file-name field, and the
                                 ' drop-down-list combo is left alone. Clicking the button whose
                                 ' text contains "Save" then writes the file.
                                 Ui.AllControls(f).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle <> ComboBoxStyle.DropDownList).Text = path
                                 Ui.AllControls(f).OfType(Of Button)().First(Function(b) b.Text.Contains("Save")).PerformClick()
                             End Sub)
                   Host.Click("But_Cap")
                   Using img = Drawing.Image.FromFile(path)
                       ' The saved picture must be exactly the size of the primary screen's
                       ' working area.
                       Assert.Equal(Screen.PrimaryScreen.WorkingArea.Size, img.Size)
                   End Using
               End Sub)
    End Sub

    ''' <summary>Chuyển Font with the options checked in the order given, then OK.</summary>
    Private Shared Sub ConvertFont(ParamArray options As Func(Of Frm_ConvertFont, RadioButton)())
        ' The options are checked in the order given, and checking a radio button clears the
        ' others in its group. OK is clicked, then the form is closed.
        Ui.Answer(Sub(f As Form)
                      Dim c = CType(f, Frm_ConvertFont)
                      For Each pick In options
                          pick(c).Checked = True
                      Next
                      c.But_OK.PerformClick()
                      c.Close()
                  End Sub)
        Host.Click("But_ConvertFont")
    End Sub

    <Fact>
    Public Sub Convert_font_from_the_form_keeps_formulas()
        Ui.Run(Sub()
                   Dim ws = Sheet1(Host.NewBook(New Object() {"Việt Nam", "=""Hà"""}))
                   ws.Range("A1:B1").Select()
                   ' Gr1_Op3 picks the source and Gr2_Op2 the target. A1's text is converted and
                   ' its font set to VNI-times, while B1's formula is left as it is.
                   ConvertFont(Function(c) c.Gr1_Op3, Function(c) c.Gr2_Op2)
                   Assert.Equal("Vieät Nam", ws.Range("A1").Value)
                   Assert.Equal("=""Hà""", ws.Range("B1").Formula)
                   Assert.Equal("VNI-times", ws.Range("A1").Font.Name)
                   ' Case first, then target, then source: both are worked out from all three.
                   ws.Range("A1").Value = "áo dài"
                   ' Gr3_Op4 is the case option. The result has only its first letter capital.
                   ConvertFont(Function(c) c.Gr3_Op4, Function(c) c.Gr2_Op2, Function(c) c.Gr1_Op3)
                   Assert.Equal("AÙo daøi", ws.Range("A1").Value)
               End Sub)
    End Sub

    <Fact>
    Public Sub Each_conversion_direction_agrees_with_the_others()
        ' lower holds every Vietnamese vowel with each tone mark, plus đ. Each character is tried
        ' alone, in lower and upper case.
        Dim lower = "aáàảãạăắằẳẵặâấầẩẫậeéèẻẽẹêếềểễệiíìỉĩịoóòỏõọôốồổỗộơớờởỡợuúùủũụưứừửữựyýỳỷỹỵđ"
        Assert.Equal("ViÖt Nam", Module_ConvertFont.UNICODEtoTCVN3("Việt Nam"))
        Assert.Equal("Việt Nam", Module_ConvertFont.TCVN3toUNICODE("ViÖt Nam"))
        For Each u In (lower & lower.ToUpper()).Select(Function(c) c.ToString())
            Dim t = CStr(Module_ConvertFont.UNICODEtoTCVN3(u)), v = CStr(Module_ConvertFont.UNICODEtoVNI(u))
            Assert.Equal(u, Module_ConvertFont.VNItoUNICODE(v))
            ' The VNI round trip must restore the exact character. The TCVN3 round trip is
            ' compared in lower case, so capitals need not keep their case through TCVN3.
            Assert.Equal(u.ToLower(), Module_ConvertFont.TCVN3toUNICODE(t).ToLower())
            ' Converting VNI straight to TCVN3 must give the same text as going through Unicode.
            ' Going TCVN3 to VNI to Unicode must equal going TCVN3 to Unicode directly.
            Assert.Equal(t, Module_ConvertFont.VNItoTCVN3(v))
            Assert.Equal(Module_ConvertFont.TCVN3toUNICODE(t), Module_ConvertFont.VNItoUNICODE(Module_ConvertFont.TCVN3toVNI(t)))
        Next
        ' Case option 4 on VNI text gives capitals throughout. ProperVni keeps only the text's
        ' first letter capital, even when the same word repeats.
        Assert.Equal("VIEÄT NAM", Module_ConvertFont.Changecase(Module_ConvertFont.UNICODEtoVNI("Việt nam"), 4))
        Assert.Equal("AÙo daøi", Module_ConvertFont.ProperVni("AÙO DAØI"))
        Assert.Equal("AÙo aùo", Module_ConvertFont.ProperVni("AÙO AÙO"))
    End Sub

    <Fact>
    Public Sub Fill_writes_matching_visible_rows()
        Ui.Run(Sub()
                   Dim ws = Sheet1(Host.NewBook(New Object() {1}, New Object() {2}, New Object() {3}, New Object() {4}, New Object() {5}))
                   ' Row 4 is hidden and B2 holds a formula. The other rows in column B are empty.
                   ws.Range("4:4").Hidden = True
                   ws.Range("B2").Formula = "=A2*10"
                   ' The four replies answer the prompts in order: the column to match, the wanted
                   ' values "1, 3-4", the column to write, and the text x. Rows 1 and 3 get x, and
                   ' row 4 matches but is skipped as hidden, so 2 rows are updated.
                   Reply("A1") : Reply("1, 3-4") : Reply("B1") : Reply("x")
                   Host.Click("But_Fill")
                   Assert.Equal({"x", 20.0, "x", Nothing, Nothing}, {1, 2, 3, 4, 5}.Select(Function(r) ws.Cells(r, 2).Value).ToArray())
                   Assert.Equal("=A2*10", ws.Range("B2").Formula)
                   Assert.Equal("Hoàn thành! Đã cập nhật 2 dòng.", Host.App().StatusBar)
                   ' No replies are queued, so the first prompt is cancelled and its text is the
                   ' last message.
                   Host.Click("But_Fill") ' cancelled at the first question
                   Assert.StartsWith("Chọn vùng:  Chọn cột 1", LastShown())
               End Sub)
    End Sub

    <Fact>
    Public Sub Author_shows_version_and_contacts()
        Ui.Run(Sub()
                   Host.Click("But_Info")
                   ' The author form is a single instance. Every button's right edge must lie
                   ' within the form's client width.
                   Dim f = Frm_Author.Instance
                   Assert.True(f.Visible)
                   Dim texts = String.Join("|", Ui.AllControls(f).Select(Function(c) c.Text))
                   Assert.Contains(UpdateService.GetDisplayVersion(), texts)
                   Assert.Contains("contact@author.example", texts)
                   Assert.All(Ui.AllControls(f).OfType(Of Button)(), Sub(b) Assert.InRange(f.RectangleToClient(b.RectangleToScreen(b.ClientRectangle)).Right, 0, f.ClientSize.Width))
                   ' No browser here: the website link says so instead of throwing.
                   Dim site = Ui.AllControls(f).OfType(Of LinkLabel)().First(Function(l) l.Text.Contains("author.example/tools"))
                   ' OnLinkClicked is protected, so it is invoked by reflection with the link's
                   ' first Link.
                   GetType(LinkLabel).GetMethod("OnLinkClicked", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(site, {New LinkLabelLinkClickedEventArgs(site.Links(0))})
                   Assert.StartsWith("Lỗi: Không thể mở trình duyệt", LastShown())
                   f.Close()
                   ' Closing the form clears the single instance, so a later Instance is a new
                   ' form.
                   Assert.NotSame(f, Frm_Author.Instance)
               End Sub)
    End Sub
End Class
