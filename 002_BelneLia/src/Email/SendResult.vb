Namespace Email
    Public Class SendResult
        Public Property Success As Boolean
        Public Property ErrorMessage As String = ""
        Public Property RecipientEmail As String = ""
        ''' <summary>
        ''' Stamped in local time when the result object is created, after the send attempt returns.
        ''' </summary>
        Public Property TimeSent As DateTime = DateTime.Now

        Public Shared Function Ok(email As String) As SendResult
            Return New SendResult With {.Success = True, .RecipientEmail = email}
        End Function

        Public Shared Function Fail(email As String, msg As String) As SendResult
            Return New SendResult With {.Success = False, .RecipientEmail = email, .ErrorMessage = msg}
        End Function
    End Class
End Namespace
