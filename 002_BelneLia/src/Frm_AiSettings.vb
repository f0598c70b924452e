''' <summary>
''' Cấu hình AI: nhà cung cấp, model, địa chỉ API (trống = của nhà cung cấp), API key (lưu mã hóa
''' như AiSettings giữ) và thời gian chờ. Lưu qua AiConfig.
''' </summary>
Friend Class Frm_AiSettings
    Inherits Form

    ''' <summary>
    ''' Loaded once when the form is built. Edits go only into this copy until Save writes it out.
    ''' </summary>
    Private ReadOnly _settings As AiSettings = AiConfig.Load()
    Private ReadOnly cboProvider As New ComboBox With {.Name = "cboProvider", .DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly txtModel As New TextBox With {.Name = "txtModel"}
    Private ReadOnly txtBaseUrl As New TextBox With {.Name = "txtBaseUrl"}
    Private ReadOnly txtApiKey As New TextBox With {.Name = "txtApiKey", .UseSystemPasswordChar = True}
    Private ReadOnly numTimeout As New NumericUpDown With {.Name = "numTimeout", .Minimum = 5, .Maximum = 600}

    Public Sub New()
        Text = "Cấu hình AI"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False : MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(440, 230)
        cboProvider.Items.AddRange({"DeepSeek", "OpenAI"})
        ' A stored provider that is not in the list is added, so the DropDownList can select it
        ' instead of showing an empty box.
        If Not cboProvider.Items.Contains(_settings.Provider) Then cboProvider.Items.Add(_settings.Provider)
        cboProvider.SelectedItem = _settings.Provider
        txtModel.Text = _settings.Model
        txtBaseUrl.Text = _settings.BaseUrl
        txtApiKey.Text = _settings.GetApiKey()
        ' The stored value is clamped because an out-of-range Value would throw. For example, 2
        ' becomes 5 and 900 becomes 600.
        numTimeout.Value = Math.Max(numTimeout.Minimum, Math.Min(numTimeout.Maximum, _settings.TimeoutSeconds))
        Dim y = 12
        ' The rows are 32 px apart, at y = 12, 44, 76, 108 and 140, with labels at x 12 and inputs
        ' at x 130. After the loop y is 172, so the buttons sit at 176.
        For Each row In {Tuple.Create("Nhà cung cấp", CType(cboProvider, Control)), Tuple.Create("Model", CType(txtModel, Control)),
                         Tuple.Create("Địa chỉ API", CType(txtBaseUrl, Control)), Tuple.Create("API key", CType(txtApiKey, Control)),
                         Tuple.Create("Chờ tối đa (giây)", CType(numTimeout, Control))}
            Controls.Add(New Label With {.Text = row.Item1, .Location = New Point(12, y + 3), .AutoSize = True})
            row.Item2.SetBounds(130, y, 295, 23)
            Controls.Add(row.Item2)
            y += 32
        Next
        ' DialogResult OK closes the dialog after the Click handler runs, unless the handler
        ' resets it.
        Dim btnSave As New Button With {.Name = "btnSave", .Text = "Lưu", .DialogResult = DialogResult.OK, .Location = New Point(264, y + 4)}
        Dim btnCancel As New Button With {.Name = "btnCancel", .Text = "Hủy", .DialogResult = DialogResult.Cancel, .Location = New Point(350, y + 4)}
        AddHandler btnSave.Click, AddressOf BtnSave_Click
        Controls.AddRange({btnSave, btnCancel})
        AcceptButton = btnSave : CancelButton = btnCancel
    End Sub

    Private Sub BtnSave_Click(sender As Object, e As EventArgs)
        _settings.Provider = CStr(cboProvider.SelectedItem)
        _settings.Model = txtModel.Text.Trim()
        _settings.BaseUrl = txtBaseUrl.Text.Trim()
        ' The key is stored through SetApiKey, protected as AiSettings keeps it, not as plain
        ' text.
        _settings.SetApiKey(txtApiKey.Text.Trim())
        _settings.TimeoutSeconds = CInt(numTimeout.Value)
        Try
            AiConfig.Save(_settings)
        Catch ex As Exception
            Helper.BaoLoi("Không lưu được cấu hình AI: " & ex.Message)
            ' Setting None keeps the dialog open after a failed save, so the user's input is not
            ' lost.
            DialogResult = DialogResult.None
        End Try
    End Sub
End Class
