' Stand-in for Office's CustomXMLParts / CustomXMLPart: the workbook's custom XML parts, read from the
' .xlsx when first asked for and written back into it after each save (Workbook.H.vb).
Imports DocumentFormat.OpenXml.Packaging

Namespace Microsoft.Office.Core
    Public Class CustomXMLPart
        Friend ReadOnly Owner As CustomXMLParts
        Public ReadOnly Property XML As String
        Public ReadOnly Property BuiltIn As Boolean

        Friend Sub New(owner As CustomXMLParts, xml As String)
            Me.Owner = owner
            Me.XML = xml
        End Sub

        ''' <summary>The namespace of the root element ("" when the XML has none or does not parse).</summary>
        Public ReadOnly Property NamespaceURI As String
            Get
                Try
                    Return Global.System.Xml.Linq.XElement.Parse(XML).Name.NamespaceName
                Catch
                    Return ""
                End Try
            End Get
        End Property

        Public Sub Delete()
            Owner.List.Remove(Me)
        End Sub
    End Class

    Public Class CustomXMLParts
        Implements IEnumerable
        Friend ReadOnly List As New List(Of CustomXMLPart)

        Public Function Add(Optional XML As String = "", Optional SchemaCollection As Object = Nothing) As CustomXMLPart
            Global.System.Xml.Linq.XDocument.Parse(XML) ' Office refuses XML that does not parse
            Dim p As New CustomXMLPart(Me, XML)
            List.Add(p)
            Return p
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function

        ''' <summary>The parts of an .xlsx file (none when it does not exist).</summary>
        Friend Sub ReadFrom(path As String)
            If Not IO.File.Exists(path) Then Return
            Using doc = SpreadsheetDocument.Open(path, False)
                For Each part In doc.WorkbookPart.CustomXmlParts
                    Using sr As New IO.StreamReader(part.GetStream())
                        List.Add(New CustomXMLPart(Me, sr.ReadToEnd()))
                    End Using
                Next
            End Using
        End Sub

        ''' <summary>Replaces the custom XML parts of the .xlsx file with these.</summary>
        Friend Sub WriteTo(path As String)
            Using doc = SpreadsheetDocument.Open(path, True)
                Dim wbp = doc.WorkbookPart
                wbp.DeleteParts(wbp.CustomXmlParts.ToList())
                For Each p In List
                    Dim part = wbp.AddCustomXmlPart(CustomXmlPartType.CustomXml)
                    Using ms As New IO.MemoryStream(Text.Encoding.UTF8.GetBytes(p.XML))
                        part.FeedData(ms)
                    End Using
                Next
            End Using
        End Sub
    End Class
End Namespace
