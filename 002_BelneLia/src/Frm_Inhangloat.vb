''' <summary>
''' In hàng loạt: the tool for printing records in batches. It lists the records of the active
''' workbook that meet the KCS condition; "Ẩn dòng" puts the selected record's code in Sheet2!I1 and
''' hides its sheets' rows without the marker (telling of a Q19 named-range error), so it can be
''' looked at or printed from Excel; "In" exports the checked records (all sheets), merged when asked.
''' </summary>
Friend Class Frm_Inhangloat
    Inherits Form

    Private Shared _instance As Frm_Inhangloat

    ''' <summary>One window, made again once it was closed.</summary>
    Friend Shared ReadOnly Property Instance As Frm_Inhangloat
        Get
            If _instance Is Nothing OrElse _instance.IsDisposed Then _instance = New Frm_Inhangloat()
            Return _instance
        End Get
    End Property

    Private _config As ConfigData
    Private _items As New List(Of PreviewItem)

    Friend ReadOnly lstItems As New CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True}
    Friend ReadOnly btnLoad As New Button With {.Text = "Tải hồ sơ", .AutoSize = True}
    Friend ReadOnly btnHide As New Button With {.Text = "Ẩn dòng", .AutoSize = True}
    Friend ReadOnly btnPrint As New Button With {.Text = "In", .AutoSize = True}
    Friend ReadOnly chkMerge As New CheckBox With {.Text = "Gộp PDF", .AutoSize = True}

    Private Sub New()
        Text = "In hồ sơ hàng loạt"
        Size = New Size(460, 520)
        StartPosition = FormStartPosition.CenterScreen
        Dim bar As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        bar.Controls.AddRange({btnLoad, btnHide, btnPrint, chkMerge})
        Controls.Add(lstItems)
        Controls.Add(bar)
        AddHandler btnLoad.Click, Sub() LoadItems()
        AddHandler btnHide.Click, Sub() HideSelected()
        AddHandler btnPrint.Click, Sub() PrintChecked()
        AddHandler Shown, Sub() LoadItems()
    End Sub

    ''' <summary>Reads the KCS configuration of the active workbook and lists its records, all checked.</summary>
    Friend Sub LoadItems()
        lstItems.Items.Clear()
        _items = New List(Of PreviewItem)
        Dim wb = Globals.ThisAddIn.Application.ActiveWorkbook
        If WorkbookConfig.Require(wb, "KCS") Is Nothing Then Return
        _config = KcsExportService.LoadConfig(wb)
        If _config Is Nothing Then Return
        _items = KcsExportService.ScanForPreviewItems(_config)
        For Each item In _items
            lstItems.Items.Add(KCS2PreviewHelper.BuildParentNodeText(item), True)
        Next
    End Sub

    Friend Sub HideSelected()
        If lstItems.SelectedIndex < 0 Then
            MessageBox.Show("Chọn một hồ sơ.", Text)
            Return
        End If
        Dim item = _items(lstItems.SelectedIndex)
        Dim app = Globals.ThisAddIn.Application
        Dim wb = _config.SourceWorkbook
        CType(wb.Sheets(_config.Sheet2), Excel.Worksheet).Range("I1").Value = item.Code
        app.Calculate()
        Dim sheets As New List(Of String)(If(item.SheetNames, New List(Of String)))
        For Each sheetName In {_config.Sheet2, _config.Sheet3}
            If _config.SheetListSet.Contains(sheetName) Then sheets.Add(sheetName)
        Next
        KcsExportService.HideRow(app, wb, sheets, _config, item.Code, True)
        Helper.ThongBao("Đã ẩn dòng cho hồ sơ " & item.Code)
    End Sub

    Friend Sub PrintChecked()
        Dim selected = lstItems.CheckedIndices.Cast(Of Integer)().Select(Function(i) _items(i)).ToList()
        If selected.Count = 0 Then
            MessageBox.Show("Chưa chọn hồ sơ nào.", Text)
            Return
        End If
        KcsExportService.RunBatchProcess(selected, _config, chkMerge.Checked, KcsExportService.PrintScope.AllSheets)
    End Sub
End Class
