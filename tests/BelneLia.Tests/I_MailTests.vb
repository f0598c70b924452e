Imports System.IO
Imports BelneLia
Imports BelneLia.Email

Public Class I_MailTests
    ''' <summary>
    ''' Five levels up from the test output folder; StartSmtp expects stubs/Smtp/smtp_server.py
    ''' under it.
    ''' </summary>
    Private Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../../.."))

    Private Shared Function TempDir() As String
        ' The GUID in "N" format gives each call its own folder, so tests never see each other's
        ' message files.
        Dim d = Path.Combine(Path.GetTempPath(), "I_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    Private Shared Function FreePort() As Integer
        ' Port 0 makes the OS choose a free port, which is released again before the server script
        ' binds it.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim port = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>The SMTP stand-in on 127.0.0.1:port, writing messages to folder; ready when it prints.</summary>
    Private Shared Function StartSmtp(port As Integer, folder As String) As Process
        Dim p = Process.Start(New ProcessStartInfo("python3", $"""{Root}/stubs/Smtp/smtp_server.py"" {port} ""{folder}""") With {
                              .UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the script writes its first line, which is the readiness signal; the SMTP
        ' connection is only attempted after that.
        p.StandardOutput.ReadLine()
        Return p
    End Function

    Private Shared Sub WaitFor(cond As Func(Of Boolean))
        ' Pumps messages for up to 60 seconds so work the engine hands back to the UI thread can
        ' run, then asserts once more so a timeout fails the test.
        Dim until = DateTime.Now.AddSeconds(60)
        While Not cond() AndAlso DateTime.Now < until
            Ui.Pump(50)
        End While
        Assert.True(cond())
    End Sub

    Private Shared Function Col(ws As Excel.Worksheet, c As Integer, n As Integer) As String()
        ' Reads n cells of column c from row 2 down, skipping the header row; for example Col(ws,
        ' 3, 3) gives rows 2 to 4 of column 3.
        Return Enumerable.Range(2, n).Select(Function(r) CStr(ws.Cells(r, c).Value)).ToArray()
    End Function

    Private Shared Function Mails(folder As String) As String()
        ' A missing folder yields an empty array, so a count check fails with 0 instead of
        ' throwing; each file is one stored message.
        Return If(Directory.Exists(folder), Directory.GetFiles(folder).Select(Function(f) File.ReadAllText(f)).ToArray(), {})
    End Function

    <Fact>
    Public Sub Gui_Mail_sends_three_rows_through_smtp_and_outlook_and_saves_drafts()
        Dim smtpDir = TempDir(), outlookDir = TempDir(), port = FreePort()
        ' The Outlook send path writes under this folder, where the Sent and Drafts subfolders are
        ' counted later.
        Environment.SetEnvironmentVariable("OUTLOOK_STANDIN_DIR", outlookDir)
        Dim server = StartSmtp(port, smtpDir)
        Try
            Ui.Run(Sub()
                       Dim wb = Host.NewBook({"Tên", "Email"}, {"An", "an@x.vn"}, {"Bình", "binh@x.vn"}, {"Chi", "chi@x.vn"})
                       ' Compared after the click to prove that opening the form answers no modal
                       ' window.
                       Dim shown = Ui.Shown.Count
                       Host.Click("But_SendMail")
                       Dim f = Frm_SendMail.Instance
                       Assert.True(f.Visible)
                       Assert.Equal(shown, Ui.Shown.Count) ' no other dialog opens with it
                       Assert.Equal("Email", f.cboEmailCol.Text)
                       ' {Tên} matches the first header, so row 2 renders as "Hello An".
                       f.txtSubject.Text = "Hello {Tên}"
                       f.txtBody.Text = "Dear {Tên}"
                       f.cboProfile.SelectedItem = "Tùy chỉnh"
                       f.txtHost.Text = "127.0.0.1"
                       f.numPort.Value = port
                       f.chkSsl.Checked = False
                       f.txtFrom.Text = "me@x.vn"
                       ' Zero delay lets the three rows go out back to back.
                       f.numDelay.Value = 0
                       f.btnSend.PerformClick()
                       ' Sending runs asynchronously and the button is enabled again only when the
                       ' batch ends.
                       WaitFor(Function() f.btnSend.Enabled)
                       ' With Nothing the check returns a failed result carrying a message rather
                       ' than throwing.
                       Assert.Equal("Chưa cấu hình SMTP.", EmailSender.TestSmtpConnection(Nothing).ErrorMessage)
                       Dim ws As Excel.Worksheet = wb.Worksheets(1)
                       ' The status column is added as column 3, right after the two data columns,
                       ' with its header in row 1.
                       Assert.Equal("Trạng thái", ws.Cells(1, 3).Value)
                       Assert.Equal({"✅ Đã gửi", "✅ Đã gửi", "✅ Đã gửi"}, Col(ws, 3, 3))
                       Dim log As Excel.Worksheet = wb.Worksheets("Mail_Log")
                       Assert.Equal({"an@x.vn", "binh@x.vn", "chi@x.vn"}, Col(log, 2, 3))
                       Dim sent = Mails(smtpDir)
                       Assert.Equal(3, sent.Length)
                       Assert.Contains(sent, Function(m) m.Contains("To: an@x.vn") AndAlso m.Contains("Hello An"))

                       f.rdoOutlook.Checked = True
                       ' Clearing the only-unsent option resends rows whose status already shows
                       ' them sent; otherwise this batch would send nothing.
                       f.chkOnlyUnsent.Checked = False
                       f.btnSend.PerformClick()
                       WaitFor(Function() f.btnSend.Enabled)
                       ' The third batch saves drafts: Drafts gets 3 files while Sent stays at 3,
                       ' and the sheet status is unchanged.
                       f.chkDraft.Checked = True
                       f.btnSend.PerformClick()
                       WaitFor(Function() f.btnSend.Enabled)
                       Assert.Equal(3, Mails(Path.Combine(outlookDir, "Sent")).Length)
                       Assert.Equal(3, Mails(Path.Combine(outlookDir, "Drafts")).Length)
                       Assert.Equal({"✅ Đã gửi", "✅ Đã gửi", "✅ Đã gửi"}, Col(ws, 3, 3))
                       f.Close()
                   End Sub)
        Finally
            ' Runs even when Ui.Run rethrows a failure, so the server process is not left behind.
            server.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub Placeholders_render_case_insensitively_and_unknown_ones_stay()
        ' {tên} in lower case still matches the key Tên; Lớp maps to Nothing, and Khác has no key.
        Dim t As New EmailTemplate With {.Subject = "Chào {tên}", .BodyHtml = "{Tên} - {Lớp} {Khác}"}
        Dim data As New Dictionary(Of String, String) From {{"Tên", "An"}, {"Lớp", Nothing}}
        Assert.Equal("Chào An", t.RenderSubject(data))
        ' The value Nothing renders as empty, which leaves two spaces, while the unknown {Khác}
        ' stays as written.
        Assert.Equal("An -  {Khác}", t.RenderBody(data))
        Assert.Equal("Chào {tên}", t.RenderSubject(New Dictionary(Of String, String)))
        ' Names come from the subject, then the body, in order; tên and Tên count as two names.
        Assert.Equal({"tên", "Tên", "Lớp", "Khác"}, t.PlaceholderNames)
        Assert.Contains("a &amp; b<br/>c", EmailTemplate.PlainToHtml("a & b" & vbCrLf & "c"))
    End Sub

    <Fact>
    Public Sub Attachments_resolve_by_folder_pattern_and_by_column()
        Dim d = TempDir()
        File.WriteAllText(Path.Combine(d, "HD_An.pdf"), "x")
        File.WriteAllText(Path.Combine(d, "HD_Binh.pdf"), "x")
        Dim data As New Dictionary(Of String, String) From {{"Tên", "An"}, {"Files", "a.pdf; b.pdf|{Tên}.doc"}}
        Dim warns As New List(Of String)
        ' Each pattern line is rendered with the row data: HD_{Tên}.pdf becomes HD_An.pdf, which
        ' exists, and X_An.pdf does not and adds a warning.
        Assert.Equal({Path.Combine(d, "HD_An.pdf")}, AttachmentResolver.ResolveByFolder(d, "HD_{Tên}.pdf" & vbCrLf & "X_{Tên}.pdf", data, False, warns))
        Assert.Equal({"Không tìm thấy file: " & Path.Combine(d, "X_An.pdf")}, warns)
        ' With True the pattern is ignored and both files in the folder are returned.
        Assert.Equal(2, AttachmentResolver.ResolveByFolder(d, "ignored", data, True, warns).Count)
        Assert.Empty(AttachmentResolver.ResolveByFolder(d & "_no", "*", data, False, warns))
        Assert.Equal("Thư mục không tồn tại: " & d & "_no", warns.Last())
        ' The cell is split on both ; and |, each part is trimmed, and placeholders are filled, so
        ' {Tên}.doc becomes An.doc.
        Assert.Equal({"a.pdf", "b.pdf", "An.doc"}, AttachmentResolver.ResolveByColumn("Files", data))
        Dim opts As New BatchOptions With {.StaticAttachments = New List(Of String) From {"s.pdf"}, .AttachMode = AttachmentMode.FolderPattern,
                                           .AttachmentFolder = d, .AttachmentPattern = "HD_*.pdf"}
        ' The static attachment comes first, followed by the two files matching the HD_*.pdf
        ' wildcard: 1 + 2 = 3.
        Assert.Equal(3, AttachmentResolver.PreviewResolve(opts, data, warns).Count)
        Assert.Equal("s.pdf", AttachmentResolver.PreviewResolve(opts, data, warns)(0))
    End Sub

    <Fact>
    Public Sub Rows_read_back_their_status_only_unsent_are_sent_and_invalid_addresses_skipped()
        Dim outlookDir = TempDir()
        Environment.SetEnvironmentVariable("OUTLOOK_STANDIN_DIR", outlookDir)
        Ui.Run(Sub()
                   Dim wb = Host.NewBook({"Email", "TT"}, {"a@x.vn", Nothing}, {"b@x.vn", "✅ Đã gửi"}, {"c@x.vn", "❌ Lỗi: hết giờ"},
                                         {"sai@", "khác"}, {Nothing, Nothing}, {"d@x.vn", Nothing})
                   ' Header names are given in lower case yet still match the headers Email and
                   ' TT; row 6, with both cells empty, is dropped.
                   Dim rows = EmailBatchEngine.ReadRows(wb.Worksheets(1), 1, "email", "tt")
                   Assert.Equal({2, 3, 4, 5, 7}, rows.Select(Function(r) r.RowIndex))
                   ' Only the two status texts set in this test map to Sent and Failed; an empty
                   ' cell and the unrelated text "khác" both read as Idle.
                   Assert.Equal("Idle Sent Failed Idle Idle", String.Join(" ", rows.Select(Function(r) r.Status)))
                   Dim engine As New EmailBatchEngine()
                   Dim done = False, progressed As New List(Of String)
                   AddHandler engine.ProgressChanged, Sub(a) progressed.Add($"{a.Current}/{a.Total} {a.Row.ToAddress}")
                   ' done is True only when the three completion arguments are 4, 0 and 1.
                   AddHandler engine.BatchCompleted, Sub(s, f, k) done = (s = 4 AndAlso f = 0 AndAlso k = 1)
                   engine.StartBatch(rows, New EmailTemplate With {.Subject = "s", .BodyHtml = "b"}, Nothing,
                                     New BatchOptions With {.Method = SendMethod.OutlookCom, .DelaySeconds = 0})
                   WaitFor(Function() Not engine.IsRunning)
                   ' The extra pump gives the completion event time to arrive after IsRunning
                   ' turns false.
                   Ui.Pump(200)
                   Assert.True(done)
                   ' Only the row already marked sent is left out; the failed row is sent again,
                   ' and the invalid address still counts in the progress.
                   Assert.Equal({"1/4 a@x.vn", "2/4 c@x.vn", "3/4 sai@", "4/4 d@x.vn"}, progressed)
                   Assert.Equal(3, Mails(Path.Combine(outlookDir, "Sent")).Length)
                   ' rows(3) is sheet row 5, the sai@ address, which never reaches the Sent
                   ' folder.
                   Assert.Equal("Email không hợp lệ", rows(3).ErrorMessage)
               End Sub)
    End Sub

    <Fact>
    Public Sub A_failed_send_is_retried_after_two_seconds()
        Dim smtpDir = TempDir(), port = FreePort()
        Dim profile As New SmtpProfile With {.Host = "127.0.0.1", .Port = port, .EnableSsl = False, .FromAddress = "me@x.vn"}
        ' A factory rather than one list, so each pass starts from a fresh row with no status left
        ' over.
        Dim row = Function() New List(Of EmailRow) From {New EmailRow With {.RowIndex = 2, .ToAddress = "a@x.vn"}}
        Dim server As Process = Nothing
        Try
            Ui.Run(Sub()
                       For Each retries In {0, 1}
                           Dim rows = row()
                           Dim engine As New EmailBatchEngine()
                           engine.StartBatch(rows, New EmailTemplate With {.Subject = "s", .BodyHtml = "b"}, profile,
                                             New BatchOptions With {.MaxRetries = retries, .DelaySeconds = 0})
                           ' The server comes up only after the first attempt has failed.
                           Ui.Pump(500)
                           ' The server starts only on the second pass, after the first attempt
                           ' has had 500 ms to fail, so only a retry can succeed.
                           If retries = 1 Then server = StartSmtp(port, smtpDir)
                           WaitFor(Function() Not engine.IsRunning)
                           Assert.Equal(If(retries = 0, EmailRowStatus.Failed, EmailRowStatus.Sent), rows(0).Status)
                           If retries = 0 Then Assert.StartsWith("SMTP lỗi", rows(0).ErrorMessage)
                       Next
                   End Sub)
            ' Only the retrying pass delivers a message, so the folder holds exactly one.
            Assert.Single(Mails(smtpDir))
        Finally
            ' server is still Nothing if Ui.Run failed before the second pass.
            server?.Kill()
        End Try
    End Sub
End Class
