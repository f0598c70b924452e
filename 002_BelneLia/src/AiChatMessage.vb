''' <summary>
''' Pairs a role string with the text content of one chat message.
''' </summary>
Friend Class AiChatMessage
    Friend Role As String
    Friend Content As String
End Class
