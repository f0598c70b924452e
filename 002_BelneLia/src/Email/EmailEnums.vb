Namespace Email
    Public Enum AttachmentMode As Integer
        StaticOnly = 0
        FolderPattern = 1
        ColumnPath = 2
    End Enum

    ''' <summary>
    ''' Explicit values fix each number regardless of declaration order.
    ''' </summary>
    Public Enum EmailRowStatus As Integer
        Pending = 0
        Sent = 1
        Failed = 2
        Skipped = 3
    End Enum

    Public Enum SendMethod As Integer
        Smtp = 0
        OutlookCom = 1
    End Enum
End Namespace
