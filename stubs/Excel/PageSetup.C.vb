' Stand-in for Excel's PageSetup: paper, zoom and margins (in points), kept in the ClosedXML page setup (inches).
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class PageSetup
        Private ReadOnly _p As IXLPageSetup

        Friend Sub New(ws As Worksheet)
            _p = ws.Xl.PageSetup
        End Sub

        Public Property PaperSize As XlPaperSize
            Get
                Return CType(CInt(_p.PaperSize), XlPaperSize)
            End Get
            Set(v As XlPaperSize)
                _p.PaperSize = CType(CInt(v), XLPaperSize)
            End Set
        End Property

        ''' <summary>The print scale in percent.</summary>
        Public Property Zoom As Object
            Get
                Return _p.Scale
            End Get
            Set(v As Object)
                ' Excel accepts False here to scale by FitToPagesWide and FitToPagesTall instead;
                ' this stub stores it as a scale of 0.
                _p.Scale = CInt(v)
            End Set
        End Property

        Public Property LeftMargin As Double
            Get
                Return _p.Margins.Left * 72
            End Get
            Set(v As Double)
                _p.Margins.Left = v / 72
            End Set
        End Property

        Public Property RightMargin As Double
            Get
                Return _p.Margins.Right * 72
            End Get
            Set(v As Double)
                _p.Margins.Right = v / 72
            End Set
        End Property

        Public Property TopMargin As Double
            Get
                Return _p.Margins.Top * 72
            End Get
            Set(v As Double)
                _p.Margins.Top = v / 72
            End Set
        End Property

        Public Property BottomMargin As Double
            Get
                Return _p.Margins.Bottom * 72
            End Get
            Set(v As Double)
                _p.Margins.Bottom = v / 72
            End Set
        End Property

        Public Property HeaderMargin As Double
            Get
                Return _p.Margins.Header * 72
            End Get
            Set(v As Double)
                _p.Margins.Header = v / 72
            End Set
        End Property

        Public Property FooterMargin As Double
            Get
                Return _p.Margins.Footer * 72
            End Get
            Set(v As Double)
                _p.Margins.Footer = v / 72
            End Set
        End Property
    End Class
End Namespace
