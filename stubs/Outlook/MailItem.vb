' Stand-in for Outlook's MailItem: Save writes the message (.eml) to the Drafts folder, Send to the Sent folder.
Imports System.Net.Mail

Namespace Outlook
    Public Class MailItem
        Public Property [To] As String
        Public Property Subject As String
        Public Property HTMLBody As String
        Public ReadOnly Property Attachments As New Attachments()

        Public Sub Save()
            Write("Drafts")
        End Sub

        Public Sub Send()
            Write("Sent")
        End Sub

        Private Sub Write(folderName As String)
            Dim dir = IO.Path.Combine(Application.Folder, folderName)
            IO.Directory.CreateDirectory(dir)
            ' The sender is a fixed address here, whereas Outlook sends from the account of the
            ' current profile.
            Using m As New MailMessage("outlook@localhost", [To], Subject, HTMLBody) With {.IsBodyHtml = True}
                m.SubjectEncoding = Text.Encoding.UTF8
                m.BodyEncoding = Text.Encoding.UTF8
                For Each f In Attachments.Files
                    m.Attachments.Add(New Attachment(f))
                Next
                Using c As New SmtpClient() With {.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory, .PickupDirectoryLocation = dir}
                    c.Send(m)
                End Using
            End Using
        End Sub
    End Class

    ''' <summary>Stand-in for Outlook's Attachments: files by path.</summary>
    Public Class Attachments
        Friend ReadOnly Files As New List(Of String)

        ''' <summary>
        ''' Outlook's Attachments.Add returns an Attachment object, but this stub returns Source
        ''' itself and keeps it only as a path string.
        ''' </summary>
        Public Function Add(Source As Object) As Object
            Files.Add(CStr(Source))
            Return Source
        End Function
    End Class
End Namespace
