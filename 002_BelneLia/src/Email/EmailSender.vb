' Delivers one message to one recipient, either through System.Net.Mail SMTP using a stored
' SmtpProfile or through a late-bound Outlook COM instance. Both paths check the recipient first,
' decide between HTML and plain text with EmailTemplate.IsHtml, attach only paths that exist on
' disk, and report the outcome as a SendResult instead of throwing. TestSmtpConnection reuses
' SendSmtp by mailing the profile's own from address.
Imports System.Net
Imports System.Net.Mail
Imports System.Text

Namespace Email
    ''' <summary>Gửi email qua SMTP hoặc Outlook COM</summary>
    Public Class EmailSender
        Public Shared Function SendSmtp(profile As SmtpProfile,
                                         toEmail As String,
                                         subject As String,
                                         bodyHtml As String,
                                         attachmentPaths As IEnumerable(Of String)) As SendResult
            ' The profile check comes before the recipient check, so a Nothing profile reports the
            ' configuration message even when the recipient is also empty.
            If profile Is Nothing Then
                Return SendResult.Fail(toEmail, "Chưa cấu hình SMTP.")
            End If
            If String.IsNullOrWhiteSpace(toEmail) Then
                Return SendResult.Fail(toEmail, "Email người nhận trống.")
            End If

            Try
                ' GetPassword yields an empty string when the stored value cannot be decrypted, so
                ' the send still goes ahead with an empty password.
                Dim pwd = profile.GetPassword()
                Dim cred As New NetworkCredential(profile.Username, pwd)

                Using client As New SmtpClient(profile.Host, profile.Port)
                    client.EnableSsl = profile.EnableSsl
                    client.Credentials = cred
                    client.DeliveryMethod = SmtpDeliveryMethod.Network
                    client.Timeout = 30000 ' 30s

                    Using mail As New MailMessage()
                        If String.IsNullOrWhiteSpace(profile.DisplayName) Then
                            mail.From = New MailAddress(profile.FromAddress)
                        Else
                            ' The display name is UTF-8 encoded so that non-ASCII names survive in
                            ' the From header.
                            mail.From = New MailAddress(profile.FromAddress, profile.DisplayName, Encoding.UTF8)
                        End If

                        mail.To.Add(toEmail.Trim())
                        mail.Subject = subject
                        mail.SubjectEncoding = Encoding.UTF8
                        mail.Body = bodyHtml
                        mail.BodyEncoding = Encoding.UTF8
                        ' Only text that begins with '<' after leading whitespace is sent as HTML;
                        ' otherwise the client sends the body as plain text.
                        mail.IsBodyHtml = EmailTemplate.IsHtml(bodyHtml)

                        If attachmentPaths IsNot Nothing Then
                            For Each f In attachmentPaths
                                ' Blank or missing attachment paths are skipped without notice, so
                                ' the message is still sent without them.
                                If Not String.IsNullOrWhiteSpace(f) AndAlso IO.File.Exists(f) Then
                                    mail.Attachments.Add(New Attachment(f))
                                End If
                            Next
                        End If

                        client.Send(mail)
                    End Using
                End Using

                Return SendResult.Ok(toEmail)
            Catch ex As SmtpException
                Return SendResult.Fail(toEmail, $"SMTP lỗi ({ex.StatusCode}): {ex.Message}")
            Catch ex As Exception
                Return SendResult.Fail(toEmail, ex.Message)
            End Try
        End Function

        ''' <summary>Gửi qua Outlook COM — KHÔNG dùng CreateItemFromTemplate</summary>
        Public Shared Function SendViaOutlook(toEmail As String,
                                               subject As String,
                                               bodyHtml As String,
                                               attachmentPaths As IEnumerable(Of String),
                                               Optional fromDisplay As String = "",
                                               Optional saveDraftOnly As Boolean = False) As SendResult
            If String.IsNullOrWhiteSpace(toEmail) Then
                Return SendResult.Fail(toEmail, "Email người nhận trống.")
            End If

            Dim outlookApp As Object = Nothing
            Dim mailItem As Object = Nothing
            Try
                outlookApp = GetOrCreateOutlook()
                If outlookApp Is Nothing Then
                    Return SendResult.Fail(toEmail, "Không thể khởi động Outlook. Hãy đảm bảo Outlook đã được cài đặt.")
                End If

                mailItem = outlookApp.CreateItem(0) 'olMailItem

                mailItem.To = toEmail.Trim()
                mailItem.Subject = subject
                ' HTMLBody is always set, so plain text is first escaped and wrapped by
                ' PlainToHtml to keep its line breaks.
                mailItem.HTMLBody = If(EmailTemplate.IsHtml(bodyHtml), bodyHtml, EmailTemplate.PlainToHtml(bodyHtml))

                If attachmentPaths IsNot Nothing Then
                    For Each f In attachmentPaths
                        If Not String.IsNullOrWhiteSpace(f) AndAlso IO.File.Exists(f) Then
                            mailItem.Attachments.Add(f)
                        End If
                    Next
                End If

                ' With saveDraftOnly the item is only saved in Outlook, not sent, yet the result
                ' still reports success.
                If saveDraftOnly Then
                    mailItem.Save()
                Else
                    mailItem.Send()
                End If

                Return SendResult.Ok(toEmail)
            Catch ex As Exception
                Return SendResult.Fail(toEmail, $"Outlook lỗi: {ex.Message}")
            Finally
                ' Releases this method's reference to the mail item whether sending succeeded or
                ' threw.
                If mailItem IsNot Nothing AndAlso Runtime.InteropServices.Marshal.IsComObject(mailItem) Then Runtime.InteropServices.Marshal.ReleaseComObject(mailItem)
            End Try
        End Function

        ''' <summary>
        ''' CreateObject returns the running Outlook (a single-instance server) or starts one. Nothing
        ''' means both attempts failed.
        ''' </summary>
        Private Shared Function GetOrCreateOutlook() As Object
            Try
                Return CreateObject("Outlook.Application")
            Catch ex As Exception
                ' Late-bind COM: dùng Activator với progID
                Try
                    ' On this fallback path, an unregistered ProgID makes GetTypeFromProgID return
                    ' Nothing, CreateInstance then throws, and the inner catch turns that into
                    ' Nothing.
                    Return Activator.CreateInstance(System.Type.GetTypeFromProgID("Outlook.Application"))
                Catch
                    Return Nothing
                End Try
            End Try
        End Function

        Public Shared Function IsOutlookInstalled() As Boolean
            Try
                ' Only checks that the Outlook ProgID is registered; Outlook itself is not
                ' started.
                Return System.Type.GetTypeFromProgID("Outlook.Application") IsNot Nothing
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Kiểm tra kết nối SMTP bằng cách gửi email test tới chính from address</summary>
        Public Shared Function TestSmtpConnection(profile As SmtpProfile) As SendResult
            Dim subject = "[AlviVex] Kiểm tra kết nối SMTP"
            Dim body = "<html><body><p>Kết nối SMTP thành công! ✅</p><p>Gửi từ <b>AlviVex v2</b></p></body></html>"
            ' With a Nothing profile, ?. passes Nothing as the recipient, and SendSmtp's profile
            ' check returns the configuration failure first. The body starts with '<html', so it
            ' is sent as HTML.
            Return SendSmtp(profile, profile?.FromAddress, subject, body, Nothing)
        End Function
    End Class
End Namespace
