Namespace Email
''' <summary>Trạng thái của một dòng trong danh sách gửi batch.</summary>
Public Enum EmailRowStatus
    Idle    ' Chưa xử lý
    Queued  ' Đang chờ
    Sending ' Đang gửi
    ''' <summary>
    ''' ReadRows sets Sent or Failed from the status column. OnlyUnsent leaves out only Sent rows.
    ''' </summary>
    Sent    ' Thành công
    Failed  ' Thất bại
    ''' <summary>
    ''' Set for rows whose address fails IsValidEmail, and no send is attempted for them.
    ''' </summary>
    Skipped ' Bỏ qua (email không hợp lệ)
End Enum

''' <summary>Phương thức gửi email.</summary>
Public Enum SendMethod
    Smtp
    OutlookCom
End Enum


''' <summary>Chế độ đính kèm cho Batch.</summary>
Public Enum AttachmentMode
    StaticOnly
    FolderPattern
    ColumnPath
End Enum


''' <summary>Một dòng trong danh sách gửi batch (đọc từ Excel).</summary>
Public Class EmailRow
    ''' <summary>
    ''' The collections start empty, never Nothing. ToAddress stays Nothing until ReadRows fills it.
    ''' </summary>
    Public Sub New()
        Data = New Dictionary(Of String, String)()
        Attachments = New List(Of String)()
        AttachmentWarnings = New List(Of String)()
    End Sub

    Public Property RowIndex As Integer
    Public Property ToAddress As String
    ''' <summary>
    ''' Keys are the de-duplicated header names, and the default comparer makes lookups
    ''' case-sensitive.
    ''' </summary>
    Public Property Data As Dictionary(Of String, String)
    Public Property Status As EmailRowStatus = EmailRowStatus.Idle
    Public Property ErrorMessage As String = ""
    Public Property Attachments As List(Of String)
    Public Property AttachmentWarnings As List(Of String)
End Class

''' <summary>Kết quả gửi của một email đơn lẻ.</summary>
Public Class SendResult
    Public Property Success As Boolean
    Public Property ToAddress As String
    Public Property ErrorMessage As String = ""
    ''' <summary>
    ''' Stamped when the result object is built, for failures too.
    ''' </summary>
    Public Property SentAt As DateTime = DateTime.Now

    Public Shared Function Ok(toAddress As String) As SendResult
        Return New SendResult() With {.Success = True, .ToAddress = toAddress}
    End Function

    Public Shared Function Fail(toAddress As String, errorMessage As String) As SendResult
        Return New SendResult() With {.Success = False, .ToAddress = toAddress, .ErrorMessage = errorMessage}
    End Function
End Class

''' <summary>Cấu hình cho một lần gửi batch.</summary>
Public Class BatchOptions
    Public Property Method As SendMethod = SendMethod.Smtp
    Public Property DelaySeconds As Integer = 2 ' Delay giữa các email (chống SMTP throttle)
    ''' <summary>
    ''' Extra attempts after the first, so 1 means up to 2 sends.
    ''' </summary>
    Public Property MaxRetries As Integer = 1
    ''' <summary>
    ''' Failed and Skipped rows are still sent again.
    ''' </summary>
    Public Property OnlyUnsent As Boolean = True      ' Bỏ qua dòng đã gửi/đã lưu
    Public Property StatusColumnName As String = ""   ' Điền để set status vào cột này
    ''' <summary>
    ''' Passed only on the Outlook path. The SMTP send does not receive it.
    ''' </summary>
    Public Property SaveDraftOnly As Boolean = False

    ' ── Attachment Options ──
    Public Property StaticAttachments As List(Of String) = New List(Of String)
    Public Property AttachMode As AttachmentMode = AttachmentMode.StaticOnly
    Public Property AttachmentFolder As String = ""
    Public Property AttachmentPattern As String = ""
    Public Property AttachAllInFolder As Boolean = False
    Public Property AttachmentColumnName As String = ""
End Class

''' <summary>Event data cho ProgressChanged.</summary>
Public Class BatchProgressArgs
    ''' <summary>
    ''' A 1-based position among the rows being processed. Total excludes rows left out by
    ''' OnlyUnsent, and the counts cover this run only.
    ''' </summary>
    Public Property Current As Integer
    Public Property Total As Integer
    Public Property Row As EmailRow
    Public Property Result As SendResult
    Public Property SentCount As Integer
    Public Property FailedCount As Integer
    Public Property SkippedCount As Integer
End Class

End Namespace
