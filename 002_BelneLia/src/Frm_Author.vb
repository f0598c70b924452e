' Builds a fixed-border contact dialog entirely in code. It has a colored header with logo and
' version, a scrollable body of rounded cards holding email, Zalo, YouTube and website links with
' copy buttons, and a footer with a close button. One shared form is handed out through Instance
' and is rebuilt once the old one is closed or disposed. The constructor lays out controls at
' 96-DPI design sizes; on Load, FitFormToContent measures the body cards, resizes the client area
' with DPI-scaled margins and keeps the window inside the screen's working area. Link clicks go
' through OpenUrl to the shell, with any failure shown in a message box; copy buttons go through
' FlashCopy.
Imports System.Drawing.Drawing2D

Public Class Frm_Author
    Private Const EmailAddress As String = "contact@author.example"
    Private Const PhoneNumber As String = "0900000000"
    Private Const ZaloUrl As String = "https://zalo.me/0900000000"
    Private Const YoutubeUrl As String = "https://www.youtube.com/@ExampleChannel"
    Private Const YoutubeLabel As String = "youtube.com/@ExampleChannel"
    Private Const WebsiteUrl As String = "https://author.example/tools/"
    Private Const WebsiteLabel As String = "author.example/tools"

    Private Const FormWidth As Integer = 460
    Private Const LeftPad As Integer = 24
    ''' <summary>
    ''' 460 - 2 * 24 = 412, so each card fills the body between equal 24-pixel margins on both
    ''' sides.
    ''' </summary>
    Private Const CardWidth As Integer = FormWidth - LeftPad * 2
    ''' <summary>
    ''' These two heights only feed the constructor's first ClientSize; FitFormToContent reads the
    ''' panels' actual heights instead.
    ''' </summary>
    Private Const HeaderHeight As Integer = 116
    Private Const FooterHeight As Integer = 56

    ''' <summary>
    ''' Backing field for Instance, cleared by DisposeInstance and by OnFormClosed of the same form.
    ''' </summary>
    Private Shared _instance As Frm_Author

    ''' <summary>
    ''' Shared palette: Accent colors the header, close button and copy-button text, and ZaloBlue is
    ''' used both for the drawn icon and the Zalo link.
    ''' </summary>
    Private Shared ReadOnly Accent As Color = Color.FromArgb(15, 76, 117)
    Private Shared ReadOnly AccentSoft As Color = Color.FromArgb(232, 241, 247)
    Private Shared ReadOnly Surface As Color = Color.FromArgb(250, 251, 252)
    Private Shared ReadOnly Border As Color = Color.FromArgb(214, 222, 230)
    Private Shared ReadOnly TextPrimary As Color = Color.FromArgb(28, 35, 43)
    Private Shared ReadOnly TextMuted As Color = Color.FromArgb(96, 110, 124)
    Private Shared ReadOnly LinkColor As Color = Color.FromArgb(15, 98, 140)
    Private Shared ReadOnly ZaloBlue As Color = Color.FromArgb(0, 104, 255)

    Private pnlHeader As Panel
    Private pnlBody As Panel
    Private pnlFooter As Panel
    Private picLogo As PictureBox
    Private lblProduct As Label
    Private lblTagline As Label
    Private lblVersion As Label
    Private btnClose As Button
    Private btnCopyEmail As Button
    ''' <summary>
    ''' Bitmap drawn by CreateZaloIcon and owned by this form rather than by the PictureBox that
    ''' shows it; OnFormClosed frees it.
    ''' </summary>
    Private zaloIcon As Image


    Public Shared ReadOnly Property Instance As Frm_Author
        Get
            ' A form that was never created or was disposed is replaced; because OnFormClosed also
            ' clears the field, a closed form is not handed out again either.
            If _instance Is Nothing OrElse _instance.IsDisposed Then
                _instance = New Frm_Author()
            End If
            Return _instance
        End Get
    End Property

    Friend Shared Sub DisposeInstance()
        ' The field is cleared before disposing, so a repeated call finds Nothing and returns; any
        ' exception from Dispose is dropped and the caller carries on.
        Dim instanceToDispose = _instance
        _instance = Nothing
        If instanceToDispose Is Nothing Then Return
        Try
            If Not instanceToDispose.IsDisposed Then
                instanceToDispose.Dispose()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' BuildAuthorControls runs after InitializeComponent, so the form settings and sizes it sets
    ''' take effect over anything set there.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        BuildAuthorControls()
    End Sub

    ''' <summary>
    ''' Sizing waits for Load so ClampFormToWorkingArea can ask which screen the form is on.
    ''' </summary>
    Private Sub Frm_Author_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        FitFormToContent()
    End Sub

    ''' <summary>
    ''' The screen's DPI. Mono's WinForms has no Control.DeviceDpi nor DpiChanged event (the form
    ''' would not load), so the DPI is read from the screen and fitted once, on Load.
    ''' </summary>
    Private Shadows ReadOnly Property DeviceDpi As Integer
        Get
            ' A handle of zero gives a Graphics for the whole screen; DpiX reads 96 at 100%
            ' scaling and 144 at 150%.
            Using g = Graphics.FromHwnd(IntPtr.Zero)
                Return CInt(g.DpiX)
            End Using
        End Get
    End Property

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Only clears the shared field while it still points to this form, so closing an older
        ' form never drops a newer instance.
        If ReferenceEquals(_instance, Me) Then _instance = Nothing
        If zaloIcon IsNot Nothing Then
            zaloIcon.Dispose()
            zaloIcon = Nothing
        End If
        MyBase.OnFormClosed(e)
    End Sub

    Private Function ScaleUi(designPx As Integer) As Integer
        ' At 144 DPI, ScaleUi(20) = 20 * 144 / 96 = 30; a zero reading falls back to 96, leaving
        ' values unscaled.
        Dim dpi = If(Me.DeviceDpi > 0, Me.DeviceDpi, 96)
        Return CInt(designPx * dpi / 96.0R)
    End Function

    Private Sub FitFormToContent()
        If pnlHeader Is Nothing OrElse pnlBody Is Nothing OrElse pnlFooter Is Nothing Then Return

        ' Layout runs first so docked panels and anchored cards report their final bounds before
        ' they are measured.
        Me.PerformLayout()

        Dim bodyContentHeight As Integer = 0
        Dim bodyContentWidth As Integer = 0
        ' Takes the largest bottom and right edge of the body's direct children; at 96 DPI the
        ' website card ends at 364 + 56 = 420 and the cards' right edge is 24 + 412 = 436.
        For Each ctrl As Control In pnlBody.Controls
            bodyContentHeight = Math.Max(bodyContentHeight, ctrl.Bottom)
            bodyContentWidth = Math.Max(bodyContentWidth, ctrl.Right)
        Next

        Dim bodyPadding = ScaleUi(20)
        ' At 96 DPI this gives Max(460, 436 + 24) = 460, so the design width holds unless content
        ' is wider.
        Dim desiredWidth As Integer = Math.Max(ScaleUi(FormWidth), bodyContentWidth + ScaleUi(LeftPad))
        ' Traced at 96 DPI: 116 + 420 + 20 + 56 = 612, which replaces the 636 the constructor set.
        Dim desiredHeight As Integer = pnlHeader.Height + bodyContentHeight + bodyPadding + pnlFooter.Height
        If desiredWidth <> ClientSize.Width OrElse desiredHeight <> ClientSize.Height Then
            ClientSize = New Size(desiredWidth, desiredHeight)
            ' A second layout lets docked panels and anchored children follow the new size before
            ' the close button is placed against it.
            Me.PerformLayout()
        End If

        If btnClose IsNot Nothing Then
            ' Pins the close button to the footer's right edge with a scaled 24-pixel margin,
            ' since the client width can differ from the 460 the button was placed for.
            btnClose.Location = New Point(ClientSize.Width - btnClose.Width - ScaleUi(LeftPad), ScaleUi(12))
        End If

        ' The clamp may shrink the client area, so MinimumSize is worked out only afterwards.
        ClampFormToWorkingArea()

        ' Chrome is border plus title bar: outer size minus client size.
        Dim chromeWidth = Me.Width - ClientSize.Width
        Dim chromeHeight = Me.Height - ClientSize.Height
        ' Minimum width keeps the scaled design width; minimum height uses the smaller of desired
        ' and current client height, so a form the clamp shrank is not forced back taller than the
        ' screen.
        MinimumSize = New Size(chromeWidth + ScaleUi(FormWidth), chromeHeight + Math.Min(desiredHeight, ClientSize.Height))
    End Sub

    Private Sub ClampFormToWorkingArea()
        Dim work = Screen.FromControl(Me).WorkingArea
        Dim chromeWidth As Integer = Me.Width - ClientSize.Width
        Dim chromeHeight As Integer = Me.Height - ClientSize.Height
        ' Room is the working area minus chrome and 16 pixels of slack, but never below a scaled
        ' 360 by 320. Example: work height 728 and chrome 39 give 673, so a 612 client fits
        ' unchanged.
        Dim maxClientWidth As Integer = Math.Max(ScaleUi(360), work.Width - chromeWidth - 16)
        Dim maxClientHeight As Integer = Math.Max(ScaleUi(320), work.Height - chromeHeight - 16)

        Dim targetWidth As Integer = Math.Min(ClientSize.Width, maxClientWidth)
        Dim targetHeight As Integer = Math.Min(ClientSize.Height, maxClientHeight)

        ' When shrunk, only the body scrolls; header and footer keep their fixed heights because
        ' they are docked.
        If targetWidth <> ClientSize.Width OrElse targetHeight <> ClientSize.Height Then
            ClientSize = New Size(targetWidth, targetHeight)
            If pnlBody IsNot Nothing Then pnlBody.AutoScroll = True
        End If

        ' Moves Left into [work.Left, work.Right - Width], with the outer Max letting work.Left
        ' win when the form is wider than the area. Example: area 0 to 1366, Width 500, Left 1000
        ' gives Min(1000, 866) = 866.
        Dim clampedLeft As Integer = Math.Min(Math.Max(Me.Left, work.Left), Math.Max(work.Left, work.Right - Me.Width))
        Dim clampedTop As Integer = Math.Min(Math.Max(Me.Top, work.Top), Math.Max(work.Top, work.Bottom - Me.Height))
        Me.Location = New Point(clampedLeft, clampedTop)
    End Sub

    Private Sub BuildAuthorControls()
        Dim logoImage As Image = My.Resources.Logo
        ' Created once per form and kept in a field so OnFormClosed can free it.
        zaloIcon = CreateZaloIcon(32)

        Me.Text = "Thông tin liên hệ"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.AutoScaleMode = AutoScaleMode.Font
        Me.BackColor = Surface
        Me.Padding = New Padding(0)

        pnlHeader = New Panel() With {.Dock = DockStyle.Top, .Height = HeaderHeight, .BackColor = Accent}
        picLogo = New PictureBox() With {
            .Size = New Size(64, 64),
            .Location = New Point(LeftPad, 22),
            .SizeMode = PictureBoxSizeMode.Zoom,
            .Image = logoImage,
            .BackColor = Color.Transparent
        }
        lblProduct = New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 16, FontStyle.Bold),
            .ForeColor = Color.White,
            .BackColor = Accent,
            .Location = New Point(104, 24),
            .Text = "AlviVex v2"
        }
        lblTagline = New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 9),
            .ForeColor = Color.FromArgb(200, 220, 235),
            .BackColor = Accent,
            .Location = New Point(106, 56),
            .Text = "Add-in hỗ trợ làm việc với Excel"
        }

        ' A small colored panel whose label is docked to fill it, so the version text centers
        ' inside the 168 by 22 box.
        Dim pillPanel As New Panel() With {
            .Location = New Point(106, 78),
            .Size = New Size(168, 22),
            .BackColor = Color.FromArgb(36, 100, 140)
        }
        ' The version text is read once, when the form is built.
        lblVersion = New Label() With {
            .AutoSize = False,
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = Color.White,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Text = "Phiên bản " & UpdateService.GetDisplayVersion()
        }
        pillPanel.Controls.Add(lblVersion)

        pnlHeader.Controls.Add(picLogo)
        pnlHeader.Controls.Add(lblProduct)
        pnlHeader.Controls.Add(lblTagline)
        pnlHeader.Controls.Add(pillPanel)

        ' Built at the form's design width, so the right-anchored cards keep their 24-pixel margin
        ' (on a panel of the default 200 pixels they would grow by the difference once docked).
        pnlBody = New Panel() With {.Dock = DockStyle.Fill, .BackColor = Surface, .AutoScroll = True, .Width = FormWidth}

        ' Running top of the next body row in design pixels. Each step is the previous row's
        ' height plus a gap: 26 after a section label, 80 after the 64-high author card, 68 after
        ' 56-high cards, and 76 after the YouTube and website cards.
        Dim rowY As Integer = 20

        Dim lblAuthorSection = CreateSectionLabel("TÁC GIẢ", LeftPad, rowY)
        pnlBody.Controls.Add(lblAuthorSection)
        rowY += 26

        Dim cardAuthor = CreateInfoCard(LeftPad, rowY, CardWidth, 64)
        Dim lblName As New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .ForeColor = TextPrimary,
            .BackColor = Color.White,
            .Location = New Point(16, 12),
            .Text = "Trần Minh Khoa"
        }
        Dim lblRole As New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 9),
            .ForeColor = TextMuted,
            .BackColor = Color.White,
            .Location = New Point(16, 36),
            .Text = "Developer · Excel Add-in"
        }
        cardAuthor.Controls.Add(lblName)
        cardAuthor.Controls.Add(lblRole)
        pnlBody.Controls.Add(cardAuthor)
        rowY += 80

        Dim lblContactSection = CreateSectionLabel("LIÊN HỆ", LeftPad, rowY)
        pnlBody.Controls.Add(lblContactSection)
        rowY += 26

        Dim cardEmail = CreateInfoCard(LeftPad, rowY, CardWidth, 56)
        Dim emailCap As New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 8),
            .ForeColor = TextMuted,
            .BackColor = Color.White,
            .Location = New Point(16, 8),
            .Text = "Email"
        }
        Dim emailLink As New LinkLabel() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 9.5!),
            .LinkColor = LinkColor,
            .ActiveLinkColor = Accent,
            .VisitedLinkColor = LinkColor,
            .BackColor = Color.White,
            .Location = New Point(16, 26),
            .Text = EmailAddress,
            .LinkBehavior = LinkBehavior.HoverUnderline
        }
        AddHandler emailLink.LinkClicked, AddressOf LnkEmail_LinkClicked
        ' x = 412 - 94 = 318, so the 78-wide button ends at 396, 16 pixels from the card's edge;
        ' the right anchor keeps that gap when the card widens.
        btnCopyEmail = CreateCopyButton(cardEmail.Width - 94, 14)
        AddHandler btnCopyEmail.Click, AddressOf BtnCopyEmail_Click
        cardEmail.Controls.Add(emailCap)
        cardEmail.Controls.Add(emailLink)
        cardEmail.Controls.Add(btnCopyEmail)
        pnlBody.Controls.Add(cardEmail)
        rowY += 68

        Dim cardZalo = CreateInfoCard(LeftPad, rowY, CardWidth, 56)
        Dim zaloIconPicture As New PictureBox() With {
            .Size = New Size(32, 32),
            .Location = New Point(14, 12),
            .SizeMode = PictureBoxSizeMode.Zoom,
            .Image = zaloIcon,
            .BackColor = Color.White,
            .Cursor = Cursors.Hand
        }
        ' The picture, caption and number link all open Zalo; OpenZalo's optional parameters let
        ' it serve as a Click handler here and be called bare from the LinkClicked lambda.
        AddHandler zaloIconPicture.Click, AddressOf OpenZalo

        Dim zaloCap As New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 8),
            .ForeColor = TextMuted,
            .BackColor = Color.White,
            .Location = New Point(56, 8),
            .Text = "Zalo",
            .Cursor = Cursors.Hand
        }
        AddHandler zaloCap.Click, AddressOf OpenZalo

        Dim zaloLink As New LinkLabel() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 9.5!),
            .LinkColor = ZaloBlue,
            .ActiveLinkColor = Color.FromArgb(0, 80, 210),
            .VisitedLinkColor = ZaloBlue,
            .BackColor = Color.White,
            .Location = New Point(56, 26),
            .Text = PhoneNumber,
            .LinkBehavior = LinkBehavior.HoverUnderline,
            .Cursor = Cursors.Hand
        }
        AddHandler zaloLink.LinkClicked, Sub() OpenZalo()

        Dim btnCopyZalo As Button = CreateCopyButton(cardZalo.Width - 94, 14)
        ' The lambda captures this local button, so only the Zalo copy button flashes its caption.
        AddHandler btnCopyZalo.Click, Sub() FlashCopy(btnCopyZalo, PhoneNumber)

        cardZalo.Controls.Add(zaloIconPicture)
        cardZalo.Controls.Add(zaloCap)
        cardZalo.Controls.Add(zaloLink)
        cardZalo.Controls.Add(btnCopyZalo)
        pnlBody.Controls.Add(cardZalo)
        rowY += 68

        Dim cardYoutube = CreateInfoCard(LeftPad, rowY, CardWidth, 56)
        Dim youtubeCap As New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 8),
            .ForeColor = TextMuted,
            .BackColor = Color.White,
            .Location = New Point(16, 8),
            .Text = "YouTube"
        }
        Dim youtubeLink As New LinkLabel() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 9.5!),
            .LinkColor = LinkColor,
            .ActiveLinkColor = Accent,
            .VisitedLinkColor = LinkColor,
            .BackColor = Color.White,
            .Location = New Point(16, 26),
            .Text = YoutubeLabel,
            .LinkBehavior = LinkBehavior.HoverUnderline
        }
        AddHandler youtubeLink.LinkClicked, AddressOf LnkYoutube_LinkClicked
        cardYoutube.Controls.Add(youtubeCap)
        cardYoutube.Controls.Add(youtubeLink)
        pnlBody.Controls.Add(cardYoutube)
        rowY += 76

        Dim cardWebsite = CreateInfoCard(LeftPad, rowY, CardWidth, 56)
        Dim websiteCap As New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 8),
            .ForeColor = TextMuted,
            .BackColor = Color.White,
            .Location = New Point(16, 8),
            .Text = "Website / Tải về"
        }
        Dim websiteLink As New LinkLabel() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 9.5!),
            .LinkColor = LinkColor,
            .ActiveLinkColor = Accent,
            .VisitedLinkColor = LinkColor,
            .BackColor = Color.White,
            .Location = New Point(16, 26),
            .Text = WebsiteLabel,
            .LinkBehavior = LinkBehavior.HoverUnderline
        }
        ' Same open-or-report pattern as the other links, written inline.
        AddHandler websiteLink.LinkClicked, Sub()
                                                Try
                                                    OpenUrl(WebsiteUrl)
                                                Catch ex As Exception
                                                    MessageBox.Show("Không thể mở trình duyệt: " & ex.Message, "Lỗi", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                                                End Try
                                            End Sub
        cardWebsite.Controls.Add(websiteCap)
        cardWebsite.Controls.Add(websiteLink)
        pnlBody.Controls.Add(cardWebsite)
        rowY += 76

        ' 440 + 24 = 464: the body height used for the initial size, with padding below the last
        ' card.
        Dim cardBottomY As Integer = rowY + LeftPad

        pnlFooter = New Panel() With {.Dock = DockStyle.Bottom, .Height = FooterHeight, .BackColor = Color.White}
        ' Draws a one-pixel border line across the footer's top edge on each repaint.
        AddHandler pnlFooter.Paint, Sub(s, e)
                                        Using p As New Pen(Border)
                                            e.Graphics.DrawLine(p, 0, 0, pnlFooter.Width, 0)
                                        End Using
                                    End Sub

        Dim lblCopyright As New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 8),
            .ForeColor = TextMuted,
            .BackColor = Color.White,
            .Location = New Point(LeftPad, 20),
            .Text = "© 2025 AlviVex · All rights reserved"
        }

        ' Left 340 plus width 96 ends at 436, 24 pixels inside the 460 design width;
        ' FitFormToContent moves it to the real right edge later.
        btnClose = New Button() With {
            .Text = "Đóng",
            .Size = New Size(96, 32),
            .Location = New Point(340, 12),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = Accent,
            .ForeColor = Color.White,
            .Cursor = Cursors.Hand,
            .Font = New Font("Segoe UI", 9, FontStyle.Bold)
        }
        btnClose.FlatAppearance.BorderSize = 0
        btnClose.FlatAppearance.MouseOverBackColor = Color.FromArgb(20, 96, 140)
        AddHandler btnClose.Click, AddressOf BtnClose_Click

        pnlFooter.Controls.Add(lblCopyright)
        pnlFooter.Controls.Add(btnClose)

        ' Docking is resolved from the last-added control back to the first, so header and footer
        ' claim their strips before the body fills the remaining space.
        Me.Controls.Add(pnlBody)
        Me.Controls.Add(pnlFooter)
        Me.Controls.Add(pnlHeader)

        ' Design size 460 by 116 + 464 + 56 = 636; Load replaces it with the measured size.
        Me.ClientSize = New Size(FormWidth, HeaderHeight + cardBottomY + FooterHeight)

        ' Enter and Esc both close the dialog.
        Me.AcceptButton = btnClose
        Me.CancelButton = btnClose
    End Sub

    ''' <summary>
    ''' Gives every copy button one look and a right anchor; the caller places it and wires its
    ''' Click.
    ''' </summary>
    Private Function CreateCopyButton(x As Integer, y As Integer) As Button
        Dim btn As New Button() With {
            .Text = "Sao chép",
            .Size = New Size(78, 28),
            .Location = New Point(x, y),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Right,
            .FlatStyle = FlatStyle.Flat,
            .BackColor = AccentSoft,
            .ForeColor = Accent,
            .Cursor = Cursors.Hand,
            .Font = New Font("Segoe UI", 8.5!)
        }
        btn.FlatAppearance.BorderColor = Border
        btn.FlatAppearance.BorderSize = 1
        btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(214, 230, 240)
        Return btn
    End Function

    ''' <summary>
    ''' Section labels use the body color so they sit on the background rather than on a card.
    ''' </summary>
    Private Function CreateSectionLabel(text As String, x As Integer, y As Integer) As Label
        Return New Label() With {
            .AutoSize = True,
            .Font = New Font("Segoe UI", 8, FontStyle.Bold),
            .ForeColor = TextMuted,
            .BackColor = Surface,
            .Location = New Point(x, y),
            .Text = text
        }
    End Function

    Private Function CreateInfoCard(x As Integer, y As Integer, width As Integer, height As Integer) As Panel
        ' The panel's own color matches the body, so the area outside the rounded corners blends
        ' in while Paint fills a white rounded shape with a border. Left and right anchors stretch
        ' the card with the body width.
        Dim card As New Panel() With {
            .Location = New Point(x, y),
            .Size = New Size(width, height),
            .BackColor = Surface,
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        }
        AddHandler card.Paint, Sub(s, e)
                                   Dim g = e.Graphics
                                   g.SmoothingMode = SmoothingMode.AntiAlias
                                   ' One pixel is taken off width and height so the right and
                                   ' bottom border strokes land inside the panel.
                                   Using path = RoundedRect(New Rectangle(0, 0, card.Width - 1, card.Height - 1), 6)
                                       Using fill As New SolidBrush(Color.White)
                                           g.FillPath(fill, path)
                                       End Using
                                       Using borderPen As New Pen(Border)
                                           g.DrawPath(borderPen, path)
                                       End Using
                                   End Using
                               End Sub
        Return card
    End Function

    ''' <summary>
    ''' Joins four corner arcs clockwise: top-left from 180°, top-right from 270°, bottom-right from
    ''' 0°, bottom-left from 90°. CloseFigure adds the straight edges. With radius 6 and bounds (0,
    ''' 0, 411, 55), 12-pixel arcs sit at (0,0), (399,0), (399,43) and (0,43). The caller disposes
    ''' the path.
    ''' </summary>
    Private Shared Function RoundedRect(bounds As Rectangle, radius As Integer) As GraphicsPath
        Dim diameter As Integer = radius * 2
        Dim path As New GraphicsPath()
        Dim arc As New Rectangle(bounds.Location, New Size(diameter, diameter))
        path.AddArc(arc, 180, 90)
        arc.X = bounds.Right - diameter
        path.AddArc(arc, 270, 90)
        arc.Y = bounds.Bottom - diameter
        path.AddArc(arc, 0, 90)
        arc.X = bounds.Left
        path.AddArc(arc, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    ''' <summary>
    ''' Draws a filled circle with a centered white letter into a new bitmap owned by the caller.
    ''' For size 32 the font is 0.48 * 32 = 15.36 pixels, and the text box is shifted 1 pixel down.
    ''' </summary>
    Private Shared Function CreateZaloIcon(size As Integer) As Image
        Dim bmp As New Bitmap(size, size)
        Using g = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
            g.Clear(Color.Transparent)
            Using brush As New SolidBrush(ZaloBlue)
                ' Drawing to size - 1 keeps the circle's right and bottom edge inside the bitmap.
                g.FillEllipse(brush, 0, 0, size - 1, size - 1)
            End Using
            Using font As New Font("Segoe UI", size * 0.48!, FontStyle.Bold, GraphicsUnit.Pixel)
                Dim fmt As New StringFormat() With {
                    .Alignment = StringAlignment.Center,
                    .LineAlignment = StringAlignment.Center
                }
                Using brush As New SolidBrush(Color.White)
                    g.DrawString("Z", font, brush, New RectangleF(0, 1, size, size), fmt)
                End Using
            End Using
        End Using
        Return bmp
    End Function

    Private Shared Sub OpenUrl(url As String)
        ' Shell execution lets the system pick the handler for http and mailto targets; any
        ' exception from Process.Start propagates to the caller, which reports it.
        Dim psi As New ProcessStartInfo(url) With {.UseShellExecute = True}
        Process.Start(psi)
    End Sub

    Private Sub OpenZalo(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        Try
            OpenUrl(ZaloUrl)
        Catch ex As Exception
            MessageBox.Show("Không thể mở Zalo: " & ex.Message, "Lỗi", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Private Sub LnkEmail_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Try
            ' The mailto prefix hands the address to the default mail program.
            OpenUrl("mailto:" & EmailAddress)
        Catch ex As Exception
            MessageBox.Show("Không thể mở ứng dụng gửi mail: " & ex.Message, "Lỗi", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Private Sub LnkYoutube_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Try
            OpenUrl(YoutubeUrl)
        Catch ex As Exception
            MessageBox.Show("Không thể mở trình duyệt: " & ex.Message, "Lỗi", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Copies text to the clipboard and shows a confirmation caption on the button for 1.5 seconds;
    ''' a clipboard failure is reported in a message box.
    ''' </summary>
    Private Sub FlashCopy(btn As Button, text As String)
        Try
            Clipboard.SetText(text)
            ' A click while "Đã chép" still shows leaves the first timer to restore the caption.
            If btn.Text = "Đã chép" Then Return
            Dim originalText = btn.Text
            btn.Text = "Đã chép"
            ' This timer's Tick runs on the UI thread, so the handler sets the button text
            ' directly; it stops and disposes itself on the first tick, so it fires once.
            Dim timer As New Timer() With {.Interval = 1500}
            AddHandler timer.Tick, Sub()
                                       btn.Text = originalText
                                       timer.Stop()
                                       timer.Dispose()
                                   End Sub
            timer.Start()
        Catch ex As Exception
            MessageBox.Show("Không thể sao chép: " & ex.Message, "Lỗi", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Reaches the email copy button through its field, because this named handler has no captured
    ''' local.
    ''' </summary>
    Private Sub BtnCopyEmail_Click(sender As Object, e As EventArgs)
        FlashCopy(btnCopyEmail, EmailAddress)
    End Sub

    ''' <summary>
    ''' Closing runs OnFormClosed, which clears the shared instance and frees the icon.
    ''' </summary>
    Private Sub BtnClose_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

End Class
