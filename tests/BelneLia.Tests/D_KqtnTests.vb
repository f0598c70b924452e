Imports System.Windows.Forms
Imports BelneLia

Public Class D_KqtnTests
    ''' <summary>
    ''' Row 2 is Đo K, batch 1, note "lớp 3", checklist "ok"; row 3 has batch text "Đợt 2"; row 4
    ''' repeats the test name in lower case; row 5 has no sample date. Only columns 1–4 are mapped,
    ''' and ChecklistTitles names column F.
    ''' </summary>
    Private Shared Function Book() As Excel.Workbook
        Dim wb = Host.NewBook(
            New Object() {"Công tác", "Ngày lấy mẫu", "Thí nghiệm", "Đợt thí nghiệm", "Ghi chú", "Checklist A"},
            New Object() {"Nền đường", New Date(2025, 1, 10), "Đo K", 1, "lớp 3", "ok"},
            New Object() {"Cột C1", New Date(2025, 1, 11), "Nén mẫu bê tông", "Đợt 2", Nothing, "ok"},
            New Object() {"Cột C2", New Date(2025, 1, 12), "nén mẫu bê tông", 1},
            New Object() {"Dầm", Nothing, "Nén mẫu bê tông", 1})
        CType(wb.Worksheets(1), Excel.Worksheet).Name = "DMHS"
        Dim cfg = WorkbookConfig.Load(wb)
        cfg.SourceSheet = "DMHS" : cfg.HeaderRow = 1
        Dim keys = {"CongTac", "NgayLayMau", "ThiNghiem", "DotThiNghiem"}
        For i = 0 To 3
            cfg.Values("KQ.Col_" & keys(i)) = CStr(i + 1)
        Next
        WorkbookConfig.Save(wb, cfg, New KCS2ConfigHelper.KCS2ConfigSnapshot With {.ChecklistTitles = {"Checklist A"}})
        Return wb
    End Function

    ''' <summary>
    ''' Queues an answer for the next prompt: text into its first TextBox, then OK. Prompts take
    ''' queued answers in order.
    ''' </summary>
    Private Shared Sub Type(text As String)
        Ui.Answer(Sub(f)
                      Ui.AllControls(f).OfType(Of TextBox)().First().Text = text
                      Ui.Press(f, DialogResult.OK)
                  End Sub)
    End Sub

    ''' <summary>
    ''' Uses each cell's displayed Text, so dates compare as shown (10/01/2025), for the first three
    ''' columns of every used row.
    ''' </summary>
    Private Shared Function Rows(ws As Excel.Worksheet) As String()
        Dim last = ws.UsedRange.Rows.Count
        Return Enumerable.Range(1, last).Select(Function(r) String.Join("|", Enumerable.Range(1, 3).Select(Function(c) ws.Cells(r, c).Text))).ToArray()
    End Function

    <Fact>
    Public Sub Xuat_KQTN_groups_the_chosen_batch_by_test()
        Ui.Run(Sub()
                   Dim wb = Book()
                   Type("1")      ' Đợt
                   Type("A2:F5")  ' rows
                   Host.Click("But_KQTN")
                   Dim ws As Excel.Worksheet = wb.Worksheets("KQTN")
                   ' "lớp 3" beside a checklist note makes three layers, a day apart; the batch filter keeps Đợt 1.
                   Assert.Equal({"Đo K||", "STT|Công tác|Ngày lấy mẫu", "1|Nền đường - lớp 1|10/01/2025", "2|Nền đường - lớp 2|09/01/2025",
                                 "3|Nền đường - lớp 3|08/01/2025", "||", "nén mẫu bê tông||", "STT|Công tác|Ngày lấy mẫu", "1|Cột C2|12/01/2025"}, Rows(ws))
                   ' Dầm (row 5) is absent despite batch 1, having no sample date; the second
                   ' group's title takes the spelling of Cột C2, the only row kept.
                   Assert.Equal(2, ws.Xl.MergedRanges.Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub Xuat_KQTN_takes_all_batches_refuses_a_bad_filter_and_stops_on_cancel()
        Ui.Run(Sub()
                   Dim wb = Book()
                   Ui.Shown.Clear()
                   ' Prompt order: "x" is refused, its warning is answered OK, the batch is asked
                   ' again and "" takes every batch, and then the row range is asked.
                   Type("x")
                   Ui.AnswerWith(DialogResult.OK)  ' the warning
                   Type("")
                   Type("A1:F5")                   ' the header row reads as no data row
                   Host.Click("But_KQTN")
                   ' Shown(1) is the warning about the bad batch "x".
                   Assert.StartsWith("Lỗi nhập: Đợt không hợp lệ.", Ui.Shown(1))
                   Dim ws As Excel.Worksheet = wb.Worksheets("KQTN")
                   ' Test names group without regard to case (the first spelling shows); "Đợt 2" reads as batch 2.
                   Assert.Equal({"Nén mẫu bê tông||", "STT|Công tác|Ngày lấy mẫu", "1|Cột C1|11/01/2025", "2|Cột C2|12/01/2025"}, Rows(ws).Skip(6))
                   ' Cancelled prompts leave the sheet as it was.
                   ws.Range("A1").Value = "kept"
                   ' No answers are queued for this click, so its first prompt is cancelled.
                   Host.Click("But_KQTN")
                   Assert.Equal("kept", ws.Range("A1").Value)
               End Sub)
    End Sub
End Class
