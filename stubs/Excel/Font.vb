' Stand-in for Excel's Font, kept as the ClosedXML font of the cells.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Font
        Private ReadOnly _r As Range

        Friend Sub New(r As Range)
            _r = r
        End Sub

        ''' <summary>
        ''' Getters read only the top-left cell, whereas Excel returns Null when the cells of the
        ''' range differ.
        ''' </summary>
        Private ReadOnly Property F As IXLFont
            Get
                Return _r.Worksheet.Xl.Cell(_r.Row, _r.Column).Style.Font
            End Get
        End Property

        Public Property Bold As Object
            Get
                Return F.Bold
            End Get
            Set(v As Object)
                _r.ForXl(Sub(x) x.Style.Font.Bold = CBool(v))
            End Set
        End Property

        Public Property Italic As Object
            Get
                Return F.Italic
            End Get
            Set(v As Object)
                _r.ForXl(Sub(x) x.Style.Font.Italic = CBool(v))
            End Set
        End Property

        ''' <summary>RGB packed as Excel does (red + green*256 + blue*65536).</summary>
        Public Property Color As Object
            Get
                Return CDbl(Interior.ToBgr(F.FontColor))
            End Get
            Set(v As Object)
                Dim c = CInt(v)
                _r.ForXl(Sub(x) x.Style.Font.FontColor = XLColor.FromArgb(c And 255, (c >> 8) And 255, (c >> 16) And 255))
            End Set
        End Property

        Public Property Name As Object
            Get
                Return F.FontName
            End Get
            Set(v As Object)
                _r.ForXl(Sub(x) x.Style.Font.FontName = CStr(v))
            End Set
        End Property

        Public Property Size As Object
            Get
                Return F.FontSize
            End Get
            Set(v As Object)
                _r.ForXl(Sub(x) x.Style.Font.FontSize = CDbl(v))
            End Set
        End Property
    End Class
End Namespace
