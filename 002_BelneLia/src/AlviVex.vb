Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core
Imports Microsoft.VisualStudio.Tools

Partial Public Class AlviVex
End Class
