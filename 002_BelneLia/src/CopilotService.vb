' Sends a user question with sheet context to a chat model and turns the model's JSON answer into
' a reply, up to three follow-up suggestions and up to six spreadsheet actions. Ask builds the
' message list from a system prompt, the recent part of _history and the scoped question, calls
' AiChatClient.Complete, parses the result, and only then appends the exchange to _history.
' Suggest is a one-shot call with its own prompt that neither reads nor writes history.
' ExportHistory and ReplaceHistory let callers save and restore the conversation. Parsing flows
' through ExtractObject, JavaScriptSerializer, ReadAction and ReadGrid, and any failure falls back
' to the raw model text.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Friend Class CopilotService
    ''' <summary>
    ''' Holds only user and assistant turns, oldest first. The system prompt and sheet context are
    ''' never stored here.
    ''' </summary>
    Private ReadOnly _history As New List(Of AiChatMessage)
    ''' <summary>
    ''' Only the newest 16 stored messages, about eight exchanges, are sent to the model, while up
    ''' to 80 are kept for export.
    ''' </summary>
    Private Const MaxModelHistory As Integer = 16
    Private Const MaxStoredHistory As Integer = 80

    ''' <summary>
    ''' Throws InvalidOperationException for a missing credential, an empty question or a blank
    ''' model answer, and in each of those cases _history is left unchanged.
    ''' </summary>
    Friend Function Ask(contextText As String, userText As String) As CopilotReply
        Dim settings = AiConfig.Load()
        If Not AiChatClient.HasCredential(settings) Then
            Throw New InvalidOperationException("Chưa nhập API key. Mở Cấu hình AI.")
        End If

        Dim user = (If(userText, "")).Trim()
        If user.Length = 0 Then Throw New InvalidOperationException("Chưa có câu hỏi.")
        If user.Length > 4000 Then user = user.Substring(0, 4000)

        Dim messages = New List(Of AiChatMessage)
        messages.Add(New AiChatMessage() With {.Role = "system", .Content = ChatSystemPrompt()})
        ' Prior turns go after the system prompt and before the new question, so the model sees
        ' the conversation in order. Only the current request carries sheet context.
        messages.AddRange(RecentHistory())
        Dim scoped = "[Ngữ cảnh sheet]" & vbLf & contextText & vbLf & vbLf & "[Câu hỏi]" & vbLf & user
        messages.Add(New AiChatMessage() With {.Role = "user", .Content = scoped})

        Dim content = AiChatClient.Complete(settings, messages, "AlviVex-Ai")
        If String.IsNullOrWhiteSpace(content) Then
            Throw New InvalidOperationException("AI không trả nội dung usable.")
        End If

        ' Parse does not throw, so from here on the exchange is always recorded.
        Dim reply = Parse(content)
        If String.IsNullOrWhiteSpace(reply.Reply) Then
            reply.Reply = If(reply.Actions.Count > 0, "Mình đề xuất thao tác bên dưới. Bấm Áp dụng để ghi vào sheet.", "Mình chưa có câu trả lời.")
        End If

        ' The stored user turn is the trimmed question without its context. The assistant turn
        ' keeps only a count of proposed actions, not their details, so later requests do not
        ' repeat earlier action payloads.
        _history.Add(New AiChatMessage() With {.Role = "user", .Content = user})
        Dim stored = reply.Reply
        If reply.Actions.Count > 0 Then stored &= vbLf & "(Đã đề xuất " & reply.Actions.Count.ToString() & " thao tác, chờ xác nhận.)"
        _history.Add(New AiChatMessage() With {.Role = "assistant", .Content = stored})
        TrimStored()
        Return reply
    End Function

    ''' <summary>
    ''' Copies each message so that a caller editing the exported list cannot change _history.
    ''' </summary>
    Friend Function ExportHistory() As List(Of AiChatMessage)
        Dim result As New List(Of AiChatMessage)
        For Each message In _history
            result.Add(New AiChatMessage() With {.Role = message.Role, .Content = message.Content})
        Next

        Return result
    End Function

    ''' <summary>
    ''' Clearing first means Nothing empties the history. Null entries, empty content and roles
    ''' other than user or assistant are dropped. Roles are matched case-insensitively and stored in
    ''' lowercase, and the result is trimmed to the newest 80.
    ''' </summary>
    Friend Sub ReplaceHistory(messages As IList(Of AiChatMessage))
        _history.Clear()
        If messages Is Nothing Then Return

        For Each message In messages
            If message Is Nothing Then Continue For
            Dim role = (If(message.Role, "")).Trim().ToLowerInvariant()
            If role <> "user" AndAlso role <> "assistant" Then Continue For
            Dim content = If(message.Content, "")
            If content.Length = 0 Then Continue For
            _history.Add(New AiChatMessage() With {.Role = role, .Content = content})
        Next

        TrimStored()
    End Sub

    Private Function RecentHistory() As List(Of AiChatMessage)
        ' Returns the live list when it is short enough, which is fine because Ask only copies it
        ' with AddRange. With 20 messages, GetRange starts at index 4 and takes 16.
        If _history.Count <= MaxModelHistory Then Return _history
        Return _history.GetRange(_history.Count - MaxModelHistory, MaxModelHistory)
    End Function

    Private Sub TrimStored()
        ' Removes from the front so the newest survive. With 82 messages, the two oldest go.
        While _history.Count > MaxStoredHistory
            _history.RemoveAt(0)
        End While
    End Sub

    ''' <summary>
    ''' Unlike Ask, returns an empty list instead of throwing when there is no credential or no
    ''' answer.
    ''' </summary>
    Friend Function Suggest(contextText As String) As List(Of String)
        Dim settings = AiConfig.Load()
        If Not AiChatClient.HasCredential(settings) Then Return New List(Of String)
        Dim messages = New List(Of AiChatMessage) From {
            New AiChatMessage() With {.Role = "system", .Content = SuggestSystemPrompt()},
            New AiChatMessage() With {.Role = "user", .Content = If(contextText, "")}
        }
        Dim content = AiChatClient.Complete(settings, messages, "AlviVex-Ai")
        If String.IsNullOrWhiteSpace(content) Then Return New List(Of String)
        Return Parse(content).Suggestions
    End Function

    ''' <summary>
    ''' Defines the JSON shape that Parse and ReadAction read: reply, suggestions, and actions with
    ''' kind, title, sheet, address, formula, numberFormat and values. The five kinds listed match
    ''' CanonicalKind.
    ''' </summary>
    Private Shared Function ChatSystemPrompt() As String
        Return "Bạn là trợ lý AI trong Excel, trả lời tiếng Việt." & vbLf &
            "Chỉ trả một JSON object, không markdown:" & vbLf &
            "{""reply"":""câu ngắn"",""suggestions"":[""câu hỏi tiếp""],""actions"":[{""kind"":""setFormula"",""title"":""mô tả"",""sheet"":""tên sheet"",""address"":""D2:D20"",""formula"":""=C2/B2"",""numberFormat"":"""",""values"":[]}]}" & vbLf &
            "kind chỉ được: setFormula, setValues, numberFormat, createTable, autofit." & vbLf &
            "setFormula: formula bắt đầu bằng =, một công thức, Excel điền tương đối trên cả address. Dùng dấu phẩy kiểu Mỹ (=SUM(A2:A10))." & vbLf &
            "setValues: values là lưới chữ hoặc số, không công thức. address là ô góc trên trái." & vbLf &
            "numberFormat: mã định dạng Excel, ví dụ #,##0.00." & vbLf &
            "createTable: address là vùng có dòng tiêu đề." & vbLf &
            "autofit: address là vùng cần giãn cột." & vbLf &
            "Không macro, không xóa sheet, không liên kết ngoài, không bịa số liệu." & vbLf &
            "Nếu chỉ giải thích thì actions là []. suggestions tối đa 3 câu ngắn. sheet trùng ngữ cảnh. address dạng A1."
    End Function

    Private Shared Function SuggestSystemPrompt() As String
        Return "Bạn là trợ lý AI trong Excel. Chỉ trả JSON {""reply"":"""",""suggestions"":[""...""],""actions"":[]}." & vbLf &
            "suggestions là tối đa 3 câu hỏi tiếng Việt, cụ thể theo vùng chọn (công thức, tóm tắt, định dạng). Không tạo actions."
    End Function

    ''' <summary>
    ''' Never throws. Any exception yields the raw text as the reply with no suggestions or actions,
    ''' and valid JSON that is not an object, such as an array, also yields the raw text.
    ''' </summary>
    Private Shared Function Parse(content As String) As CopilotReply
        Dim reply As New CopilotReply()
        Dim text = content.Trim()
        Dim json = ExtractObject(text)
        Try
            Dim ser As New JavaScriptSerializer()
            Dim root = TryCast(ser.DeserializeObject(json), Dictionary(Of String, Object))
            If root Is Nothing Then
                reply.Reply = text
                Return reply
            End If

            reply.Reply = Str(root, "reply")
            For Each item In AsStrings(GetValue(root, "suggestions"))
                If reply.Suggestions.Count >= 3 Then Exit For
                Dim q = item.Trim()
                ' Over-long suggestions are skipped rather than cut, and only three are kept.
                If q.Length > 0 AndAlso q.Length <= 180 Then reply.Suggestions.Add(q)
            Next

            Dim built = 0
            For Each d As Dictionary(Of String, Object) In AsDicts(GetValue(root, "actions"))
                ' Only valid actions count toward the limit of six, so rejected entries do not use
                ' up slots.
                If built >= 6 Then Exit For
                Dim act = ReadAction(d)
                If act Is Nothing Then Continue For
                built += 1
                reply.Actions.Add(act)
            Next

            ' An object with nothing usable is shown as raw text rather than an empty reply.
            If reply.Reply.Length = 0 AndAlso reply.Actions.Count = 0 AndAlso reply.Suggestions.Count = 0 Then reply.Reply = text
        Catch ex As Exception
            reply.Reply = text
            reply.Suggestions.Clear()
            reply.Actions.Clear()
        End Try
        Return reply
    End Function

    ''' <summary>
    ''' Returns Nothing for an unknown kind or an empty address. The Id is the first 12 of the 32
    ''' hex digits of a new GUID. Removing "$" turns $D$2:$D$20 into D2:D20, and numberFormat falls
    ''' back to a "format" key.
    ''' </summary>
    Private Shared Function ReadAction(obj As Dictionary(Of String, Object)) As CopilotAction
        Dim kind = CanonicalKind(Str(obj, "kind"))
        If kind.Length = 0 Then Return Nothing

        Dim action As New CopilotAction() With {
            .Id = System.Guid.NewGuid().ToString("N").Substring(0, 12),
            .Kind = kind,
            .Title = Str(obj, "title"),
            .SheetName = Str(obj, "sheet"),
            .Address = Str(obj, "address").Replace("$", ""),
            .Formula = Str(obj, "formula"),
            .NumberFormat = FirstNonEmpty(Str(obj, "numberFormat"), Str(obj, "format"))
        }
        action.Values = ReadGrid(GetValue(obj, "values"))
        If action.Address.Length = 0 Then Return Nothing

        If action.Title.Length = 0 Then action.Title = DefaultTitle(action)
        action.Detail = BuildDetail(action)
        Return action
    End Function

    ''' <summary>
    ''' Accepts short aliases in any case and maps them to one canonical spelling. An empty result
    ''' rejects the action.
    ''' </summary>
    Private Shared Function CanonicalKind(kind As String) As String
        Select Case (If(kind, "")).Trim().ToLowerInvariant()
            Case "setformula", "formula" : Return "setFormula"
            Case "setvalues", "values" : Return "setValues"
            Case "numberformat", "format" : Return "numberFormat"
            Case "createtable", "table" : Return "createTable"
            Case "autofit" : Return "autofit"
        End Select
        Return ""
    End Function

    Private Shared Function DefaultTitle(action As CopilotAction) As String
        Select Case action.Kind
            Case "setFormula" : Return "Ghi công thức " & action.Address
            Case "setValues" : Return "Ghi giá trị " & action.Address
            Case "numberFormat" : Return "Định dạng " & action.Address
            Case "createTable" : Return "Tạo bảng " & action.Address
            Case "autofit" : Return "Giãn cột " & action.Address
        End Select
        Return action.Kind
    End Function

    ''' <summary>
    ''' Builds preview text for confirmation. For setValues it shows the address, the row count, and
    ''' up to three rows of up to six cells each. A grid of 5 rows by 8 cells gives "A1 · 5 dòng"
    ''' plus three lines of six cells joined by " | ".
    ''' </summary>
    Private Shared Function BuildDetail(action As CopilotAction) As String
        Select Case action.Kind
            Case "setFormula"
                Return action.Address & vbLf & action.Formula
            Case "setValues"
                Dim b As New StringBuilder()
                b.Append(action.Address).Append(" · ").Append(action.Values.Count).Append(" dòng")
                Dim previewed = 0
                For Each row In action.Values
                    If previewed >= 3 Then Exit For
                    previewed += 1
                    b.AppendLine()
                    Dim cells = If(row, New List(Of String)())
                    For ix = 0 To Math.Min(6, cells.Count) - 1
                        If ix > 0 Then b.Append(" | ")
                        b.Append(cells(ix))
                    Next
                Next
                Return b.ToString()
            Case "numberFormat"
                Return action.Address & " · " & action.NumberFormat
            Case Else
                Return action.Address
        End Select
    End Function

    ''' <summary>
    ''' Each top-level element becomes a row. A scalar gives a one-cell row, an array gives its
    ''' cells with null as "", and an object gives an empty row. Rows are cut to 12 cells, reading
    ''' stops at 40 rows, and a non-array value gives an empty grid.
    ''' </summary>
    Private Shared Function ReadGrid(value As Object) As List(Of List(Of String))
        Dim grid As New List(Of List(Of String))
        For Each item In AsItems(value)
            Dim row As New List(Of String)()
            If TypeOf item Is String OrElse TypeOf item Is ValueType Then
                row.Add(Convert.ToString(item))
            Else
                For Each cell In AsItems(item)
                    row.Add(If(cell Is Nothing, "", Convert.ToString(cell)))
                Next
            End If
            If row.Count > 12 Then row = row.GetRange(0, 12)
            grid.Add(row)
            If grid.Count >= 40 Then Exit For
        Next
        Return grid
    End Function

    ''' <summary>
    ''' When a code fence is present, its first body is used. The result is then sliced from the
    ''' first "{" to the last "}", so "Here: {""reply"":""x""} done" becomes {"reply":"x"}. Without
    ''' braces the text is returned as is, and Parse then falls back to the raw text.
    ''' </summary>
    Private Shared Function ExtractObject(content As String) As String
        Dim t = content.Trim()
        Dim fence = Regex.Match(t, "```(?:json)?\s*([\s\S]*?)```", RegexOptions.IgnoreCase)
        If fence.Success Then t = fence.Groups(1).Value.Trim()
        Dim a = t.IndexOf("{"c)
        Dim b = t.LastIndexOf("}"c)
        If a >= 0 AndAlso b > a Then Return t.Substring(a, b - a + 1)
        Return t
    End Function

    Private Shared Function GetValue(d As Dictionary(Of String, Object), key As String) As Object
        If d Is Nothing OrElse Not d.ContainsKey(key) Then Return Nothing
        Return d(key)
    End Function

    ''' <summary>
    ''' A missing key or null gives "". Other values are converted with Convert.ToString and
    ''' trimmed, so numbers become text as well.
    ''' </summary>
    Private Shared Function Str(d As Dictionary(Of String, Object), key As String) As String
        Dim o = GetValue(d, key)
        If o Is Nothing Then Return ""
        Return Convert.ToString(o).Trim()
    End Function

    ''' <summary>
    ''' Returns the first value that is not blank, trimmed, or "" when every value is blank.
    ''' </summary>
    Private Shared Function FirstNonEmpty(ParamArray values As String()) As String
        For Each s In values
            If Not String.IsNullOrWhiteSpace(s) Then Return s.Trim()
        Next
        Return ""
    End Function

    Private Shared Function AsStrings(value As Object) As IEnumerable(Of String)
        Dim r As New List(Of String)
        For Each item In AsItems(value)
            If item IsNot Nothing Then r.Add(Convert.ToString(item))
        Next
        Return r
    End Function

    Private Shared Function AsDicts(value As Object) As IEnumerable(Of Dictionary(Of String, Object))
        Dim r As New List(Of Dictionary(Of String, Object))
        For Each item In AsItems(value)
            Dim d = TryCast(item, Dictionary(Of String, Object))
            If d IsNot Nothing Then r.Add(d)
        Next
        Return r
    End Function

    ''' <summary>
    ''' JavaScriptSerializer.DeserializeObject returns JSON arrays as Object(), and ArrayList is
    ''' accepted too. A string or an object is not treated as a sequence, so a "suggestions" value
    ''' given as a plain string yields nothing.
    ''' </summary>
    Private Shared Function AsItems(value As Object) As IEnumerable
        If value Is Nothing Then Return New Object() {}
        Dim arr = TryCast(value, ArrayList)
        If arr IsNot Nothing Then Return arr
        Dim obj = TryCast(value, Object())
        If obj IsNot Nothing Then Return obj
        Return New Object() {}
    End Function
End Class
