''' <summary>
''' Version and update checks for the add-in.
''' </summary>
Partial Public NotInheritable Class UpdateService

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The add-in's version, as the assembly carries it.
    ''' </summary>
    Public Shared Function GetDisplayVersion() As String
        Return GetType(UpdateService).Assembly.GetName().Version.ToString()
    End Function
End Class
