Imports System.IO

''' <summary>
''' Print KCS: the records found by the condition column as a tree (record, then its checklist
''' sheets), what is printed (PrintScope), a preview of the selected record or sheet (HTML in the
''' WebView2, or the record's PDF), and the export of the checked records (RunBatchProcess, merged
''' when asked).
''' </summary>
Friend Class Frm_KCS2_Preview
    Inherits Form

    ''' <summary>
    ''' The records behind the tree, one parent node each. PreviewPdf may store a generated PDF path
    ''' in an item's FilePath, and OnFormClosed passes the whole list to CleanupItemPreviewFiles.
    ''' </summary>
    Private ReadOnly _items As List(Of PreviewItem)
    Private ReadOnly _config As ConfigData
    ''' <summary>
    ''' Maps each preview key (record code, sheet, scope) to a file that was already rendered. It is
    ''' cleared when the form closes.
    ''' </summary>
    Private ReadOnly _cache As New KCS2PreviewFileCache()
    ''' <summary>
    ''' This guard is true while BuildTree fills the tree or Tree_AfterCheck cascades checks. While
    ''' it is set, Tree_BeforeCheck does not lock checks and Tree_AfterCheck does not react, so
    ''' programmatic checks pass through and do not recurse.
    ''' </summary>
    Private _building As Boolean

    ''' <summary>
    ''' Level-0 nodes carry a PreviewItem in Tag, and level-1 nodes carry the sheet name as a
    ''' String. ShowSelected and the helper functions read the tree through these tags.
    ''' </summary>
    Friend ReadOnly tvItems As New TreeView With {.CheckBoxes = True, .HideSelection = False, .Dock = DockStyle.Left, .Width = 330}
    Friend ReadOnly cboScope As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 190}
    Friend ReadOnly chkCode As New CheckBox With {.Text = "Mã", .Checked = True, .AutoSize = True}
    Friend ReadOnly chkName As New CheckBox With {.Text = "Tên", .Checked = True, .AutoSize = True}
    Friend ReadOnly chkDate As New CheckBox With {.Text = "Ngày", .Checked = True, .AutoSize = True}
    ''' <summary>
    ''' Only read at export time, where it is passed as the merge flag to RunBatchProcess.
    ''' </summary>
    Friend ReadOnly chkMerge As New CheckBox With {.Text = "Gộp PDF", .AutoSize = True}
    Friend ReadOnly lblCount As New Label With {.AutoSize = True}
    Friend ReadOnly btnPreview As New Button With {.Text = "Xem PDF", .AutoSize = True}
    Friend ReadOnly btnExport As New Button With {.Text = "Xuất PDF", .AutoSize = True}
    Friend ReadOnly webPreview As New Microsoft.Web.WebView2.WinForms.WebView2 With {.Dock = DockStyle.Fill}

    Public Sub New(items As List(Of PreviewItem), config As ConfigData)
        _items = items
        _config = config
        Text = "Print KCS — " & items.Count & " hồ sơ"
        Size = New Size(980, 620)
        StartPosition = FormStartPosition.CenterScreen

        ' The numbers of PrintScope, in its order.
        cboScope.Items.AddRange({"Tất cả", "Chỉ " & config.Sheet2, "Chỉ " & config.Sheet3, "Chỉ checklist"})
        ' The index is set before any handler is attached below, so this default scope ("Tất cả",
        ' value 0) does not trigger a rebuild.
        cboScope.SelectedIndex = 0

        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        bar.Controls.AddRange({cboScope, chkCode, chkName, chkDate, chkMerge, btnPreview, btnExport, lblCount})
        ' Docking runs in reverse add order: the bar added last takes the top, the tree takes the
        ' left, and the WebView2 added first fills what remains.
        Controls.Add(webPreview)
        Controls.Add(tvItems)
        Controls.Add(bar)

        ' The label checkboxes change child node text, so they rebuild the tree. CaptureCheckState
        ' keeps the user's checks across the rebuild.
        AddHandler cboScope.SelectedIndexChanged, Sub() BuildTree()
        For Each chk In {chkCode, chkName, chkDate}
            AddHandler chk.CheckedChanged, Sub() BuildTree()
        Next
        ' BeforeCheck can veto a sheet check; AfterCheck then propagates the checks that were
        ' accepted.
        AddHandler tvItems.BeforeCheck, AddressOf Tree_BeforeCheck
        AddHandler tvItems.AfterCheck, AddressOf Tree_AfterCheck
        AddHandler tvItems.AfterSelect, Sub(s, e) ShowSelected()
        AddHandler btnPreview.Click, Sub() PreviewPdf()
        AddHandler btnExport.Click, Sub() ExportChecked()
        ' ShowHtmlPreview navigates once the WebView2 is initialized; the window starts that.
        AddHandler Load, Sub() webPreview.EnsureCoreWebView2Async()
        ' First build: the tree is empty, so hadNodes is False and every check takes its default
        ' value.
        BuildTree()
    End Sub

    ''' <summary>
    ''' The combo index is cast straight to the enum. For example, index 1 (the Sheet2 entry) yields
    ''' PrintScope value 1.
    ''' </summary>
    Friend ReadOnly Property Scope As KcsExportService.PrintScope
        Get
            Return CType(cboScope.SelectedIndex, KcsExportService.PrintScope)
        End Get
    End Property

    ''' <summary>Builds (or rebuilds) the tree; a rebuild keeps each node's check.</summary>
    Private Sub BuildTree()
        ' This tells GetRestoredCheck whether this is a first build, with nothing captured, or a
        ' rebuild with saved checks.
        Dim hadNodes = tvItems.Nodes.Count > 0
        ' The check state must be captured before Nodes.Clear discards the nodes.
        Dim state = KCS2PreviewHelper.CaptureCheckState(tvItems)
        _building = True
        tvItems.BeginUpdate()
        tvItems.Nodes.Clear()
        For Each item In _items
            Dim parentNode = tvItems.Nodes.Add(KCS2PreviewHelper.BuildParentNodeText(item))
            parentNode.Tag = item
            ' A record defaults to checked when no saved state exists for its code.
            parentNode.Checked = KCS2PreviewHelper.GetRestoredCheck(state, item.Code, True, hadNodes)
            ' A record with no SheetNames list gets no child nodes.
            For Each sheetName In If(item.SheetNames, New List(Of String))
                Dim child = parentNode.Nodes.Add(KCS2PreviewHelper.BuildChildNodeText(item, sheetName, chkCode.Checked, chkName.Checked, chkDate.Checked))
                child.Tag = sheetName
                ' The child key combines the record code and the sheet name. When nothing is saved
                ' for that key, the child inherits its parent's check.
                child.Checked = KCS2PreviewHelper.GetRestoredCheck(state, KCS2PreviewHelper.BuildChildCheckKey(item.Code, sheetName), parentNode.Checked, hadNodes)
            Next
        Next
        tvItems.ExpandAll()
        tvItems.EndUpdate()
        _building = False
        UpdateCount()
    End Sub

    Private Sub UpdateCount()
        lblCount.Text = KCS2PreviewHelper.CountSelection(tvItems, 0, 0)
    End Sub

    ''' <summary>Printing only Sheet2 or Sheet3 locks the checklist checks.</summary>
    Private Sub Tree_BeforeCheck(sender As Object, e As TreeViewCancelEventArgs)
        ' Only sheet nodes (level 1) are locked. Record checks still work, and because their
        ' cascade runs with _building set, it still reaches the locked sheets.
        If Not _building AndAlso e.Node.Level = 1 AndAlso KCS2PreviewHelper.IsChecklistSelectionLocked(Scope) Then e.Cancel = True
    End Sub

    ''' <summary>A record's check carries to its sheets; checking a sheet checks its record.</summary>
    Private Sub Tree_AfterCheck(sender As Object, e As TreeViewEventArgs)
        If _building Then Return
        ' Setting child.Checked or Parent.Checked raises AfterCheck again. The flag stops that
        ' re-entry and prevents a parent/child ping-pong.
        _building = True
        If e.Node.Level = 0 Then
            For Each child As TreeNode In e.Node.Nodes
                child.Checked = e.Node.Checked
            Next
        ElseIf e.Node.Checked Then
            ' This parent check does not cascade back down, because _building is set. The record's
            ' other sheets keep their own checks.
            e.Node.Parent.Checked = True
        End If
        _building = False
        UpdateCount()
    End Sub

    ''' <summary>The selected record (its scope's sheet) or sheet as HTML, made once per key.</summary>
    Private Sub ShowSelected()
        Dim item As PreviewItem = Nothing
        Dim sheetName As String = ""
        ' If the selected node cannot be resolved to a record and sheet, nothing is shown.
        If Not KCS2PreviewHelper.TryResolvePreviewTarget(tvItems.SelectedNode, item, sheetName) Then Return
        ' The scope is part of the key, so the same record or sheet previewed under another scope
        ' is rendered and cached separately.
        Dim key = KCS2PreviewHelper.BuildPreviewCacheKey(item.Code, sheetName, Scope)
        Dim cached As String = Nothing
        ' On a cache hit, the saved file is navigated to directly and nothing is rendered again.
        If _cache.TryGetExistingPath(key, cached) Then
            webPreview.Source = New Uri(cached)
            Return
        End If
        Cursor = Cursors.WaitCursor
        Try
            ' ShowHtmlPreview navigates the WebView2 itself. Its returned path is stored under the
            ' key for later hits.
            _cache.Save(key, KcsExportService.ShowHtmlPreview(item, _config, webPreview, sheetName, Scope))
        Finally
            ' The cursor is restored even if rendering throws.
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>The selected record's sheets as one temporary PDF, opened in the PDF viewer.</summary>
    Private Sub PreviewPdf()
        Dim item As PreviewItem = Nothing
        ' Only the record matters here; any sheet selected under it is ignored.
        If Not KCS2PreviewHelper.TryResolvePreviewTarget(tvItems.SelectedNode, item, "") Then
            MessageBox.Show("Chọn một hồ sơ để xem.", "Print KCS")
            Return
        End If
        ' An existing file is reused. Otherwise a temporary PDF is created and stored back on the
        ' item, so the next click reuses it.
        If Not File.Exists(item.FilePath) Then item.FilePath = KcsExportService.CreateTempPreviewPDF(item, _config)
        ' An empty path means the temporary PDF could not be created.
        If String.IsNullOrEmpty(item.FilePath) Then
            MessageBox.Show("Không tạo được file PDF xem trước.", "Print KCS")
            Return
        End If
        Try
            Process.Start(item.FilePath)
        Catch ex As Exception
            ' If the viewer cannot be started, the file path is shown instead.
            MessageBox.Show(item.FilePath, "Print KCS")
        End Try
    End Sub

    Private Sub ExportChecked()
        Dim selected = KCS2PreviewHelper.CollectSelectedExportItems(tvItems, Scope)
        ' The "only checklist" scope also requires at least one checklist sheet to be checked, not
        ' just a checked record.
        If selected.Count = 0 OrElse (Scope = KcsExportService.PrintScope.OnlyChecklist AndAlso Not KCS2PreviewHelper.HasAnyCheckedChecklist(selected)) Then
            MessageBox.Show("Chưa chọn hồ sơ nào để xuất.", "Print KCS")
            Return
        End If
        KcsExportService.RunBatchProcess(selected, _config, chkMerge.Checked, Scope)
        ' When the form was shown with ShowDialog, this closes it with OK after the export.
        DialogResult = DialogResult.OK
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' Rendered HTML previews and per-item preview files are cleaned up when the window closes.
        _cache.Clear()
        KCS2PreviewHelper.CleanupItemPreviewFiles(_items)
        MyBase.OnFormClosed(e)
    End Sub
End Class
