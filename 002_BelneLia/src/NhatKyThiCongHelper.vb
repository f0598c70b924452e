''' <summary>Nhật ký thi công: bộ lọc đợt IPC dùng chung.</summary>
Partial Public Class NhatKyThiCongHelper

    ''' <summary>"" lấy tất cả; "1,3" và "1-3" (có thể kết hợp: "1,4-6") cho tập đợt. Sai định dạng trả False.</summary>
    Public Shared Function TryParseIpcFilter(text As String, ByRef includeAll As Boolean, ByRef [set] As HashSet(Of Integer)) As Boolean
        includeAll = False
        [set] = New HashSet(Of Integer)
        Dim s = If(text, "").Trim()
        If s = "" Then includeAll = True : Return True
        For Each part In s.Split(","c)
            Dim bounds = part.Split("-"c)
            Dim a, b As Integer
            If bounds.Length > 2 OrElse Not Integer.TryParse(bounds(0).Trim(), a) Then Return False
            b = a
            If bounds.Length = 2 AndAlso Not Integer.TryParse(bounds(1).Trim(), b) Then Return False
            If a < 0 OrElse b < a Then Return False
            For i = a To b
                [set].Add(i)
            Next
        Next
        Return True
    End Function

End Class
