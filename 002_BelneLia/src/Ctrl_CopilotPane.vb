Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

''' <summary>
''' Giao diện Trợ lý AI dạng chat (HTML/CSS/JS) dock trong Custom Task Pane và render
''' qua WebView2 (giống Copilot của Microsoft). Toàn bộ bubble chat, danh sách “việc
''' Excel” (sửa/hoàn tác), ô nhập prompt và chip gợi ý nằm trong trang web
''' (CopilotPane.html) — control này chỉ làm cầu nối JSON hai chiều giữa trang và
''' <see cref="CopilotService"/> (gọi AI trên thread nền → trang),
''' <see cref="CopilotContext"/> (chụp sheet đang mở), <see cref="CopilotActionRunner"/>
''' (áp/hoàn tác thao tác sửa ô). Lịch sử hội thoại lưu theo workbook qua
''' <see cref="CopilotChatStore"/>; ở đây chỉ dựng lại bubble từ lịch sử đã lưu và đẩy
''' qua trang.
''' </summary>
Friend Class Ctrl_CopilotPane
    Inherits UserControl

    Private ReadOnly _web As WebView2
    Private ReadOnly _service As New CopilotService()
    Private ReadOnly _ser As New System.Web.Script.Serialization.JavaScriptSerializer()
    Private ReadOnly _pending As New List(Of String)()
    Private ReadOnly _actions As New Dictionary(Of String, CopilotAction)(StringComparer.Ordinal)
    Private ReadOnly _undos As New Dictionary(Of String, CopilotUndoRecord)(StringComparer.Ordinal)
    Private _pageReady As Boolean
    Private _autoSuggest As Boolean = False ' bắt đầu OFF — người dùng phải bật Gợi ý.
    Private _chatBusy As Boolean
    Private _suggesting As Boolean
    Private _chatGen As Integer
    Private _suggestGen As Integer
    Private _fallback As Label
    Private _window As Window          ' cửa sổ/workbook mà taskpane đang gắn vào.
    Private _persistFailed As Boolean  ' True nếu lưu lịch sử gần nhất thất bại.

    Public Sub New()
        MyBase.New()
        BackColor = Color.FromArgb(244, 246, 248)
        _opening = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter,
            .BackColor = BackColor,
            .ForeColor = Color.FromArgb(100, 116, 139),
            .Text = "Đang mở Trợ lý AI…"
        }
        _web = New WebView2() With {.Dock = DockStyle.Fill}
        Controls.Add(_web)
        Controls.Add(_opening)
        ' The label covers the web view until the page reports ready or the fallback replaces it.
        _opening.BringToFront()
        AddHandler Load, AddressOf OnPaneLoad
    End Sub

    Public ReadOnly Property AutoSuggest As Boolean
        Get
            Return _autoSuggest
        End Get
    End Property

    Public ReadOnly Property IsBusy As Boolean
        Get
            Return _chatBusy
        End Get
    End Property

    Public ReadOnly Property IsSuggesting As Boolean
        Get
            Return _suggesting
        End Get
    End Property

    ''' <summary>Gắn pane vào cửa sổ/workbook đang dùng.</summary>
    Friend Sub Bind(win As Window)
        _window = win
    End Sub

    ''' <summary>
    ''' Nạp lại lịch sử chat từ workbook. Không động vào nhật ký khi lượt AI đang chạy, khi
    ''' trước đó lưu lỗi, hoặc khi lịch sử đọc lại giống bản đang hiển thị.
    ''' </summary>
    Friend Sub ReloadHistory()
        ' Each skip protects unsaved state. A turn in flight would be overwritten. After a failed
        ' save the workbook holds an older copy than memory, so reloading would drop the unsaved
        ' messages.
        If _chatBusy OrElse _suggesting OrElse _persistFailed OrElse IsDisposed Then Return
        Dim r = CopilotChatStore.Load(BoundWorkbook())
        If r Is Nothing OrElse Not r.Ok Then Return
        ' Reposting rebuilds every bubble and clears the action list, so identical history is left
        ' alone to keep its apply buttons.
        If SameHistory(r.Messages) Then Return
        _service.ReplaceHistory(r.Messages)
        ' The history message carries only role and text. Action ids from earlier replies are no
        ' longer shown, so they are dropped.
        _actions.Clear()
        PostHistory()
    End Sub

    Private Sub OnPaneLoad(sender As Object, e As EventArgs)
        InitWeb()
    End Sub

    Private Sub OnWebMessage(sender As Object, e As CoreWebView2WebMessageReceivedEventArgs)
        Try
            ' Anything that is not a JSON object with a "type" key is ignored. Handler exceptions
            ' are reported back to the page as an error.
            Dim root = TryCast(_ser.DeserializeObject(e.WebMessageAsJson), Dictionary(Of String, Object))
            If root Is Nothing OrElse Not root.ContainsKey("type") Then Return
            Select Case Convert.ToString(root("type"))
                Case "ready"
                    ' Order matters. Once the page is ready, Post sends directly, so queued
                    ' messages must be flushed before boot or they would arrive after it.
                    _pageReady = True
                    HideOpening()
                    FlushPending()
                    SendBoot()
                    ReloadHistory()
                Case "send"
                    BeginAsk(DictStr(root, "text"))
                Case "apply"
                    ApplyAction(DictStr(root, "id"))
                Case "undo"
                    UndoAction(DictStr(root, "id"))
                Case "toggleSuggest"
                    _autoSuggest = DictBool(root, "on")
                    ' Bật gợi ý ⇒ gợi ý ngay cho màn đang mở, không cần đổi sheet.
                    If _autoSuggest Then CopilotHost.ScheduleSuggest()
                Case "openSettings"
                    OpenSettings()
                Case "clear"
                    ClearChat()
            End Select
        Catch ex As Exception
            Post(New With {.type = "error", .text = ex.Message})
        End Try
    End Sub

    Private Sub SendBoot()
        Dim hasKey = AiChatClient.HasCredential(AiConfig.Load())
        Dim lockedFlag = LicenseService.IsLocked
        Dim msg As String = ""
        If lockedFlag Then
            msg = "Add-in đang bị khóa."
        ElseIf Not hasKey Then
            msg = "Chưa nhập API key. Mở Cấu hình AI."
        End If
        Post(New With {.type = "boot", .hasKey = hasKey, .locked = lockedFlag, .suggestOn = _autoSuggest, .message = msg})
    End Sub

    ''' <summary>Gửi câu hỏi: chụp sheet và hỏi AI trên thread nền, trả lời qua trang.</summary>
    Public Sub BeginAsk(text As String)
        ' Null and whitespace-only input are ignored.
        Dim q = (If(text, "")).Trim()
        If q.Length = 0 Then Return
        ' Only one chat turn may run at a time.
        If _chatBusy Then Post(New With {.type = "error", .text = "Đang trả lời câu trước."}) : Return
        If LicenseService.IsLocked Then Post(New With {.type = "error", .text = "Add-in đang bị khóa."}) : Return
        If Not AiChatClient.HasCredential(AiConfig.Load()) Then Post(New With {.type = "error", .text = "Chưa nhập API key. Mở Cấu hình AI."}) : Return

        ' Huỷ mọi lượt gợi ý đang chờ.
        _suggestGen += 1 : _suggesting = False
        _chatGen += 1
        Dim gen = _chatGen
        _chatBusy = True
        Post(New With {.type = "user", .text = q})
        Post(New With {.type = "status", .text = "Đang trả lời…"})

        ' Chụp ngữ cảnh sheet trên UI; chỉ phần gọi AI (có thể chậm) chạy trên thread nền.
        Dim sheetText As String = ""
        Try
            Dim ctx = CopilotContext.Capture(Globals.ThisAddIn.Application)
            If ctx IsNot Nothing Then sheetText = ctx.PromptText
        Catch ex As Exception
            ' A capture failure does not stop the turn. The error text is sent to the AI in place
            ' of the sheet.
            sheetText = "Không đọc được sheet: " & ex.Message
        End Try
        ' Only the AI call runs off the UI thread. gen is captured so the callback can tell if it
        ' is stale.
        Task.Run(Sub()
                     Dim reply As CopilotReply = Nothing
                     Dim err As String = ""
                     Try
                         reply = _service.Ask(sheetText, q)
                     Catch ex As Exception
                         err = ex.Message
                     End Try
                     SafeInvoke(Sub()
                                    ' Drops the result if a newer ask has started or the pane is
                                    ' gone. The busy flag then belongs to the newer turn.
                                    If gen <> _chatGen OrElse IsDisposed Then Return
                                    _chatBusy = False
                                    Post(New With {.type = "status", .text = ""})
                                    If err.Length > 0 Then
                                        Post(New With {.type = "error", .text = err})
                                    Else
                                        ShowReply(reply)
                                        ' History is saved only after a successful reply. Errors
                                        ' leave the workbook unchanged.
                                        PersistHistory()
                                    End If
                                End Sub)
                 End Sub)
    End Sub

    ''' <summary>
    ''' Lấy gợi ý câu hỏi nhanh cho sheet đang mở và đẩy lên chip. Trả False nếu không bắt
    ''' đầu được (đang bận, tắt gợi ý, bị khóa hoặc chưa có API key).
    ''' </summary>
    Public Function BeginSuggest(ctx As CopilotContext) As Boolean
        ' False tells the caller that nothing was started, so it may try again later.
        If _chatBusy OrElse _suggesting OrElse ctx Is Nothing OrElse Not _autoSuggest Then Return False
        If LicenseService.IsLocked Then Return False
        If Not AiChatClient.HasCredential(AiConfig.Load()) Then Return False

        _suggestGen += 1
        Dim gen = _suggestGen
        _suggesting = True
        Dim sheetText = ctx.PromptText
        Post(New With {.type = "status", .text = "Đang gợi ý…"})
        Task.Run(Sub()
                     Dim items As List(Of String) = Nothing
                     Try
                         items = _service.Suggest(sheetText)
                     Catch ex As Exception
                         ' Errors become an empty list, which clears the chips rather than showing
                         ' an error.
                         items = New List(Of String)()
                     End Try
                     SafeInvoke(Sub()
                                    ' BeginAsk and ClearChat bump the suggestion generation, so
                                    ' results from an older request are discarded here.
                                    If gen <> _suggestGen OrElse IsDisposed Then Return
                                    _suggesting = False
                                    ' Chat vừa bắt đầu → bỏ gợi ý.
                                    If _chatBusy Then Return
                                    Post(New With {.type = "suggestions",
                                                   .items = If(items, New List(Of String)())})
                                    Post(New With {.type = "status", .text = ""})
                                End Sub)
                 End Sub)
        Return True
    End Function

    Private Sub ShowReply(reply As CopilotReply)
        If reply Is Nothing Then Return
        Dim items As New List(Of Object)
        For Each a In reply.Actions
            ' A later reply reusing an id replaces the earlier action under that id.
            _actions(a.Id) = a
            items.Add(New With {.id = a.Id, .title = a.Title, .detail = a.Detail})
        Next
        Post(New With {.type = "assistant", .reply = reply.Reply, .suggestions = reply.Suggestions, .actions = items})
    End Sub

    Private Sub ApplyAction(id As String)
        ' Unknown ids and ids already applied are ignored, so a double click cannot apply twice.
        ' After an undo the same id can be applied again.
        If String.IsNullOrWhiteSpace(id) OrElse Not _actions.ContainsKey(id) OrElse _undos.ContainsKey(id) Then Return
        If LicenseService.IsLocked Then PostState(id, "error", "Add-in đang bị khóa.") : Return
        Try
            Dim undo = CopilotActionRunner.Apply(Globals.ThisAddIn.Application, _actions(id))
            ' An undo record is stored only when Apply did not throw.
            _undos(id) = undo
            PostState(id, "applied", "")
        Catch ex As Exception
            PostState(id, "error", ex.Message)
        End Try
    End Sub

    Private Sub UndoAction(id As String)
        If String.IsNullOrWhiteSpace(id) OrElse Not _undos.ContainsKey(id) Then Return
        If LicenseService.IsLocked Then PostState(id, "error", "Add-in đang bị khóa.") : Return
        Try
            CopilotActionRunner.Undo(Globals.ThisAddIn.Application, _undos(id))
            ' The record is removed only after a successful undo, so a failed undo can be retried.
            _undos.Remove(id)
            PostState(id, "undone", "")
        Catch ex As Exception
            PostState(id, "error", ex.Message)
        End Try
    End Sub

    Private Sub PostState(id As String, state As String, errorText As String)
        Post(New With {.type = "actionState", .id = id, .state = state, .[error] = errorText})
    End Sub

    ''' <summary>Lưu lịch sử chat vào workbook; lỗi lưu chỉ báo nhẹ, không phá cuộc trả lời.</summary>
    Private Sub PersistHistory()
        Dim r = CopilotChatStore.Save(BoundWorkbook(), _service.ExportHistory())
        ' A null result counts as success and clears the failure flag.
        If r IsNot Nothing AndAlso Not r.Ok Then
            _persistFailed = True
            If r.Message.Length > 0 Then Post(New With {.type = "status", .text = r.Message})
        Else
            _persistFailed = False
        End If
    End Sub

    ''' <summary>Xóa lịch sử chat (nút trong pane) và báo trang dựng lại bong bóng chào.</summary>
    Private Sub ClearChat()
        If _chatBusy Then Post(New With {.type = "error", .text = "Đang trả lời câu trước."}) : Return
        Dim r = CopilotChatStore.Clear(BoundWorkbook())
        ' On a failed clear, memory and the page stay as they were.
        If r IsNot Nothing AndAlso Not r.Ok Then Post(New With {.type = "status", .text = r.Message}) : Return
        _suggestGen += 1 : _suggesting = False
        _persistFailed = False
        _service.ReplaceHistory(Nothing)
        _actions.Clear()
        PostHistory()
    End Sub

    ''' <summary>Đẩy nguyên lịch sử về cho trang (`history`). Trang sẽ tự dựng lại bong bóng.</summary>
    Private Sub PostHistory()
        Dim msgs As New List(Of Object)
        For Each m In _service.ExportHistory()
            msgs.Add(New With {.role = m.Role, .text = m.Content})
        Next
        Post(New With {.type = "history", .items = msgs})
    End Sub

    ''' <summary>True nếu nội dung vừa đọc giống hệt nhật ký đang hiển thị.</summary>
    Private Function SameHistory(messages As IList(Of AiChatMessage)) As Boolean
        ' Matches only if count, order, role and content are all equal, compared ordinally. Null
        ' is treated as an empty list.
        Dim current = _service.ExportHistory()
        Dim other = If(messages, New List(Of AiChatMessage)())
        If current.Count <> other.Count Then Return False
        For i = 0 To current.Count - 1
            If Not String.Equals(current(i).Role, other(i).Role, StringComparison.Ordinal) Then Return False
            If Not String.Equals(current(i).Content, other(i).Content, StringComparison.Ordinal) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Workbook được gắn với taskpane này (để lưu đúng file).</summary>
    Private Function BoundWorkbook() As Workbook
        Try
            If _window Is Nothing Then Return Nothing
            ' Any failure gives Nothing, which is then passed to the store.
            Return CType(_window.Parent, Workbook)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Sub OpenSettings()
        Using f As New Frm_AiSettings()
            f.ShowDialog()
        End Using
        ' The settings dialog may change the key or lock state, so the boot message is sent again.
        SendBoot()
        ' Đang bật gợi ý → gợi ý lại.
        If _autoSuggest Then CopilotHost.ScheduleSuggest()
    End Sub

    Private Sub Post(payload As Object)
        Dim json As String = _ser.Serialize(payload)
        ' Messages posted before "ready" are queued as JSON and sent in the same order by
        ' FlushPending.
        If Not _pageReady OrElse _web Is Nothing OrElse _web.CoreWebView2 Is Nothing Then
            _pending.Add(json)
            Return
        End If
        _web.CoreWebView2.PostWebMessageAsJson(json)
    End Sub

    Private Sub FlushPending()
        If _web Is Nothing OrElse _web.CoreWebView2 Is Nothing Then Return
        For Each j In _pending
            _web.CoreWebView2.PostWebMessageAsJson(j)
        Next
        _pending.Clear()
    End Sub

    Private Sub SafeInvoke(action As Action)
        Try
            ' The background callbacks touch UI-thread state, so they are marshalled here. If the
            ' handle is not created or is already gone, the work is dropped silently.
            If IsDisposed OrElse Disposing Then Return
            If InvokeRequired Then
                BeginInvoke(action)
            Else
                action()
            End If
        Catch ex As Exception
            ' pane đã đóng / handle chưa sẵn sàng — bỏ việc dở.
        End Try
    End Sub

    Private Shared Function DictStr(root As Dictionary(Of String, Object), key As String) As String
        If root Is Nothing OrElse Not root.ContainsKey(key) OrElse root(key) Is Nothing Then Return ""
        Return Convert.ToString(root(key))
    End Function

    Private Shared Function DictBool(root As Dictionary(Of String, Object), key As String) As Boolean
        If root Is Nothing OrElse Not root.ContainsKey(key) OrElse root(key) Is Nothing Then Return False
        Dim v = root(key)
        ' Accepts a real Boolean or the strings "true" (any case) and "1". Anything else is False.
        If TypeOf v Is Boolean Then Return CBool(v)
        Dim s = Convert.ToString(v)
        Return s.Equals("true", StringComparison.OrdinalIgnoreCase) OrElse s = "1"
    End Function

    Private _opening As Label   ' nhãn “Đang mở Trợ lý AI…”, ẩn khi trang sẵn sàng.

    Private Sub HideOpening()
        If _opening IsNot Nothing Then _opening.Visible = False
    End Sub

    Private Sub ShowFallback(message As String)
        HideOpening()
        If _fallback Is Nothing Then
            _fallback = New Label() With {.Dock = DockStyle.Fill, .Padding = New Padding(12), .Text = message}
            Controls.Add(_fallback)
            _fallback.BringToFront()
        Else
            _fallback.Text = message
        End If
    End Sub

    ''' <summary>
    ''' Shared by all panes and loaded once per process. The fallback page is cached too, so a
    ''' missing resource is not looked up again.
    ''' </summary>
    Private Shared _html As String

    Private Shared Function LoadHtml() As String
        If _html IsNot Nothing Then Return _html
        Dim asm = Assembly.GetExecutingAssembly()
        For Each rn In asm.GetManifestResourceNames()
            ' Takes the first resource whose name ends with the file name, whatever namespace
            ' prefix it carries.
            If rn.EndsWith("CopilotPane.html", StringComparison.OrdinalIgnoreCase) Then
                Using st = asm.GetManifestResourceStream(rn)
                    Using sr = New StreamReader(st, Encoding.UTF8)
                        _html = sr.ReadToEnd()
                        Return _html
                    End Using
                End Using
            End If
        Next
        _html = "<!DOCTYPE html><html><body><p>Thiếu giao diện Trợ lý AI.</p></body></html>"
        Return _html
    End Function

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso _web IsNot Nothing Then
            ' Errors while disposing the web view are swallowed so base disposal still runs.
            Try : _web.Dispose() : Catch : End Try
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Async Sub InitWeb()
        CopilotHost.BeginPaneInit()
        Try
            Dim env = Await CopilotHost.EnvironmentAsync()
            ' The pane may be closed while the environment is awaited.
            If IsDisposed Then Return
            Await _web.EnsureCoreWebView2Async(env)
            If IsDisposed OrElse _web.CoreWebView2 Is Nothing Then Return
            With _web.CoreWebView2.Settings
                .AreDefaultContextMenusEnabled = False
                .AreDevToolsEnabled = False
                .IsGeneralAutofillEnabled = False
                .IsPasswordAutosaveEnabled = False
                .IsSwipeNavigationEnabled = False
                .AreBrowserAcceleratorKeysEnabled = False
            End With
            ' The handler is attached before navigation so the page's "ready" message cannot be
            ' missed.
            AddHandler _web.CoreWebView2.WebMessageReceived, AddressOf OnWebMessage
            _web.CoreWebView2.NavigateToString(LoadHtml())
        Catch ex As Exception
            ShowFallback("Không mở được Trợ lý AI: " & ex.Message)
        Finally
            ' Runs in Finally so every path, including the early Returns after disposal, pairs
            ' with BeginPaneInit.
            CopilotHost.EndPaneInit()
        End Try
    End Sub

End Class
