' Stand-in for Excel's Window.
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Window
        Private Shared _next As Integer = &H10000
        Public ReadOnly Property Parent As Workbook
        Public ReadOnly Property Hwnd As Integer
        Private _caption As Object

        Friend Sub New(wb As Workbook)
            Parent = wb
            _next += 2
            ' Hwnd is a counter value, not a window handle as in Excel.
            Hwnd = _next
        End Sub

        Public Property Caption As Object
            Get
                Return If(_caption, Parent.Name)
            End Get
            Set(value As Object)
                _caption = value
            End Set
        End Property
    End Class
End Namespace
