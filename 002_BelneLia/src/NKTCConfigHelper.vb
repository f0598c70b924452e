''' <summary>Ảnh chụp cấu hình nhật ký thi công và KQTN (điền từ WorkbookConfig).</summary>
Public NotInheritable Class NKTCConfigHelper

    ''' <summary>Trường công khai trùng tên key "NK.*"; WorkbookConfig.Diary điền bằng reflection.</summary>
    Public Class NktcConfigSnapshot
        Public Col_NoiDung As Integer
        Public Col_NgayBD As Integer
        Public Col_NgayKT As Integer
        Public Col_NgayNT As Integer
        Public Col_HSE As Integer
        Public Col_IPC As Integer
        Public OutputSheetName As String = "NKTC_KQ"
        Public RuleKey1 As String = ""
        Public RuleValue1 As String = ""
        Public RuleKey2 As String = ""
        Public RuleValue2 As String = ""
        Public PrefixThiCong As String = ""
        Public SuffixThiCong As String = ""
        Public PrefixNghiemThu As String = ""
        Public SuffixNghiemThu As String = ""
        Public CreateNewSheet As Boolean = True
        Public EnableBetongRule As Boolean = True
        Public DateFormatMode As Integer = 1
    End Class

    ''' <summary>Cột (1-based) của dữ liệu thí nghiệm.</summary>
    Public Class KqtnConfigSnapshot
        Public Col_CongTac As Integer
        Public Col_NgayLayMau As Integer
        Public Col_ThiNghiem As Integer
        Public Col_DotThiNghiem As Integer

        Public Function ColumnsValid() As Boolean
            Return Col_CongTac > 0 AndAlso Col_NgayLayMau > 0 AndAlso Col_ThiNghiem > 0 AndAlso Col_DotThiNghiem > 0
        End Function
    End Class

End Class
