' Stand-in for Excel's Workbook: structure protection state.
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Workbook
        Public ReadOnly Property ProtectStructure As Boolean
            Get
                Return Xl.IsProtected
            End Get
        End Property
    End Class
End Namespace
