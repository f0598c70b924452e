' Stand-in for Excel's Workbook.PublishObjects: ranges published as static HTML files (issue [F]).
Imports System.Net

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Workbook
        Private _publish As PublishObjects

        Public ReadOnly Property PublishObjects As PublishObjects
            Get
                If _publish Is Nothing Then _publish = New PublishObjects(Me)
                Return _publish
            End Get
        End Property
    End Class

    Partial Public Class PublishObjects
        Friend ReadOnly List As New List(Of PublishObject)
        Public ReadOnly Property Parent As Workbook

        Friend Sub New(wb As Workbook)
            Parent = wb
        End Sub

        ''' <summary>
        ''' HtmlType, DivID and Title are ignored, so the output is always a plain static table.
        ''' </summary>
        Public Function Add(SourceType As XlSourceType, Filename As String, Optional Sheet As Object = Nothing, Optional Source As Object = Nothing, Optional HtmlType As Object = Nothing, Optional DivID As Object = Nothing, Optional Title As Object = Nothing) As PublishObject
            If SourceType <> XlSourceType.xlSourceRange Then Throw New NotSupportedException("Only ranges are published here.")
            Dim p As New PublishObject(Me, Filename, CType(Parent.Sheets(CStr(Sheet)), Worksheet).Range(Source))
            List.Add(p)
            Return p
        End Function
    End Class

    Partial Public Class PublishObject
        Private ReadOnly _owner As PublishObjects
        Private ReadOnly _source As Range
        Public Property Filename As String

        Friend Sub New(owner As PublishObjects, file As String, source As Range)
            _owner = owner
            Filename = file
            _source = source
        End Sub

        ''' <summary>Writes the range's visible rows and columns as an HTML table of the cells' shown text.</summary>
        Public Sub Publish(Optional Create As Object = Nothing)
            Dim xl = _source.Worksheet.Xl, a = _source.Areas_(0)
            Dim html As New Text.StringBuilder("<html><head><meta charset=""utf-8""></head><body><table border=""1"" cellspacing=""0"">")
            For r = a(0) To a(2)
                If xl.Row(r).IsHidden Then Continue For
                html.Append("<tr>")
                For c = a(1) To a(3)
                    If Not xl.Column(c).IsHidden Then html.Append("<td>" & WebUtility.HtmlEncode(CStr(_source.Worksheet.Cells(r, c).Text)) & "</td>")
                Next
                html.AppendLine("</tr>")
            Next
            ' The file is replaced whatever Create says, whereas Excel with Create False adds the
            ' item at the end of an existing file.
            IO.File.WriteAllText(Filename, html.Append("</table></body></html>").ToString(), New Text.UTF8Encoding(False))
        End Sub

        Public Sub Delete()
            _owner.List.Remove(Me)
        End Sub
    End Class

    Public Enum XlSourceType
        xlSourceRange = 4
    End Enum

    Public Enum XlHtmlType
        xlHtmlStatic = 0
    End Enum
End Namespace
