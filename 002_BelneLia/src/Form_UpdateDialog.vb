Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Net

''' <summary>
''' A modal update dialog that shows the current and new version with release notes, downloads the
''' update and then hands it to UpdateService for installing and restarting the host. The
''' constructor builds every control in code and then fills them from the manifest info. One Main
''' button (btnAction) walks a small state machine held in _state: download, cancel, retry, install.
''' Downloads run either through UpdateService's ClickOnce routine or through a WebClient file
''' download into a temp folder. Completion and failure both come back as calls to
''' OnUpdateReadyToInstall or OnUpdateFailed, which relabel the buttons for the next click.
''' </summary>
Friend Class Form_UpdateDialog

    ''' <summary>
    ''' Drives what btnAction does on each click. The normal order is ReadyToUpdate, then
    ''' Downloading, then ReadyToInstall. A failure moves to UpdateError and a cancel returns to
    ''' ReadyToUpdate, and from either of these a new click starts the download again. UpToDate is
    ''' never assigned in this class.
    ''' </summary>
    Public Enum UpdateDialogState
        ReadyToUpdate
        Downloading
        ReadyToInstall
        UpToDate
        UpdateError
    End Enum

    ''' <summary>
    ''' Manifest data read by ApplyUpdateInfo and StartDirectDownload. ApplyUpdateInfo returns early
    ''' when it is Nothing, but StartDirectDownload reads it without a check.
    ''' </summary>
    Private _updateInfo As UpdateService.UpdateManifestInfo
    Private _isClickOnce As Boolean = False
    ''' <summary>
    ''' Changed only by StartUpdateProcess, WebClient_DownloadFileCompleted, OnUpdateReadyToInstall
    ''' and OnUpdateFailed. BtnAction_Click reads it to choose the next action.
    ''' </summary>
    Private _state As UpdateDialogState = UpdateDialogState.ReadyToUpdate
    ''' <summary>
    ''' Set by StartDirectDownload before the download begins. LaunchInstallation uses it as the
    ''' installer path on the non-ClickOnce path.
    ''' </summary>
    Private _downloadedFilePath As String = String.Empty
    ''' <summary>
    ''' One client per direct download. A retry disposes the previous one before it makes a new one,
    ''' and OnFormClosed disposes the last one.
    ''' </summary>
    Private _webClient As WebClient = Nothing
    ''' <summary>
    ''' Started just before DownloadFileAsync so that the progress handler can turn bytes received
    ''' into an average speed.
    ''' </summary>
    Private _downloadStopwatch As Stopwatch = Nothing

    ' Màu sắc chủ đạo hiện đại
    Private Shared ReadOnly AccentNavy As Color = Color.FromArgb(15, 76, 117)      ' #0f4c75 - Navy sang trọng
    ''' <summary>
    ''' End colour of the 45° header gradient drawn in Header_Paint, which starts from AccentNavy.
    ''' </summary>
    Private Shared ReadOnly AccentLightNavy As Color = Color.FromArgb(27, 38, 59)  ' #1b263b
    Private Shared ReadOnly AccentTeal As Color = Color.FromArgb(50, 130, 184)     ' #3282b8 - Xanh dương nhạt
    Private Shared ReadOnly AccentGreen As Color = Color.FromArgb(40, 167, 69)     ' Xanh lá thành công
    Private Shared ReadOnly SurfaceBg As Color = Color.FromArgb(248, 249, 250)     ' #f8f9fa
    Private Shared ReadOnly CardBg As Color = Color.White
    Private Shared ReadOnly BorderColor As Color = Color.FromArgb(222, 226, 230)
    Private Shared ReadOnly TextPrimary As Color = Color.FromArgb(33, 37, 41)      ' #212529
    Private Shared ReadOnly TextMuted As Color = Color.FromArgb(108, 117, 125)     ' #6c757d


    ''' <summary>
    ''' BuildCustomUi must run before ApplyUpdateInfo, because ApplyUpdateInfo writes into labels
    ''' and the rich text box that only BuildCustomUi creates.
    ''' </summary>
    Public Sub New(info As UpdateService.UpdateManifestInfo, isClickOnce As Boolean)
        InitializeComponent()

        _updateInfo = info
        _isClickOnce = isClickOnce

        ' Tối ưu hóa vẽ đồ họa element hiện đại
        Me.DoubleBuffered = True
        ' The header, footer and card panels are custom painted. Buffering the form's own painting
        ' this way keeps redraws from flickering.
        Me.SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint, True)

        ' Khởi tạo toàn bộ UI động
        BuildCustomUi()

        ' Cập nhật dữ liệu phiên bản lên UI
        ApplyUpdateInfo()
    End Sub

    ''' <summary>
    ''' The screen's DPI. Mono's WinForms has no Control.DeviceDpi (the dialog would not open).
    ''' </summary>
    Private Shadows ReadOnly Property DeviceDpi As Integer
        Get
            Using g = Graphics.FromHwnd(IntPtr.Zero)
                Return CInt(g.DpiX)
            End Using
        End Get
    End Property

    ''' <summary>
    ''' Converts a layout size given at 96 DPI to the current screen DPI. For example, at 120 DPI
    ''' ScaleUi(540) = 540*120/96 = 675, and ScaleUi(95) = 118.75, which CInt rounds to 119. Each
    ''' call reads DeviceDpi twice, and each read opens a new screen Graphics.
    ''' </summary>
    Private Function ScaleUi(px As Integer) As Integer
        Dim dpi As Integer = If(Me.DeviceDpi > 0, Me.DeviceDpi, 96)
        ' Integer times integer is divided by a Double, so the fraction is kept until CInt rounds
        ' it. If the DPI reads as zero or less, the line above falls back to 96, which gives a 1:1
        ' size.
        Return CInt((px * dpi) / 96.0)
    End Function

    Private Sub BuildCustomUi()
        ' Layout is suspended while dozens of controls are added. ResumeLayout(False) then resumes
        ' without forcing an immediate layout pass.
        Me.SuspendLayout()
        Me.Text = "Cập nhật AlviVex"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.BackColor = SurfaceBg
        ' The client area is 540x530 at 96 DPI. Header (95) and footer (65) take 160, which leaves
        ' 370 for the body. The progress card ends at 285+75 = 360, so it fits inside that space.
        Me.ClientSize = New Size(ScaleUi(540), ScaleUi(530))

        ' 1. Header Panel (Dải băng trên đỉnh màu xanh thăm thẳm hiện đại)
        pnlHeader = New Panel() With {
            .Dock = DockStyle.Top,
            .Height = ScaleUi(95),
            .BackColor = AccentNavy
        }
        ' The handler fills the whole panel with a gradient, so the solid BackColor set above is
        ' painted over.
        AddHandler pnlHeader.Paint, AddressOf Header_Paint

        lblHeaderTitle = New Label() With {
            .Text = "CẬP NHẬT PHẦN MỀM ALVIVEX",
            .Font = New Font("Segoe UI", 12.0F, FontStyle.Bold),
            .ForeColor = Color.White,
            .BackColor = Color.Transparent,
            .Location = New Point(ScaleUi(20), ScaleUi(16)),
            .AutoSize = True
        }
        pnlHeader.Controls.Add(lblHeaderTitle)

        lblHeaderSub = New Label() With {
            .Text = "Đã có phiên bản mới với nhiều tính năng và cải tiến hiệu năng.",
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(220, 235, 252),
            .BackColor = Color.Transparent,
            .Location = New Point(ScaleUi(20), ScaleUi(46)),
            .AutoSize = True
        }
        pnlHeader.Controls.Add(lblHeaderSub)

        ' 2. Footer Panel (Chứa các nút tương tác ở đáy)
        pnlFooter = New Panel() With {
            .Dock = DockStyle.Bottom,
            .Height = ScaleUi(65),
            .BackColor = Color.FromArgb(241, 243, 245)
        }
        AddHandler pnlFooter.Paint, AddressOf Footer_Paint

        ' Nút Cập Nhật - Action chính
        btnAction = New Button() With {
            .Text = "🚀 Cập nhật ngay",
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold),
            .ForeColor = Color.White,
            .BackColor = AccentNavy,
            .FlatStyle = FlatStyle.Flat,
            .Size = New Size(ScaleUi(150), ScaleUi(38)),
            .Location = New Point(ScaleUi(540) - ScaleUi(150) - ScaleUi(20), ScaleUi(14)),
            .Cursor = Cursors.Hand
        }
        ' At 96 DPI the button sits at x = 540-150-20 = 370, so its right edge is 20px from the
        ' form edge. Its size and position use the same 540 as ClientSize, so both scale together.
        btnAction.FlatAppearance.BorderSize = 0
        AddHandler btnAction.Click, AddressOf BtnAction_Click
        pnlFooter.Controls.Add(btnAction)

        ' Nút Hủy/Nhắc Lại - Action phụ
        btnCancelOrRemind = New Button() With {
            .Text = "Nhắc tôi sau",
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Regular),
            .ForeColor = TextPrimary,
            .BackColor = Color.White,
            .FlatStyle = FlatStyle.Flat,
            .Size = New Size(ScaleUi(105), ScaleUi(38)),
            .Location = New Point(btnAction.Left - ScaleUi(115), ScaleUi(14)),
            .Cursor = Cursors.Hand
        }
        ' The remind button is placed at btnAction.Left - 115 with a width of 105, which leaves a
        ' 10px gap between them (255..360 next to 370 at 96 DPI).
        btnCancelOrRemind.FlatAppearance.BorderColor = BorderColor
        AddHandler btnCancelOrRemind.Click, AddressOf BtnCancelOrRemind_Click
        pnlFooter.Controls.Add(btnCancelOrRemind)

        ' Nút Xem Chi Tiết Wed hoặc Website Update
        btnWebsite = New Button() With {
            .Text = "🌐 Chi tiết",
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Regular),
            .ForeColor = AccentTeal,
            .BackColor = Color.Transparent,
            .FlatStyle = FlatStyle.Flat,
            .Size = New Size(ScaleUi(85), ScaleUi(38)),
            .Location = New Point(ScaleUi(20), ScaleUi(14)),
            .Cursor = Cursors.Hand
        }
        btnWebsite.FlatAppearance.BorderSize = 0
        AddHandler btnWebsite.Click, AddressOf BtnWebsite_Click
        pnlFooter.Controls.Add(btnWebsite)

        ' 3. Body Panel (Chứa Nội Dung Báo ở Giữa)
        pnlBody = New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = SurfaceBg,
            .Padding = New Padding(ScaleUi(20), ScaleUi(15), ScaleUi(20), ScaleUi(15))
        }

        ' 3.1 Khu vực hiển thị Phiên bản (Card)
        pnlVersionBadge = New Panel() With {
            .Size = New Size(ScaleUi(500), ScaleUi(50)),
            .Location = New Point(ScaleUi(20), ScaleUi(12)),
            .BackColor = CardBg
        }
        ' Draws a 1px border, which is what makes the white panel read as a card against the grey
        ' body.
        AddHandler pnlVersionBadge.Paint, AddressOf VersionBadge_Paint

        lblCurrentVer = New Label() With {
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Regular),
            .ForeColor = TextMuted,
            .BackColor = Color.Transparent,
            .Location = New Point(ScaleUi(15), ScaleUi(15)),
            .AutoSize = True
        }
        pnlVersionBadge.Controls.Add(lblCurrentVer)

        lblNewVer = New Label() With {
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold),
            .ForeColor = AccentNavy,
            .BackColor = Color.Transparent,
            .Location = New Point(ScaleUi(210), ScaleUi(14)),
            .AutoSize = True
        }
        pnlVersionBadge.Controls.Add(lblNewVer)

        lblReleaseDate = New Label() With {
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Regular),
            .ForeColor = TextMuted,
            .BackColor = Color.Transparent,
            .Location = New Point(ScaleUi(380), ScaleUi(16)),
            .AutoSize = True
        }
        pnlVersionBadge.Controls.Add(lblReleaseDate)

        ' Body children use fixed Locations, so the body's Padding does not move them. Padding
        ' applies only to docked children.
        pnlBody.Controls.Add(pnlVersionBadge)

        ' 3.2 Khu vực hiển thị tiêu đề phát hành
        lblReleaseTitle = New Label() With {
            .Font = New Font("Segoe UI", 9.5F, FontStyle.Bold),
            .ForeColor = TextPrimary,
            .Location = New Point(ScaleUi(20), ScaleUi(72)),
            .Size = New Size(ScaleUi(500), ScaleUi(22)),
            .Text = "Tính năng mới & Cải tiến:"
        }
        pnlBody.Controls.Add(lblReleaseTitle)

        ' 3.3 Khu vực hiển thị ReleaseNotes (RichTextBox)
        rtbNotes = New RichTextBox() With {
            .Location = New Point(ScaleUi(20), ScaleUi(98)),
            .Size = New Size(ScaleUi(500), ScaleUi(175)),
            .BackColor = Color.White,
            .ForeColor = TextPrimary,
            .Font = New Font("Segoe UI", 9.25F, FontStyle.Regular),
            .BorderStyle = BorderStyle.None,
            .ReadOnly = True,
            .ScrollBars = RichTextBoxScrollBars.Vertical
        }
        pnlBody.Controls.Add(rtbNotes)

        ' 3.4 Vùng thông tin Tiến trình tải file (Ẩn lúc ban đầu)
        pnlProgress = New Panel() With {
            .Location = New Point(ScaleUi(20), ScaleUi(285)),
            .Size = New Size(ScaleUi(500), ScaleUi(75)),
            .BackColor = CardBg,
            .Visible = False
        }
        ' Hidden until StartUpdateProcess shows it. It sits below the notes box at the same x and
        ' width as the version card.
        AddHandler pnlProgress.Paint, AddressOf ProgressPanel_Paint

        lblProgressStatus = New Label() With {
            .Font = New Font("Segoe UI", 9.0F, FontStyle.Bold),
            .ForeColor = AccentNavy,
            .Location = New Point(ScaleUi(12), ScaleUi(10)),
            .Size = New Size(ScaleUi(476), ScaleUi(20)),
            .Text = "Đang tải bản cập nhật..."
        }
        pnlProgress.Controls.Add(lblProgressStatus)

        ' Fixed 0..100 range. Every writer clamps into this range, because ProgressBar throws on
        ' values outside Minimum..Maximum.
        pbDownload = New ProgressBar() With {
            .Location = New Point(ScaleUi(12), ScaleUi(32)),
            .Size = New Size(ScaleUi(476), ScaleUi(16)),
            .Minimum = 0,
            .Maximum = 100,
            .Value = 0,
            .Style = ProgressBarStyle.Continuous
        }
        pnlProgress.Controls.Add(pbDownload)

        lblProgressDetail = New Label() With {
            .Font = New Font("Segoe UI", 8.5F, FontStyle.Regular),
            .ForeColor = TextMuted,
            .Location = New Point(ScaleUi(12), ScaleUi(52)),
            .Size = New Size(ScaleUi(476), ScaleUi(18)),
            .Text = "0 MB / 0 MB (0%)"
        }
        pnlProgress.Controls.Add(lblProgressDetail)

        pnlBody.Controls.Add(pnlProgress)

        ' The Fill panel is added first so that it ends up frontmost in z-order. WinForms docks
        ' from the back, so header and footer claim their edges first and the body takes what is
        ' left. Reordering these adds would let the body sit under the header or footer.
        Me.Controls.Add(pnlBody)
        Me.Controls.Add(pnlFooter)
        Me.Controls.Add(pnlHeader)

        Me.ResumeLayout(False)
    End Sub

    Private Sub ApplyUpdateInfo()
        ' With no info, every label keeps its BuildCustomUi defaults and the notes box stays
        ' empty.
        If _updateInfo Is Nothing Then Return

        ' The version strings are shown as given, behind a "v". A null version just shows "v"
        ' alone.
        lblCurrentVer.Text = "Đang dùng: v" & _updateInfo.CurrentVersion
        lblNewVer.Text = "➜ Bản mới: v" & _updateInfo.LatestVersion

        ' An empty date clears the label, so no "date:" prefix appears alone in the card.
        If Not String.IsNullOrWhiteSpace(_updateInfo.ReleaseDate) Then
            lblReleaseDate.Text = "Ngày: " & _updateInfo.ReleaseDate
        Else
            lblReleaseDate.Text = ""
        End If

        ' A blank title keeps the default heading text set in BuildCustomUi.
        If Not String.IsNullOrWhiteSpace(_updateInfo.Title) Then
            lblReleaseTitle.Text = _updateInfo.Title
        End If

        ' Mono's RichTextBox fails on showing text added before its window exists, so it is made first.
        Dim notesHandle As IntPtr = rtbNotes.Handle
        ' Text is appended in runs. Each run takes the SelectionFont and SelectionColor set just
        ' before it, because the caret sits at the end after every AppendText.
        rtbNotes.Clear()
        ' A list that has items but only blank ones appends nothing here, and the fallback note is
        ' not shown either.
        If _updateInfo.ReleaseNotes IsNot Nothing AndAlso _updateInfo.ReleaseNotes.Count > 0 Then
            For Each note As String In _updateInfo.ReleaseNotes
                ' Trimming comes first, so leading spaces cannot hide a bullet from the StartsWith
                ' checks. Blank entries are skipped.
                Dim trimmedNote = note.Trim()
                If Not String.IsNullOrEmpty(trimmedNote) Then
                    rtbNotes.SelectionFont = New Font("Segoe UI", 9.25F, FontStyle.Bold)
                    rtbNotes.SelectionColor = AccentNavy

                    ' Định dạng danh sách cải thiện bằng bullet
                    If trimmedNote.StartsWith("✨") OrElse trimmedNote.StartsWith("⚡") OrElse trimmedNote.StartsWith("🛠" & ChrW(&HFE0F)) OrElse trimmedNote.StartsWith("🔒") OrElse trimmedNote.StartsWith("•") OrElse trimmedNote.StartsWith("-") Then
                        ' The bullet is the first text element, so a one-char bullet takes no letter of the note.
                        Dim bulletLength As Integer = Globalization.StringInfo.GetNextTextElement(trimmedNote).Length
                        ' The bullet is written bold in navy, then the style switches to regular
                        ' for the rest of the note. For example, "🔒 Secure" has a two-char
                        ' surrogate-pair bullet, so it yields "🔒 " and then "Secure". "-Fix"
                        ' yields "- " and then "Fix".
                        rtbNotes.AppendText(trimmedNote.Substring(0, bulletLength) & " ")
                        rtbNotes.SelectionFont = New Font("Segoe UI", 9.25F, FontStyle.Regular)
                        rtbNotes.SelectionColor = TextPrimary
                        ' The remainder is trimmed again so a space after the bullet is not
                        ' doubled. Each note ends with a blank line as spacing.
                        rtbNotes.AppendText(trimmedNote.Substring(bulletLength).Trim() & Environment.NewLine & Environment.NewLine)
                    Else
                        ' Notes without a recognised bullet get a bold "• " prefix. The note text
                        ' itself is kept whole.
                        rtbNotes.AppendText("• ")
                        rtbNotes.SelectionFont = New Font("Segoe UI", 9.25F, FontStyle.Regular)
                        rtbNotes.SelectionColor = TextPrimary
                        rtbNotes.AppendText(trimmedNote & Environment.NewLine & Environment.NewLine)
                    End If
                End If
            Next
        Else
            ' Tin mặc định nếu file manifest thiếu release notes
            rtbNotes.SelectionFont = New Font("Segoe UI", 9.25F, FontStyle.Italic)
            ' Only the fallback line is italic and muted, and it ends with a single newline rather
            ' than the blank line the real notes get.
            rtbNotes.SelectionColor = TextMuted
            rtbNotes.AppendText("• Cải thiện tính ổn định và tối ưu hiệu suất tổng thể." & Environment.NewLine)
        End If

        ' Đưa con trỏ scroll lên trên cùng của rich text
        rtbNotes.Select(0, 0)

        ' Bắt buộc phải cập nhật (Mandatory)
        If _updateInfo.Mandatory Then
            ' Hiding the secondary button removes the in-dialog way to set a remind-later time.
            ' Only btnAction is left in the footer's right-hand group.
            btnCancelOrRemind.Visible = False
            lblHeaderSub.Text = "Bản cập nhật này có tính năng quan trọng và bắt buộc cập nhật."
            lblHeaderSub.ForeColor = Color.FromArgb(255, 220, 220)
        End If
    End Sub

    Private Sub BtnAction_Click(sender As Object, e As EventArgs)
        ' ReadyToUpdate and UpdateError share a branch, so a retry after a failure runs the same
        ' full start path as the first click.
        Select Case _state
            Case UpdateDialogState.ReadyToUpdate, UpdateDialogState.UpdateError
                ' Bắt đầu tải
                StartUpdateProcess()
            Case UpdateDialogState.Downloading
                ' Hủy tải
                CancelDownload()
            ' Reached only after OnUpdateReadyToInstall. The isClickOnce flag passed to the
            ' constructor then chooses between restarting the host and running the installer.
            Case UpdateDialogState.ReadyToInstall
                ' Cài đặt & Restart Excel
                LaunchInstallation()
        End Select
    End Sub

    ''' <summary>
    ''' After a download completes, this button is relabelled (close or later) but still takes the
    ''' else branch. So it also pushes the reminder one day ahead before closing.
    ''' </summary>
    Private Sub BtnCancelOrRemind_Click(sender As Object, e As EventArgs)
        If _state = UpdateDialogState.Downloading Then
            ' Hủy đang tải
            CancelDownload()
        Else
            ' Nhắc tôi sau
            UpdateService.SetRemindLaterTime(DateTime.Now.AddDays(1))
            ' Setting DialogResult lets a caller using ShowDialog tell "remind later" apart from
            ' an install that ends the process.
            Me.DialogResult = DialogResult.Cancel
            Me.Close()
        End If
    End Sub

    Private Sub BtnWebsite_Click(sender As Object, e As EventArgs)
        Try
            ' The base URL is opened through the shell, so the user's default browser handles it.
            ' Any failure, including a missing URL, ends in the warning box rather than an
            ' unhandled exception.
            Dim baseUrl As String = UpdateService.GetUpdateBaseUrl()
            Process.Start(New ProcessStartInfo(baseUrl) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show("Không thể mở trình duyệt: " & ex.Message, "Lỗi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub StartUpdateProcess()
        ' The state is switched before the download starts, so a second click on btnAction cancels
        ' instead of starting another download.
        _state = UpdateDialogState.Downloading
        pnlProgress.Visible = True
        btnAction.Text = "Hủy tải"
        btnAction.BackColor = Color.FromArgb(220, 53, 69)
        ' The secondary button stays disabled for the whole download. It is re-enabled only by the
        ' completion, failure or cancel paths.
        btnCancelOrRemind.Enabled = False
        pbDownload.Value = 0

        ' The choice is fixed at construction time. The ClickOnce path never touches _webClient or
        ' _downloadedFilePath.
        If _isClickOnce Then
            StartClickOnceUpdate()
        Else
            StartDirectDownload()
        End If
    End Sub

    Private Sub StartClickOnceUpdate()
        lblProgressStatus.Text = "Đang tải gói cập nhật ClickOnce..."
        ' Takes a progress callback (percent, bytes, total) and a completion callback (success,
        ' message). These callbacks may run on any thread, so each one posts its work to the
        ' form's thread with BeginInvoke.
        UpdateService.DownloadClickOnceUpdateAsync(
            Sub(percent As Integer, bytesReceived As Long, totalBytes As Long)
                Me.BeginInvoke(Sub()
                                   ' The incoming percent is clamped for the ProgressBar. The
                                   ' label below still shows the raw value.
                                   pbDownload.Value = Math.Max(0, Math.Min(100, percent))
                                   lblProgressDetail.Text = String.Format("{0:F1} MB / {1:F1} MB ({2}%)",
                                                                         bytesReceived / (1024.0 * 1024.0),
                                                                         totalBytes / (1024.0 * 1024.0),
                                                                         percent)
                               End Sub)
            End Sub,
            Sub(success As Boolean, err As String)
                ' A success means the update is already staged by ClickOnce, which is why
                ' OnUpdateReadyToInstall gets isClickOnceInstalled:=True and shows the restart
                ' text.
                Me.BeginInvoke(Sub()
                                   If success Then
                                       OnUpdateReadyToInstall(isClickOnceInstalled:=True)
                                   Else
                                       OnUpdateFailed(err)
                                   End If
                               End Sub)
            End Sub
        )
    End Sub

    Private Sub StartDirectDownload()
        ' The URL is chosen in order: manifest DownloadUrl, then manifest VstoUrl, then the
        ' service default from GetVstoInstallUrl.
        Dim fileUrl As String = _updateInfo.DownloadUrl
        If String.IsNullOrWhiteSpace(fileUrl) Then
            fileUrl = _updateInfo.VstoUrl
        End If
        If String.IsNullOrWhiteSpace(fileUrl) Then
            fileUrl = UpdateService.GetVstoInstallUrl()
        End If

        ' Every download goes into the same temp subfolder, so a retry writes to the same path as
        ' the earlier attempt.
        Dim tempDir As String = Path.Combine(Path.GetTempPath(), "AlviVex_Update")
        If Not Directory.Exists(tempDir) Then Directory.CreateDirectory(tempDir)
        Dim downloadUri As New Uri(fileUrl)
        ' LocalPath drops the query. For example, ".../files/Setup_1.2.exe?x=1" gives
        ' "Setup_1.2.exe". A URL ending in "/" gives an empty name, and the default below is used
        ' instead.
        Dim fileName As String = Path.GetFileName(downloadUri.LocalPath)
        If String.IsNullOrWhiteSpace(fileName) Then fileName = "AlviVex_Setup.exe"
        _downloadedFilePath = Path.Combine(tempDir, fileName)

        lblProgressStatus.Text = "Đang tải: " & fileName
        ' Timing starts here, just before the request, so the measured speed includes connection
        ' setup.
        _downloadStopwatch = Stopwatch.StartNew()

        Try
            ' A retry leaves the previous client in place. It is disposed here before a fresh one
            ' is wired up.
            If _webClient IsNot Nothing Then _webClient.Dispose()
            _webClient = New WebClient()
            ' Cấu hình tiến trình bytes nhanh chóng và an toàn với giao diện UI Thread
            AddHandler _webClient.DownloadProgressChanged, AddressOf WebClient_DownloadProgressChanged
            AddHandler _webClient.DownloadFileCompleted, AddressOf WebClient_DownloadFileCompleted

            ' Because this is called on the UI thread, WebClient raises its progress and
            ' completion events back on that thread. That is why the handlers below touch controls
            ' directly without BeginInvoke.
            _webClient.DownloadFileAsync(downloadUri, _downloadedFilePath)
        Catch ex As Exception
            OnUpdateFailed(ex.Message)
        End Try
    End Sub

    Private Sub WebClient_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs)
        ' Khai triển tốc độ tải theo bytes/giây để tạo cảm giác cao cấp
        Dim elapsedSeconds As Double = Math.Max(0.1, _downloadStopwatch.Elapsed.TotalSeconds)
        Dim rawSpeed As Double = e.BytesReceived / elapsedSeconds ' bytes/sec
        Dim displaySpeed As String = $"{rawSpeed / (1024 * 1024):F1} MB/s"

        ' Clamped because WebClient can report percentages the ProgressBar would reject. The
        ' detail text below uses the unclamped value.
        pbDownload.Value = Math.Max(0, Math.Min(100, e.ProgressPercentage))
        lblProgressDetail.Text = $"{e.BytesReceived / (1024.0 * 1024.0):F1} MB / {e.TotalBytesToReceive / (1024.0 * 1024.0):F1} MB ({e.ProgressPercentage}%) • Tốc độ: {displaySpeed}"
    End Sub

    Private Sub WebClient_DownloadFileCompleted(sender As Object, e As AsyncCompletedEventArgs)
        ' Cancelled is tested first, so a user cancel always takes the retry path whatever Error
        ' holds. The state goes back to ReadyToUpdate rather than UpdateError.
        If e.Cancelled Then
            lblProgressStatus.Text = "Đã hủy tải bản cập nhật."
            _state = UpdateDialogState.ReadyToUpdate
            btnAction.Text = "🚀 Thử lại"
            btnAction.BackColor = AccentNavy
            btnCancelOrRemind.Enabled = True
        ElseIf e.Error IsNot Nothing Then
            OnUpdateFailed(e.Error.Message)
        Else
            OnUpdateReadyToInstall(isClickOnceInstalled:=False)
        End If
    End Sub

    Private Sub CancelDownload()
        ' Does nothing when no direct download is running. CancelAsync does not stop the download
        ' at once; it finishes through DownloadFileCompleted with Cancelled set.
        If _webClient IsNot Nothing AndAlso _webClient.IsBusy Then
            _webClient.CancelAsync()
        End If
    End Sub

    ''' <summary>
    ''' A download still running when the dialog closes is stopped, and its handlers no longer reach the form.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' The handlers are removed before cancelling, so the completion raised by CancelAsync
        ' cannot update controls on a form that is closing.
        If _webClient IsNot Nothing Then
            RemoveHandler _webClient.DownloadProgressChanged, AddressOf WebClient_DownloadProgressChanged
            RemoveHandler _webClient.DownloadFileCompleted, AddressOf WebClient_DownloadFileCompleted
            ' IsBusy is checked inside CancelDownload, so a client that has already finished is
            ' only disposed here.
            CancelDownload()
            _webClient.Dispose()
        End If
        MyBase.OnFormClosed(e)
    End Sub

    Private Sub OnUpdateReadyToInstall(isClickOnceInstalled As Boolean)
        ' The state changes first, so the next btnAction click runs LaunchInstallation. The bar is
        ' forced to 100 because the last progress event may have reported less.
        _state = UpdateDialogState.ReadyToInstall
        pbDownload.Value = 100
        lblProgressStatus.Text = "✅ Đã tải xong bản cập nhật!"
        lblProgressStatus.ForeColor = AccentGreen

        ' Both branches enable the secondary button and make btnAction green. They differ only in
        ' wording: the ClickOnce case needs only a restart, while the direct case runs the
        ' installer.
        If isClickOnceInstalled Then
            lblProgressDetail.Text = "Bản cập nhật đã sẵn sàng. Hãy khởi động lại Excel để áp dụng."
            btnAction.Text = "🔄 Khởi động lại Excel"
            btnAction.BackColor = AccentGreen
            btnCancelOrRemind.Text = "Đóng"
            btnCancelOrRemind.Enabled = True
        Else
            lblProgressDetail.Text = "Sẵn sàng cài đặt. Bấm nút bên dưới để đóng Excel và nâng cấp."
            btnAction.Text = "🔄 Cài đặt & Khởi động lại"
            btnAction.BackColor = AccentGreen
            btnCancelOrRemind.Text = "Để sau"
            btnCancelOrRemind.Enabled = True
        End If
    End Sub

    Private Sub OnUpdateFailed(err As String)
        ' Moves to UpdateError, which BtnAction_Click treats like ReadyToUpdate. The progress
        ' panel stays visible, showing the error message as detail.
        _state = UpdateDialogState.UpdateError
        lblProgressStatus.Text = "❌ Lỗi khi cập nhật!"
        lblProgressStatus.ForeColor = Color.FromArgb(220, 53, 69)
        lblProgressDetail.Text = err
        btnAction.Text = "🚀 Thử lại"
        btnAction.BackColor = AccentNavy
        btnCancelOrRemind.Enabled = True
    End Sub

    Private Sub LaunchInstallation()
        ' ClickOnce has already staged the update, so a restart is all that remains. Answering No
        ' only closes the dialog and leaves the update to the next start.
        If _isClickOnce Then
            ' ClickOnce update đã nằm trong user profile, restart Excel là nâng cấp
            Dim answer = MessageBox.Show("Bạn có muốn lưu các bảng tính và khởi động lại Excel ngay bây giờ không?",
                                         "Khởi động lại Excel", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            ' RestartExcelApplication is called directly with no DialogResult set, so the dialog
            ' is not closed first.
            If answer = DialogResult.Yes Then
                UpdateService.RestartExcelApplication()
            Else
                Me.Close()
            End If
        Else
            ' The file is checked again at click time, because the temp file may have been removed
            ' since the download finished. If it is missing, only an error box appears and the
            ' state stays ReadyToInstall.
            If File.Exists(_downloadedFilePath) Then
                UpdateService.ExecuteInstallerAndRestartExcel(_downloadedFilePath)
            Else
                MessageBox.Show("Không tìm thấy file bộ cài đã tải về.", "Lỗi", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

#Region "Paint Methods (Đồ họa hiện đại)"

    Private Sub Header_Paint(sender As Object, e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        ' The brush is built from the panel's current client rectangle on each paint, so the
        ' gradient always spans the whole header at any DPI size.
        Using gradBrush As New LinearGradientBrush(pnlHeader.ClientRectangle, AccentNavy, AccentLightNavy, 45.0F)
            g.FillRectangle(gradBrush, pnlHeader.ClientRectangle)
        End Using
    End Sub

    Private Sub Footer_Paint(sender As Object, e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        ' Vẽ đường phân cách nhẹ nhàng
        Using pen As New Pen(BorderColor, 1.0F)
            ' A 1px line along the footer's top edge (y = 0) is the only divider between the body
            ' and the footer.
            g.DrawLine(pen, 0, 0, pnlFooter.Width, 0)
        End Using
    End Sub

    Private Sub VersionBadge_Paint(sender As Object, e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        ' The width and height are reduced by 1 because GDI+ DrawRectangle covers width+1 pixels.
        ' Without it, the right and bottom edges would fall outside the panel.
        Dim rect As New Rectangle(0, 0, pnlVersionBadge.Width - 1, pnlVersionBadge.Height - 1)
        Using pen As New Pen(BorderColor, 1.0F)
            g.DrawRectangle(pen, rect)
        End Using
    End Sub

    Private Sub ProgressPanel_Paint(sender As Object, e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        ' Same 1px inset as the version card, so both cards draw matching borders.
        Dim rect As New Rectangle(0, 0, pnlProgress.Width - 1, pnlProgress.Height - 1)
        Using pen As New Pen(BorderColor, 1.0F)
            g.DrawRectangle(pen, rect)
        End Using
    End Sub

#End Region

End Class
