' Defines the SMTP profile record and the store that holds a list of profiles for XML persistence,
' with the password kept encrypted through Windows DPAPI.
Imports System.Security.Cryptography
Imports System.Text

Namespace Email
    <Serializable>
    Public Class SmtpProfile
        Public Property ProfileName As String
        Public Property Host As String
        Public Property Port As Integer
        Public Property EnableSsl As Boolean
        Public Property Username As String
        Public Property EncryptedPassword As String
        Public Property FromAddress As String
        Public Property DisplayName As String
        Public Property DelaySeconds As Integer
        Public Property MaxRetries As Integer

        ''' <summary>
        ''' XmlSerializer runs this constructor before applying values from the file, so elements
        ''' missing from a saved file keep these defaults.
        ''' </summary>
        Public Sub New()
            ProfileName = "Tùy chỉnh"
            Host = ""
            Port = 587
            EnableSsl = True
            Username = ""
            EncryptedPassword = ""
            FromAddress = ""
            DisplayName = ""
            DelaySeconds = 2
            MaxRetries = 1
        End Sub

        Public Function GetPassword() As String
            If String.IsNullOrEmpty(EncryptedPassword) Then Return ""
            Try
                Dim data = Convert.FromBase64String(EncryptedPassword)
                ' CurrentUser scope means only the same Windows user account can decrypt, so a
                ' config copied to another account yields an empty password; invalid Base64 does
                ' too.
                Dim decrypted = ProtectedData.Unprotect(data, Nothing, DataProtectionScope.CurrentUser)
                Return Encoding.UTF8.GetString(decrypted)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' An empty input, or a failure to encrypt, clears the stored password rather than keeping
        ''' the previous one.
        ''' </summary>
        Public Sub SetPassword(plainText As String)
            If String.IsNullOrEmpty(plainText) Then
                EncryptedPassword = ""
                Return
            End If
            Try
                Dim data = Encoding.UTF8.GetBytes(plainText)
                Dim encrypted = ProtectedData.Protect(data, Nothing, DataProtectionScope.CurrentUser)
                EncryptedPassword = Convert.ToBase64String(encrypted)
            Catch ex As Exception
                EncryptedPassword = ""
            End Try
        End Sub

        Public Function Clone() As SmtpProfile
            ' Copies the encrypted string rather than the plain password, so the clone decrypts to
            ' the same value for the same user.
            Return New SmtpProfile With {
                .ProfileName = Me.ProfileName, .Host = Me.Host, .Port = Me.Port,
                .EnableSsl = Me.EnableSsl, .Username = Me.Username,
                .EncryptedPassword = Me.EncryptedPassword, .FromAddress = Me.FromAddress,
                .DisplayName = Me.DisplayName, .DelaySeconds = Me.DelaySeconds,
                .MaxRetries = Me.MaxRetries
            }
        End Function
    End Class

    <Serializable>
    Public Class EmailConfigStore
        ''' <summary>
        ''' Starts as an empty list, so a new store, such as the fallback from LoadStore, has no
        ''' profiles rather than Nothing.
        ''' </summary>
        Public Property Profiles As New List(Of SmtpProfile)
        Public Property LastUsedProfileName As String = ""
    End Class
End Namespace
