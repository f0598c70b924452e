Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Runs test bodies on one WinForms thread, as the add-in runs on Excel's UI thread, and answers
''' the modal windows a job opens as a user would: each queued answer acts on the next modal window
''' that shows; a window with no queued answer is cancelled.
''' </summary>
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Ui
    Private _thread As Thread
    Private _invoker As Control
    Private ReadOnly Answers As New Queue(Of Action(Of Form))
    Private ReadOnly Handled As New HashSet(Of Form)
    ''' <summary>Title and text of each modal window answered, oldest first.</summary>
    Public ReadOnly Shown As New List(Of String)

    Public Sub Run(body As Action)
        EnsureThread()
        Dim failure As Exception = Nothing
        _invoker.Invoke(CType(Sub()
                                  Try
                                      body()
                                  Catch ex As Exception
                                      failure = ex
                                  End Try
                              End Sub, MethodInvoker))
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    Public Sub Answer(act As Action(Of Form))
        SyncLock Answers
            Answers.Enqueue(act)
        End SyncLock
    End Sub

    ''' <summary>Queues a click on the button of the next modal window whose result is given.</summary>
    Public Sub AnswerWith(result As DialogResult)
        Answer(Sub(f) Press(f, result))
    End Sub

    Public Sub Press(f As Form, result As DialogResult)
        For Each b As Button In AllControls(f).OfType(Of Button)()
            If b.DialogResult = result Then
                b.PerformClick()
                Return
            End If
        Next
        f.DialogResult = result
    End Sub

    Public Function AllControls(root As Control) As IEnumerable(Of Control)
        Dim list As New List(Of Control)
        For Each c As Control In root.Controls
            list.Add(c)
            list.AddRange(AllControls(c))
        Next
        Return list
    End Function

    ''' <summary>Pumps messages for a while, so timers of the add-in (debounced refreshes) run.</summary>
    Public Sub Pump(milliseconds As Integer)
        Dim until = DateTime.Now.AddMilliseconds(milliseconds)
        While DateTime.Now < until
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

    Private Sub EnsureThread()
        If _invoker IsNot Nothing Then Return
        Dim ready As New ManualResetEvent(False)
        _thread = New Thread(Sub()
                                 _invoker = New Control()
                                 _invoker.CreateControl()
                                 Dim handle = _invoker.Handle
                                 Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
                                 AddHandler timer.Tick, AddressOf Tick
                                 timer.Start()
                                 ready.Set()
                                 Application.Run()
                             End Sub)
        _thread.IsBackground = True
        _thread.SetApartmentState(ApartmentState.STA)
        _thread.Start()
        ready.WaitOne()
    End Sub

    Private Sub Tick(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Modal OrElse Not f.Visible OrElse Handled.Contains(f) Then Continue For
            Handled.Add(f)
            ' Mono's message box draws its text instead of holding it in a control.
            Dim message = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Shown.Add(f.Text & ": " & If(message?.GetValue(f), "") & " " & String.Join(" ", AllControls(f).Select(Function(c) c.Text)))
            Dim act As Action(Of Form) = Nothing
            SyncLock Answers
                If Answers.Count > 0 Then act = Answers.Dequeue()
            End SyncLock
            If act Is Nothing Then
                Press(f, DialogResult.Cancel)
            Else
                act(f)
            End If
        Next
    End Sub
End Module
