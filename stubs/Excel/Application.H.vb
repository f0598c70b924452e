' Stand-in for Excel's Application: the active window and the windows of all open workbooks.
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Application
        Public ReadOnly Property ActiveWindow As Window
            Get
                Return If(_activeWorkbook Is Nothing, Nothing, _activeWorkbook.Windows(1))
            End Get
        End Property

        Public ReadOnly Property Windows As Windows
            Get
                Return New Windows(Workbooks.SelectMany(Function(wb) wb.Windows.Cast(Of Window)()))
            End Get
        End Property
    End Class

    Partial Public Class Windows
        Friend Sub New(all As IEnumerable(Of Window))
            _list.AddRange(all)
        End Sub
    End Class
End Namespace
