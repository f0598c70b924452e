Imports System.Windows.Forms

Public Class E_NhatKyTests
    ''' <summary>Sheet Data (first) holds rows under a header; Config holds the diary columns A–F and settings.</summary>
    Private Function DiaryBook(settings As String(), ParamArray rows As Object()()) As Excel.Workbook
        ' The header row is put before the given rows, giving one array of rows for the sheet.
        Dim wb = Host.NewBook({New Object() {"Nội dung", "BĐ", "KT", "NT", "HSE", "IPC"}}.Concat(rows).ToArray())
        Dim data As Excel.Worksheet = wb.Worksheets(1)
        data.Name = "Data"
        Dim cfg As Excel.Worksheet = wb.Worksheets.Add(After:=data)
        cfg.Name = "Config"
        ' B1 names the data sheet and H1 the header row; settings go as key/value pairs in J:K
        ' from row 1, the version first.
        cfg.Range("B1").Value = "Data" : cfg.Range("H1").Value = "1"
        Dim kv = {"AlviVex.Config.Version", "1", "NK.Col_NoiDung", "1", "NK.Col_NgayBD", "2", "NK.Col_NgayKT", "3",
                  "NK.Col_NgayNT", "4", "NK.Col_HSE", "5", "NK.Col_IPC", "6"}.Concat(settings).ToArray()
        ' kv holds kv.Length \ 2 pairs; pair i goes to row i + 1, with the key in column 10 (J)
        ' and the value in column 11 (K).
        For i = 0 To kv.Length \ 2 - 1
            cfg.Cells(i + 1, 10).Value = kv(2 * i) : cfg.Cells(i + 1, 11).Value = kv(2 * i + 1)
        Next
        data.Activate()
        Return wb
    End Function

    ''' <summary>Clicks Nhật ký TC answering the IPC prompt; returns the rows of NKTC_KQ below its title.</summary>
    Private Function Export(wb As Excel.Workbook, ipc As String) As List(Of String)
        Ui.Answer(Sub(f)
                      Ui.AllControls(f).OfType(Of TextBox)().First().Text = ipc
                      Ui.Press(f, DialogResult.OK)
                  End Sub)
        Host.Click("But_NKTC")
        Dim kq As Excel.Worksheet = wb.Worksheets("NKTC_KQ")
        Dim result As New List(Of String)
        ' Rows 2 to UsedRange.Rows.Count: column A is read as a date in dd/MM, then B–D as text;
        ' this relies on the used range starting at row 1.
        For r = 2 To kq.UsedRange.Rows.Count
            result.Add(CDate(kq.Cells(r, 1).Value).ToString("dd/MM") & "|" & kq.Cells(r, 2).Value & "|" & kq.Cells(r, 3).Value & "|" & kq.Cells(r, 4).Value)
        Next
        Return result
    End Function

    <Fact>
    Public Sub NhatKyTC_writes_per_date_the_works_under_way_and_accepted()
        Ui.Run(Sub()
                   ' Đào đất runs 2–3 March and is accepted 4 March; Lấp đất runs on 3 March only,
                   ' has no acceptance and has IPC text "IPC 2".
                   Dim wb = DiaryBook({},
                       New Object() {"Đào đất", #3/2/2026#, #3/3/2026#, #3/4/2026#, "HSE-01", 1},
                       New Object() {"Lấp đất", #3/3/2026#, #3/3/2026#, Nothing, Nothing, "IPC 2"})
                   ' Works running on the same date are joined with a line feed. HSE-01 shows on
                   ' Đào đất's working days but not on its acceptance day.
                   Assert.Equal({"02/03|Đào đất||HSE-01", "03/03|Đào đất" & vbLf & "Lấp đất||HSE-01", "04/03||Đào đất|"}, Export(wb, ""))
                   Assert.Contains("Đã xuất 3 ngày ra sheet NKTC_KQ.", Ui.Shown.Last())
                   ' IPC 1 only: the second row drops out.
                   Assert.Equal("03/03|Đào đất||HSE-01", Export(wb, "1")(1))
                   ' A filter that does not parse is asked again (cancelled here).
                   Ui.Answer(Sub(f)
                                 Ui.AllControls(f).OfType(Of TextBox)().First().Text = "1-x"
                                 Ui.Press(f, DialogResult.OK)
                             End Sub)
                   ' "1-x" does not parse: an error is shown, then the prompt again, which is
                   ' cancelled since no answer is queued.
                   Host.Click("But_NKTC")
                   Assert.StartsWith("Lọc IPC", Ui.Shown.Last())
                   Assert.StartsWith("Lỗi nhập: IPC không hợp lệ", Ui.Shown(Ui.Shown.Count - 2))
               End Sub)
    End Sub

    <Fact>
    Public Sub Rules_replace_keywords_add_prefix_suffix_merge_concrete_and_format_dates()
        Ui.Run(Sub()
                   ' Key/value rules pair BT with "bê tông" and VK with "ván khuôn"; the prefix
                   ' and suffix wrap thi công entries, and only the prefix goes on nghiệm thu
                   ' entries.
                   Dim wb = DiaryBook({"NK.RuleKey1", "BT", "NK.RuleValue1", "bê tông", "NK.RuleKey2", "VK", "NK.RuleValue2", "ván khuôn",
                                       "NK.PrefixThiCong", "Thi công", "NK.SuffixThiCong", "(theo bản vẽ)", "NK.PrefixNghiemThu", "Nghiệm thu",
                                       "NK.DateFormatMode", "0"},
                       New Object() {"Cốt thép móng M1", #3/1/2026#, #3/2/2026#, #3/3/2026#},
                       New Object() {"vk móng M1", #3/2/2026#, Nothing, #3/3/2026#},
                       New Object() {"BT móng M1", Nothing, #3/3/2026#},
                       New Object() {"Dọn dẹp"},
                       New Object() {Nothing, #3/3/2026#})
                   ' Worked dates: "vk móng M1" matches VK despite case, and "BT móng M1" becomes
                   ' "Bê tông móng M1" with a capital. On 02/03, Cốt thép and ván khuôn share
                   ' "móng M1" and merge into one line. "Dọn dẹp" without dates and the row
                   ' without content add nothing.
                   Assert.Equal({"01/03|Thi công Cốt thép móng M1 (theo bản vẽ)||",
                                 "02/03|Thi công Cốt thép, ván khuôn móng M1 (theo bản vẽ)||",
                                 "03/03|Thi công Bê tông móng M1 (theo bản vẽ)|Nghiệm thu Cốt thép, ván khuôn móng M1|"}, Export(wb, ""))
                   ' Date-format mode 0 gives this number format for the date column.
                   Assert.Equal("[$-42A]dddd, dd/mm/yyyy", wb.Worksheets("NKTC_KQ").Range("A2").NumberFormat)
                   ' Concrete rule off, dates as dd/MM.
                   Dim cfg As Excel.Worksheet = wb.Worksheets("Config")
                   ' Rows 20 and 21 lie below the fourteen pairs written, so these keys are added,
                   ' not written over.
                   cfg.Range("J20").Value = "NK.EnableBetongRule" : cfg.Range("K20").Value = "0"
                   cfg.Range("J21").Value = "NK.DateFormatMode" : cfg.Range("K21").Value = "2"
                   ' With the concrete rule off, the two 02/03 works stay as separate lines joined
                   ' by a line feed.
                   Assert.Equal("02/03|Thi công Cốt thép móng M1 (theo bản vẽ)" & vbLf & "Thi công ván khuôn móng M1 (theo bản vẽ)||", Export(wb, "")(1))
                   Assert.Equal("dd/mm", wb.Worksheets("NKTC_KQ").Range("A2").NumberFormat)
               End Sub)
    End Sub

    ''' <summary>A book with NKTC_KQ (two dates) and the NKTC form.</summary>
    Private Function FormBook(wb As Excel.Workbook) As Excel.Worksheet
        Dim kq As Excel.Worksheet = wb.Worksheets(1)
        kq.Name = "NKTC_KQ"
        ' Row 1 is the header; 02/03 has thi công only, and 04/03 has both.
        kq.Range("A1:C3").Value = New Object(,) {{"Ngày", "Thi công", "Nghiệm thu"}, {#3/2/2026#, "Đào đất", Nothing}, {#3/4/2026#, "Lấp đất", "Đào đất"}}
        Dim form As Excel.Worksheet = wb.Worksheets.Add(After:=kq)
        form.Name = "NKTC"
        Return form
    End Function

    <Fact>
    Public Sub DienFormNKTC_fills_the_form_for_the_date_picked()
        Ui.Run(Sub()
                   Dim wb = Host.NewBook()
                   ' The fresh book has no NKTC_KQ, so the fill stops with a message.
                   Host.Click("But_FillNKTC")
                   Assert.StartsWith("Điền form NKTC: Cần sheet kết quả nhật ký", Ui.Shown.Last())
                   Dim form = FormBook(wb)
                   ' Pump(600) lets the change to N4 be handled before the next step.
                   form.Range("N4").Value = #3/4/2026# : Ui.Pump(600)
                   Ui.Answer(Sub(f)
                                 ' Index 0 picks the first date, 02/03, which the fill writes over
                                 ' the 04/03 typed in N4.
                                 Ui.AllControls(f).OfType(Of ComboBox)().First().SelectedIndex = 0
                                 Ui.Press(f, DialogResult.OK)
                             End Sub)
                   Host.Click("But_FillNKTC")
                   Assert.Equal(#3/2/2026#, form.Range("N4").Value)
                   Assert.Equal("Đào đất", form.Range("B6").Value)
                   Assert.Null(form.Range("B7").Value)
                   ' The date typed before the fill, typed again, fills the form for it.
                   Ui.Pump(600)
                   ' Typing 04/03 into N4 again after the fill changes the cell, and the form is
                   ' filled for that date.
                   form.Range("N4").Value = #3/4/2026# : Ui.Pump(600)
                   Assert.Equal("Lấp đất", form.Range("B6").Value)
                   Assert.Equal("Đào đất", form.Range("B7").Value)
               End Sub)
    End Sub

    <Fact>
    Public Sub N4_changed_by_edit_or_calculation_fills_the_form()
        Ui.Run(Sub()
                   Dim form = FormBook(Host.NewBook())
                   form.Range("N4").Value = #3/2/2026#
                   Ui.Pump(600)
                   Assert.Equal("Đào đất", form.Range("B6").Value)
                   Assert.Null(form.Range("B7").Value)
                   ' A formula in N4 is also followed: changing A1 changes N4 by calculation, and
                   ' the form refills.
                   form.Range("N4").Formula = "=A1" : Ui.Pump(600)
                   form.Range("A1").Value = #3/4/2026#
                   Ui.Pump(600)
                   Assert.Equal("Lấp đất", form.Range("B6").Value)
                   Assert.Equal("Đào đất", form.Range("B7").Value)
                   ' A date with no row empties the form.
                   form.Range("A1").Value = #3/5/2026#
                   ' No NKTC_KQ row has 05/03, so B6 is cleared.
                   Ui.Pump(600)
                   Assert.Null(form.Range("B6").Value)
               End Sub)
    End Sub
End Class
