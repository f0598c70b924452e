' Stand-in for Excel's ListObjects / ListObject: the sheet's tables, kept as ClosedXML tables.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Public Enum XlListObjectSourceType
        xlSrcExternal = 0
        xlSrcRange = 1
    End Enum

    Public Enum XlYesNoGuess
        xlGuess = 0
        xlYes = 1
        xlNo = 2
    End Enum

    Partial Public Class ListObjects
        Implements IEnumerable
        Public ReadOnly Property Parent As Worksheet

        Friend Sub New(ws As Worksheet)
            Parent = ws
        End Sub

        ''' <summary>A table over Source; its first row is the header row (xlYes).</summary>
        Public Function Add(Optional SourceType As XlListObjectSourceType = XlListObjectSourceType.xlSrcRange, Optional Source As Object = Nothing,
                            Optional LinkSource As Object = Nothing, Optional XlListObjectHasHeaders As XlYesNoGuess = XlYesNoGuess.xlGuess) As ListObject
            ' SourceType, LinkSource and the header argument are ignored, and only the first area
            ' is used; Excel honours xlNo and xlGuess.
            Dim r = CType(Source, Range).Areas_(0)
            Dim t = Parent.Xl.Range(r(0), r(1), r(2), r(3)).CreateTable()
            Return New ListObject(Parent, t)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Parent.Xl.Tables.Count()
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Parent.Xl.Tables.Select(Function(t) New ListObject(Parent, t)).ToList().GetEnumerator()
        End Function
    End Class

    Partial Public Class ListObject
        Private ReadOnly _ws As Worksheet
        Friend ReadOnly Xl As IXLTable

        Friend Sub New(ws As Worksheet, t As IXLTable)
            _ws = ws
            Xl = t
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return Xl.Name
            End Get
        End Property

        ''' <summary>Turns the table back into a plain range; cell contents stay.</summary>
        Public Sub Unlist()
            _ws.Xl.Tables.Remove(Xl.Name)
        End Sub
    End Class

    Partial Public Class Worksheet
        Public ReadOnly Property ListObjects As ListObjects
            Get
                Return New ListObjects(Me)
            End Get
        End Property
    End Class
End Namespace
