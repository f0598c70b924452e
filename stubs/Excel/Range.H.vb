' Stand-in for Excel's Range: column widths, AutoFit and FormulaLocal.
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Range
        ''' <summary>The width of the first column; setting it sets every column of the range.</summary>
        Public Property ColumnWidth As Object
            Get
                Return Worksheet.Xl.Column(Areas_(0)(1)).Width
            End Get
            Set(value As Object)
                For Each x In Areas_
                    For c = x(1) To x(3) : Worksheet.Xl.Column(c).Width = CDbl(value) : Next
                Next
            End Set
        End Property

        ''' <summary>Fits each column of the range to the contents of the range's rows (rows of Rows / EntireRow to their contents).</summary>
        Public Function AutoFit() As Object
            For Each x In Areas_
                If Kind = 1 Then Worksheet.Xl.Rows(x(0), x(2)).AdjustToContents() : Continue For
                For c = x(1) To x(3) : Worksheet.Xl.Column(c).AdjustToContents(x(0), x(2)) : Next
            Next
            Return True
        End Function

        ''' <summary>A formula in the local style (";" as list separator), stored as Formula.</summary>
        Public Property FormulaLocal As Object
            Get
                Return Convert.ToString(Formula).Replace(",", ";")
            End Get
            Set(value As Object)
                Formula = Convert.ToString(value).Replace(";", ",")
            End Set
        End Property
    End Class
End Namespace
