Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' OpenAI-compatible chat-completions client: POST {model, messages} to the base URL (the
''' provider's when BaseUrl is empty) with the bearer key and the settings' timeout.
''' </summary>
Friend NotInheritable Class AiChatClient
    ''' <summary>
    ''' The private constructor means the class is never instantiated, and every member is called
    ''' through the class name.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A key made only of spaces counts as missing, because GetKey trims it before the length test,
    ''' and a Nothing key becomes "".
    ''' </summary>
    Friend Shared Function HasCredential(settings As AiSettings) As Boolean
        Return settings IsNot Nothing AndAlso GetKey(settings).Length > 0
    End Function

    Friend Shared Function ProviderUrl(provider As String) As String
        ' The match ignores case and surrounding spaces, so " OpenAI " picks the first case. Any
        ' other value, including Nothing or an empty provider, falls to Case Else and gets the
        ' default base URL.
        Select Case (If(provider, "")).Trim().ToLowerInvariant()
            Case "openai" : Return "https://api.openai.com/v1"
            Case Else : Return "https://api.deepseek.com"
        End Select
    End Function

    ''' <summary>The endpoint: the base URL with /chat/completions added unless it already ends so.</summary>
    Friend Shared Function EndpointOf(settings As AiSettings) As String
        Dim url = (If(settings.BaseUrl, "")).Trim()
        If url.Length = 0 Then url = ProviderUrl(settings.Provider)
        ' All trailing slashes are removed first. This way "…/v1/" becomes "…/v1/chat/completions"
        ' with no double slash, and a base already ending in "/chat/completions/" is recognised
        ' and kept as is.
        url = url.TrimEnd("/"c)
        If Not url.EndsWith("/chat/completions", StringComparison.OrdinalIgnoreCase) Then url &= "/chat/completions"
        Return url
    End Function

    ''' <summary>Returns the assistant's text; any failure throws with a readable message.</summary>
    Friend Shared Function Complete(settings As AiSettings, messages As IList(Of AiChatMessage), tag As String) As String
        ' The same serializer writes the request and reads the reply. Raising MaxJsonLength stops
        ' long conversations or long answers from being rejected by the serializer's default size
        ' limit.
        Dim ser As New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}
        Dim msgs As New List(Of Object)
        For Each m In messages
            ' Each message becomes a plain string dictionary, so the JSON carries exactly the keys
            ' "role" and "content" in the order the caller gave.
            msgs.Add(New Dictionary(Of String, String) From {{"role", m.Role}, {"content", m.Content}})
        Next
        Dim body = Encoding.UTF8.GetBytes(ser.Serialize(New Dictionary(Of String, Object) From {
            {"model", settings.Model}, {"messages", msgs}, {"stream", False}}))
        Dim url = EndpointOf(settings)
        ' Math.Max keeps a zero or negative setting from disabling the wait. For example, 0 gives
        ' 1 s (1000 ms) and 30 gives 30000 ms, used for both the connect timeout and the
        ' read/write timeout.
        Dim timeoutMs = Math.Max(1, settings.TimeoutSeconds) * 1000
        Dim text As String
        Try
            Dim req = CType(WebRequest.Create(url), HttpWebRequest)
            req.Method = "POST"
            req.ContentType = "application/json; charset=utf-8"
            req.Headers(HttpRequestHeader.Authorization) = "Bearer " & GetKey(settings)
            req.UserAgent = If(tag, "")
            req.Timeout = timeoutMs
            req.ReadWriteTimeout = timeoutMs
            ' The body stream must be written and closed before GetResponse is called.
            Using st = req.GetRequestStream()
                st.Write(body, 0, body.Length)
            End Using
            Using resp = req.GetResponse(), sr As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                text = sr.ReadToEnd()
            End Using
        Catch ex As WebException When ex.Status = WebExceptionStatus.Timeout
            Throw New InvalidOperationException("AI không trả lời sau " & settings.TimeoutSeconds & " giây.")
        Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse
            Dim resp = CType(ex.Response, HttpWebResponse)
            Dim detail = ""
            ' Reading the error body is best effort. If it fails, detail stays empty and the
            ' message ends with "." after the status code.
            Try
                Using sr As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                    detail = ErrorText(ser, sr.ReadToEnd())
                End Using
            Catch
            End Try
            ' For example, status 401 with the body {"error":{"message":"bad key"}} gives "AI báo
            ' lỗi HTTP 401: bad key".
            Throw New InvalidOperationException("AI báo lỗi HTTP " & CInt(resp.StatusCode) & If(detail.Length > 0, ": " & detail, "."))
        Catch ex As WebException
            Throw New InvalidOperationException("Không kết nối được AI (" & url & "): " & ex.Message)
        End Try
        ' Parsing is kept separate, so malformed JSON, a missing "choices" key, an empty array or
        ' unexpected types all end in the same readable message. Only the first choice is read.
        Try
            Dim root = CType(ser.DeserializeObject(text), Dictionary(Of String, Object))
            Dim choice = CType(CType(root("choices"), Object())(0), Dictionary(Of String, Object))
            Return Convert.ToString(CType(choice("message"), Dictionary(Of String, Object))("content"))
        Catch ex As Exception
            Throw New InvalidOperationException("AI trả về dữ liệu không đọc được.")
        End Try
    End Function

    ''' <summary>
    ''' "error" may be an object holding "message" or a plain value. A body that is not a JSON
    ''' object, or that lacks "error", throws and falls back to the raw trimmed text.
    ''' </summary>
    Private Shared Function ErrorText(ser As JavaScriptSerializer, body As String) As String
        Try
            Dim root = CType(ser.DeserializeObject(body), Dictionary(Of String, Object))
            Dim err = root("error")
            If TypeOf err Is Dictionary(Of String, Object) Then Return Convert.ToString(CType(err, Dictionary(Of String, Object))("message"))
            Return Convert.ToString(err)
        Catch
            Return If(body, "").Trim()
        End Try
    End Function

    Private Shared Function GetKey(settings As AiSettings) As String
        Return If(settings.GetApiKey(), "").Trim()
    End Function
End Class
