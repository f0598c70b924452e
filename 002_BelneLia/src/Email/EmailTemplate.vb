' Fills {Name}-style placeholders in a subject and body from one row of column values. A single
' compiled regex serves both for listing placeholder names and for replacing them, and the static
' IsHtml and PlainToHtml helpers let senders choose or build an HTML body.
Imports System.Text.RegularExpressions

Namespace Email
    ''' <summary>Template email với placeholder {TenCot}</summary>
    Public Class EmailTemplate
        Public Property Subject As String = ""
        Public Property BodyHtml As String = ""

        ''' <summary>
        ''' Captures the non-empty text between a pair of braces; braces cannot nest, and both
        ''' callers trim the capture, so '{ Ten }' yields the key 'Ten'.
        ''' </summary>
        Private Shared ReadOnly PlaceholderRegex As New Regex("\{([^}]+)\}", RegexOptions.Compiled)

        Public ReadOnly Property PlaceholderNames As List(Of String)
            Get
                Return ExtractPlaceholders(Subject & " " & BodyHtml)
            End Get
        End Property

        Public Shared Function ExtractPlaceholders(template As String) As List(Of String)
            Dim result As New List(Of String)
            If String.IsNullOrEmpty(template) Then Return result
            For Each m As Match In PlaceholderRegex.Matches(template)
                Dim key = m.Groups(1).Value.Trim()
                ' Duplicates are dropped using case-sensitive list equality, in first-seen order,
                ' so '{Ten} {ten}' lists both even though rendering treats them as one key.
                If Not result.Contains(key) Then result.Add(key)
            Next
            Return result
        End Function

        Public Function RenderSubject(rowData As Dictionary(Of String, String)) As String
            Return ReplacePlaceholders(Subject, rowData)
        End Function

        Public Function RenderBody(rowData As Dictionary(Of String, String)) As String
            Return ReplacePlaceholders(BodyHtml, rowData)
        End Function

        Private Shared Function ReplacePlaceholders(template As String, rowData As Dictionary(Of String, String)) As String
            If String.IsNullOrEmpty(template) Then Return ""
            If rowData Is Nothing OrElse rowData.Count = 0 Then Return template
            ' Each match scans the dictionary for a case-insensitive key; a null value becomes
            ' empty and an unknown key leaves the placeholder as written. Example: the row {Ten:
            ' 'An'} turns 'Hi {ten}, {Age}' into 'Hi An, {Age}'.
            Return PlaceholderRegex.Replace(template, Function(m)
                                                          Dim key = m.Groups(1).Value.Trim()

                                                          For Each kv In rowData
                                                              If String.Compare(kv.Key, key, StringComparison.OrdinalIgnoreCase) = 0 Then
                                                                  Return If(kv.Value, "")
                                                              End If
                                                          Next

                                                          Return m.Value
                                                      End Function)
        End Function

        ''' <summary>Dùng khi body là plain text — convert sang HTML đơn giản</summary>
        Public Shared Function PlainToHtml(text As String) As String
            If String.IsNullOrEmpty(text) Then Return ""
            ' Encoding runs before line breaks become <br/>, so the inserted tags are not escaped;
            ' CRLF is replaced before LF so that a Windows break gives one tag and no stray CR.
            Dim escaped = System.Net.WebUtility.HtmlEncode(text).Replace(vbCrLf, "<br/>").Replace(vbLf, "<br/>")
            Return $"<html><body style='font-family:Segoe UI,Arial;font-size:14px'>{escaped}</body></html>"
        End Function

        ''' <summary>Kiểm tra xem nội dung là HTML hay plain text</summary>
        Public Shared Function IsHtml(text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False
            ' '<p>Hi' counts as HTML while 'Hi <b>x</b>' does not, because only the first
            ' non-space character is checked.
            Return text.TrimStart().StartsWith("<", StringComparison.OrdinalIgnoreCase)
        End Function
    End Class
End Namespace
