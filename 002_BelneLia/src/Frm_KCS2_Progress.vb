''' <summary>
''' Form nhỏ hiển thị tiến trình xuất PDF trong KCS2.
''' Việc xuất chạy trên UI thread nên form phải tự pump
''' message loop để progress bar / label được repaint trong suốt vòng lặp.
''' </summary>
Friend Class Frm_KCS2_Progress
    Inherits Form

    Private ReadOnly _lblTitle As Label
    Private ReadOnly _lblDetail As Label
    Private ReadOnly _prg As ProgressBar
    Private ReadOnly _btnStop As Button
    ''' <summary>
    ''' Set only by the Stop button handler and never cleared, so once the user asks to stop, every
    ''' later poll through CheckStopRequested returns True.
    ''' </summary>
    Private _stopRequested As Boolean
    ''' <summary>
    ''' Time of the last message pump; MinValue makes the first throttled refresh run immediately.
    ''' </summary>
    Private _lastUiRefreshUtc As DateTime = DateTime.MinValue

    ''' <summary>
    ''' The default title is also used when the caller passes an empty or blank title.
    ''' </summary>
    Public Sub New(Optional title As String = "KCS2 — Đang xuất PDF",
                   Optional allowStop As Boolean = False)

        Me.Text = If(String.IsNullOrWhiteSpace(title), "KCS2 — Đang xuất PDF", title)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = True
        Me.TopMost = True
        Me.AutoScaleDimensions = New SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.Font = New Font("Segoe UI", 9.0!)
        Me.ClientSize = New Size(420, 120)
        ' Hiding the control box removes the title-bar close button, so the user cannot dismiss
        ' the dialog mid-export; the optional Stop button is their only way to intervene.
        Me.ControlBox = False

        _lblTitle = New Label() With {
            .AutoSize = False,
            .Location = New Point(12, 12),
            .Size = New Size(396, 22),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .Text = "Đang chuẩn bị..."
        }
        _lblDetail = New Label() With {
            .AutoSize = False,
            .Location = New Point(12, 36),
            .Size = New Size(396, 22),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .ForeColor = Color.DimGray,
            .Text = ""
        }
        _prg = New ProgressBar() With {
            .Location = New Point(12, 68),
            .Size = New Size(396, 24),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right,
            .Minimum = 0,
            .Maximum = 100,
            .Style = ProgressBarStyle.Continuous
        }
        Me.Controls.Add(_lblTitle)
        Me.Controls.Add(_lblDetail)
        Me.Controls.Add(_prg)

        If allowStop Then
            ' The client area grows by 38 pixels to fit the button below the progress bar.
            Me.ClientSize = New Size(420, 158)
            _btnStop = New Button() With {
                .Text = "Dừng",
                .Location = New Point(312, 112),
                .Size = New Size(96, 30),
                .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
            }
            AddHandler _btnStop.Click, AddressOf StopButton_Click
            Me.Controls.Add(_btnStop)
        End If
    End Sub

    ''' <summary>Khởi tạo progress bar cho batch có <paramref name="total"/> hồ sơ.</summary>
    Public Sub BeginBatch(total As Integer)
        ' Clamping to 1 keeps Maximum above Minimum, so an empty batch still shows a valid bar.
        If total < 1 Then total = 1
        _prg.Minimum = 0
        _prg.Maximum = total
        _prg.Value = 0
        _lblTitle.Text = $"Đang xuất 0/{total}..."
        _lblDetail.Text = ""
        SafeRefresh()
    End Sub

    ''' <summary>Báo cáo tiến trình sau khi xuất xong 1 hồ sơ.</summary>
    ''' <param name="current">Số hồ sơ đã hoàn thành (0..total).</param>
    ''' <param name="total">Tổng số hồ sơ.</param>
    ''' <param name="detail">Nội dung mô tả.</param>
    Public Sub Report(current As Integer, total As Integer, detail As String)
        If total < 1 Then total = 1
        If current < 0 Then current = 0
        If current > total Then current = total
        ' Maximum is reassigned only when total changes; current is already clamped to 0..total,
        ' so the Value assignment below stays in range.
        If _prg.Maximum <> total Then _prg.Maximum = total
        _prg.Value = current
        _lblTitle.Text = $"Đang xuất {current}/{total}"
        _lblDetail.Text = If(detail, "")
        ' Unforced refresh, throttled to one pump per 400 ms: if the last pump was at 0 ms and
        ' reports arrive at 150 and 450 ms, only the 450 ms report repaints.
        SafeRefresh(False)
    End Sub

    Public Sub SetDone(message As String)
        If _btnStop IsNot Nothing Then _btnStop.Enabled = False
        ' Fills the bar however far the last Report got.
        _prg.Value = _prg.Maximum
        _lblTitle.Text = message
        _lblDetail.Text = ""
        SafeRefresh()
    End Sub

    Private Sub SafeRefresh(Optional force As Boolean = True)
        ' Any exception from repainting or pumping is swallowed, so the progress display cannot
        ' abort the export.
        Try
            ' A closed form, or one never shown, has no handle to repaint, so the call does
            ' nothing.
            If Me.IsDisposed OrElse Not Me.IsHandleCreated Then Return
            If Not force AndAlso (DateTime.UtcNow - _lastUiRefreshUtc).TotalMilliseconds < 400 Then
                Return
            End If
            _lastUiRefreshUtc = DateTime.UtcNow
            ' Update paints invalidated regions synchronously; DoEvents then dispatches queued
            ' input such as the Stop click, which would otherwise wait until the UI-thread export
            ' loop ends.
            Me.Update()          ' ép repaint ngay
            System.Windows.Forms.Application.DoEvents()  ' pump message loop tức thì
        Catch ex As Exception
        End Try
    End Sub

    Public Function CheckStopRequested() As Boolean
        ' Forced pump so a pending Stop click reaches StopButton_Click before the flag is read.
        SafeRefresh()
        Return _stopRequested
    End Function

    Private Sub StopButton_Click(sender As Object, e As EventArgs)
        ' Stopping is cooperative: only the flag is set here, and the item in progress finishes
        ' before the caller polls it.
        _stopRequested = True
        ' Disabling the button stops repeated clicks from re-running this handler.
        _btnStop.Enabled = False
        _lblTitle.Text = "Đang dừng..."
        _lblDetail.Text = "Chờ hồ sơ đang xử lý hoàn tất."
    End Sub

End Class
