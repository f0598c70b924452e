' Stand-in for Excel's Range: column widths fitted to content, through ClosedXML.
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Range
        Public Function AutoFit() As Object
            ForXl(Sub(x) x.Worksheet.Columns(x.RangeAddress.FirstAddress.ColumnNumber, x.RangeAddress.LastAddress.ColumnNumber).AdjustToContents())
            Return True
        End Function
    End Class
End Namespace
