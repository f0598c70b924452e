' Stand-in for Excel's Interior (cell fill), kept as the ClosedXML fill of the cells.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Interior
        Private ReadOnly _r As Range

        Friend Sub New(r As Range)
            _r = r
        End Sub

        ''' <summary>
        ''' Getters read the top-left cell only; Excel gives Null for mixed fills.
        ''' </summary>
        Private ReadOnly Property Fill As IXLFill
            Get
                Return _r.Worksheet.Xl.Cell(_r.Row, _r.Column).Style.Fill
            End Get
        End Property

        ''' <summary>RGB as Excel packs it (red + green*256 + blue*65536); no fill reads as white (16777215).</summary>
        Public Property Color As Object
            Get
                If Fill.PatternType = XLFillPatternValues.None Then Return 16777215.0
                Return CDbl(ToBgr(Fill.BackgroundColor))
            End Get
            Set(v As Object)
                Dim c = CInt(v)
                _r.ForXl(Sub(x) x.Style.Fill.SetBackgroundColor(XLColor.FromArgb(c And 255, (c >> 8) And 255, (c >> 16) And 255)))
            End Set
        End Property

        Public Property ColorIndex As Object
            Get
                If Fill.PatternType = XLFillPatternValues.None Then Return CInt(XlColorIndex.xlColorIndexNone)
                ' An RGB fill reads as automatic here; Excel reports the nearest palette index.
                Return If(Fill.BackgroundColor.ColorType = XLColorType.Indexed, Fill.BackgroundColor.Indexed, CInt(XlColorIndex.xlColorIndexAutomatic))
            End Get
            Set(v As Object)
                If CInt(v) = XlColorIndex.xlColorIndexNone Then
                    _r.ForXl(Sub(x) x.Style.Fill.SetPatternType(XLFillPatternValues.None))
                Else
                    _r.ForXl(Sub(x) x.Style.Fill.SetBackgroundColor(XLColor.FromIndex(CInt(v))))
                End If
            End Set
        End Property

        Public Property Pattern As Object
            Get
                ' Other patterns read as solid; Excel reports the actual one.
                Return If(Fill.PatternType = XLFillPatternValues.None, CInt(XlPattern.xlPatternNone), CInt(XlPattern.xlPatternSolid))
            End Get
            Set(v As Object)
                _r.ForXl(Sub(x) x.Style.Fill.SetPatternType(If(CInt(v) = XlPattern.xlPatternNone, XLFillPatternValues.None, XLFillPatternValues.Solid)))
            End Set
        End Property

        Friend Shared Function ToBgr(c As XLColor) As Integer
            Try
                Dim k = c.Color
                Return k.R + k.G * 256 + k.B * 65536
            Catch ex As Exception
                Return 0 ' a theme colour (the default font colour): black
            End Try
        End Function
    End Class
End Namespace
