' The start program (stand-in for Excel's window): the add-in's ribbon, the active sheet in a grid, sheet tabs,
' task panes, status bar, File menu. Everything goes through the Excel stand-in's object model.
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms
Imports Microsoft.Office.Tools
Imports Microsoft.Office.Tools.Ribbon
Imports Excel = Microsoft.Office.Interop.Excel

Public Class HostForm
    Inherits Form

    Private Const RowsH As Integer = 78 ' three regular ribbon rows

    Private ReadOnly _app As Excel.Application
    Private ReadOnly _loader As AddInLoader
    Private ReadOnly _grid As New DataGridView()
    Private ReadOnly _sheetTabs As New ToolStrip() With {.Dock = DockStyle.Bottom, .GripStyle = ToolStripGripStyle.Hidden}
    Private ReadOnly _status As New ToolStripStatusLabel()
    Private ReadOnly _panes As New Panel() With {.Dock = DockStyle.Right, .Visible = False}
    Private ReadOnly _timer As New Timer() With {.Interval = 400}
    ' Each ribbon control with the item that shows it; Enabled, label, image and combo items follow it.
    Private ReadOnly _items As New List(Of KeyValuePair(Of RibbonControl, ToolStripItem))
    Private _sheet As Excel.Worksheet
    Private _sheetKey As String = ""
    Private _paneKey As String = ""
    Private _syncing As Boolean

    Public Sub New(app As Excel.Application, loader As AddInLoader)
        _app = app
        _loader = loader
        Size = New Size(1280, 800)
        _grid.Dock = DockStyle.Fill
        _grid.VirtualMode = True
        _grid.AllowUserToAddRows = False
        _grid.AllowUserToDeleteRows = False
        _grid.RowHeadersWidth = 56
        AddHandler _grid.CellValueNeeded, AddressOf Grid_CellValueNeeded
        AddHandler _grid.CellValuePushed, AddressOf Grid_CellValuePushed
        AddHandler _grid.EditingControlShowing, AddressOf Grid_EditingControlShowing
        AddHandler _grid.SelectionChanged, AddressOf Grid_SelectionChanged
        AddHandler _grid.RowPostPaint, AddressOf Grid_RowPostPaint

        Dim ribbon As New TabControl() With {.Dock = DockStyle.Top, .Height = RowsH + 72}
        For Each r In loader.Ribbons
            For Each t In r.Tabs
                Dim page As New TabPage(t.Label) With {.AutoScroll = True}
                Dim x = 2
                For Each g In t.Groups
                    Dim box = BuildGroup(g)
                    box.Location = New Point(x, 2)
                    page.Controls.Add(box)
                    x += box.Width + 2
                Next
                ribbon.TabPages.Add(page)
            Next
        Next

        Dim menu As New MenuStrip()
        Dim file As New ToolStripMenuItem("File")
        file.DropDownItems.Add("Open...", Nothing, Sub() Act(AddressOf OpenWorkbook))
        file.DropDownItems.Add("Save", Nothing, Sub() Act(AddressOf Save))
        file.DropDownItems.Add("Save As...", Nothing, Sub() Act(Sub() SaveAs()))
        file.DropDownItems.Add("Exit", Nothing, Sub() Close())
        Dim windows As New ToolStripMenuItem("Window")
        AddHandler windows.DropDownOpening, Sub()
                                                windows.DropDownItems.Clear()
                                                For Each wb As Excel.Workbook In _app.Workbooks
                                                    Dim w = wb
                                                    windows.DropDownItems.Add(w.Name, Nothing, Sub() Act(AddressOf w.Activate))
                                                Next
                                            End Sub
        windows.DropDownItems.Add("")
        menu.Items.AddRange({file, windows})
        Dim statusStrip As New StatusStrip()
        statusStrip.Items.Add(_status)

        ' Docking follows the reverse order of adding: menu, ribbon, status, sheet tabs, panes, then the grid fills.
        Controls.AddRange({_grid, _panes, _sheetTabs, statusStrip, ribbon, menu})
        MainMenuStrip = menu
        ' The window follows the add-in by polling. Changes to ribbon controls, the status bar,
        ' sheets or task panes show after an action or at the next 400 ms tick, not at once as in
        ' Excel, and never while a cell is being edited.
        AddHandler _timer.Tick, Sub() If Not _grid.IsCurrentCellInEditMode Then RefreshAll()
        RefreshAll()
        _timer.Start()
    End Sub

    ' ---- ribbon ----

    ''' <summary>A group: its controls in columns of three rows (a large control or separator takes a column), its label below.</summary>
    Private Function BuildGroup(g As RibbonGroup) As Control
        Dim box As New Panel() With {.BorderStyle = BorderStyle.FixedSingle}
        Dim x = 2, y = 0, colW = 0
        For Each c In g.Items
            Dim ctl = BuildControl(c)
            Dim whole = c.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge OrElse TypeOf c Is RibbonSeparator
            If y > 0 AndAlso (whole OrElse y + ctl.Height > RowsH) Then
                x += colW + 2
                y = 0
                colW = 0
            End If
            ctl.Location = New Point(x, y)
            box.Controls.Add(ctl)
            colW = Math.Max(colW, ctl.Width)
            y += If(whole, RowsH, ctl.Height)
        Next
        Dim label As New Label() With {.Text = g.Label, .Dock = DockStyle.Bottom, .Height = 16, .TextAlign = ContentAlignment.MiddleCenter, .ForeColor = Color.DimGray}
        box.Controls.Add(label)
        box.Size = New Size(Math.Max(x + colW + 4, TextRenderer.MeasureText(If(g.Label, ""), label.Font).Width + 8), RowsH + 20)
        Return box
    End Function

    Private Function BuildControl(c As RibbonControl) As Control
        If TypeOf c Is RibbonSeparator Then Return New Label() With {.BorderStyle = BorderStyle.Fixed3D, .Size = New Size(2, RowsH - 4)}
        Dim strip As New ToolStrip() With {.GripStyle = ToolStripGripStyle.Hidden, .Dock = DockStyle.None, .AutoSize = True,
            .CanOverflow = False, .RenderMode = ToolStripRenderMode.System, .Padding = Padding.Empty}
        Dim cb = TryCast(c, RibbonComboBox)
        If cb IsNot Nothing Then
            Dim box As New ToolStripComboBox() With {.DropDownStyle = ComboBoxStyle.DropDown, .Width = 140}
            AddHandler box.TextChanged, Sub() If Not _syncing Then cb.Text = box.Text
            If Not String.IsNullOrEmpty(c.Label) Then strip.Items.Add(New ToolStripLabel(c.Label))
            strip.Items.Add(box)
            _items.Add(New KeyValuePair(Of RibbonControl, ToolStripItem)(c, box))
        Else
            Dim item = BuildItem(c, False)
            If c.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge Then
                strip.ImageScalingSize = New Size(32, 32)
                item.TextImageRelation = TextImageRelation.ImageAboveText
                strip.Items.Add(item)
                strip.AutoSize = False
                strip.Size = New Size(strip.PreferredSize.Width, RowsH)
                Return strip
            End If
            strip.Items.Add(item)
        End If
        strip.Size = strip.PreferredSize
        Return strip
    End Function

    ''' <summary>Button, menu or split button as a tool strip item (menu entries when inside a menu); a click raises the control's Click.</summary>
    Private Function BuildItem(c As RibbonControl, inMenu As Boolean) As ToolStripItem
        Dim item As ToolStripItem
        If TypeOf c Is RibbonSeparator Then
            item = New ToolStripSeparator()
        ElseIf TypeOf c Is RibbonMenu OrElse TypeOf c Is RibbonSplitButton Then
            Dim split = TryCast(c, RibbonSplitButton)
            Dim d As ToolStripDropDownItem
            If inMenu Then
                d = New ToolStripMenuItem()
            ElseIf split IsNot Nothing Then
                Dim sb As New ToolStripSplitButton()
                AddHandler sb.ButtonClick, Sub() Act(AddressOf split.PerformClick)
                d = sb
            Else
                d = New ToolStripDropDownButton()
            End If
            For Each s In If(split IsNot Nothing, split.Items, CType(c, RibbonMenu).Items)
                d.DropDownItems.Add(BuildItem(s, True))
            Next
            item = d
        Else
            Dim b = CType(c, RibbonButton)
            item = If(inMenu, New ToolStripMenuItem(), CType(New ToolStripButton(), ToolStripItem))
            AddHandler item.Click, Sub() Act(AddressOf b.PerformClick)
        End If
        item.ToolTipText = If(c.SuperTip, c.ScreenTip)
        item.Text = c.Label
        item.Image = If(c.ShowImage, c.Image, Nothing)
        _items.Add(New KeyValuePair(Of RibbonControl, ToolStripItem)(c, item))
        Return item
    End Function

    Private Sub SyncRibbon()
        For Each p In _items
            p.Value.Enabled = p.Key.Enabled
            Dim cb = TryCast(p.Key, RibbonComboBox)
            If cb Is Nothing Then
                If TypeOf p.Value Is ToolStripSeparator Then Continue For
                p.Value.Text = p.Key.Label
                Dim img = If(p.Key.ShowImage, p.Key.Image, Nothing)
                If p.Value.Image IsNot img Then p.Value.Image = img
                Continue For
            End If
            Dim box = CType(p.Value, ToolStripComboBox)
            Dim labels = cb.Items.Select(Function(i) If(i.Label, "")).ToArray()
            If Not labels.SequenceEqual(box.Items.Cast(Of Object).Select(Function(o) CStr(o))) Then
                box.Items.Clear()
                box.Items.AddRange(labels)
            End If
            If Not box.Focused AndAlso box.Text <> If(cb.Text, "") Then box.Text = If(cb.Text, "")
        Next
    End Sub

    ''' <summary>Runs a ribbon or menu action; an error shows as a message. Then the window follows what changed.</summary>
    Private Sub Act(a As Action)
        Try
            a()
        Catch ex As Exception
            MessageBox.Show(ex.ToString(), "ExcelHost", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        RefreshAll()
    End Sub

    ' ---- sheet, tabs, panes, status ----

    Private Sub RefreshAll()
        _syncing = True
        Try
            SyncRibbon()
            SyncSheet()
            SyncPanes()
            Dim sb = _app.StatusBar
            _status.Text = If(TypeOf sb Is Boolean, "Ready", CStr(sb))
            _grid.Invalidate()
        Finally
            _syncing = False
        End Try
    End Sub

    ''' <summary>Follows the active sheet: tabs of the visible sheets, grid size from the used range.</summary>
    Private Sub SyncSheet()
        Dim wb = _app.ActiveWorkbook
        _sheet = If(wb Is Nothing, Nothing, TryCast(wb.ActiveSheet, Excel.Worksheet))
        Text = If(wb Is Nothing, "", wb.Name & " - ") & "Excel"
        Dim names As New List(Of String)
        If wb IsNot Nothing Then
            For Each ws As Excel.Worksheet In wb.Worksheets
                If ws.Visible = Excel.XlSheetVisibility.xlSheetVisible Then names.Add(ws.Name)
            Next
        End If
        Dim key = If(wb Is Nothing, "", wb.FullName) & "|" & If(_sheet Is Nothing, "", _sheet.Name) & "|" & String.Join("|", names)
        If key <> _sheetKey Then
            _sheetKey = key
            _sheetTabs.Items.Clear()
            For Each n In names
                Dim name = n
                Dim tab As New ToolStripButton(name) With {.Checked = _sheet IsNot Nothing AndAlso _sheet.Name = name}
                AddHandler tab.Click, Sub() Act(Sub() CType(wb.Worksheets(name), Excel.Worksheet).Activate())
                _sheetTabs.Items.Add(tab)
            Next
        End If
        If _sheet Is Nothing Then
            _grid.RowCount = 0
            Return
        End If
        Dim used = _sheet.UsedRange
        ' Only the used range plus a margin is shown, at least 100 rows and 26 columns, whereas
        ' Excel's grid always spans all 1,048,576 rows and 16,384 columns.
        Dim rows = Math.Max(100, used.Row + used.Rows.Count + 20)
        Dim cols = Math.Max(26, used.Column + used.Columns.Count + 5)
        If _grid.ColumnCount <> cols Then
            _grid.ColumnCount = cols
            For i = 0 To cols - 1
                _grid.Columns(i).HeaderText = ColumnName(i + 1)
                _grid.Columns(i).SortMode = DataGridViewColumnSortMode.NotSortable
            Next
        End If
        If _grid.RowCount <> rows Then _grid.RowCount = rows
    End Sub

    Private Shared Function ColumnName(n As Integer) As String
        Dim s = ""
        While n > 0
            s = ChrW(AscW("A"c) + (n - 1) Mod 26) & s
            n = (n - 1) \ 26
        End While
        Return s
    End Function

    ''' <summary>Visible task panes docked right of the grid, each with its title.</summary>
    Private Sub SyncPanes()
        Dim shown = _loader.TaskPanes.Where(Function(p) p.Visible).ToList()
        Dim key = String.Join("|", shown.Select(Function(p) p.GetHashCode() & ":" & p.Width))
        If key = _paneKey Then Return
        _paneKey = key
        _panes.Controls.Clear()
        For Each p In shown
            ' Every visible pane docks on the right at its Width, while Office's custom task panes
            ' can also dock left, top or bottom, or float.
            Dim holder As New Panel() With {.Dock = DockStyle.Right, .Width = p.Width}
            p.Control.Dock = DockStyle.Fill
            holder.Controls.Add(p.Control)
            holder.Controls.Add(New Label() With {.Text = p.Title, .Dock = DockStyle.Top, .Height = 20, .Font = New Font(Font, FontStyle.Bold)})
            _panes.Controls.Add(holder)
        Next
        _panes.Width = shown.Sum(Function(p) p.Width)
        _panes.Visible = shown.Count > 0
    End Sub

    ' ---- grid: shows cell text, edits formulas, selects ----

    Private Sub Grid_CellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs)
        If _sheet Is Nothing Then Return
        Try
            ' Cells show their text only, without the fonts, fills, borders and column widths
            ' Excel draws.
            e.Value = _sheet.Cells(e.RowIndex + 1, e.ColumnIndex + 1).Text
        Catch ex As Exception
            e.Value = "#ERR"
        End Try
    End Sub

    ''' <summary>Editing shows the cell's formula (or its value), as Excel's formula bar does.</summary>
    Private Sub Grid_EditingControlShowing(sender As Object, e As DataGridViewEditingControlShowingEventArgs)
        Dim c = _grid.CurrentCell
        e.Control.Text = CStr(_sheet.Cells(c.RowIndex + 1, c.ColumnIndex + 1).Formula)
    End Sub

    ''' <summary>Typed text goes in as Excel's cell entry does: "=..." a formula, a number as a number, empty clears.</summary>
    Private Sub Grid_CellValuePushed(sender As Object, e As DataGridViewCellValueEventArgs)
        Dim cell = _sheet.Cells(e.RowIndex + 1, e.ColumnIndex + 1)
        Dim text = CStr(If(e.Value, ""))
        Dim d As Double
        Act(Sub()
                ' Only empty text, formulas and current-culture numbers are recognized. Dates,
                ' percentages, TRUE/FALSE and a leading apostrophe, which Excel's cell entry
                ' interprets, go to cell.Value unchanged as strings.
                If text = "" Then
                    cell.ClearContents()
                ElseIf text.StartsWith("=") Then
                    cell.Formula = text
                ElseIf Double.TryParse(text, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, d) Then
                    cell.Value = d
                Else
                    cell.Value = text
                End If
            End Sub)
    End Sub

    Private Sub Grid_SelectionChanged(sender As Object, e As EventArgs)
        If _syncing OrElse _sheet Is Nothing OrElse _grid.SelectedCells.Count = 0 Then Return
        Dim cells = _grid.SelectedCells.Cast(Of DataGridViewCell)()
        ' A selection of separate blocks becomes the one rectangle spanning them, where Excel
        ' keeps each area apart.
        Dim r1 = cells.Min(Function(c) c.RowIndex) + 1, c1 = cells.Min(Function(c) c.ColumnIndex) + 1
        Dim r2 = cells.Max(Function(c) c.RowIndex) + 1, c2 = cells.Max(Function(c) c.ColumnIndex) + 1
        Act(Sub() _sheet.Range(_sheet.Cells(r1, c1), _sheet.Cells(r2, c2)).Select())
    End Sub

    Private Sub Grid_RowPostPaint(sender As Object, e As DataGridViewRowPostPaintEventArgs)
        Dim r As New Rectangle(e.RowBounds.Left, e.RowBounds.Top, _grid.RowHeadersWidth, e.RowBounds.Height)
        TextRenderer.DrawText(e.Graphics, (e.RowIndex + 1).ToString(), _grid.Font, r, Color.Black, TextFormatFlags.VerticalCenter Or TextFormatFlags.HorizontalCenter)
    End Sub

    ' ---- File ----

    Private Sub OpenWorkbook()
        Using dlg As New OpenFileDialog() With {.Filter = "Excel workbook (*.xlsx)|*.xlsx|All files|*.*"}
            If dlg.ShowDialog(Me) = DialogResult.OK Then _app.Workbooks.Open(dlg.FileName)
        End Using
    End Sub

    ''' <summary>A workbook never saved (no folder) goes through Save As.</summary>
    Private Sub Save()
        Dim wb = _app.ActiveWorkbook
        If wb Is Nothing Then Return
        If wb.Path = "" Then SaveAs() Else wb.Save()
    End Sub

    Private Sub SaveAs()
        Dim wb = _app.ActiveWorkbook
        If wb Is Nothing Then Return
        Using dlg As New SaveFileDialog() With {.Filter = "Excel workbook (*.xlsx)|*.xlsx", .FileName = wb.Name, .DefaultExt = "xlsx"}
            If dlg.ShowDialog(Me) = DialogResult.OK Then wb.SaveAs(dlg.FileName)
        End Using
    End Sub

    ''' <summary>On close, as Excel: the add-in's Shutdown, then the Application quits (closing workbooks and XLL add-ins).</summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        _timer.Stop()
        Try
            _loader.Shutdown()
        Catch
        End Try
        Try
            _app.Quit()
        Catch
        End Try
        MyBase.OnFormClosing(e)
    End Sub
End Class
