Imports System.IO
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports BelneLia

Public Class F_KcsTests
    ''' <summary>An empty folder under the temp folder.</summary>
    Friend Shared Function Fresh(name As String) As String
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
        Dim wb = Host.NewBook(
            New Object() {"Mã", "Ngày NT", "Trạng thái", "Tên C", "Checklist 1", "Ngày CL1", "CL9 PDF", "Công tác"},
            New Object() {"A01", 45000, "Đạt", "Cốt thép", "CL1", 45001, "HS01", "Đổ bê tông"},
            New Object() {"A02", 45000, "Chưa", "", "CL1", 45001, "", ""},
            New Object() {"A03", "12/05/2024", " đạt ", "", "0", "", "", ""})
        CType(wb.Worksheets(1), Excel.Worksheet).Name = "DMHS"
        Dim cells As New Dictionary(Of String, Object()) From {
            {"PYC", {"A1", "Phiếu", "B1", "=I1"}},
            {"BBNT", {"A1", "Biên bản", "A28", "Dòng 28"}},
            {"CL1", {"A1", "x", "A4", "x", "A6", "x", "B2", "ẩn"}},
            {"Config", {"B1", "DMHS", "B2", "PYC", "B3", "BBNT", "B5", Path.Combine(folder, "out"), "B6", "A1:A6", "D6", "x",
                        "E1", "Đạt", "E2", "Trạng thái", "H1", 1, "G1", "Checklist 1", "G9", "CL9 PDF", "G10", "Công tác",
                        "I1", "CL1", "J1", "AlviVex.Config.Version", "K1", 1}}}
        For Each kv In cells
            Dim ws As Excel.Worksheet = wb.Worksheets.Add(After:=wb.Worksheets(wb.Worksheets.Count))
            ws.Name = kv.Key
            For i = 0 To kv.Value.Length - 1 Step 2
                ws.Range(kv.Value(i)).Value = kv.Value(i + 1)
            Next
        Next
        wb.SaveAs(Path.Combine(folder, "kcs.xlsx"))
        FormPdf(Path.Combine(folder, "HS01.pdf"))
        CType(wb.Worksheets(1), Excel.Worksheet).Activate()
        Return wb
    End Function

    ''' <summary>A one-page PDF with an empty text field Cong_tac_NT.</summary>
    Friend Shared Sub FormPdf(file As String)
        Using doc As New PdfDocument()
            Dim page = doc.AddPage()
            Dim field As New PdfDictionary(doc)
            field.Elements("/FT") = New PdfName("/Tx")
            field.Elements("/T") = New PdfString("Cong_tac_NT")
            field.Elements("/Subtype") = New PdfName("/Widget")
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
        Using doc = PdfReader.Open(file, PdfDocumentOpenMode.Import)
            Return doc.PageCount
        End Using
    End Function

    Friend Shared Function OutFiles(folder As String) As String()
        Return Directory.GetFiles(Path.Combine(folder, "out")).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    <Fact>
    Public Sub Print_KCS_exports_the_checked_records_and_the_merged_set()
        Ui.Run(Sub()
                   Dim folder = Fresh("F_print")
                   KcsBook(folder)
                   Ui.Answer(Sub(f)
                                 Dim p = CType(f, Frm_KCS2_Preview)
                                 Assert.Equal("Đã chọn: 2 hồ sơ · 1 checklist", p.lblCount.Text)
                                 p.tvItems.Nodes(1).Checked = False
                                 p.chkMerge.Checked = True
                                 p.btnExport.PerformClick()
                             End Sub)
                   Host.Click("But_PrintKCS2")
                   Dim files = OutFiles(folder)
                   Assert.Equal("01. A01.pdf", files(0))
                   Assert.Equal(2, files.Length)
                   Assert.StartsWith("AlviVex_SET_", files(1))
                   Assert.Equal(Pages(Path.Combine(folder, "out", files(0))) + 1, Pages(Path.Combine(folder, "out", files(1))))
               End Sub)
    End Sub
End Class
