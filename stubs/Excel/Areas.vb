' Stand-in for Excel's Areas collection of a Range.
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Areas
        Implements IEnumerable

        Private ReadOnly _r As Range

        Friend Sub New(r As Range)
            _r = r
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _r.Areas_.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Integer) As Range
            Get
                Return New Range(_r.Worksheet, {_r.Areas_(Index - 1)})
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _r.Areas_.Select(Function(a) New Range(_r.Worksheet, {a})).ToList().GetEnumerator()
        End Function
    End Class
End Namespace
