' Persists SMTP settings as one XML file in the current user's roaming application data folder and
' offers a fixed list of common provider presets. LoadStore and SaveStore round-trip an
' EmailConfigStore through XmlSerializer, and FindProfile looks up a profile by name inside a
' loaded store.
Imports System.IO
Imports System.Xml.Serialization

Namespace Email
    Public Module EmailConfigHelper
        Private ReadOnly ConfigDir As String =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "AlviVex")
        Private ReadOnly ConfigFile As String = Path.Combine(ConfigDir, "email_config.xml")

        ''' <summary>
        ''' Builds a new list on each call, so callers may edit the presets freely; the last entry
        ''' has an empty host for a server the user fills in.
        ''' </summary>
        Public Function GetPresets() As List(Of SmtpProfile)
            Return New List(Of SmtpProfile) From {
                New SmtpProfile With {.ProfileName = "Gmail", .Host = "smtp.gmail.com", .Port = 587, .EnableSsl = True},
                New SmtpProfile With {.ProfileName = "Outlook / Hotmail", .Host = "smtp-mail.outlook.com", .Port = 587, .EnableSsl = True},
                New SmtpProfile With {.ProfileName = "Yahoo Mail", .Host = "smtp.mail.yahoo.com", .Port = 587, .EnableSsl = True},
                New SmtpProfile With {.ProfileName = "Tùy chỉnh", .Host = "", .Port = 587, .EnableSsl = True}
            }
        End Function

        Public Function LoadStore() As EmailConfigStore
            Try
                ' A missing file and any read or parse error below both yield an empty store, so
                ' callers never receive Nothing.
                If Not File.Exists(ConfigFile) Then Return New EmailConfigStore()
                Dim ser = New XmlSerializer(GetType(EmailConfigStore))
                Using fs = File.OpenRead(ConfigFile)
                    Return CType(ser.Deserialize(fs), EmailConfigStore)
                End Using
            Catch
                Return New EmailConfigStore()
            End Try
        End Function

        Public Sub SaveStore(store As EmailConfigStore)
            Try
                If Not Directory.Exists(ConfigDir) Then Directory.CreateDirectory(ConfigDir)
                Dim ser = New XmlSerializer(GetType(EmailConfigStore))
                ' File.Create truncates an existing file; errors are swallowed, so the caller gets
                ' no signal when a save fails.
                Using fs = File.Create(ConfigFile)
                    ser.Serialize(fs, store)
                End Using
            Catch
            End Try
        End Sub

        Public Function FindProfile(store As EmailConfigStore, name As String) As SmtpProfile
            If store Is Nothing Then Return Nothing
            ' Returns the first profile whose name equals the argument under VB's = comparison, or
            ' Nothing when none matches.
            Return store.Profiles.FirstOrDefault(Function(p) p.ProfileName = name)
        End Function
    End Module
End Namespace
