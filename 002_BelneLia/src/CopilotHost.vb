' Keeps one AI assistant task pane per Excel window, keyed by window handle, and drives automatic
' suggestions from selection changes. Toggle creates or reuses a pane through Ensure, while window
' activation and workbook closing drop entries whose handle no longer appears among the
' application's windows. One WebView2 environment is created and shared, and after a delay a
' hidden off-screen browser is warmed up so the first real pane starts faster; it is released once
' a pane finishes initializing. A one-second debounce timer, throttled to one suggestion per eight
' seconds and skipped when the captured context signature is unchanged, hands work to the active
' pane's control. Shutdown sets a stop flag that blocks later warm-ups, then tears down every
' timer and pane.
Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Windows = System.Windows
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Tools
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms

Partial Friend NotInheritable Class CopilotHost

    ''' <summary>
    ''' The private constructor prevents instances; all state is shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Pairs a task pane with its hosted control so both are removed together.
    ''' </summary>
    Private Class PaneSlot
        Friend Pane As CustomTaskPane
        Friend Control As Ctrl_CopilotPane
    End Class

    ''' <summary>
    ''' Keyed by Window.Hwnd, so two windows on one workbook get separate panes.
    ''' </summary>
    Private Shared ReadOnly _panes As New Dictionary(Of Integer, PaneSlot)
    Private Shared _timer As Windows.Forms.Timer
    Private Shared _pruneTimer As Windows.Forms.Timer
    Private Shared _wired As Boolean
    Private Shared _envTask As Task(Of CoreWebView2Environment)
    Private Shared ReadOnly _envGate As New Object
    Private Shared _prewarmTimer As Windows.Forms.Timer
    Private Shared _warmForm As Form
    Private Shared _warmWeb As WebView2
    ''' <summary>
    ''' Counts panes currently initializing; while above zero a warm-up abandons itself rather than
    ''' compete with a real pane.
    ''' </summary>
    Private Shared _paneInits As Integer
    Private Shared _stopped As Boolean
    ''' <summary>
    ''' MinValue means no suggestion has been made yet, which skips the eight-second throttle.
    ''' </summary>
    Private Shared _lastSuggestUtc As Date = Date.MinValue
    ''' <summary>
    ''' Signature of the last context actually handed to a pane; cleared on shutdown so the next
    ''' session suggests again.
    ''' </summary>
    Private Shared _lastSignature As String = ""

    Friend Shared Sub Toggle()
        If LicenseService.IsLocked Then
            Helper.BaoLoi("Add-in đang bị khóa.")
            Return
        End If
        Dim win = ActiveWindow()
        If win Is Nothing Then
            Helper.BaoLoi("Không có workbook đang mở.")
            Return
        End If
        ' Pruning first keeps Ensure from handing back a slot whose window has closed.
        PruneClosedWindows()
        Dim slot = Ensure(win)
        slot.Pane.Visible = Not slot.Pane.Visible
        ' Showing starts the debounce; a hidden pane is dropped later by the Visible check in the
        ' tick.
        If slot.Pane.Visible Then ScheduleSuggest()
    End Sub

    Friend Shared Sub SchedulePrewarm()
        ' Skipped when stopped, already scheduled, or once the environment has been requested by a
        ' pane or earlier warm-up.
        If _stopped OrElse _prewarmTimer IsNot Nothing OrElse _envTask IsNot Nothing Then Return
        _prewarmTimer = New Windows.Forms.Timer With {.Interval = 5000}
        AddHandler _prewarmTimer.Tick, AddressOf PrewarmTimer_Tick
        _prewarmTimer.Start()
    End Sub

    ''' <summary>
    ''' One-shot: the timer is disposed before warming so the tick cannot repeat.
    ''' </summary>
    Private Shared Sub PrewarmTimer_Tick(sender As Object, e As EventArgs)
        If _prewarmTimer IsNot Nothing Then
            _prewarmTimer.Stop()
            RemoveHandler _prewarmTimer.Tick, AddressOf PrewarmTimer_Tick
            _prewarmTimer.Dispose()
            _prewarmTimer = Nothing
        End If
        ' Started without awaiting; PrewarmAsync catches its own failures.
        PrewarmAsync()
    End Sub

    Private Shared Async Function PrewarmAsync() As Task
        Dim warm As Form = Nothing
        Try
            If _stopped Then Return
            Dim env = Await EnvironmentAsync()
            ' Rechecked after the await, since a pane may have begun initializing or shutdown may
            ' have started meanwhile.
            If _stopped OrElse Thread.VolatileRead(_paneInits) > 0 OrElse _warmWeb IsNot Nothing Then Return
            ' Far off-screen, 8 by 8 and out of the taskbar, so the user never sees it.
            warm = New Form With {
                .ShowInTaskbar = False,
                .FormBorderStyle = FormBorderStyle.None,
                .StartPosition = FormStartPosition.Manual,
                .Location = New Point(-20000, -20000),
                .Size = New Size(8, 8)}
            Dim web As New WebView2 With {.Dock = DockStyle.Fill}
            warm.Controls.Add(web)
            ' Reading Handle forces the native windows to exist, which WebView2 needs before
            ' initializing.
            Dim hWnd = warm.Handle
            Dim hEdge = web.Handle
            If hWnd = IntPtr.Zero OrElse hEdge = IntPtr.Zero Then warm.Dispose() : Return
            Await web.EnsureCoreWebView2Async(env)
            ' Same recheck after the second await; a late result is disposed instead of kept.
            If _stopped OrElse Thread.VolatileRead(_paneInits) > 0 Then
                web.Dispose()
                warm.Dispose()
                Return
            End If
            _warmForm = warm
            _warmWeb = web
        Catch ex As Exception
            ' A warm-up that failed is not kept; disposing the form disposes its browser control.
            warm?.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Callers share one task; a faulted or canceled one is replaced so a later call retries, and
    ''' the lock makes check-and-replace atomic.
    ''' </summary>
    Friend Shared Function EnvironmentAsync() As Task(Of CoreWebView2Environment)
        SyncLock _envGate
            If _envTask Is Nothing OrElse _envTask.IsFaulted OrElse _envTask.IsCanceled Then
                _envTask = CreateEnvironmentAsync()
            End If
            Return _envTask
        End SyncLock
    End Function

    Private Shared Async Function CreateEnvironmentAsync() As Task(Of CoreWebView2Environment)
        ' Per-user data folder under local application data; CreateDirectory does nothing if it
        ' already exists.
        Dim userData = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "AlviVex", "CopilotWebView2")
        Directory.CreateDirectory(userData)
        Dim opts As New CoreWebView2EnvironmentOptions("--disable-extensions --disable-sync --disable-default-apps --no-first-run --disable-features=msSmartScreenProtection,TranslateUI")
        opts.AreBrowserExtensionsEnabled = False
        Return Await CoreWebView2Environment.CreateAsync(Nothing, userData, opts)
    End Function

    ''' <summary>
    ''' Must be paired with EndPaneInit by the pane's initialization.
    ''' </summary>
    Friend Shared Sub BeginPaneInit()
        Interlocked.Increment(_paneInits)
    End Sub

    Friend Shared Sub EndPaneInit()
        Interlocked.Decrement(_paneInits)
        ' The warm-up is released only when a pane exists to take over.
        If _panes.Count > 0 Then ReleaseWarmup()
    End Sub

    ''' <summary>
    ''' Fields are cleared before disposing, and each Dispose has its own Try so one failure does
    ''' not skip the other.
    ''' </summary>
    Private Shared Sub ReleaseWarmup()
        Dim web = _warmWeb
        Dim warm = _warmForm
        _warmWeb = Nothing
        _warmForm = Nothing
        Try
            If web IsNot Nothing Then web.Dispose()
        Catch ex As Exception
        End Try
        Try
            If warm IsNot Nothing Then warm.Dispose()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when Excel cannot supply an active window.
    ''' </summary>
    Private Shared Function ActiveWindow() As Window
        Try
            Return Globals.ThisAddIn.Application.ActiveWindow
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the window's existing slot, or creates a control bound to the window and a
    ''' right-docked, 400-wide pane for that window only.
    ''' </summary>
    Private Shared Function Ensure(win As Window) As PaneSlot
        WireEvents()
        Dim hwnd = win.Hwnd
        Dim slot As PaneSlot = Nothing
        If _panes.TryGetValue(hwnd, slot) Then Return slot

        Dim ctrl As New Ctrl_CopilotPane
        ctrl.Bind(win)

        Dim pane = Globals.ThisAddIn.CustomTaskPanes.Add(ctrl, "Trợ lý AI", win)
        pane.DockPosition = MsoCTPDockPosition.msoCTPDockPositionRight
        pane.Width = 400

        slot = New PaneSlot With {.Pane = pane, .Control = ctrl}
        _panes.Item(hwnd) = slot
        ' Only creates the suggestion timer; it is started by ScheduleSuggest.
        EnsureTimer()
        Return slot
    End Function

    Private Shared Function ActiveSlot() As PaneSlot
        Dim win = ActiveWindow()
        If win Is Nothing Then Return Nothing
        Dim slot As PaneSlot = Nothing
        If _panes.TryGetValue(win.Hwnd, slot) Then Return slot
        Return Nothing
    End Function

    ''' <summary>
    ''' Before-close can still be cancelled and the window is still listed, so pruning is deferred
    ''' to a timer.
    ''' </summary>
    Private Shared Sub OnWorkbookBeforeClose(Wb As Workbook, ByRef Cancel As Boolean)
        SchedulePrune()
    End Sub

    Private Shared Sub OnWindowActivate(Wb As Workbook, Wn As Window)
        PruneClosedWindows()
        If Wn IsNot Nothing Then
            Dim slot As PaneSlot = Nothing
            Try
                ' Reading Hwnd can throw, so the lookup is guarded.
                If Not _panes.TryGetValue(Wn.Hwnd, slot) Then Return
            Catch ex As Exception
                Return
            End Try
            If slot IsNot Nothing AndAlso slot.Control IsNot Nothing Then
                ' Rebinding and reloading history align the pane with the window just activated.
                slot.Control.Bind(Wn)
                slot.Control.ReloadHistory()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Restarting the timer coalesces several closes into one prune 400 ms after the last.
    ''' </summary>
    Private Shared Sub SchedulePrune()
        If _pruneTimer Is Nothing Then
            _pruneTimer = New Windows.Forms.Timer With {.Interval = 400}
            AddHandler _pruneTimer.Tick, AddressOf PruneTimer_Tick
        End If
        _pruneTimer.Stop()
        _pruneTimer.Start()
    End Sub

    Private Shared Sub PruneTimer_Tick(sender As Object, e As EventArgs)
        If _pruneTimer IsNot Nothing Then _pruneTimer.Stop()
        PruneClosedWindows()
    End Sub

    ''' <summary>
    ''' If enumeration fails nothing is removed, so a partial window list never drops live panes.
    ''' </summary>
    Private Shared Sub PruneClosedWindows()
        Dim live As New HashSet(Of Integer)
        Try
            For Each w As Window In Globals.ThisAddIn.Application.Windows
                live.Add(w.Hwnd)
            Next
        Catch ex As Exception
            Return
        End Try

        ' ToList snapshots the keys because RemovePane edits the dictionary.
        For Each hwnd In _panes.Keys.ToList
            If live.Contains(hwnd) Then Continue For
            RemovePane(hwnd)
        Next
    End Sub

    Private Shared Sub RemovePane(hwnd As Integer)
        Dim slot As PaneSlot = Nothing
        If Not _panes.TryGetValue(hwnd, slot) Then Return
        _panes.Remove(hwnd)
        Try
            If slot.Pane IsNot Nothing Then
                slot.Pane.Visible = False
                Globals.ThisAddIn.CustomTaskPanes.Remove(slot.Pane)
            End If
        Catch ex As Exception
        End Try
        Try
            If slot.Control IsNot Nothing Then slot.Control.Dispose()
        Catch ex As Exception
        End Try
        ' When the last pane goes, a fresh warm-up is started, unawaited, so the next pane opens
        ' quickly.
        If Not _stopped AndAlso _panes.Count = 0 Then
            PrewarmAsync()
        End If
    End Sub

    Private Shared Sub EnsureTimer()
        If _timer Is Nothing Then
            _timer = New Windows.Forms.Timer With {.Interval = 1000}
            AddHandler _timer.Tick, AddressOf SuggestTimer_Tick
        End If
    End Sub

    ''' <summary>
    ''' Only the visible pane of the active window with auto-suggest on restarts the debounce.
    ''' </summary>
    Private Shared Sub OnSheetSelectionChange(Sh As Object, Target As Range)
        Dim slot = ActiveSlot()
        If slot Is Nothing OrElse slot.Pane Is Nothing OrElse Not slot.Pane.Visible _
            OrElse slot.Control Is Nothing OrElse Not slot.Control.AutoSuggest Then Return
        ScheduleSuggest()
    End Sub

    ''' <summary>
    ''' The stop flag is set first so in-flight warm-ups discard their results after their awaits.
    ''' </summary>
    Friend Shared Sub Shutdown()
        _stopped = True
        If _prewarmTimer IsNot Nothing Then
            _prewarmTimer.Stop()
            RemoveHandler _prewarmTimer.Tick, AddressOf PrewarmTimer_Tick
            _prewarmTimer.Dispose()
            _prewarmTimer = Nothing
        End If
        ReleaseWarmup()
        If _timer IsNot Nothing Then
            _timer.Stop()
            RemoveHandler _timer.Tick, AddressOf SuggestTimer_Tick
            _timer.Dispose()
            _timer = Nothing
        End If
        If _pruneTimer IsNot Nothing Then
            _pruneTimer.Stop()
            RemoveHandler _pruneTimer.Tick, AddressOf PruneTimer_Tick
            _pruneTimer.Dispose()
            _pruneTimer = Nothing
        End If
        UnwireEvents()
        For Each hwnd In _panes.Keys.ToList
            RemovePane(hwnd)
        Next
        _lastSignature = ""
    End Sub

    ''' <summary>
    ''' Each call restarts the one-second countdown, so rapid selection changes yield one tick after
    ''' the last.
    ''' </summary>
    Friend Shared Sub ScheduleSuggest()
        EnsureTimer()
        _timer.Stop()
        _timer.Interval = 1000
        _timer.Start()
    End Sub

    Private Shared Sub SuggestTimer_Tick(sender As Object, e As EventArgs)
        If _timer Is Nothing Then Return
        _timer.Stop()
        ' Resets any longer throttle interval left from a previous tick.
        _timer.Interval = 1000
        Dim slot = ActiveSlot()
        If slot Is Nothing OrElse slot.Pane Is Nothing OrElse Not slot.Pane.Visible _
            OrElse slot.Control Is Nothing OrElse Not slot.Control.AutoSuggest Then Return
        If LicenseService.IsLocked Then Return
        ' While the pane is busy, retry in one second.
        If slot.Control.IsBusy OrElse slot.Control.IsSuggesting Then
            _timer.Start()
            Return
        End If
        Dim now = Date.UtcNow
        If _lastSuggestUtc <> Date.MinValue Then
            Dim elapsed = (now - _lastSuggestUtc).TotalMilliseconds
            ' Example: last suggestion 3000 ms ago gives an interval of 5000; 7500 ms ago gives
            ' 500, raised to 1000.
            If elapsed < 8000 Then
                _timer.Interval = Math.Max(1000, CInt(8000 - elapsed))
                _timer.Start()
                Return
            End If
        End If

        Dim context As CopilotContext = Nothing
        Try
            context = CopilotContext.Capture(Globals.ThisAddIn.Application)
        Catch ex As Exception
            Return
        End Try
        ' An empty or unchanged signature means nothing new to suggest on.
        If context Is Nothing OrElse context.Signature.Length = 0 _
            OrElse String.Equals(context.Signature, _lastSignature, StringComparison.Ordinal) Then Return
        ' Signature and time are recorded only if the control accepts, so a refused request can
        ' retry on the next trigger.
        If slot.Control.BeginSuggest(context) Then
            _lastSignature = context.Signature
            _lastSuggestUtc = Date.UtcNow
        End If
    End Sub
End Class
