' Holds AI connection settings and keeps the API key only as DPAPI-encrypted Base64 bound to the
' current Windows user. SetApiKey encrypts the UTF-8 bytes into EncryptedKey, and GetApiKey
' reverses this. Only the same user profile that saved the key can read it back.
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' AI接入配置:供应商、模型、接口地址、超时(默认60秒)、API Key 与默认运行开关。
''' API Key 经 Windows DPAPI(当前用户)加密后保存,不以明文保存。
''' </summary>
<Serializable>
Public Class AiSettings
    Public Property Provider As String = "DeepSeek"
    Public Property Model As String = "deepseek-flash"
    Public Property BaseUrl As String = ""
    ' DPAPI(CurrentUser) 加密后的 Base64,绝不存明文 Key。
    Public Property EncryptedKey As String = ""
    Public Property TimeoutSeconds As Integer = 60
    Public Property RunAiByDefault As Boolean = False

    ''' <summary>读出明文 API Key;失败或无 Key 返回空字符串。</summary>
    Public Function GetApiKey() As String
        ' An unset key returns "" at once, so there is nothing to decode.
        If String.IsNullOrEmpty(EncryptedKey) Then Return ""
        Try
            ' Bad Base64, a key saved under another user, or damaged bytes throw here.
            Dim bytes() As Byte = ProtectedData.Unprotect(Convert.FromBase64String(EncryptedKey), Nothing,
                                                          DataProtectionScope.CurrentUser)
            Return Encoding.UTF8.GetString(bytes)
        Catch ex As Exception
            ' Each such failure becomes "", so callers cannot tell an unreadable key from no key.
            Return ""
        End Try
    End Function

    ''' <summary>加密保存明文 API Key;传空字符串则清除已保存的 Key。</summary>
    Public Sub SetApiKey(plainText As String)
        ' Null and empty both clear the key, so an empty string is never encrypted.
        If String.IsNullOrEmpty(plainText) Then
            EncryptedKey = ""
            Return
        End If
        Dim bytes() As Byte = ProtectedData.Protect(Encoding.UTF8.GetBytes(plainText), Nothing,
                                                    DataProtectionScope.CurrentUser)
        EncryptedKey = Convert.ToBase64String(bytes)
    End Sub
End Class
