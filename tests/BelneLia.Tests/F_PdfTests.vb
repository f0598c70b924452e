Imports System.Windows.Forms
Imports PdfSharp.Pdf.IO

Public Class F_PdfTests
    ''' <summary>Answers the next save dialog with path.</summary>
    Friend Shared Sub SaveAs(path As String)
        Ui.Answer(Sub(f)
                      Ui.AllControls(f).OfType(Of ComboBox)().First(Function(c) c.Text.EndsWith(".pdf")).Text = path
                      Ui.AllControls(f).OfType(Of Button)().First(Function(b) b.Text = "Save").PerformClick()
                  End Sub)
    End Sub

    <Fact>
    Public Sub Xuat_PDF_writes_the_print_area_one_page_per_break()
        Ui.Run(Sub()
                   Dim wb = Host.NewBook(New Object() {"Mã", "Tên"}, New Object() {"A01", "Cọc khoan nhồi"}, New Object() {"A02", "Dầm"})
                   Dim ws As Excel.Worksheet = wb.Worksheets(1)
                   Dim pdf = IO.Path.Combine(IO.Path.GetTempPath(), "F_pub.pdf")
                   ' Deleting first means the page count read at the end can only come from a file
                   ' this run wrote; File.Delete does nothing if the file is absent.
                   IO.File.Delete(pdf)
                   Host.Click("But_pub")
                   ' No print area is set yet, so this first click is expected to be refused.
                   Assert.Contains("Vui lòng thiết lập vùng in", Ui.Shown.Last())
                   ws.PageSetup.PrintArea = "A1:B3"
                   ' Rows 1 to 3 with a horizontal break at row 3 give two pages: rows 1-2, then
                   ' row 3.
                   ws.HPageBreaks.Add(ws.Rows(3))
                   ws.Range("D1").Formula2 = "=@GetNamerange(""X"")"
                   SaveAs(pdf)
                   Host.Click("But_pub")
                   Assert.Equal("Xuất PDF thành công: " & pdf, Host.App().StatusBar)
                   ' Formula, unlike Formula2, reads the formula without the @, so this checks
                   ' that D1's formula is left otherwise unchanged by the export.
                   Assert.Equal("=GetNamerange(""X"")", ws.Range("D1").Formula)
                   Assert.Equal(2, PdfReader.Open(pdf, PdfDocumentOpenMode.Import).PageCount)
               End Sub)
    End Sub
End Class
