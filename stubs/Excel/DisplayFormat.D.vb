' Stand-in for Excel's DisplayFormat of a range: the fill as shown (the cell's own fill; conditional formats are not computed).
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class DisplayFormat
        Private ReadOnly _r As Range

        Friend Sub New(r As Range)
            _r = r
        End Sub

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(_r)
            End Get
        End Property
    End Class
End Namespace
