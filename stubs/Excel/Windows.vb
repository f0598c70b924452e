' Stand-in for Excel's Windows collection (one window per workbook here).
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Windows
        Implements IEnumerable

        Private ReadOnly _list As New List(Of Window)

        Friend Sub New(wb As Workbook)
            _list.Add(New Window(wb))
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Window
            Get
                ' Only numeric indexes work here, whereas Excel also accepts a window's caption.
                Return _list(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _list.GetEnumerator()
        End Function
    End Class
End Namespace
