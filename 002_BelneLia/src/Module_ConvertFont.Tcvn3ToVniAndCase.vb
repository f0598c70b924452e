' Converts text one character at a time from one single-byte character set to another using a
' fixed lookup table, and changes the letter case of text. Changecase is the entry point for case
' changes: a numeric code selects plain upper or lower casing, ProperUni's first-letter
' capitalization, or ProperVni. ProperVni calls ProperUni first and then walks its output a second
' time to raise the listed mark characters. None of the functions read or write shared state.
Partial Module Module_ConvertFont
    ''' <summary>
    ''' Each character is read with 1-based Mid and looked up in the Select Case table. A match
    ''' emits one or two replacement characters, so the output can be longer than the input, and any
    ''' character not in the table is copied unchanged. An empty input skips the loop and returns an
    ''' empty string. The return type is not declared, so callers receive an Object.
    ''' </summary>
    Public Function TCVN3toVNI(ByVal vnstr As String)
        Dim result As String = ""
        For i As Long = 1 To Len(vnstr)
            Dim ch As String = Mid(vnstr, i, 1)
            Dim ch1 As String = ""
            Select Case ch
                ' The plain letters listed as mapping to themselves give the same output as Case
                ' Else. They only make the table complete.
                Case "a"
                    ch1 = "a"
                Case "¸"
                    ch1 = "aù"
                Case "µ"
                    ch1 = "aø"
                Case "¶"
                    ch1 = "aû"
                Case "·"
                    ch1 = "aõ"
                Case "¹"
                    ch1 = "aï"
                Case "¨"
                    ch1 = "aê"
                Case "¾"
                    ch1 = "aé"
                Case "»"
                    ch1 = "aè"
                Case "¼"
                    ch1 = "aú"
                Case "½"
                    ch1 = "aü"
                Case "Æ"
                    ch1 = "aë"
                Case "©"
                    ch1 = "aâ"
                Case "Ê"
                    ch1 = "aá"
                Case "Ç"
                    ch1 = "aà"
                Case "È"
                    ch1 = "aå"
                Case "É"
                    ch1 = "aã"
                Case "Ë"
                    ch1 = "aä"
                Case "e"
                    ch1 = "e"
                Case "Ð"
                    ch1 = "eù"
                Case "Ì"
                    ch1 = "eø"
                Case "Î"
                    ch1 = "eû"
                Case "Ï"
                    ch1 = "eõ"
                Case "Ñ"
                    ch1 = "eï"
                Case "ª"
                    ch1 = "eâ"
                Case "Õ"
                    ch1 = "eá"
                Case "Ò"
                    ch1 = "eà"
                Case "Ó"
                    ch1 = "eå"
                Case "Ô"
                    ch1 = "eã"
                Case "Ö"
                    ch1 = "eä"
                Case "o"
                    ch1 = "o"
                Case "ã"
                    ch1 = "où"
                Case "ß"
                    ch1 = "oø"
                Case "á"
                    ch1 = "oû"
                Case "â"
                    ch1 = "oõ"
                Case "ä"
                    ch1 = "oï"
                Case "«"
                    ch1 = "oâ"
                Case "è"
                    ch1 = "oá"
                Case "å"
                    ch1 = "oà"
                Case "æ"
                    ch1 = "oå"
                Case "ç"
                    ch1 = "oã"
                Case "é"
                    ch1 = "oä"
                Case "¬"
                    ch1 = "ô"
                Case "í"
                    ch1 = "ôù"
                Case "ê"
                    ch1 = "ôø"
                Case "ë"
                    ch1 = "ôû"
                Case "ì"
                    ch1 = "ôõ"
                Case "î"
                    ch1 = "ôï"
                Case "i"
                    ch1 = "i"
                Case "Ý"
                    ch1 = "í"
                Case "×"
                    ch1 = "ì"
                Case "Ø"
                    ch1 = "æ"
                Case "Ü"
                    ch1 = "ó"
                Case "Þ"
                    ch1 = "ò"
                Case "u"
                    ch1 = "u"
                Case "ó"
                    ch1 = "uù"
                Case "ï"
                    ch1 = "uø"
                Case "ñ"
                    ch1 = "uû"
                Case "ò"
                    ch1 = "uõ"
                Case "ô"
                    ch1 = "uï"
                ' This entry is written as a ChrW code value rather than a literal character.
                Case ChrW(&HAD)
                    ch1 = "ö"
                Case "ø"
                    ch1 = "öù"
                Case "õ"
                    ch1 = "öø"
                Case "ö"
                    ch1 = "öû"
                Case "÷"
                    ch1 = "öõ"
                Case "ù"
                    ch1 = "öï"
                Case "y"
                    ch1 = "y"
                Case "ý"
                    ch1 = "yù"
                Case "ú"
                    ch1 = "yø"
                Case "û"
                    ch1 = "yû"
                Case "ü"
                    ch1 = "yõ"
                Case "þ"
                    ch1 = "î"
                Case "®"
                    ch1 = "ñ"
                Case "A"
                    ch1 = "A"
                Case "¡"
                    ch1 = "AÊ"
                Case "¢"
                    ch1 = "AÂ"
                Case "E"
                    ch1 = "E"
                Case "£"
                    ch1 = "EÂ"
                Case "O"
                    ch1 = "O"
                Case "¤"
                    ch1 = "OÂ"
                Case "¥"
                    ch1 = "Ô"
                Case "I"
                    ch1 = "I"
                Case "U"
                    ch1 = "U"
                Case "¦"
                    ch1 = "Ö"
                Case "Y"
                    ch1 = "Y"
                Case "§"
                    ch1 = "Ñ"
                Case Else
                    ch1 = ch
            End Select
            ' Each pass builds a new string from the previous result, so the work grows with the
            ' square of the input length.
            result = result & ch1
        Next
        TCVN3toVNI = result
    End Function
    ''' <summary>
    ''' UPPERUni and LowerUni only call UCase and LCase. Because of this, Changecase codes 1 and 4
    ''' give the same result, and so do codes 2 and 5.
    ''' </summary>
    Public Function UPPERUni(ByVal vnstr As String)
        UPPERUni = UCase(vnstr)
    End Function
    Public Function LowerUni(ByVal vnstr As String) As String
        LowerUni = LCase(vnstr)
    End Function
    Public Function ProperUni(ByVal vnstr As String)
        ' Nothing and empty input are returned as they are. Changecase, by contrast, maps Nothing
        ' to an empty string before it gets here.
        If String.IsNullOrEmpty(vnstr) Then
            ProperUni = vnstr
        Else
            ' Only the first character of the whole string is capitalized, and everything after it
            ' is lowercased with ToLower, so later words are not capitalized. Trace: "hELLO wORLD"
            ' gives "H" plus "ello world", which is "Hello world".
            Dim vchFirstChar As String = StrConv(Strings.Left(vnstr, 1), VbStrConv.ProperCase)
            Dim vchRemainingChars As String
            ' With a single character there is nothing after the first, so the rest is set to an
            ' empty string instead of calling Right with a length of zero.
            If (Len(vnstr) > 1) Then
                vchRemainingChars = Strings.Right(vnstr, Len(vnstr) - 1).ToLower
            Else
                vchRemainingChars = ""
            End If
            vnstr = vchFirstChar & vchRemainingChars
            ProperUni = vnstr
        End If

    End Function
    ''' <summary>
    ''' Text with marks stored as separate characters: ProperUni lowercases those marks too, so
    ''' the loop raises the listed mark characters again where they follow a capital first
    ''' letter of a word.
    ''' </summary>
    Public Function ProperVni(ByVal vnstr As String)
        Dim result As String = ""
        If String.IsNullOrEmpty(vnstr) Then
            ProperVni = vnstr
        Else
            ' ProperUni lowercases every character after the first, including the mark characters
            ' this loop looks for.
            vnstr = ProperUni(vnstr)
            ' The first character is uppercased again and becomes the start of the rebuilt result,
            ' so the loop begins at position 2.
            If Len(vnstr) >= 1 Then result = UCase(Left(vnstr, 1))
            For i As Long = 2 To Len(vnstr)
                Dim ch As String = Mid(vnstr, i, 1)
                ' A listed character in position 2 is always uppercased, because it follows the
                ' first character, which ProperUni capitalized. For example, a two-character input
                ' whose second character is in this list comes out with both characters uppercase.
                ' Characters that are not listed are appended exactly as ProperUni left them.
                If ch = "ù" Or ch = "ø" Or ch = "û" Or ch = "õ" Or ch = "ï" Or ch = "ê" Or ch = "è" Or ch = "é" Or ch = "ú" Or ch = "ü" Or ch = "ë" Or ch = "â" Or ch = "á" Or ch = "à" Or ch = "å" Or ch = "ã" Or ch = "ä" Then
                    If i = 2 Then
                        ch = UCase(ch)
                    Else
                        ' A space two places back means this character directly follows the
                        ' first letter of a word; it is raised only when that letter is a capital,
                        ' as ProperUni left it. Marks further inside a word stay lowercase.
                        If Mid(vnstr, i - 2, 1) = " " AndAlso Mid(vnstr, i - 1, 1) <> LCase(Mid(vnstr, i - 1, 1)) Then ch = UCase(ch)
                    End If
                End If

                result = result & ch
            Next
            If Len(vnstr) = 0 Then result = ""
            ProperVni = result
        End If

    End Function
    ''' <summary>
    ''' casek selects the conversion, from 0 (unchanged) to 6 (ProperVni). Any other value matches
    ''' no case, so the function returns the initial empty string. A Nothing input returns an empty
    ''' string before any dispatch happens.
    ''' </summary>
    Public Function Changecase(ByVal vnstr As String, ByVal casek As Byte)
        Dim result As String = ""
        If vnstr Is Nothing Then
            Changecase = ""
            Exit Function
        End If
        ' Trace: with casek 3, "hELLO" goes to ProperUni and comes back as "Hello". With casek 0,
        ' the same input is returned untouched.
        Select Case casek
            Case 0
                result = vnstr
            Case 1
                result = UPPERUni(vnstr)
            Case 2
                result = LowerUni(vnstr)
            Case 3
                result = ProperUni(vnstr)
            Case 4
                result = UCase(vnstr)
            Case 5
                result = LCase(vnstr)
            Case 6
                result = ProperVni(vnstr)
        End Select
        Changecase = result
    End Function
End Module
