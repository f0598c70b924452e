<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Frm_Config
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.PanelBottom = New System.Windows.Forms.Panel()
        Me.Btn_Cancel = New System.Windows.Forms.Button()
        Me.Btn_Save = New System.Windows.Forms.Button()
        Me.TabControlMain = New System.Windows.Forms.TabControl()
        Me.TabPageSheets = New System.Windows.Forms.TabPage()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.But_FolderPDF = New System.Windows.Forms.Button()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txt_pdf = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cbb_list3 = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cbb_list2 = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cbb_list1 = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TabPageHideRows = New System.Windows.Forms.TabPage()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Btn_UncheckAllSheets = New System.Windows.Forms.Button()
        Me.Btn_CheckAllSheets = New System.Windows.Forms.Button()
        Me.txtRowtilte = New System.Windows.Forms.TextBox()
        Me.txt_HideMarker = New System.Windows.Forms.TextBox()
        Me.LabelHideMarker = New System.Windows.Forms.Label()
        Me.txt_RepeatTilte = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txt_rng = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.But_selectrng = New System.Windows.Forms.Button()
        Me.Clb_sheets = New System.Windows.Forms.CheckedListBox()
        Me.TabPageChecklist = New System.Windows.Forms.TabPage()
        Me.GroupBoxMbnt = New System.Windows.Forms.GroupBox()
        Me.ComboBox10 = New System.Windows.Forms.ComboBox()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.ComboBox9 = New System.Windows.Forms.ComboBox()
        Me.Label18 = New System.Windows.Forms.Label()
        Me.But_loadtitle = New System.Windows.Forms.Button()
        Me.txt_title = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.ComboBox8 = New System.Windows.Forms.ComboBox()
        Me.Label17 = New System.Windows.Forms.Label()
        Me.ComboBox7 = New System.Windows.Forms.ComboBox()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.ComboBox6 = New System.Windows.Forms.ComboBox()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.ComboBox5 = New System.Windows.Forms.ComboBox()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.ComboBox4 = New System.Windows.Forms.ComboBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.ComboBox3 = New System.Windows.Forms.ComboBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.ComboBox2 = New System.Windows.Forms.ComboBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.ComboBox1 = New System.Windows.Forms.ComboBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.TabPagePrint = New System.Windows.Forms.TabPage()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.TextBox3 = New System.Windows.Forms.TextBox()
        Me.Label21 = New System.Windows.Forms.Label()
        Me.ComboBox11 = New System.Windows.Forms.ComboBox()
        Me.Label20 = New System.Windows.Forms.Label()
        Me.PanelBottom.SuspendLayout()
        Me.TabControlMain.SuspendLayout()
        Me.TabPageSheets.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TabPageHideRows.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.TabPageChecklist.SuspendLayout()
        Me.GroupBoxMbnt.SuspendLayout()
        Me.TabPagePrint.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelBottom
        '
        Me.PanelBottom.Controls.Add(Me.Btn_Cancel)
        Me.PanelBottom.Controls.Add(Me.Btn_Save)
        Me.PanelBottom.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelBottom.Location = New System.Drawing.Point(0, 358)
        Me.PanelBottom.Name = "PanelBottom"
        Me.PanelBottom.Padding = New System.Windows.Forms.Padding(8, 6, 8, 6)
        Me.PanelBottom.Size = New System.Drawing.Size(530, 40)
        Me.PanelBottom.TabIndex = 1
        '
        'Btn_Cancel
        '
        Me.Btn_Cancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Btn_Cancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Btn_Cancel.Location = New System.Drawing.Point(444, 7)
        Me.Btn_Cancel.Name = "Btn_Cancel"
        Me.Btn_Cancel.Size = New System.Drawing.Size(78, 26)
        Me.Btn_Cancel.TabIndex = 1
        Me.Btn_Cancel.Text = "Hủy"
        Me.Btn_Cancel.UseVisualStyleBackColor = True
        '
        'Btn_Save
        '
        Me.Btn_Save.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Btn_Save.Location = New System.Drawing.Point(336, 7)
        Me.Btn_Save.Name = "Btn_Save"
        Me.Btn_Save.Size = New System.Drawing.Size(102, 26)
        Me.Btn_Save.TabIndex = 0
        Me.Btn_Save.Text = "Lưu cấu hình"
        Me.Btn_Save.UseVisualStyleBackColor = True
        '
        'TabControlMain
        '
        Me.TabControlMain.Controls.Add(Me.TabPageSheets)
        Me.TabControlMain.Controls.Add(Me.TabPageChecklist)
        Me.TabControlMain.Controls.Add(Me.TabPageHideRows)
        Me.TabControlMain.Controls.Add(Me.TabPagePrint)
        Me.TabControlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControlMain.Location = New System.Drawing.Point(0, 0)
        Me.TabControlMain.Name = "TabControlMain"
        Me.TabControlMain.SelectedIndex = 0
        Me.TabControlMain.Size = New System.Drawing.Size(530, 358)
        Me.TabControlMain.TabIndex = 0
        '
        'TabPageSheets
        '
        Me.TabPageSheets.AutoScroll = True
        Me.TabPageSheets.Controls.Add(Me.GroupBox1)
        Me.TabPageSheets.Location = New System.Drawing.Point(4, 22)
        Me.TabPageSheets.Name = "TabPageSheets"
        Me.TabPageSheets.Padding = New System.Windows.Forms.Padding(4)
        Me.TabPageSheets.Size = New System.Drawing.Size(522, 332)
        Me.TabPageSheets.TabIndex = 0
        Me.TabPageSheets.Text = "1. Sheet chính"
        Me.TabPageSheets.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.But_FolderPDF)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.txt_pdf)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 115)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(760, 65)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Thư mục lưu PDF*"
        '
        'But_FolderPDF
        '
        Me.But_FolderPDF.Location = New System.Drawing.Point(670, 22)
        Me.But_FolderPDF.Name = "But_FolderPDF"
        Me.But_FolderPDF.Size = New System.Drawing.Size(80, 26)
        Me.But_FolderPDF.TabIndex = 2
        Me.But_FolderPDF.Text = "Chọn..."
        Me.But_FolderPDF.UseVisualStyleBackColor = True
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(16, 26)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(80, 15)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Thư mục PDF*:"
        '
        'txt_pdf
        '
        Me.txt_pdf.Location = New System.Drawing.Point(140, 23)
        Me.txt_pdf.Name = "txt_pdf"
        Me.txt_pdf.Size = New System.Drawing.Size(520, 23)
        Me.txt_pdf.TabIndex = 1
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cbb_list3)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.cbb_list2)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.cbb_list1)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(760, 105)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Sheet mẫu biên bản nghiệm thu (PYC / BBNT)"
        '
        'cbb_list3
        '
        Me.cbb_list3.FormattingEnabled = True
        Me.cbb_list3.Location = New System.Drawing.Point(120, 74)
        Me.cbb_list3.Name = "cbb_list3"
        Me.cbb_list3.Size = New System.Drawing.Size(610, 23)
        Me.cbb_list3.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(16, 78)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(48, 15)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "BBNT*:"
        '
        'cbb_list2
        '
        Me.cbb_list2.FormattingEnabled = True
        Me.cbb_list2.Location = New System.Drawing.Point(120, 46)
        Me.cbb_list2.Name = "cbb_list2"
        Me.cbb_list2.Size = New System.Drawing.Size(610, 23)
        Me.cbb_list2.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 50)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(41, 15)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "PYC*:"
        '
        'cbb_list1
        '
        Me.cbb_list1.FormattingEnabled = True
        Me.cbb_list1.Location = New System.Drawing.Point(120, 18)
        Me.cbb_list1.Name = "cbb_list1"
        Me.cbb_list1.Size = New System.Drawing.Size(610, 23)
        Me.cbb_list1.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(52, 15)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "DMHS*:"
        '
        'TabPageHideRows
        '
        Me.TabPageHideRows.AutoScroll = True
        Me.TabPageHideRows.Controls.Add(Me.GroupBox3)
        Me.TabPageHideRows.Location = New System.Drawing.Point(4, 22)
        Me.TabPageHideRows.Name = "TabPageHideRows"
        Me.TabPageHideRows.Padding = New System.Windows.Forms.Padding(4)
        Me.TabPageHideRows.Size = New System.Drawing.Size(522, 332)
        Me.TabPageHideRows.TabIndex = 2
        Me.TabPageHideRows.Text = "3. Ẩn hàng"
        Me.TabPageHideRows.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Btn_UncheckAllSheets)
        Me.GroupBox3.Controls.Add(Me.Btn_CheckAllSheets)
        Me.GroupBox3.Controls.Add(Me.txtRowtilte)
        Me.GroupBox3.Controls.Add(Me.txt_HideMarker)
        Me.GroupBox3.Controls.Add(Me.LabelHideMarker)
        Me.GroupBox3.Controls.Add(Me.txt_RepeatTilte)
        Me.GroupBox3.Controls.Add(Me.Label8)
        Me.GroupBox3.Controls.Add(Me.Label7)
        Me.GroupBox3.Controls.Add(Me.Label6)
        Me.GroupBox3.Controls.Add(Me.txt_rng)
        Me.GroupBox3.Controls.Add(Me.Label5)
        Me.GroupBox3.Controls.Add(Me.But_selectrng)
        Me.GroupBox3.Controls.Add(Me.Clb_sheets)
        Me.GroupBox3.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(760, 310)
        Me.GroupBox3.TabIndex = 0
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Ẩn hàng khi in*"
        '
        'Btn_UncheckAllSheets
        '
        Me.Btn_UncheckAllSheets.Location = New System.Drawing.Point(146, 264)
        Me.Btn_UncheckAllSheets.Name = "Btn_UncheckAllSheets"
        Me.Btn_UncheckAllSheets.Size = New System.Drawing.Size(120, 26)
        Me.Btn_UncheckAllSheets.TabIndex = 10
        Me.Btn_UncheckAllSheets.Text = "Bỏ chọn"
        Me.Btn_UncheckAllSheets.UseVisualStyleBackColor = True
        '
        'Btn_CheckAllSheets
        '
        Me.Btn_CheckAllSheets.Location = New System.Drawing.Point(16, 264)
        Me.Btn_CheckAllSheets.Name = "Btn_CheckAllSheets"
        Me.Btn_CheckAllSheets.Size = New System.Drawing.Size(120, 26)
        Me.Btn_CheckAllSheets.TabIndex = 9
        Me.Btn_CheckAllSheets.Text = "Chọn tất cả"
        Me.Btn_CheckAllSheets.UseVisualStyleBackColor = True
        '
        'txtRowtilte
        '
        Me.txtRowtilte.Location = New System.Drawing.Point(480, 178)
        Me.txtRowtilte.Name = "txtRowtilte"
        Me.txtRowtilte.Size = New System.Drawing.Size(60, 23)
        Me.txtRowtilte.TabIndex = 8
        '
        'txt_HideMarker
        '
        Me.txt_HideMarker.Location = New System.Drawing.Point(460, 74)
        Me.txt_HideMarker.MaxLength = 20
        Me.txt_HideMarker.Name = "txt_HideMarker"
        Me.txt_HideMarker.Size = New System.Drawing.Size(80, 23)
        Me.txt_HideMarker.TabIndex = 11
        '
        'LabelHideMarker
        '
        Me.LabelHideMarker.AutoSize = True
        Me.LabelHideMarker.Location = New System.Drawing.Point(290, 78)
        Me.LabelHideMarker.Name = "LabelHideMarker"
        Me.LabelHideMarker.Size = New System.Drawing.Size(98, 15)
        Me.LabelHideMarker.TabIndex = 12
        Me.LabelHideMarker.Text = "Không ẩn khi ô chứa:"
        '
        'txt_RepeatTilte
        '
        Me.txt_RepeatTilte.Location = New System.Drawing.Point(420, 144)
        Me.txt_RepeatTilte.Name = "txt_RepeatTilte"
        Me.txt_RepeatTilte.Size = New System.Drawing.Size(240, 23)
        Me.txt_RepeatTilte.TabIndex = 6
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(290, 182)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(160, 15)
        Me.Label8.TabIndex = 7
        Me.Label8.Text = "Lặp tiêu đề khi ẩn ≥ N hàng:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(290, 148)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(60, 15)
        Me.Label7.TabIndex = 5
        Me.Label7.Text = "+ Tiêu đề:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.Label6.Location = New System.Drawing.Point(290, 114)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(85, 15)
        Me.Label6.TabIndex = 4
        Me.Label6.Text = "Lặp lại tiêu đề"
        '
        'txt_rng
        '
        Me.txt_rng.Location = New System.Drawing.Point(290, 46)
        Me.txt_rng.Name = "txt_rng"
        Me.txt_rng.Size = New System.Drawing.Size(370, 23)
        Me.txt_rng.TabIndex = 2
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(290, 24)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(115, 15)
        Me.Label5.TabIndex = 1
        Me.Label5.Text = "Chọn vùng kiểm tra:"
        '
        'But_selectrng
        '
        Me.But_selectrng.Location = New System.Drawing.Point(670, 44)
        Me.But_selectrng.Name = "But_selectrng"
        Me.But_selectrng.Size = New System.Drawing.Size(75, 26)
        Me.But_selectrng.TabIndex = 3
        Me.But_selectrng.Text = "Chọn"
        Me.But_selectrng.UseVisualStyleBackColor = True
        '
        'Clb_sheets
        '
        Me.Clb_sheets.FormattingEnabled = True
        Me.Clb_sheets.Location = New System.Drawing.Point(16, 24)
        Me.Clb_sheets.Name = "Clb_sheets"
        Me.Clb_sheets.Size = New System.Drawing.Size(250, 230)
        Me.Clb_sheets.TabIndex = 0
        '
        'TabPageChecklist
        '
        Me.TabPageChecklist.AutoScroll = True
        Me.TabPageChecklist.Controls.Add(Me.GroupBoxMbnt)
        Me.TabPageChecklist.Controls.Add(Me.But_loadtitle)
        Me.TabPageChecklist.Controls.Add(Me.txt_title)
        Me.TabPageChecklist.Controls.Add(Me.Label9)
        Me.TabPageChecklist.Controls.Add(Me.ComboBox8)
        Me.TabPageChecklist.Controls.Add(Me.Label17)
        Me.TabPageChecklist.Controls.Add(Me.ComboBox7)
        Me.TabPageChecklist.Controls.Add(Me.Label16)
        Me.TabPageChecklist.Controls.Add(Me.ComboBox6)
        Me.TabPageChecklist.Controls.Add(Me.Label15)
        Me.TabPageChecklist.Controls.Add(Me.ComboBox5)
        Me.TabPageChecklist.Controls.Add(Me.Label14)
        Me.TabPageChecklist.Controls.Add(Me.ComboBox4)
        Me.TabPageChecklist.Controls.Add(Me.Label13)
        Me.TabPageChecklist.Controls.Add(Me.ComboBox3)
        Me.TabPageChecklist.Controls.Add(Me.Label12)
        Me.TabPageChecklist.Controls.Add(Me.ComboBox2)
        Me.TabPageChecklist.Controls.Add(Me.Label11)
        Me.TabPageChecklist.Controls.Add(Me.ComboBox1)
        Me.TabPageChecklist.Controls.Add(Me.Label10)
        Me.TabPageChecklist.Location = New System.Drawing.Point(4, 22)
        Me.TabPageChecklist.Name = "TabPageChecklist"
        Me.TabPageChecklist.Padding = New System.Windows.Forms.Padding(4)
        Me.TabPageChecklist.Size = New System.Drawing.Size(522, 332)
        Me.TabPageChecklist.TabIndex = 1
        Me.TabPageChecklist.Text = "2. Checklist"
        Me.TabPageChecklist.UseVisualStyleBackColor = True
        '
        'GroupBoxMbnt
        '
        Me.GroupBoxMbnt.Controls.Add(Me.ComboBox10)
        Me.GroupBoxMbnt.Controls.Add(Me.Label19)
        Me.GroupBoxMbnt.Controls.Add(Me.ComboBox9)
        Me.GroupBoxMbnt.Controls.Add(Me.Label18)
        Me.GroupBoxMbnt.Location = New System.Drawing.Point(12, 160)
        Me.GroupBoxMbnt.Name = "GroupBoxMbnt"
        Me.GroupBoxMbnt.Size = New System.Drawing.Size(760, 85)
        Me.GroupBoxMbnt.TabIndex = 19
        Me.GroupBoxMbnt.TabStop = False
        Me.GroupBoxMbnt.Text = "PDF Checklist 9 && MBNT"
        '
        'ComboBox10
        '
        Me.ComboBox10.FormattingEnabled = True
        Me.ComboBox10.Location = New System.Drawing.Point(120, 50)
        Me.ComboBox10.Name = "ComboBox10"
        Me.ComboBox10.Size = New System.Drawing.Size(610, 23)
        Me.ComboBox10.TabIndex = 3
        '
        'Label19
        '
        Me.Label19.AutoSize = True
        Me.Label19.Location = New System.Drawing.Point(16, 54)
        Me.Label19.Name = "Label19"
        Me.Label19.Size = New System.Drawing.Size(90, 15)
        Me.Label19.TabIndex = 2
        Me.Label19.Text = "Field Công tác:"
        '
        'ComboBox9
        '
        Me.ComboBox9.FormattingEnabled = True
        Me.ComboBox9.Location = New System.Drawing.Point(120, 20)
        Me.ComboBox9.Name = "ComboBox9"
        Me.ComboBox9.Size = New System.Drawing.Size(610, 23)
        Me.ComboBox9.TabIndex = 1
        '
        'Label18
        '
        Me.Label18.AutoSize = True
        Me.Label18.Location = New System.Drawing.Point(16, 24)
        Me.Label18.Name = "Label18"
        Me.Label18.Size = New System.Drawing.Size(68, 15)
        Me.Label18.TabIndex = 0
        Me.Label18.Text = "Link MBNT:"
        '
        'But_loadtitle
        '
        Me.But_loadtitle.Location = New System.Drawing.Point(248, 8)
        Me.But_loadtitle.Name = "But_loadtitle"
        Me.But_loadtitle.Size = New System.Drawing.Size(90, 22)
        Me.But_loadtitle.TabIndex = 2
        Me.But_loadtitle.Text = "Tải tiêu đề"
        Me.But_loadtitle.UseVisualStyleBackColor = True
        '
        'txt_title
        '
        Me.txt_title.Location = New System.Drawing.Point(148, 9)
        Me.txt_title.Name = "txt_title"
        Me.txt_title.Size = New System.Drawing.Size(90, 20)
        Me.txt_title.TabIndex = 1
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(8, 12)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(140, 13)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "Nhập dòng chứa tiêu đề:"
        '
        'ComboBox8
        '
        Me.ComboBox8.FormattingEnabled = True
        Me.ComboBox8.Location = New System.Drawing.Point(490, 122)
        Me.ComboBox8.Name = "ComboBox8"
        Me.ComboBox8.Size = New System.Drawing.Size(240, 23)
        Me.ComboBox8.TabIndex = 18
        '
        'Label17
        '
        Me.Label17.AutoSize = True
        Me.Label17.Location = New System.Drawing.Point(400, 126)
        Me.Label17.Name = "Label17"
        Me.Label17.Size = New System.Drawing.Size(70, 15)
        Me.Label17.TabIndex = 17
        Me.Label17.Text = "Checklist 8:"
        '
        'ComboBox7
        '
        Me.ComboBox7.FormattingEnabled = True
        Me.ComboBox7.Location = New System.Drawing.Point(490, 94)
        Me.ComboBox7.Name = "ComboBox7"
        Me.ComboBox7.Size = New System.Drawing.Size(240, 23)
        Me.ComboBox7.TabIndex = 16
        '
        'Label16
        '
        Me.Label16.AutoSize = True
        Me.Label16.Location = New System.Drawing.Point(400, 98)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(70, 15)
        Me.Label16.TabIndex = 15
        Me.Label16.Text = "Checklist 7:"
        '
        'ComboBox6
        '
        Me.ComboBox6.FormattingEnabled = True
        Me.ComboBox6.Location = New System.Drawing.Point(490, 66)
        Me.ComboBox6.Name = "ComboBox6"
        Me.ComboBox6.Size = New System.Drawing.Size(240, 23)
        Me.ComboBox6.TabIndex = 14
        '
        'Label15
        '
        Me.Label15.AutoSize = True
        Me.Label15.Location = New System.Drawing.Point(400, 70)
        Me.Label15.Name = "Label15"
        Me.Label15.Size = New System.Drawing.Size(70, 15)
        Me.Label15.TabIndex = 13
        Me.Label15.Text = "Checklist 6:"
        '
        'ComboBox5
        '
        Me.ComboBox5.FormattingEnabled = True
        Me.ComboBox5.Location = New System.Drawing.Point(490, 38)
        Me.ComboBox5.Name = "ComboBox5"
        Me.ComboBox5.Size = New System.Drawing.Size(240, 23)
        Me.ComboBox5.TabIndex = 12
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Location = New System.Drawing.Point(400, 42)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(70, 15)
        Me.Label14.TabIndex = 11
        Me.Label14.Text = "Checklist 5:"
        '
        'ComboBox4
        '
        Me.ComboBox4.FormattingEnabled = True
        Me.ComboBox4.Location = New System.Drawing.Point(110, 122)
        Me.ComboBox4.Name = "ComboBox4"
        Me.ComboBox4.Size = New System.Drawing.Size(240, 23)
        Me.ComboBox4.TabIndex = 10
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(16, 126)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(70, 15)
        Me.Label13.TabIndex = 9
        Me.Label13.Text = "Checklist 4:"
        '
        'ComboBox3
        '
        Me.ComboBox3.FormattingEnabled = True
        Me.ComboBox3.Location = New System.Drawing.Point(110, 94)
        Me.ComboBox3.Name = "ComboBox3"
        Me.ComboBox3.Size = New System.Drawing.Size(240, 23)
        Me.ComboBox3.TabIndex = 8
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(16, 98)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(70, 15)
        Me.Label12.TabIndex = 7
        Me.Label12.Text = "Checklist 3:"
        '
        'ComboBox2
        '
        Me.ComboBox2.FormattingEnabled = True
        Me.ComboBox2.Location = New System.Drawing.Point(110, 66)
        Me.ComboBox2.Name = "ComboBox2"
        Me.ComboBox2.Size = New System.Drawing.Size(240, 23)
        Me.ComboBox2.TabIndex = 6
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(16, 70)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(70, 15)
        Me.Label11.TabIndex = 5
        Me.Label11.Text = "Checklist 2:"
        '
        'ComboBox1
        '
        Me.ComboBox1.FormattingEnabled = True
        Me.ComboBox1.Location = New System.Drawing.Point(110, 38)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(240, 23)
        Me.ComboBox1.TabIndex = 4
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(16, 42)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(70, 15)
        Me.Label10.TabIndex = 3
        Me.Label10.Text = "Checklist 1:"
        '
        'TabPagePrint
        '
        Me.TabPagePrint.AutoScroll = True
        Me.TabPagePrint.Controls.Add(Me.GroupBox5)
        Me.TabPagePrint.Controls.Add(Me.GroupBox2)
        Me.TabPagePrint.Location = New System.Drawing.Point(4, 22)
        Me.TabPagePrint.Name = "TabPagePrint"
        Me.TabPagePrint.Padding = New System.Windows.Forms.Padding(4)
        Me.TabPagePrint.Size = New System.Drawing.Size(522, 332)
        Me.TabPagePrint.TabIndex = 3
        Me.TabPagePrint.Text = "4. In / Xuất PDF"
        Me.TabPagePrint.UseVisualStyleBackColor = True
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.TextBox3)
        Me.GroupBox5.Controls.Add(Me.Label21)
        Me.GroupBox5.Controls.Add(Me.ComboBox11)
        Me.GroupBox5.Controls.Add(Me.Label20)
        Me.GroupBox5.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(760, 95)
        Me.GroupBox5.TabIndex = 0
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Cấu hình in ấn KCS"
        '
        'TextBox3
        '
        Me.TextBox3.Location = New System.Drawing.Point(140, 56)
        Me.TextBox3.Name = "TextBox3"
        Me.TextBox3.Size = New System.Drawing.Size(80, 23)
        Me.TextBox3.TabIndex = 3
        Me.TextBox3.Text = "1"
        '
        'Label21
        '
        Me.Label21.AutoSize = True
        Me.Label21.Location = New System.Drawing.Point(16, 60)
        Me.Label21.Name = "Label21"
        Me.Label21.Size = New System.Drawing.Size(95, 15)
        Me.Label21.TabIndex = 2
        Me.Label21.Text = "Ký tự để check:"
        '
        'ComboBox11
        '
        Me.ComboBox11.FormattingEnabled = True
        Me.ComboBox11.Location = New System.Drawing.Point(140, 24)
        Me.ComboBox11.Name = "ComboBox11"
        Me.ComboBox11.Size = New System.Drawing.Size(400, 23)
        Me.ComboBox11.TabIndex = 1
        '
        'Label20
        '
        Me.Label20.AutoSize = True
        Me.Label20.Location = New System.Drawing.Point(16, 28)
        Me.Label20.Name = "Label20"
        Me.Label20.Size = New System.Drawing.Size(108, 15)
        Me.Label20.TabIndex = 0
        Me.Label20.Text = "Chọn cột check in:"
        '
        'Frm_Config
        '
        Me.AcceptButton = Me.Btn_Save
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Btn_Cancel
        Me.ClientSize = New System.Drawing.Size(880, 680)
        Me.Controls.Add(Me.TabControlMain)
        Me.Controls.Add(Me.PanelBottom)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(820, 580)
        Me.Name = "Frm_Config"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Cấu hình in KCS"
        Me.PanelBottom.ResumeLayout(False)
        Me.TabControlMain.ResumeLayout(False)
        Me.TabPageSheets.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TabPageHideRows.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.TabPageChecklist.ResumeLayout(False)
        Me.TabPageChecklist.PerformLayout()
        Me.GroupBoxMbnt.ResumeLayout(False)
        Me.GroupBoxMbnt.PerformLayout()
        Me.TabPagePrint.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelBottom As System.Windows.Forms.Panel
    Friend WithEvents Btn_Cancel As System.Windows.Forms.Button
    Friend WithEvents Btn_Save As System.Windows.Forms.Button
    Friend WithEvents TabControlMain As System.Windows.Forms.TabControl
    Friend WithEvents TabPageSheets As System.Windows.Forms.TabPage
    Friend WithEvents TabPageHideRows As System.Windows.Forms.TabPage
    Friend WithEvents TabPageChecklist As System.Windows.Forms.TabPage
    Friend WithEvents TabPagePrint As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cbb_list3 As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cbb_list2 As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents cbb_list1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents But_FolderPDF As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txt_pdf As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Btn_UncheckAllSheets As System.Windows.Forms.Button
    Friend WithEvents Btn_CheckAllSheets As System.Windows.Forms.Button
    Friend WithEvents Clb_sheets As System.Windows.Forms.CheckedListBox
    Friend WithEvents txt_rng As System.Windows.Forms.TextBox
    Friend WithEvents txt_HideMarker As System.Windows.Forms.TextBox
    Friend WithEvents LabelHideMarker As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents But_selectrng As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtRowtilte As System.Windows.Forms.TextBox
    Friend WithEvents txt_RepeatTilte As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents GroupBoxMbnt As System.Windows.Forms.GroupBox
    Friend WithEvents But_loadtitle As System.Windows.Forms.Button
    Friend WithEvents ComboBox10 As System.Windows.Forms.ComboBox
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents ComboBox9 As System.Windows.Forms.ComboBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents ComboBox8 As System.Windows.Forms.ComboBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents ComboBox7 As System.Windows.Forms.ComboBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents ComboBox6 As System.Windows.Forms.ComboBox
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents ComboBox5 As System.Windows.Forms.ComboBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents ComboBox4 As System.Windows.Forms.ComboBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents ComboBox3 As System.Windows.Forms.ComboBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents ComboBox2 As System.Windows.Forms.ComboBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents txt_title As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents ComboBox11 As System.Windows.Forms.ComboBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents Label21 As System.Windows.Forms.Label
End Class
