Imports BelneLia
Imports XL = Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core

Public Class H_ActionTests
    ''' <summary>
    ''' Id is set equal to Kind; a Nothing values array becomes an empty list, and each row becomes
    ''' a List(Of String).
    ''' </summary>
    Private Shared Function Act(kind As String, address As String, Optional formula As String = "", Optional format As String = "",
                                Optional values As String()() = Nothing) As CopilotAction
        Return New CopilotAction With {.Id = kind, .Kind = kind, .Address = address, .Formula = formula, .NumberFormat = format,
            .Values = If(values, {}).Select(Function(r) r.ToList()).ToList()}
    End Function

    <Fact>
    Public Sub Each_kind_applies_and_undoes_on_the_active_workbook()
        Ui.Run(Sub()
                   Dim app = Host.App()
                   ' Headers sit in row 1 and data in rows 2-3, so B2=2 and B3=5.
                   Dim ws As XL.Worksheet = Host.NewBook(New Object() {"Tên", "SL"}, New Object() {"a", 2}, New Object() {"b", 5}).Worksheets(1)
                   ws.Range("B6").Value = "old"

                   ' The formula fills relatively over C2:C3, so C3 gets =B3*2, which gives 10
                   ' from B3=5; undo leaves C3 empty again.
                   Dim undo = CopilotActionRunner.Apply(app, Act("setFormula", "C2:C3", "=B2*2"))
                   Assert.Equal({"=B3*2", "10"}, {CStr(ws.Range("C3").Formula), CStr(ws.Range("C3").Value)})
                   CopilotActionRunner.Undo(app, undo)
                   Assert.Equal("", CStr(ws.Range("C3").Formula))

                   ' The values are 2x2 while the address is A5:Z9, and the asserts read the
                   ' written block at A5:B6: "1.5" becomes the number 1.5, "1/2" stays text rather
                   ' than a date, and "" clears B6, which held old.
                   undo = CopilotActionRunner.Apply(app, Act("setValues", "A5:Z9", values:={New String() {"x", "1.5"}, New String() {"1/2", ""}}))
                   Assert.Equal(1.5, ws.Range("B5").Value2)
                   Assert.Equal("1/2", ws.Range("A6").Value2)
                   Assert.Null(ws.Range("B6").Value2)
                   ' Undo must restore both the empty A5 and the old text in B6.
                   CopilotActionRunner.Undo(app, undo)
                   Assert.Equal({"", "old"}, {CStr(ws.Range("A5").Formula), CStr(ws.Range("B6").Value2)})

                   ' #,##0.00 shows B3's 5 as 5.00; undo returns it to General.
                   undo = CopilotActionRunner.Apply(app, Act("numberFormat", "B2:B3", format:="#,##0.00"))
                   Assert.Equal("5.00", ws.Range("B3").Text)
                   CopilotActionRunner.Undo(app, undo)
                   Assert.Equal("General", ws.Range("B3").NumberFormat)
                   ' D2 is formatted as text before 007 goes in, so 007 is stored as text;
                   ' applying and undoing format 0 must not turn it into the number 7.
                   ws.Range("D2").NumberFormat = "@"
                   ws.Range("D2").Value = "007"
                   CopilotActionRunner.Undo(app, CopilotActionRunner.Apply(app, Act("numberFormat", "D2", format:="0")))
                   Assert.Equal("007", ws.Range("D2").Value2) ' text under "@" stays text

                   ' createTable turns A1:B3 into one ListObject; undo removes it and keeps the
                   ' header value.
                   undo = CopilotActionRunner.Apply(app, Act("createTable", "A1:B3"))
                   Assert.Equal(1, ws.ListObjects.Count)
                   CopilotActionRunner.Undo(app, undo)
                   Assert.Equal(0, ws.ListObjects.Count)
                   Assert.Equal("Tên", ws.Range("A1").Value2)

                   ' The column is narrowed first so the autofit widening can be measured, and
                   ' undo must restore exactly 2.
                   ws.Columns(1).ColumnWidth = 2
                   undo = CopilotActionRunner.Apply(app, Act("autofit", "A1:B3"))
                   Assert.True(ws.Columns(1).ColumnWidth > 2)
                   CopilotActionRunner.Undo(app, undo)
                   Assert.Equal(2.0, ws.Columns(1).ColumnWidth)
               End Sub)
    End Sub

    <Fact>
    Public Sub Guards_refuse_other_sheets_links_formulas_in_values_and_big_ranges()
        Ui.Run(Sub()
                   ' A sheet prefix matching the given name regardless of case is dropped,
                   ' together with $ signs and spaces, which gives A1:B2.
                   Assert.Equal("A1:B2", CopilotActionRunner.NormalizeAddress("'My Sheet'!$A$1 : $B$2", "my sheet"))
                   Assert.Equal("A1:B2", CopilotActionRunner.NormalizeAddress(" $A$1 : $B$2 ", "S"))
                   ' Each must throw: another sheet, a quoted sheet that is not S, whole columns
                   ' or rows, a name, another workbook, a URL, and empty text.
                   For Each bad In {"Other!A1", "'My Sheet'!A1", "A:A", "1:1", "Tên", "[x.xlsx]S!A1", "http://x/A1", ""}
                       Assert.Throws(Of InvalidOperationException)(Function() CopilotActionRunner.NormalizeAddress(bad, "S"))
                   Next
                   Dim app = Host.App()
                   Dim ws As XL.Worksheet = Host.NewBook(New Object() {"keep", "keep"}).Worksheets(1)
                   ' A value that starts with = after a leading space is refused; the asserts show
                   ' A1 still reads keep, even though the same action listed new for it.
                   Dim ex = Assert.Throws(Of InvalidOperationException)(Function() CopilotActionRunner.Apply(app, Act("setValues", "A1", values:={New String() {"new", " =SUM(A1)"}})))
                   Assert.Equal("setValues không ghi công thức. Dùng setFormula.", ex.Message)
                   Assert.Equal("keep", ws.Range("A1").Value2) ' rolled back
                   ' A1:AS45 is 45 columns × 45 rows = 2025 cells, over 2000; A1:AN50 is 40 × 50 =
                   ' 2000 and is accepted, so the limit includes 2000.
                   Assert.Equal("Vùng vượt quá 2000 ô.", Assert.Throws(Of InvalidOperationException)(Function() CopilotActionRunner.Apply(app, Act("numberFormat", "A1:AS45", format:="0"))).Message)
                   CopilotActionRunner.Apply(app, Act("numberFormat", "A1:AN50", format:="0"))
                   ' A formula that points into another workbook, an unknown kind and a sheet name
                   ' that does not exist must each throw.
                   Assert.Throws(Of InvalidOperationException)(Function() CopilotActionRunner.Apply(app, Act("setFormula", "B1", "=[o.xlsx]S!A1")))
                   Assert.Throws(Of InvalidOperationException)(Function() CopilotActionRunner.Apply(app, Act("deleteSheet", "A1")))
                   Assert.Throws(Of InvalidOperationException)(Function() CopilotActionRunner.Apply(app, New CopilotAction With {.Kind = "autofit", .SheetName = "Nope", .Address = "A1"}))
                   ' Undo only acts on the workbook the action ran on.
                   Dim undo = CopilotActionRunner.Apply(app, Act("setFormula", "C1", "=1"))
                   ' A new book becomes active, so undo of an action from the earlier book must be
                   ' refused.
                   Host.NewBook()
                   Assert.StartsWith("Hãy mở lại workbook", Assert.Throws(Of InvalidOperationException)(Sub() CopilotActionRunner.Undo(app, undo)).Message)
               End Sub)
    End Sub

    <Fact>
    Public Sub Reply_parsing_reads_fenced_json_plain_text_and_caps()
        Ui.Run(Sub()
                   ' Parse is reached through H_Rig.CallShared by name rather than called
                   ' directly.
                   Dim parse = Function(s As String) CType(H_Rig.CallShared(GetType(CopilotService), "Parse", s), CopilotReply)
                   ' The JSON sits in a ```json fence after leading text; of five suggestions the
                   ' 181-character one is dropped and the rest are capped at three, which leaves
                   ' a, b, c.
                   Dim r = parse("Đây:" & vbLf & "```json" & vbLf & "{""reply"":""ok"",""suggestions"":[""a"",""" & New String("x"c, 181) & """,""b"",""c"",""d""]}" & vbLf & "```")
                   Assert.Equal("ok", r.Reply)
                   Assert.Equal({"a", "b", "c"}, r.Suggestions)
                   ' Text whose braces are not valid JSON becomes the whole reply, with no
                   ' actions.
                   r = parse("Xin chào {không phải json}")
                   Assert.Equal("Xin chào {không phải json}", r.Reply)
                   Assert.Empty(r.Actions)
                   ' A macro action and a formula action come first, then eight values actions,
                   ' each with 50 rows of the numbers 1 to 15.
                   Dim acts = "{""kind"":""macro"",""address"":""A1""},{""kind"":""formula"",""formula"":""=1""}," &
                       String.Join(",", Enumerable.Range(1, 8).Select(Function(i) "{""kind"":""values"",""address"":""$A$" & i & """,""values"":[" &
                       String.Join(",", Enumerable.Repeat("[" & String.Join(",", Enumerable.Range(1, 15)) & "]", 50)) & "]}"))
                   r = parse("{""actions"":[" & acts & "]}")
                   ' Ten actions go in and six come out; the first kept is a values action,
                   ' renamed setValues, with $A$1 normalised to A1 and its grid cut to 40 rows by
                   ' 12 columns.
                   Assert.Equal(6, r.Actions.Count)
                   Assert.Equal({"setValues", "A1", "Ghi giá trị A1"}, {r.Actions(0).Kind, r.Actions(0).Address, r.Actions(0).Title})
                   Assert.Equal({40, 12}, {r.Actions(0).Values.Count, r.Actions(0).Values(0).Count})
                   ' Detail begins with the address and the row count, then a preview row of six
                   ' values joined by " | "; the Replace calls bring line endings to CRLF before
                   ' comparing.
                   Assert.StartsWith("A1 · 40 dòng" & vbCrLf & "1 | 2 | 3 | 4 | 5 | 6" & vbCrLf, r.Actions(0).Detail.Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf))
               End Sub)
    End Sub

    <Fact>
    Public Sub Chat_store_refuses_tampered_history_and_ignores_other_parts()
        Ui.Run(Sub()
                   Dim wb = Host.NewBook()
                   ' A part in a foreign namespace is added first, so Load and Clear must pick out
                   ' the urn:alvivex:aichat part alone.
                   wb.CustomXMLParts.Add("<other xmlns=""urn:x""/>")
                   ' The system message is expected to be left out of what Load returns.
                   Dim msgs = {New AiChatMessage With {.Role = "user", .Content = "hỏi"}, New AiChatMessage With {.Role = "system", .Content = "bỏ"},
                               New AiChatMessage With {.Role = "assistant", .Content = "đáp"}}
                   Assert.True(CopilotChatStore.Save(wb, msgs).Ok)
                   Assert.Equal({"hỏi", "đáp"}, CopilotChatStore.Load(wb).Messages.Select(Function(m) m.Content))
                   Dim part = wb.CustomXMLParts.Cast(Of Office.CustomXMLPart)().Single(Function(p) p.NamespaceURI = "urn:alvivex:aichat")
                   Dim xml = part.XML
                   ' The character ten places after the first > is changed to B, or to A if it
                   ' already is A, so the stored text is certain to differ, and Load must report
                   ' not Ok.
                   Dim i = xml.IndexOf(">"c) + 10
                   part.Delete()
                   wb.CustomXMLParts.Add(xml.Substring(0, i) & If(xml(i) = "A"c, "B", "A") & xml.Substring(i + 1))
                   Assert.False(CopilotChatStore.Load(wb).Ok)
                   ' Clear removes only the chat part, so the foreign part is left (count 1), and
                   ' Load then succeeds again.
                   Assert.True(CopilotChatStore.Clear(wb).Ok)
                   Assert.Equal(1, wb.CustomXMLParts.Count)
                   Assert.True(CopilotChatStore.Load(wb).Ok)
               End Sub)
    End Sub
End Class
