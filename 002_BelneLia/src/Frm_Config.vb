' Builds and runs a configuration dialog for one Excel workbook that edits two sets of settings
' side by side: the designer-built controls inside TabControlMain, read from and written to a
' config sheet through KCS2ConfigHelper, and a tabbed editor built at run time from
' WorkbookConfig.Settings. On Load, the sheet lists are filled, the saved KCS2 values are applied,
' and InitializeCommonUi then loads WorkbookConfig, creates one editor per setting key into the
' editors dictionary, lays out the five tabs and runs the auto-suggestions. Suggestions fill blank
' or default fields from sheet names and header cells and tint them light yellow; the
' manuallyEdited set records keys the user has touched so later suggestions leave them alone.
' Saving validates the designer controls, captures a new WorkbookConfig from the editors (which
' can throw on bad input), and passes it with a KCS2 snapshot to WorkbookConfig.Save.
Imports Microsoft.Office.Interop

Friend Class Frm_Config
    ''' <summary>
    ''' Loaded in InitializeCommonUi. It supplies the starting editor values, and
    ''' CaptureCommonConfig copies all of its Values first, so keys without an editor still survive
    ''' a save. Its Version being 0 switches some suggestions into overwrite mode.
    ''' </summary>
    Private commonConfig As WorkbookConfig
    ''' <summary>
    ''' Stays Nothing until InitializeCommonUi runs; SelectCommonTab checks for that and does
    ''' nothing before then.
    ''' </summary>
    Private commonTabs As TabControl
    ''' <summary>
    ''' Holds one control per WorkbookConfig.Settings key. The Build*Page methods,
    ''' SuggestConfiguration and CaptureCommonConfig all index it by literal key, so a key that
    ''' Settings does not define throws KeyNotFoundException while the form loads.
    ''' </summary>
    Private ReadOnly editors As New Dictionary(Of String, Control)
    Private ReadOnly columnEditors As New List(Of ComboBox)
    ''' <summary>
    ''' Title of the outer tab to show once the UI is built; it must match a TabPage text exactly.
    ''' </summary>
    Private initialFeature As String
    ''' <summary>
    ''' Keys the user has changed by hand. SuggestSheet, the header-row detection and
    ''' ReloadColumnChoices skip these keys, so an automatic suggestion never overwrites user input.
    ''' </summary>
    Private ReadOnly manuallyEdited As New HashSet(Of String)
    Private suggestionStatus As Label

    ''' <summary>
    ''' Kept in step with txt_pdf, both when the saved folder is loaded and after the folder browser
    ''' returns OK, so callers can read the chosen folder once the dialog closes.
    ''' </summary>
    Public OutputFolderPath As String

    Private ReadOnly App As Excel.Application
    Private ReadOnly wb As Excel.Workbook
    ''' <summary>
    ''' Targets the host application's active workbook; the other constructor throws if there is
    ''' none.
    ''' </summary>
    Public Sub New()
        Me.New(Globals.ThisAddIn.Application.ActiveWorkbook)
    End Sub
    ''' <summary>
    ''' Only stores the workbook and the initial tab title; all data loading and dynamic UI building
    ''' wait for the Load event. A Nothing workbook raises InvalidOperationException after
    ''' InitializeComponent has already run.
    ''' </summary>
    Public Sub New(workbook As Excel.Workbook, Optional feature As String = "Dữ liệu chung")
        InitializeComponent()
        If workbook Is Nothing Then Throw New InvalidOperationException("Không có workbook đang mở.")
        wb = workbook
        App = workbook.Application
        initialFeature = feature
    End Sub
    ''' <summary>
    ''' Must run after LoadSavedConfig: it reuses designer controls that are already filled
    ''' (cbb_list1, txt_title, TabControlMain), overwrites the source sheet and header row with
    ''' WorkbookConfig values, and moves TabControlMain into the KCS tab.
    ''' </summary>
    Private Sub InitializeCommonUi()
        commonConfig = WorkbookConfig.Load(wb)
        Text = "Cấu hình chung — " & wb.Name
        Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Regular)
        MinimumSize = New Drawing.Size(820, 600)
        Size = New Drawing.Size(880, 700)
        BackColor = Drawing.Color.FromArgb(248, 250, 252)

        ' --- Top header bar ---
        Dim headerPanel As New Panel() With {.Dock = DockStyle.Top, .Height = 56, .BackColor = Drawing.Color.White, .Padding = New Padding(16, 8, 16, 8)}
        Dim headerTitle As New Label() With {.Text = "Cấu hình chung", .Font = New Drawing.Font("Segoe UI", 12.0!, Drawing.FontStyle.Bold), .ForeColor = Drawing.Color.FromArgb(15, 23, 42), .AutoSize = True, .Location = New Drawing.Point(16, 7)}
        Dim headerInfo As New Label() With {.Text = "Thiết lập thông số làm việc cho workbook: " & wb.Name, .Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Regular), .ForeColor = Drawing.Color.FromArgb(100, 116, 139), .AutoSize = True, .Location = New Drawing.Point(17, 30)}
        Dim headerSeparatorLine As New Panel() With {.Dock = DockStyle.Bottom, .Height = 1, .BackColor = Drawing.Color.FromArgb(226, 232, 240)}
        headerPanel.Controls.Add(headerTitle)
        headerPanel.Controls.Add(headerInfo)
        headerPanel.Controls.Add(headerSeparatorLine)

        ' --- Update Bottom Panel & Buttons styling ---
        PanelBottom.Height = 50
        PanelBottom.BackColor = Drawing.Color.FromArgb(248, 250, 252)
        Dim bottomTopLine As New Panel() With {.Dock = DockStyle.Top, .Height = 1, .BackColor = Drawing.Color.FromArgb(226, 232, 240)}
        PanelBottom.Controls.Add(bottomTopLine)

        Btn_Save.Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Bold)
        Btn_Save.Size = New Drawing.Size(125, 32)
        Btn_Save.BackColor = Drawing.Color.FromArgb(16, 124, 65)
        Btn_Save.ForeColor = Drawing.Color.White
        Btn_Save.FlatStyle = FlatStyle.Flat
        Btn_Save.FlatAppearance.BorderSize = 0
        Btn_Save.Cursor = Cursors.Hand

        Btn_Cancel.Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Regular)
        Btn_Cancel.Size = New Drawing.Size(85, 32)
        Btn_Cancel.BackColor = Drawing.Color.White
        Btn_Cancel.ForeColor = Drawing.Color.FromArgb(51, 65, 85)
        Btn_Cancel.FlatStyle = FlatStyle.Flat
        Btn_Cancel.FlatAppearance.BorderColor = Drawing.Color.FromArgb(203, 213, 225)
        Btn_Cancel.Cursor = Cursors.Hand

        Dim bottomInfoLabel As New Label() With {.Text = "(*) Hãy lưu workbook (Ctrl+S) sau khi đóng cửa sổ này để giữ lại cấu hình.", .Font = New Drawing.Font("Segoe UI", 8.5!, Drawing.FontStyle.Regular), .ForeColor = Drawing.Color.FromArgb(100, 116, 139), .AutoSize = True, .Location = New Drawing.Point(12, 16), .Anchor = AnchorStyles.Top Or AnchorStyles.Left}
        PanelBottom.Controls.Add(bottomInfoLabel)

        ' TabControlMain is taken off the form here and put back inside the KCS page by
        ' BuildKcsPage. BringToFront puts the Fill-docked commonTabs last in docking order, so it
        ' takes only the space left after the top header and the bottom panel.
        commonTabs = New TabControl() With {.Dock = DockStyle.Fill, .Font = New Drawing.Font("Segoe UI", 9.5!, Drawing.FontStyle.Regular), .Padding = New Drawing.Point(14, 6)}
        Controls.Remove(TabControlMain)
        Controls.Add(commonTabs)
        Controls.Add(headerPanel)
        commonTabs.BringToFront()

        ' These page texts double as lookup keys for SelectCommonTab, initialFeature and the jump
        ' button on the KQTN page; renaming a page breaks those lookups.
        Dim sharedPage As New TabPage("Dữ liệu chung")
        Dim kcsPage As New TabPage("KCS")
        Dim nkPage As New TabPage("Nhật ký")
        Dim kqPage As New TabPage("KQTN")
        Dim dmPage As New TabPage("Danh mục")
        commonTabs.TabPages.Add(sharedPage)
        commonTabs.TabPages.Add(kcsPage)
        commonTabs.TabPages.Add(nkPage)
        commonTabs.TabPages.Add(kqPage)
        commonTabs.TabPages.Add(dmPage)

        ' Picks the editor type from each setting's Kind; any Kind not handled below gets a plain
        ' TextBox.
        For Each itm In WorkbookConfig.Settings
            Dim editor As Control
            Select Case itm.Kind
                ' Starts with the stored value, normally a bare column number. ReloadColumnChoices
                ' later replaces the items with "n — header" entries, and ColumnNumber reads the
                ' leading number back.
                Case "column"
                    Dim column As New ComboBox() With {
                        .DropDownStyle = ComboBoxStyle.DropDown,
                        .Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Regular),
                        .Text = commonConfig.Value(itm.Key)
                    }
                    columnEditors.Add(column)
                    editor = column

                ' "sheet" allows only listed names, "sheetEditable" also accepts typed text. The
                ' blank first item lets the user clear the choice, and the two config sheets are
                ' never offered.
                Case "sheet", "sheetEditable"
                    Dim sheet As New ComboBox() With {
                        .DropDownStyle = If(itm.Kind = "sheet", ComboBoxStyle.DropDownList, ComboBoxStyle.DropDown),
                        .AutoCompleteSource = AutoCompleteSource.ListItems,
                        .AutoCompleteMode = AutoCompleteMode.SuggestAppend,
                        .Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Regular)
                    }
                    sheet.Items.Add("")
                    For Each ws As Excel.Worksheet In wb.Worksheets
                        If ws.Name <> "Config" AndAlso ws.Name <> "_NKTC_Config" Then sheet.Items.Add(ws.Name)
                    Next
                    Dim current = commonConfig.Value(itm.Key)
                    ' A saved name that no longer exists in the workbook is still added, so the
                    ' stored value is shown rather than silently dropped; a DropDownList can only
                    ' display listed items.
                    If current <> "" AndAlso Not sheet.Items.Contains(current) Then sheet.Items.Add(current)
                    SetComboText(sheet, current)
                    editor = sheet

                ' Stored as the string "1" when checked; any other stored value shows as
                ' unchecked.
                Case "bool"
                    editor = New CheckBox() With {
                        .Checked = commonConfig.Value(itm.Key) = "1",
                        .AutoSize = True,
                        .Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Regular),
                        .ForeColor = Drawing.Color.FromArgb(30, 41, 59)
                    }

                ' Stores the index of one of three formats. The stored number is clamped into
                ' 0..2, so 5 shows as index 2 and -1 as index 0.
                Case "date"
                    Dim format As New ComboBox() With {
                        .DropDownStyle = ComboBoxStyle.DropDownList,
                        .Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Regular)
                    }
                    format.Items.AddRange({"Thứ + dd/MM/yyyy", "dd/MM/yyyy", "dd/MM"})
                    format.SelectedIndex = Math.Max(0, Math.Min(2, commonConfig.Number(itm.Key)))
                    editor = format

                Case Else
                    editor = New TextBox() With {
                        .Text = commonConfig.Value(itm.Key),
                        .Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Regular)
                    }
            End Select
            ' Indexed assignment, so a key listed twice in Settings keeps only its last editor.
            editors(itm.Key) = editor
            TrackManualEdit(editor, itm.Key)
        Next

        ' The designer combos and header-row box are tracked under the same keys that
        ' SuggestConfiguration checks, so editing them by hand stops further suggestions for them.
        TrackManualEdit(cbb_list1, "SourceSheet")
        TrackManualEdit(cbb_list2, "Sheet2")
        TrackManualEdit(cbb_list3, "Sheet3")
        TrackManualEdit(txt_title, "HeaderRow")
        ' The page builders look up editors by key, so they must run after the loop above has
        ' filled editors.
        BuildSharedPage(sharedPage)
        BuildKcsPage(kcsPage)
        BuildNkPage(nkPage)
        BuildKqPage(kqPage)
        BuildDmPage(dmPage)
        ' Runs after BuildSharedPage has put WorkbookConfig's source sheet and header row into
        ' cbb_list1 and txt_title, which the suggestions read. Setting text from code does not
        ' raise the tracked user events, so suggestions do not mark themselves as manual.
        SuggestConfiguration(initial:=True)
        SelectCommonTab(initialFeature)
    End Sub

    Private Sub BuildSharedPage(page As TabPage)
        Dim stack = CreateStackPanel(page)

        ' 1. Source
        Dim sourceGroup = CreateCardGroupBox("1. Nguồn dữ liệu chính (DMHS) && Tiêu đề cột")
        Dim sourceLayout As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 1,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        sourceLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

        ' Replaces the values LoadSavedConfig read from the KCS2 cells. A HeaderRow of 0 or less
        ' shows as blank, which lets SuggestConfiguration detect the header row.
        SetComboText(cbb_list1, commonConfig.SourceSheet)
        txt_title.Text = If(commonConfig.HeaderRow > 0, commonConfig.HeaderRow.ToString(), "")
        cbb_list1.Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Regular)
        txt_title.Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Regular)

        Dim sourceGrid = Create2ColGrid()
        AddGridRow2(sourceGrid, "Sheet dữ liệu*:", cbb_list1, "Hàng chứa tiêu đề*:", txt_title)

        Dim loadTitlePanel As New Panel() With {.Dock = DockStyle.Top, .Height = 36, .Padding = New Padding(4, 4, 4, 4), .Margin = New Padding(0)}
        Dim loadTitleButton As New Button() With {
            .Text = "Tải cột và gợi ý tự khớp", .Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Bold),
            .Size = New Drawing.Size(210, 28), .Location = New Drawing.Point(4, 4),
            .BackColor = Drawing.Color.FromArgb(241, 245, 249), .ForeColor = Drawing.Color.FromArgb(15, 23, 42),
            .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand
        }
        loadTitleButton.FlatAppearance.BorderColor = Drawing.Color.FromArgb(203, 213, 225)
        ' Re-runs suggestions in non-initial mode, which fills only blank fields. It then
        ' refreshes the designer title combos only when the typed source sheet exists and a header
        ' row is entered, because But_loadtitle_Click reports errors for missing input.
        AddHandler loadTitleButton.Click, Sub()
                                              SuggestConfiguration(False)
                                              If WorkbookConfig.Sheet(wb, cbb_list1.Text) IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(txt_title.Text) Then
                                                  But_loadtitle_Click(Nothing, Nothing)
                                              End If
                                          End Sub
        loadTitlePanel.Controls.Add(loadTitleButton)

        Dim statusPanel As New Panel() With {.Dock = DockStyle.Top, .AutoSize = True, .BackColor = Drawing.Color.FromArgb(254, 252, 232), .Padding = New Padding(10, 7, 10, 7), .Margin = New Padding(4, 2, 4, 6)}
        suggestionStatus = New Label() With {.Text = "(*) Lưu ý: Ô màu vàng là gợi ý tự khớp; vui lòng kiểm tra trước khi lưu. Không ghi đè lựa chọn đã lưu hoặc chỉnh tay.", .Font = New Drawing.Font("Segoe UI", 8.5!, Drawing.FontStyle.Regular), .ForeColor = Drawing.Color.FromArgb(133, 77, 14), .AutoSize = True, .Dock = DockStyle.Fill}
        statusPanel.Controls.Add(suggestionStatus)

        ' Three auto-sized rows hold the grid, the button strip and the hint box, in that order
        ' top to bottom.
        sourceLayout.RowCount = 3
        sourceLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        sourceLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        sourceLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        sourceLayout.Controls.Add(sourceGrid, 0, 0)
        sourceLayout.Controls.Add(loadTitlePanel, 0, 1)
        sourceLayout.Controls.Add(statusPanel, 0, 2)
        sourceGroup.Controls.Add(sourceLayout)
        AddCardToStack(stack, sourceGroup)

        ' 2. Nhật ký (NK)
        Dim nkmap = CreateCardGroupBox("2. Ánh xạ cột — Nhật ký thi công")
        Dim tlpNk = Create2ColGrid()
        AddGridRow2(tlpNk, "Nội dung công việc:", editors("NK.Col_NoiDung"), "Ngày bắt đầu:", editors("NK.Col_NgayBD"))
        AddGridRow2(tlpNk, "Ngày kết thúc:", editors("NK.Col_NgayKT"), "Ngày nghiệm thu:", editors("NK.Col_NgayNT"))
        AddGridRow2(tlpNk, "Giấy phép HSE:", editors("NK.Col_HSE"), "IPC:", editors("NK.Col_IPC"))
        nkmap.Controls.Add(tlpNk)
        AddCardToStack(stack, nkmap)

        ' 3. KQTN
        Dim kqMap = CreateCardGroupBox("3. Ánh xạ cột — Kết quả thí nghiệm (KQTN)")
        Dim tlpKq = Create2ColGrid()
        AddGridRow2(tlpKq, "Công tác thí nghiệm:", editors("KQ.Col_CongTac"), "Ngày lấy mẫu:", editors("KQ.Col_NgayLayMau"))
        AddGridRow2(tlpKq, "Thí nghiệm:", editors("KQ.Col_ThiNghiem"), "Đợt thí nghiệm:", editors("KQ.Col_DotThiNghiem"))
        kqMap.Controls.Add(tlpKq)
        AddCardToStack(stack, kqMap)

        ' 4. Danh mục (DM)
        Dim dmMap = CreateCardGroupBox("4. Ánh xạ cột — Danh mục hồ sơ")
        Dim lblDmCols As New Label() With {.Text = "4.1 Các cột phân nhóm và giá trị cơ bản:", .Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Bold), .ForeColor = Drawing.Color.FromArgb(71, 85, 105), .Dock = DockStyle.Top, .AutoSize = True, .Padding = New Padding(4, 4, 4, 4)}
        Dim tlpDmCols = Create2ColGrid()
        AddGridRow2(tlpDmCols, "Mã khối / phân nhóm:", editors("DM.ColMaKhoi"), "Điều kiện chọn (= 1):", editors("DM.ColDieuKien"))
        AddGridRow2(tlpDmCols, "Mã tham chiếu:", editors("DM.ColRef"), "Tên công tác DM:", editors("DM.ColTen"))
        AddGridRow2(tlpDmCols, "Giá trị PYC:", editors("DM.ColPYCValue"), "Giá trị NTCV:", editors("DM.ColNTCVValue"))
        AddGridRow2(tlpDmCols, "Loại thí nghiệm:", editors("DM.ColTestType"), "Cột dò dòng cuối:", editors("DM.ColNguonLast"))

        Dim lblDmChecklists As New Label() With {.Text = "4.2 Ánh xạ 7 biên bản Checklist (Biên bản — Mã — Giá trị):", .Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Bold), .ForeColor = Drawing.Color.FromArgb(71, 85, 105), .Dock = DockStyle.Top, .AutoSize = True, .Padding = New Padding(4, 12, 4, 4)}
        Dim tlpDmCheck = CreateChecklistGrid()
        ' Expects Settings to define DM.BB1..7, DM.Ma1..7 and DM.GiaTri1..7; each k fills one
        ' checklist row.
        For k As Integer = 1 To 7
            AddChecklistRow(tlpDmCheck, "Checklist " & k & ":", editors("DM.BB" & k), editors("DM.Ma" & k), editors("DM.GiaTri" & k))
        Next

        ' Top-docked children stack by z-order, with the control furthest back docked first. The
        ' controls are added in reverse and then brought to front in display order, so they appear
        ' top to bottom in the order of the BringToFront calls.
        dmMap.Controls.Add(tlpDmCheck)
        dmMap.Controls.Add(lblDmChecklists)
        dmMap.Controls.Add(tlpDmCols)
        dmMap.Controls.Add(lblDmCols)
        lblDmCols.BringToFront()
        tlpDmCols.BringToFront()
        lblDmChecklists.BringToFront()
        tlpDmCheck.BringToFront()
        AddCardToStack(stack, dmMap)
    End Sub

    ''' <summary>
    ''' Re-parents the designer tab control into this page and hides the designer's own source-sheet
    ''' and title-loading controls (Label1, Label9, But_loadtitle), since the shared page now edits
    ''' those values. The hidden button's handler is still called directly.
    ''' </summary>
    Private Sub BuildKcsPage(page As TabPage)
        page.Controls.Add(TabControlMain)
        TabControlMain.Dock = DockStyle.Fill
        TabControlMain.Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Regular)

        Label1.Visible = False
        Label9.Visible = False
        But_loadtitle.Visible = False
    End Sub

    Private Sub BuildNkPage(page As TabPage)
        Dim stack = CreateStackPanel(page)

        ' 1. General Output Settings
        Dim genConfig = CreateCardGroupBox("1. Thiết lập chung && Sheet kết quả")
        Dim tlpGen = Create2ColGrid()
        AddGridRow2(tlpGen, "Sheet kết quả:", editors("NK.OutputSheetName"), "Định dạng ngày:", editors("NK.DateFormatMode"))
        genConfig.Controls.Add(tlpGen)

        ' Checkboxes row
        Dim chkRowLayout As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .FlowDirection = FlowDirection.LeftToRight, .Padding = New Padding(4, 6, 4, 4), .Margin = New Padding(0)}
        ' DirectCast expects these two keys to have Kind "bool"; any other Kind makes it throw
        ' InvalidCastException.
        Dim chkNew = DirectCast(editors("NK.CreateNewSheet"), CheckBox)
        chkNew.Text = "Tự động tạo sheet mới nếu chưa có"
        chkNew.Margin = New Padding(4, 4, 24, 4)

        Dim chkBetong = DirectCast(editors("NK.EnableBetongRule"), CheckBox)
        chkBetong.Text = "Áp dụng quy tắc tên cấu kiện bê tông"
        chkBetong.Margin = New Padding(4, 4, 4, 4)

        chkRowLayout.Controls.Add(chkNew)
        chkRowLayout.Controls.Add(chkBetong)
        genConfig.Controls.Add(chkRowLayout)
        ' Same z-order step as on the shared page, so the grid sits above the checkbox row.
        tlpGen.BringToFront()
        chkRowLayout.BringToFront()
        AddCardToStack(stack, genConfig)

        ' 2. Replacement Rules
        Dim ruleConfig = CreateCardGroupBox("2. Quy tắc thay thế từ khóa")
        Dim tlpRule = Create2ColGrid()
        AddGridRow2(tlpRule, "Từ khóa quy tắc 1:", editors("NK.RuleKey1"), "Thay thế quy tắc 1:", editors("NK.RuleValue1"))
        AddGridRow2(tlpRule, "Từ khóa quy tắc 2:", editors("NK.RuleKey2"), "Thay thế quy tắc 2:", editors("NK.RuleValue2"))
        ruleConfig.Controls.Add(tlpRule)
        AddCardToStack(stack, ruleConfig)

        ' 3. Prefix & Suffix
        Dim ptsConfig = CreateCardGroupBox("3. Tiền tố && Hậu tố công việc")
        Dim tlpPts = Create2ColGrid()
        AddGridRow2(tlpPts, "Tiền tố thi công:", editors("NK.PrefixThiCong"), "Hậu tố thi công:", editors("NK.SuffixThiCong"))
        AddGridRow2(tlpPts, "Tiền tố nghiệm thu:", editors("NK.PrefixNghiemThu"), "Hậu tố nghiệm thu:", editors("NK.SuffixNghiemThu"))
        ptsConfig.Controls.Add(tlpPts)
        AddCardToStack(stack, ptsConfig)
    End Sub

    ''' <summary>
    ''' Holds only explanatory text and a jump button; the KQTN column editors live on the shared
    ''' page.
    ''' </summary>
    Private Sub BuildKqPage(page As TabPage)
        Dim stack = CreateStackPanel(page)

        ' 1. Tool Introduction and Procedure
        Dim introGroup = CreateCardGroupBox("1. Giới thiệu && Quy trình chức năng KQTN")
        Dim lblIntro As New Label() With {.Text = "• Chức năng Xuất KQTN trích xuất các công tác thí nghiệm từ Sheet dữ liệu chính." & vbCrLf &
                "• Đợt thí nghiệm và phạm vi dòng thực hiện được chỉ định khi chạy lệnh trên thanh công cụ." & vbCrLf &
                "• Danh mục Checklist sử dụng chung với cấu hình phần KCS." & vbCrLf &
                "• Các cột dữ liệu của KQTN được quản lý tập trung tại tab 'Dữ liệu chung'.",
                .Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Regular),
                .ForeColor = Drawing.Color.FromArgb(51, 65, 85),
                .Dock = DockStyle.Top, .AutoSize = True, .Padding = New Padding(6, 6, 6, 10)}
        introGroup.Controls.Add(lblIntro)
        AddCardToStack(stack, introGroup)

        ' 2. Column Mapping Notice and Controls
        Dim columnsGroup = CreateCardGroupBox("2. Các cột dữ liệu Kết quả thí nghiệm (KQTN)")
        Dim lblNotice As New Label() With {
            .Text = "Các cột dưới đây được cấu hình tại tab 'Dữ liệu chung'. Bạn có thể bấm nút bên dưới để chuyển nhanh sang chỉnh sửa:",
            .Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Regular),
            .ForeColor = Drawing.Color.FromArgb(71, 85, 105),
            .Dock = DockStyle.Top, .AutoSize = True, .Padding = New Padding(4, 4, 4, 8)}
        Dim sharedButton As New Button() With {.Text = "Chuyển sang tab 'Dữ liệu chung' để chỉnh sửa cột KQTN", .Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Bold), .Size = New Drawing.Size(400, 32), .BackColor = Drawing.Color.FromArgb(241, 245, 249), .ForeColor = Drawing.Color.FromArgb(15, 23, 42), .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand, .Location = New Drawing.Point(4, 4)}
        sharedButton.FlatAppearance.BorderColor = Drawing.Color.FromArgb(203, 213, 225)
        ' Switches tabs by page title, so the string must match the shared page's text exactly.
        AddHandler sharedButton.Click, Sub() SelectCommonTab("Dữ liệu chung")
        Dim buttonPanel As New Panel() With {.Dock = DockStyle.Top, .Height = 42, .Padding = New Padding(4)}
        buttonPanel.Controls.Add(sharedButton)
        columnsGroup.Controls.Add(buttonPanel)
        columnsGroup.Controls.Add(lblNotice)
        lblNotice.BringToFront()
        buttonPanel.BringToFront()
        AddCardToStack(stack, columnsGroup)
    End Sub

    Private Sub BuildDmPage(page As TabPage)
        Dim stack = CreateStackPanel(page)

        ' 1. Primary Worksheet
        Dim appSheets = CreateCardGroupBox("1. Sheet làm việc Danh mục")
        Dim tlpApp = Create2ColGrid()
        AddGridRow2(tlpApp, "Sheet danh mục (có mẫu):", editors("DM.OutputSheet"), "Sheet tra cứu:", editors("DM.ListSheet"))
        appSheets.Controls.Add(tlpApp)
        AddCardToStack(stack, appSheets)

        ' 2. Phiếu Name && Prefix Checklists
        Dim namesGroup = CreateCardGroupBox("2. Tên phiếu && Tiền tố văn bản")
        Dim tlpNames = Create2ColGrid()
        AddGridRow2(tlpNames, "Tên phiếu yêu cầu (PYC):", editors("DM.PYC"), "Tên BB nghiệm thu (NTCV):", editors("DM.NTCV"))
        AddGridRow2(tlpNames, "Chuỗi bỏ khỏi tên:", editors("DM.RemoveText"), "Tiền tố checklist:", editors("DM.ChecklistPrefix"))
        namesGroup.Controls.Add(tlpNames)
        AddCardToStack(stack, namesGroup)

        ' 3. Specialized Item Names && Survey Area Names
        Dim specNames = CreateCardGroupBox("3. Thí nghiệm đặc thù && Mặt bằng")
        Dim tlpSpec = Create2ColGrid()
        AddGridRow2(tlpSpec, "Tên TN độ K:", editors("DM.TNdoK"), "Tên TN bê tông:", editors("DM.TNbt"))
        ' An empty label with Nothing leaves the right half of the row blank, because AddGridRow2
        ' skips an incomplete pair.
        AddGridRow2(tlpSpec, "Tên mặt bằng:", editors("DM.Matbang"), "", Nothing)
        specNames.Controls.Add(tlpSpec)
        AddCardToStack(stack, specNames)

        ' 4. Test types
        Dim testTypes = CreateCardGroupBox("4. Định nghĩa các loại thí nghiệm danh mục (1 đến 5)")
        Dim tlpTestTypes = Create2ColGrid()
        AddGridRow2(tlpTestTypes, "Loại thí nghiệm 1:", editors("DM.TestType1"), "Loại thí nghiệm 2:", editors("DM.TestType2"))
        AddGridRow2(tlpTestTypes, "Loại thí nghiệm 3:", editors("DM.TestType3"), "Loại thí nghiệm 4:", editors("DM.TestType4"))
        AddGridRow2(tlpTestTypes, "Loại thí nghiệm 5:", editors("DM.TestType5"), "", Nothing)
        testTypes.Controls.Add(tlpTestTypes)
        AddCardToStack(stack, testTypes)
    End Sub

    ''' <summary>
    ''' Makes a single-column, auto-sizing, top-docked table inside the page; the page's AutoScroll
    ''' lets it scroll once the cards grow past the visible height.
    ''' </summary>
    Private Shared Function CreateStackPanel(page As TabPage) As TableLayoutPanel
        page.AutoScroll = True
        page.BackColor = Drawing.Color.FromArgb(248, 250, 252)
        Dim stack As New TableLayoutPanel() With {.Dock = DockStyle.Top, .AutoSize = True, .ColumnCount = 1, .Padding = New Padding(12, 10, 12, 16), .Margin = New Padding(0)}
        stack.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        page.Controls.Add(stack)
        Return stack
    End Function

    ''' <summary>
    ''' Appends one auto-sized row and puts the card in it. A new stack has RowCount 0, so the first
    ''' card goes to row 0 and RowCount becomes 1.
    ''' </summary>
    Private Shared Sub AddCardToStack(stack As TableLayoutPanel, card As Control)
        Dim rowIdx = stack.RowCount
        stack.RowCount = stack.RowCount + 1
        stack.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        card.Dock = DockStyle.Fill
        card.Margin = New Padding(0, 0, 0, 12)
        stack.Controls.Add(card, 0, rowIdx)
    End Sub

    Private Shared Function CreateCardGroupBox(title As String) As GroupBox
        Return New GroupBox() With {.Text = title, .Font = New Drawing.Font("Segoe UI", 9.5!, Drawing.FontStyle.Bold), .ForeColor = Drawing.Color.FromArgb(30, 41, 59), .Dock = DockStyle.Top, .AutoSize = True, .Margin = New Padding(0, 0, 0, 12), .Padding = New Padding(12, 10, 12, 12)}
    End Function

    ''' <summary>
    ''' Four columns in label/editor pairs: both label columns are fixed at 145 px and each editor
    ''' column takes half of the width that remains.
    ''' </summary>
    Private Shared Function Create2ColGrid() As TableLayoutPanel
        Dim tlp As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 4,
            .Margin = New Padding(0, 4, 0, 4),
            .Padding = New Padding(4)
        }
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 145))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 145))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        Return tlp
    End Function

    ''' <summary>
    ''' Appends a row at the current RowCount and docks each editor to fill its cell. Docking and
    ''' margins are set on the passed control, so the shared editor instances change their layout
    ''' wherever they are placed.
    ''' </summary>
    Private Shared Sub AddGridRow2(tlp As TableLayoutPanel, label1 As String, ctrl1 As Control, label2 As String, ctrl2 As Control)
        Dim rowIdx = tlp.RowCount
        tlp.RowCount = tlp.RowCount + 1
        tlp.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim lbl1 As New Label() With {.Text = label1, .AutoSize = True, .Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleLeft, .Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Regular), .ForeColor = Drawing.Color.FromArgb(51, 65, 85), .Margin = New Padding(2, 4, 6, 4)}
        tlp.Controls.Add(lbl1, 0, rowIdx)
        ctrl1.Dock = DockStyle.Fill
        ctrl1.Margin = New Padding(2, 4, 16, 4)
        tlp.Controls.Add(ctrl1, 1, rowIdx)

        ' The right pair is added only when both its label text and its control are present.
        If Not String.IsNullOrEmpty(label2) AndAlso ctrl2 IsNot Nothing Then
            Dim lbl2 As New Label() With {.Text = label2, .AutoSize = True, .Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleLeft, .Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Regular), .ForeColor = Drawing.Color.FromArgb(51, 65, 85), .Margin = New Padding(2, 4, 6, 4)}
            tlp.Controls.Add(lbl2, 2, rowIdx)
            ctrl2.Dock = DockStyle.Fill
            ctrl2.Margin = New Padding(2, 4, 4, 4)
            tlp.Controls.Add(ctrl2, 3, rowIdx)
        End If
    End Sub

    ''' <summary>
    ''' Row 0 holds column captions over a blank corner cell, so the first AddChecklistRow lands on
    ''' row 1. The three editor columns split the remaining width 33.33/33.33/33.34 so they total
    ''' 100 percent.
    ''' </summary>
    Private Shared Function CreateChecklistGrid() As TableLayoutPanel
        Dim tlp As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .ColumnCount = 4,
            .Margin = New Padding(0, 4, 0, 4),
            .Padding = New Padding(4)
        }
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33!))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33!))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.34!))
        tlp.RowCount = 1
        tlp.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        tlp.Controls.Add(New Label() With {.Text = "", .AutoSize = True}, 0, 0)
        tlp.Controls.Add(New Label() With {.Text = "Cột Biên bản", .Font = New Drawing.Font("Segoe UI", 8.5!, Drawing.FontStyle.Bold), .ForeColor = Drawing.Color.FromArgb(100, 116, 139), .AutoSize = True, .Margin = New Padding(2, 2, 8, 4)}, 1, 0)
        tlp.Controls.Add(New Label() With {.Text = "Cột Mã biên bản", .Font = New Drawing.Font("Segoe UI", 8.5!, Drawing.FontStyle.Bold), .ForeColor = Drawing.Color.FromArgb(100, 116, 139), .AutoSize = True, .Margin = New Padding(2, 2, 8, 4)}, 2, 0)
        tlp.Controls.Add(New Label() With {.Text = "Cột Giá trị", .Font = New Drawing.Font("Segoe UI", 8.5!, Drawing.FontStyle.Bold), .ForeColor = Drawing.Color.FromArgb(100, 116, 139), .AutoSize = True, .Margin = New Padding(2, 2, 4, 4)}, 3, 0)
        Return tlp
    End Function

    ''' <summary>
    ''' Adds one checklist row with a bold label and three editors in the caption columns' order.
    ''' </summary>
    Private Shared Sub AddChecklistRow(tlp As TableLayoutPanel, label As String, ctl1 As Control, ctl2 As Control, ctl3 As Control)
        Dim rowIdx = tlp.RowCount
        tlp.RowCount = tlp.RowCount + 1
        tlp.RowStyles.Add(New RowStyle(SizeType.AutoSize))

        Dim lbl As New Label() With {.Text = label, .AutoSize = True, .Dock = DockStyle.Fill, .TextAlign = Drawing.ContentAlignment.MiddleLeft, .Font = New Drawing.Font("Segoe UI", 9.0!, Drawing.FontStyle.Bold), .ForeColor = Drawing.Color.FromArgb(30, 41, 59), .Margin = New Padding(2, 4, 6, 4)}
        tlp.Controls.Add(lbl, 0, rowIdx)

        ctl1.Dock = DockStyle.Fill
        ctl1.Margin = New Padding(2, 4, 8, 4)
        tlp.Controls.Add(ctl1, 1, rowIdx)

        ctl2.Dock = DockStyle.Fill
        ctl2.Margin = New Padding(2, 4, 8, 4)
        tlp.Controls.Add(ctl2, 2, rowIdx)

        ctl3.Dock = DockStyle.Fill
        ctl3.Margin = New Padding(2, 4, 4, 4)
        tlp.Controls.Add(ctl3, 3, rowIdx)
    End Sub

    ''' <summary>
    ''' Matches page titles exactly; if no page matches, the current selection stays.
    ''' </summary>
    Private Sub SelectCommonTab(title As String)
        If commonTabs Is Nothing Then Return
        For Each page As TabPage In commonTabs.TabPages
            If page.Text = title Then
                commonTabs.SelectedTab = page
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the number before the first space, so "3 — Ngày" gives 3 and a bare "12" gives 12.
    ''' Text that does not parse, such as "abc" or "", gives 0, which callers treat as no column.
    ''' </summary>
    Private Shared Function ColumnNumber(text As String) As Integer
        Dim n As Integer
        Integer.TryParse(text.Split(" "c)(0), n)
        Return n
    End Function

    ''' <summary>
    ''' Marks a key as hand-edited and clears the yellow suggestion tint. For combos it uses
    ''' SelectionChangeCommitted and TextUpdate, which only user actions raise. TextChanged also
    ''' fires when code sets the text, so the TextBox handler acts only while the box has focus.
    ''' Other control types, such as checkboxes, are not tracked.
    ''' </summary>
    Private Sub TrackManualEdit(control As Control, key As String)
        Dim markManualEdit As EventHandler = Sub(sender, args)
                                                 manuallyEdited.Add(key)
                                                 control.BackColor = Drawing.SystemColors.Window
                                             End Sub
        If TypeOf control Is ComboBox Then
            AddHandler DirectCast(control, ComboBox).SelectionChangeCommitted, markManualEdit
            AddHandler DirectCast(control, ComboBox).TextUpdate, markManualEdit
        ElseIf TypeOf control Is TextBox Then
            AddHandler DirectCast(control, TextBox).TextChanged, Sub(sender, args)
                                                                     If control.Focused Then markManualEdit(sender, args)
                                                                 End Sub
        End If
    End Sub

    ''' <summary>
    ''' Does nothing for hand-edited keys. Otherwise it fills the combo when it is blank, or when
    ''' allowDefault is set even if it holds a value. BestMatch returns an index into names or a
    ''' negative number for no match, and the tint is applied only when the text actually changes.
    ''' </summary>
    Private Sub SuggestSheet(combo As ComboBox, key As String, names As String(), allowDefault As Boolean)
        If manuallyEdited.Contains(key) Then Return
        If String.IsNullOrWhiteSpace(combo.Text) OrElse allowDefault Then
            Dim idx = ConfigSuggestions.BestMatch(names, ConfigSuggestions.Aliases(key, ""), True)
            If idx >= 0 AndAlso combo.Text <> names(idx) Then
                SetComboText(combo, names(idx))
                combo.BackColor = Drawing.Color.LightYellow
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collects the workbook's sheet names without the two config sheets, suggests sheets for the
    ''' three designer sheet combos and the three output-sheet editors, then detects a header row
    ''' and rebuilds the column choices for the chosen source sheet.
    ''' </summary>
    Private Sub SuggestConfiguration(initial As Boolean)
        Dim names = wb.Worksheets.Cast(Of Excel.Worksheet).
            Select(Function(ws) ws.Name).
            Where(Function(n) n <> "Config" AndAlso n <> "_NKTC_Config").
            ToArray()

        SuggestSheet(cbb_list1, "SourceSheet", names, False)
        SuggestSheet(cbb_list2, "Sheet2", names, False)
        SuggestSheet(cbb_list3, "Sheet3", names, False)
        ' The current source sheet is removed from the candidates, so it is never suggested as an
        ' output sheet. An existing value is replaced only on the first run, when the loaded
        ' config's Version is 0 and the current text does not name an existing sheet. CType
        ' requires these keys to be combo editors.
        Dim outputKeys() As String = {"DM.OutputSheet", "DM.ListSheet", "NK.OutputSheetName"}
        For Each key As String In outputKeys
            Dim combo As ComboBox = CType(editors(key), ComboBox)
            SuggestSheet(combo, key, names.Where(Function(n) n <> cbb_list1.Text).ToArray(), initial AndAlso commonConfig.Version = 0 AndAlso WorkbookConfig.Sheet(wb, combo.Text) Is Nothing)
        Next

        Dim src = WorkbookConfig.Sheet(wb, cbb_list1.Text)
        If src IsNot Nothing Then
            If String.IsNullOrWhiteSpace(txt_title.Text) AndAlso Not manuallyEdited.Contains("HeaderRow") Then
                ' Scans at most 30 rows and 256 columns, stopping at the end of the used range.
                ' For example, a used range starting at row 3 with 10 rows ends at row 12, so rows
                ' 1–12 are read; Math.Max keeps the corner at least at cell A1.
                Dim rowMax = Math.Min(30, src.UsedRange.Row + src.UsedRange.Rows.Count - 1)
                Dim colMax = Math.Min(256, src.UsedRange.Column + src.UsedRange.Columns.Count - 1)
                ' Value2 of a multi-cell range is a 1-based two-dimensional array; a single cell
                ' gives a scalar, which the TypeOf check skips.
                Dim cache = src.Range(src.Cells(1, 1), src.Cells(Math.Max(1, rowMax), Math.Max(1, colMax))).Value2
                Dim bestRow = 0, bestScore = 0, count = 0
                If TypeOf cache Is Object(,) Then
                    Dim values = CType(cache, Object(,))
                    ' Scores each row by how many distinct cells some column setting matches; the
                    ' HashSet counts a cell only once even if two settings match it. The count
                    ' tracks how many rows share the best score. Scores 1,4,2 pick row 2, while
                    ' 2,5,5 leave two rows tied at 5.
                    For r = 1 To values.GetLength(0)
                        Dim titles = Enumerable.Range(1, values.GetLength(1)).Select(Function(c) Convert.ToString(values(r, c))).ToArray()
                        Dim matched As New HashSet(Of Integer)()
                        For Each itm In WorkbookConfig.Settings.Where(Function(x) x.Kind = "column")
                            Dim index = ConfigSuggestions.BestMatch(titles, ConfigSuggestions.Aliases(itm.Key, itm.Label), False)
                            If index >= 0 Then matched.Add(index)
                        Next
                        If matched.Count > bestScore Then
                            bestRow = r : bestScore = matched.Count : count = 1
                        ElseIf matched.Count = bestScore Then
                            count += 1
                        End If
                    Next
                End If
                ' The header row is filled only when exactly one row has the best non-zero score;
                ' a tie or no match leaves the box blank.
                If bestRow > 0 AndAlso count = 1 Then
                    txt_title.Text = bestRow.ToString()
                    txt_title.BackColor = Drawing.Color.LightYellow
                End If
            End If
            ' Runs only when the source sheet exists, whether or not a header row was found;
            ' ReloadColumnChoices itself returns when the row is not valid.
            ReloadColumnChoices(initial)
        End If
    End Sub

    ''' <summary>
    ''' Returns silently when the source sheet is missing or the header row is not a number between
    ''' 1 and the sheet's row count.
    ''' </summary>
    Private Sub ReloadColumnChoices(Optional initial As Boolean = False)
        Dim sheet = WorkbookConfig.Sheet(wb, cbb_list1.Text)
        Dim row As Integer
        If sheet Is Nothing OrElse Not Integer.TryParse(txt_title.Text, row) OrElse row < 1 OrElse row > sheet.Rows.Count Then Return
        ' Finds the last non-empty header cell by moving left from the sheet's last column. On an
        ' empty row this lands on column 1, giving a single blank choice.
        Dim lastCol As Integer = sheet.Cells(row, sheet.Columns.Count).End(Excel.XlDirection.xlToLeft).Column
        Dim val = sheet.Range(sheet.Cells(row, 1), sheet.Cells(row, lastCol)).Value2
        ' When lastCol is 1, Value2 is a scalar rather than an array, hence the TypeOf branch.
        ' Blank header cells are kept, so position i always stands for column i+1.
        Dim titles = Enumerable.Range(1, lastCol).Select(Function(c) If(TypeOf val Is Object(,), Convert.ToString(DirectCast(val, Object(,))(1, c)), Convert.ToString(val))).ToArray()
        Dim choices = titles.Select(Function(h, i) $"{i + 1} — {h}").ToArray()

        For Each itm In WorkbookConfig.Settings.Where(Function(x) x.Kind = "column")
            Dim combo = CType(editors(itm.Key), ComboBox)
            Dim current = ColumnNumber(combo.Text)
            ' A column is auto-chosen only if it is not hand-edited and either it has no column
            ' number while its stored value is blank, or, on the first run with config Version 0,
            ' the setting belongs to the "Danh mục" group, even if it already holds a value.
            Dim autoChosen = Not manuallyEdited.Contains(itm.Key) AndAlso
                ((current = 0 AndAlso String.IsNullOrWhiteSpace(commonConfig.Value(itm.Key))) OrElse
                (initial AndAlso commonConfig.Version = 0 AndAlso itm.Group = "Danh mục"))
            If autoChosen Then
                Dim match = ConfigSuggestions.BestMatch(titles, ConfigSuggestions.Aliases(itm.Key, itm.Label), False)
                If match >= 0 Then
                    ' BestMatch returns a 0-based index into titles, so index 4 becomes column 5.
                    current = match + 1
                    combo.BackColor = Drawing.Color.LightYellow
                End If
            End If
            combo.Items.Clear()
            combo.Items.Add("")
            combo.Items.AddRange(choices.Cast(Of Object).ToArray())
            ' A number within the header range shows its "n — header" entry; a number beyond it
            ' shows as a bare number, so 7 with five headers shows "7". Zero shows blank. The item
            ' list is rebuilt every time, with a blank first entry.
            combo.Text = If(current > 0 AndAlso current <= choices.Length, choices(current - 1), If(current > 0, current.ToString(), ""))
        Next
    End Sub
    ''' <summary>
    ''' Builds a new WorkbookConfig from the editors. It throws InvalidOperationException with a
    ''' user-facing message when the source sheet, header row or a column number is invalid;
    ''' Btn_Save_Click shows that message and keeps the dialog open.
    ''' </summary>
    Private Function CaptureCommonConfig() As WorkbookConfig
        Dim result As New WorkbookConfig() With {.SourceSheet = cbb_list1.Text.Trim()}
        For Each kv In commonConfig.Values
            result.Values(kv.Key) = kv.Value
        Next
        Dim ws = WorkbookConfig.Sheet(wb, result.SourceSheet)
        If ws Is Nothing OrElse result.SourceSheet = "Config" OrElse result.SourceSheet = "_NKTC_Config" Then
            Throw New InvalidOperationException("Hãy chọn sheet dữ liệu hợp lệ ở Dữ liệu chung.")
        End If
        ' HeaderRow is written by TryParse directly into the result, and must lie between 1 and
        ' the source sheet's row count.
        If Not Integer.TryParse(txt_title.Text, result.HeaderRow) OrElse result.HeaderRow < 1 OrElse result.HeaderRow > ws.Rows.Count Then
            Throw New InvalidOperationException("Hàng tiêu đề phải là số dòng hợp lệ.")
        End If
        For Each itm In WorkbookConfig.Settings
            Dim control = editors(itm.Key)
            Select Case itm.Kind
                Case "column"
                    ' A blank column is allowed and stored as "". Otherwise the leading number
                    ' must lie inside the sheet's columns, so "abc" (ColumnNumber 0) is rejected.
                    ' Only the number is stored, without the header text.
                    Dim text = control.Text.Trim()
                    Dim col = ColumnNumber(text)
                    If text <> "" AndAlso (col < 1 OrElse col > ws.Columns.Count) Then
                        Throw New InvalidOperationException("Cột không hợp lệ: " & itm.Label)
                    End If
                    result.Values(itm.Key) = If(text = "", "", col.ToString())
                Case "bool"
                    result.Values(itm.Key) = If(CType(control, CheckBox).Checked, "1", "0")
                Case "date"
                    ' SelectedIndex is stored as 0, 1 or 2, since the combo is a DropDownList that
                    ' always has an index set.
                    result.Values(itm.Key) = CType(control, ComboBox).SelectedIndex.ToString()
                Case Else
                    ' Other kinds, including sheet combos and text boxes, are stored as raw text
                    ' without trimming.
                    result.Values(itm.Key) = control.Text
            End Select
        Next
        Return result
    End Function

    ''' <summary>
    ''' The order matters. The lists are filled first so that LoadSavedConfig can select saved
    ''' items. The gate runs on the loaded ComboBox9 value, and InitializeCommonUi comes last
    ''' because it reuses and overrides several of these controls.
    ''' </summary>
    Private Sub Frm_Config_Load(sender As Object, e As EventArgs) Handles Me.Load
        cbb_list1.Items.Clear()
        cbb_list2.Items.Clear()
        cbb_list3.Items.Clear()
        Clb_sheets.Items.Clear()

        ' Unlike the shared-page lists, these designer lists include the config sheets.
        For Each ws As Excel.Worksheet In wb.Worksheets
            cbb_list1.Items.Add(ws.Name)
            cbb_list2.Items.Add(ws.Name)
            cbb_list3.Items.Add(ws.Name)
            Clb_sheets.Items.Add(ws.Name)
        Next

        LoadSavedConfig()
        ApplyChecklist10Gate()
        InitializeCommonUi()
    End Sub

    ''' <summary>
    ''' Reads the KCS2 settings from fixed cells of the config sheet returned by KCS2ConfigHelper,
    ''' and returns if there is none. Any exception is caught and ignored, so fields set before the
    ''' failure keep their loaded values and the rest keep their defaults.
    ''' </summary>
    Private Sub LoadSavedConfig()
        Try
            Dim ws = KCS2ConfigHelper.TryGetConfigSheet(wb)
            If ws Is Nothing Then Return

            SetComboText(cbb_list1, KCS2ConfigHelper.CellText(ws, "B1"))
            SetComboText(cbb_list2, KCS2ConfigHelper.CellText(ws, "B2"))
            SetComboText(cbb_list3, KCS2ConfigHelper.CellText(ws, "B3"))

            Dim outFolder = KCS2ConfigHelper.CellText(ws, "B5")
            txt_pdf.Text = outFolder
            OutputFolderPath = outFolder

            txt_rng.Text = KCS2ConfigHelper.CellText(ws, "B6")
            txt_HideMarker.Text = KCS2ConfigHelper.CellText(ws, "D6").Trim()
            txt_RepeatTilte.Text = KCS2ConfigHelper.CellDisplayText(ws, "B7")
            txtRowtilte.Text = KCS2ConfigHelper.CellText(ws, "D7")

            ApplyCheckedSheets(KCS2ConfigHelper.ReadHideSheetList(ws))

            ' The title row is loaded before the checklist titles so that But_loadtitle_Click can
            ' fill the title combos first; saved titles then select matching items instead of
            ' being set as plain text.
            txt_title.Text = KCS2ConfigHelper.CellText(ws, "H1")
            If Not String.IsNullOrEmpty(cbb_list1.Text) AndAlso
               Not String.IsNullOrEmpty(txt_title.Text) Then
                But_loadtitle_Click(Nothing, Nothing)
            End If

            ' Titles are applied by position to ComboBox1..10. Entries that are missing or empty
            ' keep what But_loadtitle_Click chose.
            Dim savedTitles = KCS2ConfigHelper.ReadAllChecklistTitles(ws)
            Dim cbs = GetChecklistCombos()
            For i = 0 To cbs.Length - 1
                If i < savedTitles.Length AndAlso Not String.IsNullOrEmpty(savedTitles(i)) Then
                    SetComboText(cbs(i), savedTitles(i))
                End If
            Next

            TextBox3.Text = KCS2ConfigHelper.CellText(ws, "E1")
            SetComboText(ComboBox11, KCS2ConfigHelper.CellText(ws, "E2"))

            ' Called again because ComboBox9 has only just been restored, and whether ComboBox10
            ' is enabled depends on it.
            ApplyChecklist10Gate()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Compares names case-insensitively and only adds checks; items that are already checked stay
    ''' checked. A Nothing or empty list changes nothing.
    ''' </summary>
    Private Sub ApplyCheckedSheets(ByVal savedSheets As List(Of String))
        If savedSheets Is Nothing OrElse savedSheets.Count = 0 Then Return
        Dim checkedSet As New HashSet(Of String)(savedSheets, StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To Clb_sheets.Items.Count - 1
            If checkedSet.Contains(Clb_sheets.Items(i).ToString()) Then
                Clb_sheets.SetItemChecked(i, True)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Text is set first so a value missing from the list still shows in editable combos; the item
    ''' is selected only when the list contains it.
    ''' </summary>
    Private Shared Sub SetComboText(ByVal cb As ComboBox, ByVal value As String)
        cb.Text = value
        If Not String.IsNullOrEmpty(value) AndAlso cb.Items.Contains(value) Then
            cb.SelectedItem = value
        End If
    End Sub

    ''' <summary>
    ''' The order matters: index i matches saved title i in LoadSavedConfig and slot i of the
    ''' ten-slot titles array in BuildSnapshotFromUi.
    ''' </summary>
    Private Function GetChecklistCombos() As ComboBox()
        Return {ComboBox1, ComboBox2, ComboBox3, ComboBox4,
                ComboBox5, ComboBox6, ComboBox7, ComboBox8, ComboBox9, ComboBox10}
    End Function

    ''' <summary>
    ''' The ten checklist combos plus ComboBox11; all of them are refilled from the header row by
    ''' But_loadtitle_Click.
    ''' </summary>
    Private Function GetAllTitleCombos() As ComboBox()
        Return {ComboBox1, ComboBox2, ComboBox3, ComboBox4,
                ComboBox5, ComboBox6, ComboBox7, ComboBox8, ComboBox9, ComboBox10, ComboBox11}
    End Function

    ''' <summary>
    ''' Switches the inner KCS tab only when the index exists; the message box is shown either way.
    ''' </summary>
    Private Sub ShowValidateError(ByVal tabIndex As Integer, ByVal message As String, ByVal title As String, ByVal icon As MessageBoxIcon)
        If tabIndex >= 0 AndAlso tabIndex < TabControlMain.TabCount Then
            TabControlMain.SelectedIndex = tabIndex
        End If
        MessageBox.Show(message, title, MessageBoxButtons.OK, icon)
    End Sub

    ''' <summary>
    ''' Checks three rules on the designer controls and stops at the first failure, showing the KCS
    ''' tab and a message. ComboBox10 needs ComboBox9, checked sheets need a row marker, and a
    ''' threshold, when given, must be a whole number above 0, so "0" or "2.5" fail.
    ''' </summary>
    Private Function ValidateBeforeSave() As Boolean
        If Not String.IsNullOrWhiteSpace(GetComboValue(ComboBox10)) AndAlso
           String.IsNullOrWhiteSpace(GetComboValue(ComboBox9)) Then
            SelectCommonTab("KCS")
            ShowValidateError(1,
                "Vui lòng chọn Link MBNT trước khi chọn Field Công tác.",
                "Thiếu dữ liệu",
                MessageBoxIcon.Exclamation)
            Return False
        End If

        If Clb_sheets.CheckedItems.Count > 0 AndAlso
           String.IsNullOrWhiteSpace(txt_HideMarker.Text) Then
            SelectCommonTab("KCS")
            ShowValidateError(2,
                "Vui lòng nhập ký tự của hàng cần giữ lại.",
                "Cấu hình",
                MessageBoxIcon.Exclamation)
            Return False
        End If

        If Not String.IsNullOrWhiteSpace(txtRowtilte.Text) Then
            Dim testThreshold As Integer
            If Not Integer.TryParse(txtRowtilte.Text, testThreshold) OrElse testThreshold <= 0 Then
                SelectCommonTab("KCS")
                ShowValidateError(2,
                    "Ngưỡng lặp tiêu đề phải là số nguyên > 0.",
                    "Cấu hình",
                    MessageBoxIcon.Exclamation)
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Sheet names prefer the selected item and fall back to the typed text, trimmed. The titles
    ''' array always has 10 slots, matching GetChecklistCombos.
    ''' </summary>
    Private Function BuildSnapshotFromUi() As KCS2ConfigHelper.KCS2ConfigSnapshot
        Dim sheets As New List(Of String)
        For Each item As Object In Clb_sheets.CheckedItems
            sheets.Add(item.ToString())
        Next

        Dim cbs = GetChecklistCombos()
        Dim titles(9) As String
        For i = 0 To cbs.Length - 1
            titles(i) = GetComboValue(cbs(i))
        Next

        Return New KCS2ConfigHelper.KCS2ConfigSnapshot() With {
            .Sheet1 = If(cbb_list1.SelectedItem?.ToString(), cbb_list1.Text?.Trim()),
            .Sheet2 = If(cbb_list2.SelectedItem?.ToString(), cbb_list2.Text?.Trim()),
            .Sheet3 = If(cbb_list3.SelectedItem?.ToString(), cbb_list3.Text?.Trim()),
            .OutputFolder = txt_pdf.Text.Trim(),
            .RangeAddress = txt_rng.Text.Trim(),
            .HideMarker = txt_HideMarker.Text.Trim(),
            .RepeatTitle = txt_RepeatTilte.Text,
            .RowTitleThreshold = txtRowtilte.Text.Trim(),
            .SheetList = sheets,
            .TitleRow = txt_title.Text,
            .ChecklistTitles = titles,
            .ConditionValue = TextBox3.Text,
            .ConditionTitle = GetComboValue(ComboBox11)
        }
    End Function

    ''' <summary>
    ''' Validation of the designer controls runs before CaptureCommonConfig, which can throw. Any
    ''' exception from capturing or saving is shown in a message box and the dialog stays open; only
    ''' a full success sets DialogResult to OK and closes it.
    ''' </summary>
    Private Sub Btn_Save_Click(sender As Object, e As EventArgs) Handles Btn_Save.Click
        Try
            If Not ValidateBeforeSave() Then Return
            Dim config As WorkbookConfig = CaptureCommonConfig()
            WorkbookConfig.Save(wb, config, BuildSnapshotFromUi())
            Helper.ThongBao("Đã lưu cấu hình chung vào sheet Config. Hãy lưu workbook để giữ cấu hình.")
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MessageBox.Show("Lỗi khi lưu dữ liệu: " & ex.Message, "Lỗi",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The selected item wins over typed text; typed text is trimmed.
    ''' </summary>
    Private Function GetComboValue(ByVal cb As ComboBox) As String
        Return If(cb.SelectedItem?.ToString(), cb.Text?.Trim())
    End Function

    Private Function HasChecklist9Selected() As Boolean
        Return Not String.IsNullOrWhiteSpace(GetComboValue(ComboBox9))
    End Function

    ' MBNT PDF phụ thuộc CL9 — khóa combo field
    Private Sub ApplyChecklist10Gate()
        Dim enabled = HasChecklist9Selected()

        ComboBox10.Enabled = enabled
        ' Disabling also clears ComboBox10, so any saved value in it is dropped whenever ComboBox9
        ' is empty.
        If Not enabled Then
            ComboBox10.SelectedIndex = -1
            ComboBox10.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Both events are handled because typing raises TextUpdate without necessarily changing the
    ''' selected index.
    ''' </summary>
    Private Sub ComboBox9_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ComboBox9.SelectedIndexChanged
        ApplyChecklist10Gate()
    End Sub

    Private Sub ComboBox9_TextUpdate(ByVal sender As Object, ByVal e As EventArgs) Handles ComboBox9.TextUpdate
        ApplyChecklist10Gate()
    End Sub

    Private Sub Btn_CheckAllSheets_Click(sender As Object, e As EventArgs) Handles Btn_CheckAllSheets.Click
        SetAllSheetsChecked(True)
    End Sub

    Private Sub Btn_UncheckAllSheets_Click(sender As Object, e As EventArgs) Handles Btn_UncheckAllSheets.Click
        SetAllSheetsChecked(False)
    End Sub

    ''' <summary>
    ''' Sets every item's check to the same state.
    ''' </summary>
    Private Sub SetAllSheetsChecked(ByVal checked As Boolean)
        For i As Integer = 0 To Clb_sheets.Items.Count - 1
            Clb_sheets.SetItemChecked(i, checked)
        Next
    End Sub

    Private Sub Btn_Cancel_Click(sender As Object, e As EventArgs) Handles Btn_Cancel.Click
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub But_FolderPDF_Click(sender As Object, e As EventArgs) Handles But_FolderPDF.Click
        Dim fb As New FolderBrowserDialog()
        fb.Description = "Chọn thư mục để lưu file PDF"
        fb.ShowNewFolderButton = True
        ' Starts browsing at the current folder text, or at the workbook's own folder when the box
        ' is blank.
        fb.SelectedPath = If(Not String.IsNullOrWhiteSpace(txt_pdf.Text),
                              txt_pdf.Text, wb.Path)

        If fb.ShowDialog() = DialogResult.OK Then
            txt_pdf.Text = fb.SelectedPath
            OutputFolderPath = fb.SelectedPath
        End If
    End Sub

    ''' <summary>
    ''' The selection is read before any sheet is activated. The range is then picked on the first
    ''' checked sheet if any, otherwise on the active sheet. Helper.InputR returning False ends the
    ''' method without changing txt_rng.
    ''' </summary>
    Private Sub But_selectrng_Click(sender As Object, e As EventArgs) Handles But_selectrng.Click
        Dim rng As Excel.Range
        rng = Globals.ThisAddIn.Application.Selection
        Dim ws As Excel.Worksheet
        Try
            If Clb_sheets.CheckedItems.Count > 0 Then

                Dim sheetName As String = Clb_sheets.CheckedItems(0).ToString()
                ' A checked name that no longer matches a sheet throws here and is reported by the
                ' catch below.
                ws = wb.Sheets(sheetName)
            Else

                ws = App.ActiveSheet
            End If
            ws.Activate()
            If Not Helper.InputR(rng, "Chọn vùng kiểm tra để ẩn hàng.") Then Return
            If rng IsNot Nothing Then
                ' Stores the address in A1 style with the default absolute references, such as
                ' $A$1:$C$10.
                txt_rng.Text = rng.Address(, , Excel.XlReferenceStyle.xlA1)
            End If

        Catch ex As Exception
            MessageBox.Show("Lỗi khi chọn vùng: " & ex.Message, "Lỗi",
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Also called directly with Nothing arguments from LoadSavedConfig and from the shared page's
    ''' load button. It refills all title combos from the non-blank cells of the header row on the
    ''' source sheet.
    ''' </summary>
    Private Sub But_loadtitle_Click(sender As Object, e As EventArgs) Handles But_loadtitle.Click
        Try
            Dim sheetName = If(cbb_list1.SelectedItem?.ToString(), cbb_list1.Text?.Trim())
            If String.IsNullOrWhiteSpace(sheetName) Then
                TabControlMain.SelectedIndex = 0
                MessageBox.Show("Vui lòng chọn sheet DMHS trước khi tải tiêu đề.",
                                "Thiếu dữ liệu", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            ' A name that does not match a sheet throws here; the catch shows the error message.
            Dim wsA = DirectCast(wb.Sheets(sheetName), Excel.Worksheet)

            Dim HangTD As Integer
            If Not KcsExportService.TryExtractRowNumber(txt_title.Text, HangTD) Then
                TabControlMain.SelectedIndex = 1
                MessageBox.Show("Giá trị dòng tiêu đề không hợp lệ.",
                                "Lỗi", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            ' Same last-column search as ReloadColumnChoices: move left from the sheet's last
            ' column to the last non-empty cell.
            Dim lastCol As Integer = wsA.Cells(HangTD, wsA.Columns.Count).End(Excel.XlDirection.xlToLeft).Column

            Dim headerValues As Object = wsA.Range(wsA.Cells(HangTD, 1), wsA.Cells(HangTD, lastCol)).Value2
            Dim listTitles As New List(Of String)()

            ' Blank header cells are skipped here, so these items are header texts rather than
            ' column positions, unlike the numbered choices on the shared page.
            If IsArray(headerValues) Then
                Dim arr(,) As Object = CType(headerValues, Object(,))
                For col As Integer = 1 To lastCol
                    Dim cellVal As String = Convert.ToString(arr(1, col))
                    If Not String.IsNullOrWhiteSpace(cellVal) Then listTitles.Add(cellVal)
                Next
            Else
                Dim singleCellVal As String = Convert.ToString(headerValues)
                If Not String.IsNullOrWhiteSpace(singleCellVal) Then listTitles.Add(singleCellVal)
            End If

            ' Each combo is refilled and keeps its earlier choice. It is reselected when still
            ' listed, and otherwise kept as plain text, so an old "Ngày" missing from the new
            ' headers stays visible. A blank ComboBox1 takes the first header, and other blank
            ' combos stay blank.
            For Each cb In GetAllTitleCombos()
                Dim previousChoice As String = GetComboValue(cb)

                cb.Items.Clear()
                For Each val As String In listTitles
                    cb.Items.Add(val)
                Next

                If Not String.IsNullOrWhiteSpace(previousChoice) AndAlso cb.Items.Contains(previousChoice) Then
                    cb.SelectedItem = previousChoice
                ElseIf String.IsNullOrWhiteSpace(previousChoice) AndAlso cb Is ComboBox1 AndAlso cb.Items.Count > 0 Then
                    cb.SelectedIndex = 0
                ElseIf Not String.IsNullOrWhiteSpace(previousChoice) Then
                    cb.Text = previousChoice
                End If
            Next

            ' Runs after ComboBox9's items and selection change, because the ComboBox10 gate
            ' depends on ComboBox9's value.
            ApplyChecklist10Gate()

        Catch ex As Exception
            MessageBox.Show("Lỗi khi tải tiêu đề: " & ex.Message,
                            "Lỗi", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
