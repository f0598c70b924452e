Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' Per-user store of the AI settings (an XML file under the user's application data). The API key
''' stays as AiSettings keeps it (DPAPI-protected).
''' </summary>
Friend NotInheritable Class AiConfig
    Friend Shared StorePath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "AlviVex", "AiSettings.xml")

    Private Sub New()
    End Sub

    ''' <summary>A fresh copy on every call; defaults when the file is missing or unreadable.</summary>
    Friend Shared Function Load() As AiSettings
        Try
            If File.Exists(StorePath) Then
                Using st = File.OpenRead(StorePath)
                    Return CType(New XmlSerializer(GetType(AiSettings)).Deserialize(st), AiSettings)
                End Using
            End If
        Catch ex As Exception
        End Try
        Return New AiSettings()
    End Function

    Friend Shared Sub Save(settings As AiSettings)
        Directory.CreateDirectory(Path.GetDirectoryName(StorePath))
        Using st = File.Create(StorePath)
            Call New XmlSerializer(GetType(AiSettings)).Serialize(st, settings)
        End Using
    End Sub
End Class
