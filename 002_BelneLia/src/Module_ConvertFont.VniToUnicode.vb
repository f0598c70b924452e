' Converts text written with the VNI-Windows Vietnamese letter scheme into Unicode Vietnamese
' text. VNItoUNICODE walks the input one character at a time, using IsVniToneMark on the following
' character to choose between a two-character lookup table and a one-character lookup table. Each
' character it handles either maps to one Unicode letter or is copied as it stands. Appended
' pieces build the result in input order.
Partial Module Module_ConvertFont
    ''' <summary>
    ''' Returns the converted string; a Nothing or empty input is returned unchanged, so a Nothing
    ''' argument still yields Nothing rather than an empty string.
    ''' </summary>
    Function VNItoUNICODE(ByVal vnstr As String) As String
        If String.IsNullOrEmpty(vnstr) Then Return vnstr
        Dim outputStr As String = "", tmpStr As String = "", haveSuperscript As Boolean = False
        ' Len and Mid$ are 1-based, so i runs from the first to the last character. The upper
        ' bound is read once when the loop starts, which is why the extra step on i at the bottom
        ' can skip a character without the bound shifting.
        For i = 1 To Len(vnstr)  ''Convert VNI-Windows to Unicode
            ' Both values are cleared on every pass so a flag or peeked character from the
            ' previous position never carries over.
            tmpStr = "" : haveSuperscript = False
            ' On the last character there is no next character to look at, so the pair path is
            ' only possible when i is below the length.
            If i < Len(vnstr) Then  ' if have superscript
                tmpStr = Mid$(vnstr, i + 1, 1)
                If IsVniToneMark(tmpStr) Then haveSuperscript = True
            End If
            ' Example: for "aù", if IsVniToneMark accepts "ù" at i = 1, the pair "aù" is looked up
            ' and "á" is appended. The step at the bottom then moves i to 2 and Next moves it to
            ' 3, past the mark.
            If haveSuperscript Then
                tmpStr = Mid$(vnstr, i, 2)
                ' Lower-case and upper-case pairs are listed separately because Select Case
                ' compares strings exactly here; a base letter in one case with a mark in the
                ' other matches no entry.
                Select Case tmpStr
                    Case "aù" : outputStr += "á"
                    Case "aø" : outputStr += "à"
                    Case "aû" : outputStr += "ả"
                    Case "aõ" : outputStr += "ã"
                    Case "aï" : outputStr += "ạ"
                    Case "aê" : outputStr += "ă"
                    Case "aé" : outputStr += "ắ"
                    Case "aè" : outputStr += "ằ"
                    Case "aú" : outputStr += "ẳ"
                    Case "aü" : outputStr += "ẵ"
                    Case "aë" : outputStr += "ặ"
                    Case "aâ" : outputStr += "â"
                    Case "aá" : outputStr += "ấ"
                    Case "aà" : outputStr += "ầ"
                    Case "aå" : outputStr += "ẩ"
                    Case "aã" : outputStr += "ẫ"
                    Case "aä" : outputStr += "ậ"
                    Case "eù" : outputStr += "é"
                    Case "eø" : outputStr += "è"
                    Case "eû" : outputStr += "ẻ"
                    Case "eõ" : outputStr += "ẽ"
                    Case "eï" : outputStr += "ẹ"
                    Case "eâ" : outputStr += "ê"
                    Case "eá" : outputStr += "ế"
                    Case "eà" : outputStr += "ề"
                    Case "eå" : outputStr += "ể"
                    Case "eã" : outputStr += "ễ"
                    Case "eä" : outputStr += "ệ"
                    Case "où" : outputStr += "ó"
                    Case "oø" : outputStr += "ò"
                    Case "oû" : outputStr += "ỏ"
                    Case "oõ" : outputStr += "õ"
                    Case "oï" : outputStr += "ọ"
                    Case "oâ" : outputStr += "ô"
                    Case "oá" : outputStr += "ố"
                    Case "oà" : outputStr += "ồ"
                    Case "oå" : outputStr += "ổ"
                    Case "oã" : outputStr += "ỗ"
                    Case "oä" : outputStr += "ộ"
                    Case "ôù" : outputStr += "ớ"
                    Case "ôø" : outputStr += "ờ"
                    Case "ôû" : outputStr += "ở"
                    Case "ôõ" : outputStr += "ỡ"
                    Case "ôï" : outputStr += "ợ"
                    Case "uù" : outputStr += "ú"
                    Case "uø" : outputStr += "ù"
                    Case "uû" : outputStr += "ủ"
                    Case "uõ" : outputStr += "ũ"
                    Case "uï" : outputStr += "ụ"
                    Case "öù" : outputStr += "ứ"
                    Case "öø" : outputStr += "ừ"
                    Case "öû" : outputStr += "ử"
                    Case "öõ" : outputStr += "ữ"
                    Case "öï" : outputStr += "ự"
                    Case "yù" : outputStr += "ý"
                    Case "yø" : outputStr += "ỳ"
                    Case "yû" : outputStr += "ỷ"
                    Case "yõ" : outputStr += "ỹ"
                    Case "AÙ" : outputStr += "Á"
                    Case "AØ" : outputStr += "À"
                    Case "AÛ" : outputStr += "Ả"
                    Case "AÕ" : outputStr += "Ã"
                    Case "AÏ" : outputStr += "Ạ"
                    Case "AÊ" : outputStr += "Ă"
                    Case "AÉ" : outputStr += "Ắ"
                    Case "AÈ" : outputStr += "Ằ"
                    Case "AÚ" : outputStr += "Ẳ"
                    Case "AÜ" : outputStr += "Ẵ"
                    Case "AË" : outputStr += "Ặ"
                    Case "AÂ" : outputStr += "Â"
                    Case "AÁ" : outputStr += "Ấ"
                    Case "AÀ" : outputStr += "Ầ"
                    Case "AÅ" : outputStr += "Ẩ"
                    Case "AÃ" : outputStr += "Ẫ"
                    Case "AÄ" : outputStr += "Ậ"
                    Case "EÙ" : outputStr += "É"
                    Case "EØ" : outputStr += "È"
                    Case "EÛ" : outputStr += "Ẻ"
                    Case "EÕ" : outputStr += "Ẽ"
                    Case "EÏ" : outputStr += "Ẹ"
                    Case "EÂ" : outputStr += "Ê"
                    Case "EÁ" : outputStr += "Ế"
                    Case "EÀ" : outputStr += "Ề"
                    Case "EÅ" : outputStr += "Ể"
                    Case "EÃ" : outputStr += "Ễ"
                    Case "EÄ" : outputStr += "Ệ"
                    Case "OÙ" : outputStr += "Ó"
                    Case "OØ" : outputStr += "Ò"
                    Case "OÛ" : outputStr += "Ỏ"
                    Case "OÕ" : outputStr += "Õ"
                    Case "OÏ" : outputStr += "Ọ"
                    Case "OÂ" : outputStr += "Ô"
                    Case "OÁ" : outputStr += "Ố"
                    Case "OÀ" : outputStr += "Ồ"
                    Case "OÅ" : outputStr += "Ổ"
                    Case "OÃ" : outputStr += "Ỗ"
                    Case "OÄ" : outputStr += "Ộ"
                    Case "ÔÙ" : outputStr += "Ớ"
                    Case "ÔØ" : outputStr += "Ờ"
                    Case "ÔÛ" : outputStr += "Ở"
                    Case "ÔÕ" : outputStr += "Ỡ"
                    Case "ÔÏ" : outputStr += "Ợ"
                    Case "UÙ" : outputStr += "Ú"
                    Case "UØ" : outputStr += "Ù"
                    Case "UÛ" : outputStr += "Ủ"
                    Case "UÕ" : outputStr += "Ũ"
                    Case "UÏ" : outputStr += "Ụ"
                    Case "ÖÙ" : outputStr += "Ứ"
                    Case "ÖØ" : outputStr += "Ừ"
                    Case "ÖÛ" : outputStr += "Ử"
                    Case "ÖÕ" : outputStr += "Ữ"
                    Case "ÖÏ" : outputStr += "Ự"
                    Case "YÙ" : outputStr += "Ý"
                    Case "YØ" : outputStr += "Ỳ"
                    Case "YÛ" : outputStr += "Ỷ"
                    Case "YÕ" : outputStr += "Ỹ"
                    ' A pair with no entry is copied as both original characters. Its second
                    ' character is still skipped afterwards, so it never reaches the
                    ' single-character table below.
                    Case Else : outputStr += tmpStr
                End Select
            Else ' do not have superscript
                ' Reached when there is no next character or IsVniToneMark rejects it. In that
                ' case only the current character is consumed.
                tmpStr = Mid$(vnstr, i, 1)
                ' Some entries, such as "í" and "ì", map a character to itself. They behave the
                ' same as the Case Else copy and only make the table explicit.
                Select Case tmpStr
                    Case "ô" : outputStr += "ơ"
                    Case "í" : outputStr += "í"
                    Case "ì" : outputStr += "ì"
                    Case "æ" : outputStr += "ỉ"
                    Case "ó" : outputStr += "ĩ"
                    Case "ò" : outputStr += "ị"
                    Case "ö" : outputStr += "ư"
                    Case "î" : outputStr += "ỵ"
                    Case "ñ" : outputStr += "đ"

                    ' The upper-case entries mirror the lower-case block above, one for one.
                    Case "Ô" : outputStr += "Ơ"
                    Case "Í" : outputStr += "Í"
                    Case "Ì" : outputStr += "Ì"
                    Case "Æ" : outputStr += "Ỉ"
                    Case "Ó" : outputStr += "Ĩ"
                    Case "Ò" : outputStr += "Ị"
                    Case "Ö" : outputStr += "Ư"
                    Case "Î" : outputStr += "Ỵ"
                    Case "Ñ" : outputStr += "Đ"
                    ' Any character not listed, including plain ASCII, is passed through
                    ' unchanged, so mixed text keeps its non-VNI parts.
                    Case Else : outputStr += tmpStr
                End Select
            End If
            ' Consumes the second character of a pair, whether or not the pair matched a table
            ' entry. Without this step the mark would be processed again on its own at the next
            ' position.
            If haveSuperscript Then i += 1
        Next

        ' Contains one output piece per consumed unit, so its length can be shorter than the input
        ' when pairs were merged.
        Return outputStr
    End Function
End Module
