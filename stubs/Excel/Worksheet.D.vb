' Stand-in for Excel's Worksheet: manual page breaks, protection, row height.
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Worksheet
        Public ReadOnly Property HPageBreaks As HPageBreaks
            Get
                Return New HPageBreaks(Me)
            End Get
        End Property

        Public Sub ResetAllPageBreaks()
            Xl.PageSetup.RowBreaks.Clear()
            Xl.PageSetup.ColumnBreaks.Clear()
        End Sub

        Public ReadOnly Property StandardHeight As Double
            Get
                Return Xl.RowHeight
            End Get
        End Property

        Public ReadOnly Property ProtectContents As Boolean
            Get
                Return Xl.IsProtected
            End Get
        End Property

    End Class

    ''' <summary>Stand-in for Excel's HPageBreaks: the sheet's manual row breaks in ClosedXML.</summary>
    Partial Public Class HPageBreaks
        Private ReadOnly _ws As Worksheet

        Friend Sub New(ws As Worksheet)
            _ws = ws
        End Sub

        ''' <summary>A break above the first row of Before.</summary>
        Public Function Add(Before As Object) As Object
            _ws.Xl.PageSetup.AddHorizontalPageBreak(CType(Before, Range).Row - 1)
            Return True
        End Function
    End Class
End Namespace
