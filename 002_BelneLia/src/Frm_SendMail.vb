Imports BelneLia.Email

''' <summary>
''' Gửi Mail: the mail-merge window over the Email engine. Rows come from a sheet (header row, email
''' column, status column); subject and body take {Column} placeholders; attachments, options and the
''' SMTP profile or Outlook are set here; statuses go back to the sheet and to Mail_Log.
''' </summary>
Friend Class Frm_SendMail
    Inherits Form

    ''' <summary>
    ''' Backing field for Instance. OnFormClosed clears it only when it still points at the form
    ''' being closed.
    ''' </summary>
    Private Shared _instance As Frm_SendMail

    ''' <summary>
    ''' Runs the batch and reports back through ProgressChanged, LogMessage and BatchCompleted,
    ''' which are wired below through Handles.
    ''' </summary>
    Friend WithEvents Engine As New EmailBatchEngine()
    ''' <summary>
    ''' Loaded once per form. It holds the saved profiles and LastUsedProfileName, and
    ''' btnSaveProfile_Click rewrites it.
    ''' </summary>
    Private _store As EmailConfigStore = EmailConfigHelper.LoadStore()
    ''' <summary>
    ''' Set by ReadRows. The progress and completion handlers write to this sheet, even if cboSheet
    ''' changes during a send.
    ''' </summary>
    Private _ws As Excel.Worksheet
    ''' <summary>
    ''' The rows read by the last ReadRows. The engine updates their status, and BatchCompleted
    ''' writes them to the log sheet.
    ''' </summary>
    Private _rows As New List(Of EmailRow)
    ''' <summary>
    ''' The sheet column where row statuses are written. It is resolved in btnSend_Click, and 0
    ''' means no column was found.
    ''' </summary>
    Private _statusCol As Integer

    Friend WithEvents cboSheet As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ''' <summary>
    ''' The 1-based sheet row that holds the column headers. Changing it reloads the column lists.
    ''' </summary>
    Friend WithEvents numHeader As New NumericUpDown With {.Minimum = 1, .Maximum = 100000, .Value = 1}
    Friend ReadOnly cboEmailCol As New ComboBox
    Friend ReadOnly cboStatusCol As New ComboBox
    Friend ReadOnly txtSubject As New TextBox
    Friend ReadOnly txtBody As New TextBox With {.Multiline = True, .AcceptsReturn = True, .ScrollBars = ScrollBars.Vertical, .Height = 150}
    Friend ReadOnly txtPreview As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Height = 150}
    Friend ReadOnly lstStatic As New ListBox With {.Height = 70}
    Friend ReadOnly cboAttachMode As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend ReadOnly txtFolder As New TextBox
    Friend ReadOnly txtPattern As New TextBox With {.Multiline = True, .AcceptsReturn = True, .Height = 50}
    Friend ReadOnly chkAttachAll As New CheckBox With {.Text = "Đính kèm mọi file trong thư mục", .AutoSize = True}
    Friend ReadOnly cboAttachCol As New ComboBox
    Friend ReadOnly rdoSmtp As New RadioButton With {.Text = "SMTP", .Checked = True, .AutoSize = True}
    Friend ReadOnly rdoOutlook As New RadioButton With {.Text = "Outlook", .AutoSize = True}
    Friend ReadOnly chkOnlyUnsent As New CheckBox With {.Text = "Chỉ gửi dòng chưa gửi", .Checked = True, .AutoSize = True}
    Friend ReadOnly chkDraft As New CheckBox With {.Text = "Chỉ lưu nháp (Outlook)", .AutoSize = True}
    ''' <summary>
    ''' Delay between emails, in seconds (0–3600). It is overwritten whenever a profile is selected.
    ''' </summary>
    Friend ReadOnly numDelay As New NumericUpDown With {.Maximum = 3600}
    Friend ReadOnly numRetries As New NumericUpDown With {.Maximum = 10}
    ''' <summary>
    ''' Left editable so a new name can be typed before saving a profile.
    ''' </summary>
    Friend WithEvents cboProfile As New ComboBox
    Friend ReadOnly txtHost As New TextBox
    Friend ReadOnly numPort As New NumericUpDown With {.Maximum = 65535}
    Friend ReadOnly chkSsl As New CheckBox With {.Text = "SSL/TLS", .AutoSize = True}
    Friend ReadOnly txtUser As New TextBox
    Friend ReadOnly txtPassword As New TextBox With {.UseSystemPasswordChar = True}
    Friend ReadOnly txtFrom As New TextBox
    Friend ReadOnly txtDisplay As New TextBox
    ''' <summary>
    ''' Uses the default 0–100 range and is fed as a percentage in Engine_ProgressChanged.
    ''' </summary>
    Friend ReadOnly progress As New ProgressBar With {.Dock = DockStyle.Top}
    Friend ReadOnly lblProgress As New Label With {.Dock = DockStyle.Top, .Height = 20}
    Friend ReadOnly txtLog As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill}
    Friend WithEvents btnPreview As New Button With {.Text = "Xem trước", .AutoSize = True}
    Friend WithEvents btnAddFile As New Button With {.Text = "Thêm file...", .AutoSize = True}
    Friend WithEvents btnRemoveFile As New Button With {.Text = "Bỏ file", .AutoSize = True}
    Friend WithEvents btnFolder As New Button With {.Text = "Chọn thư mục...", .AutoSize = True}
    Friend WithEvents btnTest As New Button With {.Text = "Kiểm tra kết nối", .AutoSize = True}
    Friend WithEvents btnSaveProfile As New Button With {.Text = "Lưu hồ sơ", .AutoSize = True}
    Friend WithEvents btnSend As New Button With {.Text = "Gửi", .AutoSize = True}
    ''' <summary>
    ''' Enabled only while a batch runs; btnSend_Click and Engine_BatchCompleted swap it with
    ''' btnSend.
    ''' </summary>
    Friend WithEvents btnCancel As New Button With {.Text = "Hủy gửi", .AutoSize = True, .Enabled = False}

    Friend Shared ReadOnly Property Instance As Frm_SendMail
        Get
            ' A closed form is disposed, so a new one is built rather than returning a dead form.
            If _instance Is Nothing OrElse _instance.IsDisposed Then _instance = New Frm_SendMail()
            Return _instance
        End Get
    End Property

    Public Sub New()
        Text = "Gửi Mail hàng loạt"
        Size = New Size(680, 640)
        StartPosition = FormStartPosition.CenterScreen
        ' The item order is cast to AttachmentMode in GetOptions, so index 0 maps to mode value 0
        ' and so on.
        cboAttachMode.Items.AddRange({"Chỉ file cố định", "Thư mục + mẫu tên file", "Cột chứa đường dẫn"})
        cboAttachMode.SelectedIndex = 0

        Dim tabs As New TabControl With {.Dock = DockStyle.Top, .Height = 330}
        ' Arguments come in label/control pairs; an empty label is used for rows of buttons or
        ' options.
        Page(tabs, "Dữ liệu", "Sheet", cboSheet, "Dòng tiêu đề", numHeader, "Cột email", cboEmailCol,
             "Cột trạng thái", cboStatusCol)
        Page(tabs, "Nội dung", "Tiêu đề", txtSubject, "Nội dung ({Cột})", txtBody, "", btnPreview, "Xem trước", txtPreview)
        Page(tabs, "Đính kèm", "File cố định", lstStatic, "", Flow(btnAddFile, btnRemoveFile), "Kiểu", cboAttachMode,
             "Thư mục", txtFolder, "", Flow(btnFolder, chkAttachAll), "Mẫu tên ({Cột})", txtPattern, "Cột đường dẫn", cboAttachCol)
        Page(tabs, "Gửi", "Cách gửi", Flow(rdoSmtp, rdoOutlook), "Tùy chọn", Flow(chkOnlyUnsent, chkDraft),
             "Chờ giữa 2 email (giây)", numDelay, "Số lần thử lại", numRetries)
        Page(tabs, "SMTP", "Hồ sơ", cboProfile, "Máy chủ", txtHost, "Cổng", numPort, "", chkSsl, "Tài khoản", txtUser,
             "Mật khẩu", txtPassword, "Email gửi", txtFrom, "Tên hiển thị", txtDisplay, "", Flow(btnTest, btnSaveProfile))
        Dim bottom As New Panel With {.Dock = DockStyle.Fill}
        bottom.Controls.Add(txtLog)
        bottom.Controls.Add(Flow(btnSend, btnCancel))
        bottom.Controls.Add(lblProgress)
        bottom.Controls.Add(progress)
        Controls.Add(bottom)
        Controls.Add(tabs)

        ' The sheet list is taken from whichever workbook is active when the form is built.
        Dim wb = Globals.ThisAddIn.Application.ActiveWorkbook
        If wb IsNot Nothing Then
            For Each ws As Excel.Worksheet In wb.Worksheets
                cboSheet.Items.Add(ws.Name)
            Next
            ' Selecting the active sheet raises SelectedIndexChanged, which fills the column lists
            ' through LoadHeaders.
            cboSheet.SelectedItem = CType(wb.ActiveSheet, Excel.Worksheet).Name
        End If
        ' Profiles must be listed before one can be selected. Selecting one fires
        ' cboProfile_SelectedIndexChanged, which fills the SMTP fields.
        FillProfiles()
        Dim last = EmailConfigHelper.FindProfile(_store, _store.LastUsedProfileName)
        ' With no last-used profile, the first entry is chosen: saved profiles come first, then
        ' presets.
        cboProfile.SelectedIndex = If(last Is Nothing, 0, cboProfile.Items.IndexOf(last.ProfileName))
    End Sub

    ''' <summary>A tab of label/control rows, given as pairs.</summary>
    Private Shared Sub Page(tabs As TabControl, title As String, ParamArray rows As Object())
        Dim t As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoScroll = True}
        ' Labels get a fixed 150-pixel column, and controls stretch across the rest.
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150))
        t.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' rows(i) is the label text and rows(i+1) the control. TableLayoutPanel fills two cells
        ' per row, so the pair ("Sheet", cboSheet) becomes one row.
        For i = 0 To rows.Length - 1 Step 2
            t.Controls.Add(New Label With {.Text = CStr(rows(i)), .AutoSize = True, .Anchor = AnchorStyles.Left})
            Dim c = CType(rows(i + 1), Control)
            c.Anchor = AnchorStyles.Left Or AnchorStyles.Right
            t.Controls.Add(c)
        Next
        Dim p As New TabPage(title)
        p.Controls.Add(t)
        tabs.TabPages.Add(p)
    End Sub

    Private Shared Function Flow(ParamArray items As Control()) As FlowLayoutPanel
        ' Groups several controls into a single cell of a Page row.
        Dim f As New FlowLayoutPanel With {.AutoSize = True, .Dock = DockStyle.Top}
        f.Controls.AddRange(items)
        Return f
    End Function

    Private Sub Log(msg As String)
        txtLog.AppendText(msg & vbCrLf)
    End Sub

    Private ReadOnly Property Sheet As Excel.Worksheet
        Get
            Dim wb = Globals.ThisAddIn.Application.ActiveWorkbook
            If wb Is Nothing OrElse cboSheet.SelectedItem Is Nothing Then Return Nothing
            ' The sheet is looked up by name in the workbook that is active now. This returns
            ' Nothing with no workbook or no selection.
            Return CType(wb.Worksheets(cboSheet.SelectedItem), Excel.Worksheet)
        End Get
    End Property

    ''' <summary>The header names of the chosen sheet and row go to the column lists.</summary>
    Private Sub LoadHeaders() Handles cboSheet.SelectedIndexChanged, numHeader.ValueChanged
        Dim ws = Sheet
        If ws Is Nothing Then Return
        Dim names As New List(Of String)
        ' Only columns inside UsedRange are scanned. For example, a range starting at column 3
        ' with 4 columns reads columns 3 to 6 of the header row.
        Dim used = ws.UsedRange
        For c = used.Column To used.Column + used.Columns.Count - 1
            ' The displayed cell text is used and trimmed; blank headers are skipped.
            Dim h = CStr(CType(ws.Cells(CInt(numHeader.Value), c), Excel.Range).Text).Trim()
            If h <> "" Then names.Add(h)
        Next
        ' All three column lists get the same header names.
        For Each cbo In {cboEmailCol, cboStatusCol, cboAttachCol}
            cbo.Items.Clear()
            cbo.Items.AddRange(names.ToArray())
        Next
        ' Guesses the email column as the first header containing "mail" in any case; otherwise
        ' the box is left blank.
        cboEmailCol.Text = If(names.FirstOrDefault(Function(n) n.ToLower().Contains("mail")), "")
        ' If no header matches, the default "Trạng thái" is used, and btnSend_Click then creates a
        ' column with that name.
        cboStatusCol.Text = If(names.FirstOrDefault(Function(n) n.ToLower().Contains("trạng thái") OrElse n.ToLower().Contains("status")), "Trạng thái")
    End Sub

    Private Sub FillProfiles()
        cboProfile.Items.Clear()
        ' Names are deduplicated, so a saved profile with a preset's name hides that preset.
        For Each p In _store.Profiles.Concat(EmailConfigHelper.GetPresets())
            If Not cboProfile.Items.Contains(p.ProfileName) Then cboProfile.Items.Add(p.ProfileName)
        Next
    End Sub

    Private Sub cboProfile_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboProfile.SelectedIndexChanged
        Dim name = CStr(cboProfile.SelectedItem)
        ' The saved store is searched before the presets, so a saved profile wins over a preset
        ' with the same name.
        Dim p = If(EmailConfigHelper.FindProfile(_store, name), EmailConfigHelper.GetPresets().FirstOrDefault(Function(x) x.ProfileName = name))
        If p Is Nothing Then Return
        txtHost.Text = p.Host
        numPort.Value = p.Port
        chkSsl.Checked = p.EnableSsl
        txtUser.Text = p.Username
        txtPassword.Text = p.GetPassword()
        txtFrom.Text = p.FromAddress
        txtDisplay.Text = p.DisplayName
        numDelay.Value = p.DelaySeconds
        numRetries.Value = p.MaxRetries
    End Sub

    Private Function GetProfile() As SmtpProfile
        ' Built from what is on screen, not from the store, so unsaved edits apply to the
        ' connection test and to sending.
        Dim p As New SmtpProfile With {.ProfileName = cboProfile.Text.Trim(), .Host = txtHost.Text.Trim(), .Port = CInt(numPort.Value),
            .EnableSsl = chkSsl.Checked, .Username = txtUser.Text.Trim(), .FromAddress = txtFrom.Text.Trim(),
            .DisplayName = txtDisplay.Text.Trim(), .DelaySeconds = CInt(numDelay.Value), .MaxRetries = CInt(numRetries.Value)}
        p.SetPassword(txtPassword.Text)
        Return p
    End Function

    Private Function GetOptions() As BatchOptions
        ' A snapshot of the form's options taken at send or preview time. Outlook is used only
        ' when its radio button is checked; otherwise SMTP.
        Return New BatchOptions With {
            .Method = If(rdoOutlook.Checked, SendMethod.OutlookCom, SendMethod.Smtp),
            .DelaySeconds = CInt(numDelay.Value), .MaxRetries = CInt(numRetries.Value),
            .OnlyUnsent = chkOnlyUnsent.Checked, .StatusColumnName = cboStatusCol.Text.Trim(),
            .SaveDraftOnly = chkDraft.Checked, .StaticAttachments = lstStatic.Items.Cast(Of String)().ToList(),
            .AttachMode = CType(cboAttachMode.SelectedIndex, AttachmentMode), .AttachmentFolder = txtFolder.Text.Trim(),
            .AttachmentPattern = txtPattern.Text, .AttachAllInFolder = chkAttachAll.Checked,
            .AttachmentColumnName = cboAttachCol.Text.Trim()}
    End Function

    Private Function ReadRows() As Boolean
        _ws = Sheet
        ' Rows are re-read on every preview and every send, so edits on the sheet are picked up.
        _rows = EmailBatchEngine.ReadRows(_ws, CInt(numHeader.Value), cboEmailCol.Text.Trim(), cboStatusCol.Text.Trim())
        If _rows.Count = 0 Then Helper.BaoLoi("Không có dòng nào có email trong cột """ & cboEmailCol.Text & """.")
        Return _rows.Count > 0
    End Function

    Private Function Template() As EmailTemplate
        Return New EmailTemplate With {.Subject = txtSubject.Text, .BodyHtml = txtBody.Text}
    End Function

    Private Sub btnPreview_Click(sender As Object, e As EventArgs) Handles btnPreview.Click
        If Not ReadRows() Then Return
        ' The preview shows only the first row that has an email.
        Dim row = _rows(0)
        Dim t = Template()
        Dim warnings As List(Of String) = Nothing
        ' PreviewResolve fills warnings, and the loop below adds more to the same list.
        Dim files = AttachmentResolver.PreviewResolve(GetOptions(), row.Data, warnings)
        ' Placeholder names are matched case-insensitively. For example, {ten} with a column "TEN"
        ' gives no warning, while a placeholder with no matching column does.
        For Each n In t.PlaceholderNames.Where(Function(x) Not row.Data.Keys.Any(Function(k) String.Equals(k, x, StringComparison.OrdinalIgnoreCase)))
            warnings.Add("Không có cột {" & n & "}")
        Next
        txtPreview.Text = $"{_rows.Count} dòng. Đến: {row.ToAddress}{vbCrLf}Tiêu đề: {t.RenderSubject(row.Data)}{vbCrLf}{vbCrLf}" &
            t.RenderBody(row.Data) & vbCrLf & vbCrLf & "Đính kèm: " & String.Join("; ", files) &
            String.Concat(warnings.Select(Function(w) vbCrLf & "⚠ " & w))
    End Sub

    Private Sub btnAddFile_Click(sender As Object, e As EventArgs) Handles btnAddFile.Click
        Using d As New OpenFileDialog With {.Multiselect = True}
            ' Files are appended as picked, and duplicates are not filtered.
            If d.ShowDialog(Me) = DialogResult.OK Then lstStatic.Items.AddRange(d.FileNames)
        End Using
    End Sub

    Private Sub btnRemoveFile_Click(sender As Object, e As EventArgs) Handles btnRemoveFile.Click
        ' Removes only the selected file; nothing happens when none is selected.
        If lstStatic.SelectedIndex >= 0 Then lstStatic.Items.RemoveAt(lstStatic.SelectedIndex)
    End Sub

    Private Sub btnFolder_Click(sender As Object, e As EventArgs) Handles btnFolder.Click
        Using d As New FolderBrowserDialog With {.SelectedPath = txtFolder.Text}
            If d.ShowDialog(Me) = DialogResult.OK Then txtFolder.Text = d.SelectedPath
        End Using
    End Sub

    Private Sub btnTest_Click(sender As Object, e As EventArgs) Handles btnTest.Click
        ' Tests the fields currently on screen. On success, the message reports a test mail sent
        ' to the From address.
        Dim r = EmailSender.TestSmtpConnection(GetProfile())
        Log(If(r.Success, "✅ Kết nối SMTP thành công, đã gửi thư thử tới " & txtFrom.Text, "❌ " & r.ErrorMessage))
    End Sub

    ''' <summary>Saved under the name in the profile box, the password protected as SmtpProfile does.</summary>
    Private Sub btnSaveProfile_Click(sender As Object, e As EventArgs) Handles btnSaveProfile.Click
        Dim p = GetProfile()
        ' Saving under an existing name replaces that profile; a new name adds one. The match is
        ' case-sensitive.
        _store.Profiles.RemoveAll(Function(x) x.ProfileName = p.ProfileName)
        _store.Profiles.Add(p)
        _store.LastUsedProfileName = p.ProfileName
        EmailConfigHelper.SaveStore(_store)
        ' The list is refilled so a newly saved name appears in it.
        FillProfiles()
        Log("Đã lưu hồ sơ " & p.ProfileName)
    End Sub

    Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        ' A second send is ignored while a batch runs. ReadRows also refreshes _ws and _rows for
        ' the event handlers.
        If Engine.IsRunning OrElse Not ReadRows() Then Return
        Dim options = GetOptions()
        Dim header = CInt(numHeader.Value)
        _statusCol = EmailLogHelper.FindColumnIndex(_ws, header, options.StatusColumnName)
        ' 0 is treated as "not found". An empty status name leaves it at 0 and nothing is created.
        If _statusCol = 0 AndAlso options.StatusColumnName <> "" Then
            ' A status column not yet on the sheet gets its header after the used columns.
            _statusCol = _ws.UsedRange.Column + _ws.UsedRange.Columns.Count
            CType(_ws.Cells(header, _statusCol), Excel.Range).Value = options.StatusColumnName
        End If
        progress.Value = 0
        btnSend.Enabled = False
        btnCancel.Enabled = True
        Log($"Bắt đầu gửi {_rows.Count} dòng qua {If(rdoOutlook.Checked, "Outlook", "SMTP")}...")
        ' The template, profile and options are rebuilt from the form here; the engine reports
        ' back only through events.
        Engine.StartBatch(_rows, Template(), GetProfile(), options)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Engine.Cancel()
        Log("Đang hủy...")
    End Sub

    Private Sub Engine_ProgressChanged(args As BatchProgressArgs) Handles Engine.ProgressChanged
        ' Integer percent: 3 of 8 gives 300 \ 8 = 37.
        progress.Value = args.Current * 100 \ args.Total
        lblProgress.Text = $"{args.Current}/{args.Total}  ✅ {args.SentCount}  ❌ {args.FailedCount}  ⏭️ {args.SkippedCount}"
        ' Each row's status is written to the sheet as soon as that row is reported.
        EmailLogHelper.WriteStatusToExcel(_ws, args.Row, _statusCol)
        Log(args.Row.ToAddress & ": " & EmailLogHelper.StatusText(args.Row.Status, args.Row.ErrorMessage) &
            String.Concat(args.Row.AttachmentWarnings.Select(Function(w) " ⚠ " & w)))
    End Sub

    Private Sub Engine_LogMessage(msg As String, isError As Boolean) Handles Engine.LogMessage
        Log(If(isError, "❌ ", "") & msg)
    End Sub

    Private Sub Engine_BatchCompleted(sentCount As Integer, failedCount As Integer, skippedCount As Integer) Handles Engine.BatchCompleted
        ' All rows read for the batch are written to the log sheet of the workbook that owns _ws.
        EmailLogHelper.WriteLogSheet(CType(_ws.Parent, Excel.Workbook), _rows)
        lblProgress.Text = EmailLogHelper.SummaryText(_rows)
        Log(lblProgress.Text)
        ' Buttons are swapped back only here, once the engine reports completion.
        btnSend.Enabled = True
        btnCancel.Enabled = False
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Closing the window stops any running batch.
        Engine.Cancel()
        ' Clearing the field lets Instance build a fresh form next time.
        If ReferenceEquals(_instance, Me) Then _instance = Nothing
        MyBase.OnFormClosed(e)
    End Sub
End Class
