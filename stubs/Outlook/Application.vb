' Stand-in for Outlook's Application (ProgId Outlook.Application), which CreateObject finds by its ProgId.
Imports System.Runtime.InteropServices

Namespace Outlook
    <ProgId("Outlook.Application")>
    Public Class Application
        ''' <summary>Folder the mail items are written to: %OUTLOOK_STANDIN_DIR%, else Outlook under the temp folder.</summary>
        Public Shared ReadOnly Property Folder As String
            Get
                Return If(Environment.GetEnvironmentVariable("OUTLOOK_STANDIN_DIR"), IO.Path.Combine(IO.Path.GetTempPath(), "Outlook"))
            End Get
        End Property

        ''' <summary>Only olMailItem (0) is made here.</summary>
        Public Function CreateItem(ItemType As Integer) As MailItem
            If ItemType <> 0 Then Throw New NotSupportedException("CreateItem(" & ItemType & ")")
            Return New MailItem()
        End Function
    End Class
End Namespace
