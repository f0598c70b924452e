Partial Public Class AlviVex
End Class
