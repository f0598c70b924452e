' Stand-in for Excel's Worksheet: ExportAsFixedFormat writes a PDF of the printed cells' text with PDFsharp (issue [F]).
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Worksheet
        ''' <summary>Whether the sheet view draws page breaks (view state, not saved).</summary>
        Public Property DisplayPageBreaks As Boolean

        ''' <summary>
        ''' xlTypePDF only. Prints this sheet, or every sheet of the selected group it belongs to: the print
        ''' area (unless IgnorePrintAreas) or else the used range, visible rows and columns, one PDF page per
        ''' manual page break or full page, columns scaled to the page width.
        ''' </summary>
        Public Sub ExportAsFixedFormat(Type As XlFixedFormatType, Optional Filename As Object = Nothing, Optional Quality As Object = Nothing, Optional IncludeDocProperties As Object = Nothing, Optional IgnorePrintAreas As Object = Nothing, Optional From As Object = Nothing, Optional [To] As Object = Nothing, Optional OpenAfterPublish As Object = Nothing, Optional FixedFormatExtClassPtr As Object = Nothing)
            ' Excel also writes XPS. Here any type but PDF throws NotSupportedException, and
            ' Quality, IncludeDocProperties, From, To, OpenAfterPublish and FixedFormatExtClassPtr
            ' are ignored.
            If Type <> XlFixedFormatType.xlTypePDF Then Throw New NotSupportedException("Only xlTypePDF is written here.")
            Dim ignoreAreas = TypeOf IgnorePrintAreas Is Boolean AndAlso CBool(IgnorePrintAreas)
            Dim printed = If(Parent._group IsNot Nothing AndAlso Parent._group.Contains(Me), Parent._group, New List(Of Worksheet) From {Me})
            PdfFonts.Ensure()
            Using doc As New PdfDocument()
                For Each ws In printed
                    ws.PrintPages(doc, ignoreAreas)
                Next
                If doc.PageCount = 0 Then Throw New COMException("Document not saved: nothing to print.", &H800A03EC)
                doc.Save(System.IO.Path.GetFullPath(CStr(Filename)))
            End Using
        End Sub

        Private Sub PrintPages(doc As PdfDocument, ignoreAreas As Boolean)
            Dim areas As New List(Of Integer())
            If Not ignoreAreas Then areas.AddRange(Xl.PageSetup.PrintAreas.Select(Function(r) New Integer() {r.RangeAddress.FirstAddress.RowNumber, r.RangeAddress.FirstAddress.ColumnNumber, r.RangeAddress.LastAddress.RowNumber, r.RangeAddress.LastAddress.ColumnNumber}))
            If areas.Count = 0 Then
                If Xl.RangeUsed() Is Nothing Then Return
                areas.Add(UsedRange.Areas_(0))
            End If
            Dim landscape = Xl.PageSetup.PageOrientation = XLPageOrientation.Landscape
            ' Pages are always A4 in points with a fixed 36-point margin. The sheet's paper size
            ' and margins from PageSetup are not used, unlike in Excel.
            Dim pageW = If(landscape, 842.0, 595.0), pageH = If(landscape, 595.0, 842.0), margin = 36.0
            Dim breaks = Xl.PageSetup.RowBreaks.ToList()
            For Each a In areas
                Dim cols = Enumerable.Range(a(1), a(3) - a(1) + 1).Where(Function(c) Not Xl.Column(c).IsHidden).ToList()
                Dim rows = Enumerable.Range(a(0), a(2) - a(0) + 1).Where(Function(r) Not Xl.Row(r).IsHidden).ToList()
                If cols.Count = 0 OrElse rows.Count = 0 Then Continue For
                Dim widths = cols.Select(Function(c) Xl.Column(c).Width * 5.25 + 3.75).ToList()
                ' Columns shrink to fit one page width. Without fit-to-page settings, Excel
                ' instead splits wide ranges across pages. Vertical breaks, headers, footers,
                ' borders and fills are not drawn here.
                Dim scale = Math.Min(1.0, (pageW - 2 * margin) / widths.Sum())
                Dim gfx As XGraphics = Nothing, y = 0.0
                For Each r In rows
                    Dim h = Xl.Row(r).Height * scale
                    If gfx Is Nothing OrElse y + h > pageH - margin OrElse (breaks.Contains(r - 1) AndAlso y > margin) Then
                        gfx?.Dispose()
                        Dim page = doc.AddPage()
                        page.Width = XUnit.FromPoint(pageW)
                        page.Height = XUnit.FromPoint(pageH)
                        gfx = XGraphics.FromPdfPage(page)
                        y = margin
                    End If
                    Dim x = margin
                    For i = 0 To cols.Count - 1
                        Dim w = widths(i) * scale
                        Dim text = CStr(Cells(r, cols(i)).Text)
                        If text <> "" Then
                            Dim font As New XFont("Arial", Math.Max(4, Xl.Cell(r, cols(i)).Style.Font.FontSize * scale), If(Xl.Cell(r, cols(i)).Style.Font.Bold, XFontStyleEx.Bold, XFontStyleEx.Regular))
                            gfx.DrawString(text, font, XBrushes.Black, New XRect(x + 1, y, w - 2, h), XStringFormats.CenterLeft)
                        End If
                        x += w
                    Next
                    y += h
                Next
                gfx?.Dispose()
            Next
        End Sub
    End Class

    ''' <summary>Gives PDFsharp the system's sans-serif TrueType faces (DejaVu Sans, or Arial on Windows) for every family.</summary>
    Friend Class PdfFonts
        Implements PdfSharp.Fonts.IFontResolver

        Friend Shared Sub Ensure()
            If PdfSharp.Fonts.GlobalFontSettings.FontResolver Is Nothing Then PdfSharp.Fonts.GlobalFontSettings.FontResolver = New PdfFonts()
        End Sub

        Public Function ResolveTypeface(familyName As String, bold As Boolean, italic As Boolean) As PdfSharp.Fonts.FontResolverInfo Implements PdfSharp.Fonts.IFontResolver.ResolveTypeface
            Return New PdfSharp.Fonts.FontResolverInfo(If(bold, "B", "R"))
        End Function

        Public Function GetFont(faceName As String) As Byte() Implements PdfSharp.Fonts.IFontResolver.GetFont
            Dim winFonts = Environment.GetFolderPath(Environment.SpecialFolder.Fonts)
            Dim files = If(faceName = "B", {"/usr/share/fonts/truetype/dejavu/DejaVuSans-Bold.ttf", System.IO.Path.Combine(winFonts, "arialbd.ttf")},
                                           {"/usr/share/fonts/truetype/dejavu/DejaVuSans.ttf", System.IO.Path.Combine(winFonts, "arial.ttf")})
            Return System.IO.File.ReadAllBytes(files.First(Function(f) System.IO.File.Exists(f)))
        End Function
    End Class
End Namespace
