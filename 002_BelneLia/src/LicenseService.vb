''' <summary>
''' Licence check. No licence can be registered on this build, so the add-in stays locked and the
''' ribbon offers only Tác giả and Cập nhật.
''' </summary>
Public NotInheritable Class LicenseService

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property IsLocked As Boolean
        Get
            Return True
        End Get
    End Property
End Class
