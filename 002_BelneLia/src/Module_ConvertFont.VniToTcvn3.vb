' Converts a string from one Vietnamese character encoding to another, one output piece at a time,
' using two lookup tables inside a single function. At each position, IsVniToneMark is called on
' the following character. When that check succeeds, the two characters are looked up together as
' a pair and the loop steps past both; otherwise the single character is looked up on its own.
' Characters that neither table lists are copied through unchanged, and every piece is appended to
' the result string that is returned.
Imports Microsoft
Imports Microsoft.Office
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf


Partial Module Module_ConvertFont
#Region "Chuyển đổi bảng mã Microsoft Office"
    ''' <summary>
    ''' Chuyển tiếng Việt sang tổ hợp TCVN3 (ABC)
    ''' </summary>
    Function VNItoTCVN3(ByVal vnstr As String)
        ' Starts empty and grows only through the append at the end of each loop pass.
        Dim result As String = ""
        ' Null or empty input is returned as it came in, so Nothing comes back as Nothing rather
        ' than as an empty string.
        If String.IsNullOrEmpty(vnstr) Then Return vnstr
        Dim str1 As String = "", chunk As String = ""
        Dim hasToneMark As Boolean
        ' Positions are 1-based to match Len and Mid$. The body also advances ipos when it
        ' consumes a pair.
        For ipos As Integer = 1 To Len(vnstr)
            ' str1 and hasToneMark are reset on every pass so that text or a flag from the
            ' previous position cannot carry over.
            str1 = ""
            hasToneMark = False
            ' The ipos < Len guard keeps the last character from being tested against a following
            ' character that does not exist. The last character is therefore always handled by the
            ' single-character table.
            If ipos < Len(vnstr) AndAlso IsVniToneMark(Mid$(vnstr, ipos + 1, 1)) Then
                hasToneMark = True
            End If
            If hasToneMark Then
                ' The chunk is the base letter plus the character that follows it. For example,
                ' "aù" at position 1 maps to "¸".
                chunk = Mid$(vnstr, ipos, 2)
                Select Case chunk
                    Case "aù" : str1 = "¸"
                    Case "aø" : str1 = "µ"
                    Case "aû" : str1 = "¶"
                    Case "aõ" : str1 = "·"
                    Case "aï" : str1 = "¹"
                    Case "aê" : str1 = "¨"
                    Case "aé" : str1 = "¾"
                    Case "aè" : str1 = "»"
                    Case "aú" : str1 = "¼"
                    Case "aü" : str1 = "½"
                    Case "aë" : str1 = "Æ"
                    Case "aâ" : str1 = "©"
                    Case "aá" : str1 = "Ê"
                    Case "aà" : str1 = "Ç"
                    Case "aå" : str1 = "È"
                    Case "aã" : str1 = "É"
                    Case "aä" : str1 = "Ë"
                    Case "eù" : str1 = "Ð"
                    Case "eø" : str1 = "Ì"
                    Case "eû" : str1 = "Î"
                    Case "eõ" : str1 = "Ï"
                    Case "eï" : str1 = "Ñ"
                    Case "eâ" : str1 = "ª"
                    Case "eá" : str1 = "Õ"
                    Case "eà" : str1 = "Ò"
                    Case "eå" : str1 = "Ó"
                    Case "eã" : str1 = "Ô"
                    Case "eä" : str1 = "Ö"
                    Case "où" : str1 = "ã"
                    Case "oø" : str1 = "ß"
                    Case "oû" : str1 = "á"
                    Case "oõ" : str1 = "â"
                    Case "oï" : str1 = "ä"
                    Case "oâ" : str1 = "«"
                    Case "oá" : str1 = "è"
                    Case "oà" : str1 = "å"
                    Case "oå" : str1 = "æ"
                    Case "oã" : str1 = "ç"
                    Case "oä" : str1 = "é"
                    Case "ôù" : str1 = "í"
                    Case "ôø" : str1 = "ê"
                    Case "ôû" : str1 = "ë"
                    Case "ôõ" : str1 = "ì"
                    Case "ôï" : str1 = "î"
                    Case "uù" : str1 = "ó"
                    Case "uø" : str1 = "ï"
                    Case "uû" : str1 = "ñ"
                    Case "uõ" : str1 = "ò"
                    Case "uï" : str1 = "ô"
                    Case "öù" : str1 = "ø"
                    Case "öø" : str1 = "õ"
                    Case "öû" : str1 = "ö"
                    Case "öõ" : str1 = "÷"
                    Case "öï" : str1 = "ù"
                    Case "yù" : str1 = "ý"
                    Case "yø" : str1 = "ú"
                    Case "yû" : str1 = "û"
                    Case "yõ" : str1 = "ü"
                    ' Each uppercase pair in this block gives the same output as its lowercase
                    ' counterpart above. For example, "AÙ" and "aù" both give "¸", so case is not
                    ' kept for these letters.
                    Case "AÙ" : str1 = "¸"
                    Case "AØ" : str1 = "µ"
                    Case "AÛ" : str1 = "¶"
                    Case "AÕ" : str1 = "·"
                    Case "AÏ" : str1 = "¹"
                    Case "AÉ" : str1 = "¾"
                    Case "AÈ" : str1 = "»"
                    Case "AÚ" : str1 = "¼"
                    Case "AÜ" : str1 = "½"
                    Case "AË" : str1 = "Æ"
                    Case "AÁ" : str1 = "Ê"
                    Case "AÀ" : str1 = "Ç"
                    Case "AÅ" : str1 = "È"
                    Case "AÃ" : str1 = "É"
                    Case "AÄ" : str1 = "Ë"
                    Case "EÙ" : str1 = "Ð"
                    Case "EØ" : str1 = "Ì"
                    Case "EÛ" : str1 = "Î"
                    Case "EÕ" : str1 = "Ï"
                    Case "EÏ" : str1 = "Ñ"
                    Case "EÁ" : str1 = "Õ"
                    Case "EÀ" : str1 = "Ò"
                    Case "EÅ" : str1 = "Ó"
                    Case "EÃ" : str1 = "Ô"
                    Case "EÄ" : str1 = "Ö"
                    Case "OÙ" : str1 = "ã"
                    Case "OØ" : str1 = "ß"
                    Case "OÛ" : str1 = "á"
                    Case "OÕ" : str1 = "â"
                    Case "OÏ" : str1 = "ä"
                    Case "OÁ" : str1 = "è"
                    Case "OÀ" : str1 = "å"
                    Case "OÅ" : str1 = "æ"
                    Case "OÃ" : str1 = "ç"
                    Case "OÄ" : str1 = "é"
                    Case "ÔÙ" : str1 = "í"
                    Case "ÔØ" : str1 = "ê"
                    Case "ÔÛ" : str1 = "ë"
                    Case "ÔÕ" : str1 = "ì"
                    Case "ÔÏ" : str1 = "î"
                    Case "UÙ" : str1 = "ó"
                    Case "UØ" : str1 = "ï"
                    Case "UÛ" : str1 = "ñ"
                    Case "UÕ" : str1 = "ò"
                    Case "UÏ" : str1 = "ô"
                    Case "ÖÙ" : str1 = "ø"
                    Case "ÖØ" : str1 = "õ"
                    Case "ÖÛ" : str1 = "ö"
                    Case "ÖÕ" : str1 = "÷"
                    Case "ÖÏ" : str1 = "ù"
                    Case "YÙ" : str1 = "ý"
                    Case "YØ" : str1 = "ú"
                    Case "YÛ" : str1 = "û"
                    Case "YÕ" : str1 = "ü"
                    ' Unlike the block above, these four uppercase pairs have outputs that differ
                    ' from their lowercase forms: "AÊ" gives "¡", while "aê" gives "¨".
                    Case "AÊ" : str1 = "¡"
                    Case "AÂ" : str1 = "¢"
                    Case "EÂ" : str1 = "£"
                    Case "OÂ" : str1 = "¤"
                    ' A pair that is not listed is copied through as both characters. Because ipos
                    ' still skips the second character, that character never reaches the
                    ' single-character table.
                    Case Else : str1 = chunk
                End Select
            Else
                ' Reached for the final character and for any character whose following character
                ' fails the IsVniToneMark check.
                chunk = Mid$(vnstr, ipos, 1)
                Select Case chunk
                    ' Lowercase and uppercase letters here share one output, such as "í" and "Í"
                    ' both giving "Ý". The exceptions are ô, ö and ñ, whose uppercase forms have
                    ' outputs of their own.
                    Case "ô" : str1 = "¬"
                    Case "i" : str1 = "i"
                    Case "í" : str1 = "Ý"
                    Case "ì" : str1 = "×"
                    Case "æ" : str1 = "Ø"
                    Case "ó" : str1 = "Ü"
                    Case "ò" : str1 = "Þ"
                    ' This output is written as a code point instead of as a literal character.
                    Case "ö" : str1 = ChrW(&HAD)
                    Case "î" : str1 = "þ"
                    Case "ñ" : str1 = "®"
                    Case "A" : str1 = "A"
                    Case "Ô" : str1 = "¥"
                    Case "I" : str1 = "I"
                    Case "Í" : str1 = "Ý"
                    Case "Ì" : str1 = "×"
                    Case "Æ" : str1 = "Ø"
                    Case "Ó" : str1 = "Ü"
                    Case "Ò" : str1 = "Þ"
                    Case "Î" : str1 = "þ"
                    Case "U" : str1 = "U"
                    Case "Ö" : str1 = "¦"
                    Case "Y" : str1 = "Y"
                    Case "Ñ" : str1 = "§"
                    Case Else : str1 = chunk
                End Select
            End If
            ' Each pass adds exactly one piece: a single mapped character on a table hit, or the
            ' unchanged input text otherwise.
            result &= str1
            ' Steps over the second character of a pair that was just consumed, and Next then
            ' moves one further. For "aùb", the pair is handled at position 1, ipos becomes 2 and
            ' then 3, and "b" is read next.
            If hasToneMark Then ipos += 1
        Next
        ' The output is one character shorter than the input for every two-character chunk that
        ' was handled as a pair.
        Return result
    End Function

#End Region
End Module
