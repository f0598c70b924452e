Imports System.Windows.Forms
Imports Microsoft.Office.Tools
Imports BelneLia
Imports XL = Microsoft.Office.Interop.Excel
Imports Office = Microsoft.Office.Core

Public Class H_CopilotTests
    <Fact>
    Public Sub Pane_docks_right_once_per_window_and_boots_its_page()
        Ui.Run(Sub()
                   H_Rig.UseServer()
                   Host.NewBook(New Object() {"Tên", "SL"})
                   Dim win = Host.App().ActiveWindow
                   ' Ensure is called through H_Rig by name; asking twice for the same window must
                   ' return the same slot object, so each window gets one pane.
                   Dim slot = H_Rig.CallShared(GetType(CopilotHost), "Ensure", win)
                   Assert.Same(slot, H_Rig.CallShared(GetType(CopilotHost), "Ensure", win))
                   Dim pane = CType(H_Rig.Field(slot, "Pane"), CustomTaskPane)
                   ' The pane is expected 400 wide, docked right and bound to the window it was
                   ' made for.
                   Assert.Equal(400, pane.Width)
                   Assert.Equal(Office.MsoCTPDockPosition.msoCTPDockPositionRight, pane.DockPosition)
                   Assert.Same(win, pane.Window)
                   Dim page = H_Rig.Page(pane.Control)
                   ' The page HTML posts ready when it loads; sending that message by hand stands
                   ' in for the load, and the host answers with boot.
                   Assert.Contains("post({type:'ready'})", CStr(page.PageHtml))
                   page.SendFromPage("{""type"":""ready""}")
                   Dim boot = H_Rig.Posted(page, "boot")
                   ' boot reports a key present but the add-in locked and auto-suggest off.
                   Assert.Contains("""hasKey"":true,""locked"":true,""suggestOn"":false", boot)
                   ' The page's settings button opens Cấu hình AI, then boots the page again.
                   page.SendFromPage("{""type"":""openSettings""}")
                   Assert.StartsWith("Cấu hình AI:", Ui.Shown.Last())
                   ' Settings handling boots the page a second time, so PageMessages must hold two
                   ' boot messages.
                   Assert.Equal(2, CType(page.PageMessages, List(Of String)).Where(Function(m) m.Contains("""type"":""boot""")).Count())
                   ' Asking from the page, and the ribbon's toggle, stay behind the licence lock.
                   page.SendFromPage("{""type"":""send"",""text"":""hi""}")
                   Assert.Contains("Add-in đang bị khóa.", H_Rig.Posted(page, "error"))
                   CopilotHost.Toggle()
                   Assert.Contains("Add-in đang bị khóa.", Ui.Shown.Last())
               End Sub)
    End Sub

    <Fact>
    Public Sub Ask_goes_to_the_local_server_and_history_round_trips_through_the_workbook()
        Ui.Run(Sub()
                   H_Rig.UseServer()
                   Dim wb = Host.NewBook(New Object() {"Tên", "SL"}, New Object() {"a", 2}, New Object() {"b", 5})
                   CType(wb.Worksheets(1), XL.Worksheet).Range("B2:B3").Select()
                   Dim ctx = CopilotContext.Capture(Host.App())
                   ' The prompt names the sheet, the used range A1:B3 and the selection B2:B3,
                   ' then lists cells row by row as address=value joined by " | ".
                   Assert.Contains("Sheet: Sheet1" & vbLf & "Vùng dữ liệu: A1:B3" & vbLf & "Vùng chọn: B2:B3", ctx.PromptText)
                   Assert.Contains("A3=b | B3=5", ctx.PromptText)
                   Dim svc As New CopilotService()
                   ' The reply is expected to total the selection (2 + 5 = 7), offer one question
                   ' per header, and carry one action whose Detail is the address and formula on
                   ' two lines.
                   Dim r = svc.Ask(ctx.PromptText, "tổng? công thức C2:C3 =B2*2")
                   Assert.Contains("Tổng vùng B2:B3: 7", r.Reply)
                   Assert.Equal({"Tính tổng cột Tên?", "Tính tổng cột SL?"}, r.Suggestions)
                   Assert.Equal("C2:C3" & vbLf & "=B2*2", r.Actions.Single().Detail)
                   ' A second Ask on the same instance is counted as turn 2, so history lives on
                   ' the service object.
                   Assert.Contains("(lượt 2)", svc.Ask(ctx.PromptText, "nữa").Reply)

                   ' The four exported messages are stored in the workbook, which is saved to a
                   ' unique temp .xlsx, closed and reopened to show the history travels with the
                   ' file.
                   Assert.True(CopilotChatStore.Save(wb, svc.ExportHistory()).Ok)
                   Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "h_chat_" & Guid.NewGuid().ToString("N") & ".xlsx")
                   wb.SaveAs(path)
                   wb.Close()
                   Dim wb2 = Host.App().Workbooks.Open(path)
                   Dim loaded = CopilotChatStore.Load(wb2)
                   Assert.True(loaded.Ok)
                   Assert.Equal({"user", "assistant", "user", "assistant"}, loaded.Messages.Select(Function(m) m.Role))
                   Assert.Equal("nữa", loaded.Messages(2).Content)

                   ' The window's pane shows the saved history when its page is ready, reloads it when the
                   ' window is activated again, and "clear" empties it.
                   Dim slot = H_Rig.CallShared(GetType(CopilotHost), "Ensure", wb2.Windows(1))
                   Dim page = H_Rig.Page(CType(H_Rig.Field(slot, "Control"), Ctrl_CopilotPane))
                   page.SendFromPage("{""type"":""ready""}")
                   ' On ready, the pane posts the history stored in the workbook.
                   Assert.Contains("Tổng vùng B2:B3: 7", H_Rig.Posted(page, "history"))
                   ' Another history is written straight to the workbook, and switching to a new
                   ' book and back must make the pane post it.
                   CopilotChatStore.Save(wb2, {New AiChatMessage With {.Role = "user", .Content = "from another pane"}})
                   Host.NewBook()
                   wb2.Activate()
                   Assert.Contains("from another pane", H_Rig.Posted(page, "history"))
                   ' clear posts an empty items list and also empties the stored messages.
                   page.SendFromPage("{""type"":""clear""}")
                   Assert.Contains("""items"":[]", H_Rig.Posted(page, "history"))
                   Assert.Empty(CopilotChatStore.Load(wb2).Messages)
               End Sub)
    End Sub

    <Fact>
    Public Sub Suggest_gives_up_to_three_from_the_selection()
        Ui.Run(Sub()
                   H_Rig.UseServer()
                   Dim wb = Host.NewBook(New Object() {"x", 1}, New Object() {"y", 2})
                   CType(wb.Worksheets(1), XL.Worksheet).Range("B1:B2").Select()
                   Dim ctx = CopilotContext.Capture(Host.App())
                   ' For a two-cell selection, Suggest is expected to give sum, number format and
                   ' a table built from the data range A1:B2.
                   Dim items = New CopilotService().Suggest(ctx.PromptText)
                   Assert.Equal({"Tính tổng vùng B1:B2?", "Định dạng số cho B1:B2?", "Tạo bảng từ A1:B2?"}, items)
                   ' The signature changes with the selection, so a new suggestion is due.
                   CType(wb.Worksheets(1), XL.Worksheet).Range("A1").Select()
                   Assert.NotEqual(ctx.Signature, CopilotContext.Capture(Host.App()).Signature)
                   ' The page's switch turns auto-suggest on; a selection change then schedules a suggestion
                   ' (1 s debounce); the request itself waits behind the lock.
                   Dim taskPane = CType(H_Rig.Field(H_Rig.CallShared(GetType(CopilotHost), "Ensure", Host.App().ActiveWindow), "Pane"), CustomTaskPane)
                   ' The pane is shown before the page's switch is sent.
                   taskPane.Visible = True
                   Dim pane = CType(taskPane.Control, Ctrl_CopilotPane)
                   Dim page = H_Rig.Page(pane)
                   page.SendFromPage("{""type"":""toggleSuggest"",""on"":true}")
                   Assert.True(pane.AutoSuggest)
                   ' _timer is a private Shared WinForms Timer on CopilotHost, read by reflection;
                   ' stopping it first means Enabled afterwards can only come from the selection
                   ' change.
                   Dim timer = CType(GetType(CopilotHost).GetField("_timer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), Timer)
                   timer.Stop()
                   CType(wb.Worksheets(1), XL.Worksheet).Range("B2").Select()
                   Assert.True(timer.Enabled)
                   Assert.Equal(1000, timer.Interval)
                   Assert.False(pane.BeginSuggest(ctx))
               End Sub)
    End Sub

    <Fact>
    Public Sub Settings_form_saves_and_loads_with_the_key_protected()
        Ui.Run(Sub()
                   H_Rig.UseServer()
                   ' Controls are keyed by Name, and a Dictionary throws on duplicate keys, so
                   ' unnamed controls, which can share the empty name, are filtered out first.
                   Ui.Answer(Sub(f)
                                 Dim c = Ui.AllControls(f).Where(Function(x) x.Name <> "").ToDictionary(Function(x) x.Name)
                                 CType(c("cboProvider"), ComboBox).SelectedItem = "OpenAI"
                                 c("txtModel").Text = "gpt-test"
                                 ' An empty base URL leaves the endpoint to the provider, as
                                 ' EndpointOf shows below.
                                 c("txtBaseUrl").Text = ""
                                 c("txtApiKey").Text = "sk-secret"
                                 CType(c("numTimeout"), NumericUpDown).Value = 30
                                 Ui.Press(f, DialogResult.OK)
                             End Sub)
                   Host.Click("But_AiConfig")
                   Dim s = AiConfig.Load()
                   Assert.Equal({"OpenAI", "gpt-test", "", "30"}, {s.Provider, s.Model, s.BaseUrl, CStr(s.TimeoutSeconds)})
                   Assert.Equal("sk-secret", s.GetApiKey())
                   ' The file at StorePath must not contain the key as plain text, yet GetApiKey
                   ' still returns it.
                   Assert.DoesNotContain("sk-secret", IO.File.ReadAllText(AiConfig.StorePath))
                   ' With no base URL, EndpointOf gives each provider's chat completions address;
                   ' changing Provider to DeepSeek changes the address.
                   Assert.Equal("https://api.openai.com/v1/chat/completions", AiChatClient.EndpointOf(s))
                   s.Provider = "DeepSeek"
                   Assert.Equal("https://api.deepseek.com/chat/completions", AiChatClient.EndpointOf(s))
                   ' Cancel keeps what was saved.
                   Ui.AnswerWith(DialogResult.Cancel)
                   Host.Click("But_AiConfig")
                   Assert.Equal("gpt-test", AiConfig.Load().Model)
               End Sub)
    End Sub

    <Fact>
    Public Sub Client_errors_are_readable()
        Ui.Run(Sub()
                   ' UseServer returns the local server's URL; settings with no key get HTTP 401
                   ' back, which must surface as a readable message.
                   Dim url = H_Rig.UseServer()
                   Dim msgs = {New AiChatMessage With {.Role = "user", .Content = "x"}}
                   Dim ex = Assert.Throws(Of InvalidOperationException)(Function() AiChatClient.Complete(New AiSettings With {.BaseUrl = url}, msgs, "t"))
                   Assert.Equal("AI báo lỗi HTTP 401: Thiếu API key.", ex.Message)
                   ' Nothing is expected to answer on loopback port 1, and the message names the
                   ' full endpoint, the base plus /chat/completions.
                   Dim s As New AiSettings With {.BaseUrl = "http://127.0.0.1:1/v1"}
                   s.SetApiKey("k")
                   Assert.StartsWith("Không kết nối được AI (http://127.0.0.1:1/v1/chat/completions)", Assert.Throws(Of InvalidOperationException)(Function() AiChatClient.Complete(s, msgs, "t")).Message)
                   ' After UseServer("") the loaded settings have no credential, so Ask must
                   ' refuse before sending and Suggest must return nothing.
                   H_Rig.UseServer("")
                   Assert.False(AiChatClient.HasCredential(AiConfig.Load()))
                   Assert.Equal("Chưa nhập API key. Mở Cấu hình AI.", Assert.Throws(Of InvalidOperationException)(Function() New CopilotService().Ask("", "q")).Message)
                   Assert.Empty(New CopilotService().Suggest(""))
               End Sub)
    End Sub
End Class
