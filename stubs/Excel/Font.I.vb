' Stand-in for Excel's Font: the colour index, kept in the ClosedXML font of the cells.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Font
        ''' <summary>xlColorIndexAutomatic gives the font back its automatic (theme) colour; other values index Excel's palette.</summary>
        Public WriteOnly Property ColorIndex As Object
            Set(v As Object)
                _r.ForXl(Sub(x) x.Style.Font.FontColor = If(CInt(v) = XlColorIndex.xlColorIndexAutomatic, XLColor.FromTheme(XLThemeColor.Text1), XLColor.FromIndex(CInt(v))))
            End Set
        End Property
    End Class
End Namespace
