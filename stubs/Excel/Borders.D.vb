' Stand-in for Excel's Borders / Border of a range, kept as ClosedXML cell borders.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Borders
        Private ReadOnly _r As Range

        Friend Sub New(r As Range)
            _r = r
        End Sub

        Default Public ReadOnly Property Item(Index As XlBordersIndex) As Border
            Get
                Return New Border(_r, Index)
            End Get
        End Property

        ''' <summary>Every edge and inside line of the range.</summary>
        Public WriteOnly Property LineStyle As Object
            Set(v As Object)
                For Each i In {XlBordersIndex.xlEdgeLeft, XlBordersIndex.xlEdgeTop, XlBordersIndex.xlEdgeBottom, XlBordersIndex.xlEdgeRight, XlBordersIndex.xlInsideVertical, XlBordersIndex.xlInsideHorizontal}
                    Item(i).LineStyle = v
                Next
            End Set
        End Property

        Public WriteOnly Property Weight As Object
            Set(v As Object)
                For Each i In {XlBordersIndex.xlEdgeLeft, XlBordersIndex.xlEdgeTop, XlBordersIndex.xlEdgeBottom, XlBordersIndex.xlEdgeRight, XlBordersIndex.xlInsideVertical, XlBordersIndex.xlInsideHorizontal}
                    Item(i).Weight = v
                Next
            End Set
        End Property
    End Class

    Partial Public Class Border
        Private ReadOnly _r As Range
        Private ReadOnly _i As XlBordersIndex

        Friend Sub New(r As Range, i As XlBordersIndex)
            _r = r
            _i = i
        End Sub

        ''' <summary>The cells and side that draw this line: for inside lines, the bottom / right side of all but the last row / column.</summary>
        Private Sub Apply(f As Func(Of XLBorderStyleValues, XLBorderStyleValues))
            For Each x In _r.Areas_
                Dim r1 = x(0), c1 = x(1), r2 = x(2), c2 = x(3)
                Select Case _i
                    Case XlBordersIndex.xlEdgeLeft : c2 = c1
                    Case XlBordersIndex.xlEdgeRight : c1 = c2
                    Case XlBordersIndex.xlEdgeTop : r2 = r1
                    Case XlBordersIndex.xlEdgeBottom, XlBordersIndex.xlInsideHorizontal
                        If _i = XlBordersIndex.xlEdgeBottom Then r1 = r2 Else r2 -= 1
                    Case XlBordersIndex.xlInsideVertical : c2 -= 1
                End Select
                For r = r1 To r2
                    For c = c1 To c2
                        Dim b = _r.Worksheet.Xl.Cell(r, c).Style.Border
                        Select Case _i
                            Case XlBordersIndex.xlEdgeLeft : b.LeftBorder = f(b.LeftBorder)
                            Case XlBordersIndex.xlEdgeRight, XlBordersIndex.xlInsideVertical : b.RightBorder = f(b.RightBorder)
                            Case XlBordersIndex.xlEdgeTop : b.TopBorder = f(b.TopBorder)
                            Case Else : b.BottomBorder = f(b.BottomBorder)
                        End Select
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' This is write-only here, unlike Excel's Border, whose LineStyle and Weight can also be
        ''' read.
        ''' </summary>
        Public WriteOnly Property LineStyle As Object
            Set(v As Object)
                Select Case CInt(v)
                    Case XlLineStyle.xlDash : Apply(Function(o) If(o = XLBorderStyleValues.Medium, XLBorderStyleValues.MediumDashed, XLBorderStyleValues.Dashed))
                    Case XlLineStyle.xlLineStyleNone : Apply(Function(o) XLBorderStyleValues.None)
                    ' Any other value counts as continuous: None or Dashed becomes Thin and every
                    ' other style is kept, so a MediumDashed line stays dashed, where Excel would
                    ' draw it solid.
                    Case Else : Apply(Function(o) If(o = XLBorderStyleValues.None OrElse o = XLBorderStyleValues.Dashed, XLBorderStyleValues.Thin, o))
                End Select
            End Set
        End Property

        Public WriteOnly Property Weight As Object
            Set(v As Object)
                Dim dashed = Function(o As XLBorderStyleValues) o = XLBorderStyleValues.Dashed OrElse o = XLBorderStyleValues.MediumDashed OrElse o = XLBorderStyleValues.Hair
                Select Case CInt(v)
                    Case XlBorderWeight.xlHairline : Apply(Function(o) If(o = XLBorderStyleValues.None, o, XLBorderStyleValues.Hair))
                    Case XlBorderWeight.xlMedium : Apply(Function(o) If(o = XLBorderStyleValues.None, o, If(dashed(o), XLBorderStyleValues.MediumDashed, XLBorderStyleValues.Medium)))
                    Case XlBorderWeight.xlThick : Apply(Function(o) If(o = XLBorderStyleValues.None, o, XLBorderStyleValues.Thick))
                    Case Else : Apply(Function(o) If(o = XLBorderStyleValues.None, o, If(dashed(o), XLBorderStyleValues.Dashed, XLBorderStyleValues.Thin)))
                End Select
            End Set
        End Property
    End Class
End Namespace
