' Stand-in for the VSTO runtime: the Excel ApplicationFactory handed to the add-in.
Namespace Microsoft.Office.Tools.Excel
    Public NotInheritable Class ApplicationFactory
        Private ReadOnly _ribbonFactory As New Global.Microsoft.Office.Tools.Ribbon.RibbonFactory()
        Friend ReadOnly TaskPaneCollections As New List(Of Global.Microsoft.Office.Tools.CustomTaskPaneCollection)

        Friend Sub New()
        End Sub

        Public Function GetRibbonFactory() As Global.Microsoft.Office.Tools.Ribbon.RibbonFactory
            Return _ribbonFactory
        End Function

        Public Function CreateCustomTaskPaneCollection(host As Object, hostContext As Object, primaryCookie As String, identifier As String, container As Object) As Global.Microsoft.Office.Tools.CustomTaskPaneCollection
            Dim c As New Global.Microsoft.Office.Tools.CustomTaskPaneCollection()
            TaskPaneCollections.Add(c)
            Return c
        End Function

        ''' <summary>
        ''' Every argument is ignored here, and the returned collection has no Add, unlike VSTO's
        ''' SmartTagCollection, which holds the add-in's smart tags.
        ''' </summary>
        Public Function CreateSmartTagCollection(host As Object, hostContext As Object, primaryCookie As String, identifier As String, container As Object) As Global.Microsoft.Office.Tools.SmartTagCollection
            Return New Global.Microsoft.Office.Tools.SmartTagCollection()
        End Function
    End Class
End Namespace
