' Stand-in for Excel: compile-only declarations of members that open issues implement. Each issue
' moves the members its jobs call into a file of its own, implemented over ClosedXML.
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Application
        ' [C]
        Public Function InchesToPoints(Inches As Double) As Double
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Class Comment
        ' [C]
        Public Function Text(Optional Text_ As Object = Nothing, Optional Start As Object = Nothing, Optional Overwrite As Object = Nothing) As String
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Class PageSetup
        ' [C]
        Public Property PaperSize As XlPaperSize
        Public Property Zoom As Object
        Public Property LeftMargin As Double
        Public Property RightMargin As Double
        Public Property TopMargin As Double
        Public Property BottomMargin As Double
        Public Property HeaderMargin As Double
        Public Property FooterMargin As Double
    End Class

    Partial Public Class Name
        ' [C]
        Public ReadOnly Property RefersToR1C1 As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Partial Public Class Range
        ' [C]
        Public Property Hidden As Object
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As Object)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Function Delete(Optional Shift As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property MergeCells As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub ClearComments()
            Throw New NotImplementedException()
        End Sub
        Public Function AddComment(Optional Text As Object = Nothing) As Comment
            Throw New NotImplementedException()
        End Function
        Public Function SpecialCells(Type As XlCellType, Optional Value As Object = Nothing) As Range
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property CountLarge As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace
