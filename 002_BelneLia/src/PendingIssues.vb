' Compile-only declarations of classes that open issues bring. Each issue deletes its block when its
' real classes (or its files, now outside the build) come in; nothing here is called by a job.

' [I]
Partial Friend Class Frm_SendMail
    Inherits Form
    Friend Shared ReadOnly Property Instance As Frm_SendMail
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class
