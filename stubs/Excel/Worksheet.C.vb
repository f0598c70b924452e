' Stand-in for Excel's Worksheet: its page setup.
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Worksheet
        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return New PageSetup(Me)
            End Get
        End Property
    End Class
End Namespace
