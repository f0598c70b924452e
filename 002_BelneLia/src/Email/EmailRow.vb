Namespace Email
    ''' <summary>1 dòng dữ liệu email</summary>
    Public Class EmailRow
        Public Property RowIndex As Integer
        Public Property ToAddress As String
        ''' <summary>Chứa tất cả dữ liệu cột của row, key = tên cột, dùng để render placeholder</summary>
        Public Property Data As New Dictionary(Of String, String)
        ''' <summary>
        ''' Paths are checked only at send time. EmailSender skips missing ones without failing the
        ''' row.
        ''' </summary>
        Public Property Attachments As New List(Of String)  ' đường dẫn file đính kèm
        ''' <summary>
        ''' Every new row starts as Pending.
        ''' </summary>
        Public Property Status As EmailRowStatus = EmailRowStatus.Pending
        Public Property ErrorMessage As String = ""
        ''' <summary>Cảnh báo cụ thể cho từng đính kèm, ví dụ: resolve sai, không tìm thấy file</summary>
        Public Property AttachmentWarnings As New List(Of String)
    End Class
End Namespace
