' Stand-in for Excel's Range: borders, shown format, row heights and ClearFormats, kept in ClosedXML.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Range
        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Me)
            End Get
        End Property

        ''' <summary>As Interior, the fill shown (conditional formats are not computed here).</summary>
        Public ReadOnly Property DisplayFormat As DisplayFormat
            Get
                Return New DisplayFormat(Me)
            End Get
        End Property

        ''' <summary>Height in points of the first row; setting it sets every row of the range.</summary>
        Public Property RowHeight As Object
            Get
                Return Worksheet.Xl.Row(Row).Height
            End Get
            Set(v As Object)
                For Each x In Areas_
                    For r = x(0) To x(2) : Worksheet.Xl.Row(r).Height = CDbl(v) : Next
                Next
            End Set
        End Property

        Public Function ClearFormats() As Object
            ForXl(Sub(x) x.Clear(XLClearOptions.AllFormats))
            Return True
        End Function
    End Class
End Namespace
