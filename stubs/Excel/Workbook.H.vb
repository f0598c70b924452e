' Stand-in for Excel's Workbook: custom XML parts, ReadOnly and Saved.
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Workbook
        Private _customXml As Global.Microsoft.Office.Core.CustomXMLParts
        Public Property Saved As Boolean = True
        Public ReadOnly Property [ReadOnly] As Boolean = False

        Public ReadOnly Property CustomXMLParts As Global.Microsoft.Office.Core.CustomXMLParts
            Get
                If _customXml Is Nothing Then
                    _customXml = New Global.Microsoft.Office.Core.CustomXMLParts()
                    _customXml.ReadFrom(FullName)
                End If
                Return _customXml
            End Get
        End Property

        ''' <summary>Saves the ClosedXML workbook to target, then puts the custom XML parts into the file.</summary>
        Private Sub SaveXl(target As String)
            Dim parts = CustomXMLParts ' read from the old file before it is overwritten
            FullName = target
            Xl.SaveAs(FullName)
            parts.WriteTo(FullName)
            Saved = True
        End Sub
    End Class
End Namespace
