' Stand-in for Excel's Workbook: read-only and structure protection state.
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Workbook
        ''' <summary>True when the workbook's file is read-only on disk.</summary>
        Public ReadOnly Property [ReadOnly] As Boolean
            Get
                Return IO.File.Exists(FullName) AndAlso (IO.File.GetAttributes(FullName) And IO.FileAttributes.ReadOnly) <> 0
            End Get
        End Property

        Public ReadOnly Property ProtectStructure As Boolean
            Get
                Return Xl.IsProtected
            End Get
        End Property
    End Class
End Namespace
