''' <summary>
''' Matches worksheet names or column headers to configuration keys by fuzzy text comparison.
''' Normalize reduces text to lowercase, unaccented words separated by single spaces. Aliases
''' supplies the expected spellings for a key, plus an optional label. BestMatch normalizes both
''' sides and picks the one candidate that scores highest against those aliases. Every member is
''' shared and keeps no state.
''' </summary>
Friend NotInheritable Class ConfigSuggestions
    Friend Shared Function Normalize(value As String) As String
        Dim sb As New System.Text.StringBuilder
        ' "đ" is replaced by hand because it has no decomposition under FormD. Lowercasing first
        ' means "Đ" is caught too. FormD splits the other accented letters into a base letter plus
        ' marks.
        Dim text = If(value, "").ToLowerInvariant().Replace("đ", "d").Normalize(System.Text.NormalizationForm.FormD)
        For Each ch In text
            ' Nonspacing marks are dropped and any other non-letter or non-digit becomes a space,
            ' so "Ngày BĐ" becomes "ngay bd".
            If System.Globalization.CharUnicodeInfo.GetUnicodeCategory(ch) <> System.Globalization.UnicodeCategory.NonSpacingMark Then sb.Append(If(Char.IsLetterOrDigit(ch), ch, " "c))
        Next
        ' Collapses runs of whitespace and trims, so "Mã  hồ-sơ" ends as "ma ho so".
        Return System.Text.RegularExpressions.Regex.Replace(sb.ToString(), "\s+", " ").Trim()
    End Function

    ''' <summary>
    ''' The known aliases and the label are pipe-joined, then split again. An unknown key with an
    ''' empty label yields an empty array.
    ''' </summary>
    Friend Shared Function Aliases(key As String, Optional label As String = "") As String()
        Dim raw As String = ""
        Select Case key
            Case "SourceSheet" : raw = "DMHS|DATA|Dữ liệu|Danh mục hồ sơ"
            Case "Sheet2" : raw = "PYC|RFI|Phiếu yêu cầu"
            Case "Sheet3" : raw = "BBNT|NTCV|CIW|Biên bản nghiệm thu"
            Case "DM.OutputSheet" : raw = "DM|Danh mục"
            Case "DM.ListSheet" : raw = "LIST|Tra cứu|Danh sách"
            Case "NK.OutputSheetName" : raw = "NKTC_KQ|NKTC|Nhật ký thi công"
            Case "NK.Col_NoiDung" : raw = "Nội dung công việc|Nội dung nghiệm thu|Nội dung|Tên công tác|Công tác"
            Case "NK.Col_NgayBD" : raw = "Ngày bắt đầu|Ngày BĐ|Bắt đầu|Từ ngày"
            Case "NK.Col_NgayKT" : raw = "Ngày kết thúc|Ngày KT|Kết thúc|Đến ngày"
            Case "NK.Col_NgayNT" : raw = "Ngày nghiệm thu|Ngày NT"
            Case "NK.Col_HSE" : raw = "Giấy phép HSE|HSE|Giấy phép"
            Case "NK.Col_IPC" : raw = "IPC|Đợt IPC"
            Case "KQ.Col_CongTac", "DM.ColTen" : raw = "Tên công tác|Công tác|Nội dung công việc"
            Case "KQ.Col_NgayLayMau" : raw = "Ngày lấy mẫu|Ngày LM|Ngày mẫu"
            Case "KQ.Col_ThiNghiem", "DM.ColTestType" : raw = "Loại thí nghiệm|Thí nghiệm|Loại TN"
            Case "KQ.Col_DotThiNghiem" : raw = "Đợt thí nghiệm|Đợt TN|Đợt"
            Case "DM.ColMaKhoi" : raw = "Mã khối|Khối|Block"
            Case "DM.ColDieuKien" : raw = "Điều kiện|Chọn|Chọn in"
            Case "DM.ColRef" : raw = "Mã tham chiếu|Mã hồ sơ|Reference|Ref"
            Case "DM.ColPYCValue" : raw = "Giá trị PYC|Ngày PYC|Ngày yêu cầu"
            Case "DM.ColNTCVValue" : raw = "Giá trị NTCV|Ngày NTCV|Ngày nghiệm thu"
            Case Else
                ' Numbered keys DM.BB1 through DM.GiaTri7 build aliases from their digit; for
                ' example, DM.Ma3 gives "Mã 3" and "Mã checklist 3". Digits 0, 8 and 9 get no
                ' aliases.
                Dim m = System.Text.RegularExpressions.Regex.Match(key, "^DM\.(BB|Ma|GiaTri)([1-7])$")
                If m.Success Then
                    Dim i = m.Groups(2).Value
                    Select Case m.Groups(1).Value
                        Case "BB" : raw = "BB " & i & "|BB" & i & "|Checklist " & i & "|Biên bản " & i
                        Case "Ma" : raw = "Mã " & i & "|Mã checklist " & i
                        Case "GiaTri" : raw = "Giá trị " & i & "|Giá trị checklist " & i
                    End Select
                End If
        End Select
        ' An empty label leaves a trailing blank item, which the filter removes.
        Return (raw & "|" & label).Split("|"c).Where(Function(x) Not String.IsNullOrWhiteSpace(x)).ToArray()
    End Function

    ''' <summary>
    ''' Returns the index of the single highest-scoring candidate, or -1 when nothing scores or the
    ''' top score is shared.
    ''' </summary>
    Friend Shared Function BestMatch(candidates() As String, aliases() As String, Optional sheetNames As Boolean = False) As Integer
        Dim bestScore = 0, index = -1, ties = 0
        For i = 0 To candidates.Length - 1
            Dim c = Normalize(candidates(i))
            ' A leading sheet number is stripped, so "02 PYC" normalizes to "pyc" and matches
            ' exactly.
            If sheetNames Then c = System.Text.RegularExpressions.Regex.Replace(c, "^\d+\s*", "").Trim()
            Dim score = 0
            For Each [alias] In aliases
                Dim a = Normalize([alias])
                If a = "" Then Continue For
                ' An exact match scores 100 and ends the alias loop.
                If c = a Then
                    score = 100 : Exit For
                ElseIf a.Length >= 6 AndAlso (" " & c & " ").Contains(" " & a & " ") Then
                    score = Math.Max(score, 70)
                End If
            Next
            ' A new best score resets the tie count to 1, and an equal nonzero score adds to it.
            If score > bestScore Then
                index = i : bestScore = score : ties = 1
            ElseIf score > 0 AndAlso score = bestScore Then
                ties += 1
            End If
        Next
        ' Two candidates both scoring 70 return -1 rather than guessing between them.
        Return If(ties = 1, index, -1)
    End Function
End Class
