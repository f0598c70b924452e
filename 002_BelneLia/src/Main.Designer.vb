Partial Class Main
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.Tab1 = Me.Factory.CreateRibbonTab
        Me.Group1 = Me.Factory.CreateRibbonGroup
        Me.Menu3 = Me.Factory.CreateRibbonMenu
        Me.ButSh_Hide = Me.Factory.CreateRibbonButton
        Me.ButSh_Unhide = Me.Factory.CreateRibbonButton
        Me.ButSh_UnCol = Me.Factory.CreateRibbonButton
        Me.ButSh_UnRow = Me.Factory.CreateRibbonButton
        Me.ButSh_DelHiddenCol = Me.Factory.CreateRibbonButton
        Me.ButSh_DelHiddenRow = Me.Factory.CreateRibbonButton
        Me.ButSh_Del = Me.Factory.CreateRibbonButton
        Me.Menu2 = Me.Factory.CreateRibbonMenu
        Me.ButName_Unhide = Me.Factory.CreateRibbonButton
        Me.ButName_Del = Me.Factory.CreateRibbonButton
        Me.ButName_DelHide = Me.Factory.CreateRibbonButton
        Me.But_CreNames = Me.Factory.CreateRibbonButton
        Me.Separator2 = Me.Factory.CreateRibbonSeparator
        Me.But_DelRow = Me.Factory.CreateRibbonButton
        Me.But_DelCol = Me.Factory.CreateRibbonButton
        Me.Separator1 = Me.Factory.CreateRibbonSeparator
        Me.But_HideCol = Me.Factory.CreateRibbonButton
        Me.But_HideRow = Me.Factory.CreateRibbonButton
        Me.Separator3 = Me.Factory.CreateRibbonSeparator
        Me.Menu4 = Me.Factory.CreateRibbonMenu
        Me.HL_Formula = Me.Factory.CreateRibbonButton
        Me.HL_Dup = Me.Factory.CreateRibbonButton
        Me.HL_Search = Me.Factory.CreateRibbonButton
        Me.Group4 = Me.Factory.CreateRibbonGroup
        Me.ComboBoxSheets = Me.Factory.CreateRibbonComboBox
        Me.Button1 = Me.Factory.CreateRibbonButton
        Me.Group7 = Me.Factory.CreateRibbonGroup
        Me.Menu1 = Me.Factory.CreateRibbonMenu
        Me.ButTxt_Nor = Me.Factory.CreateRibbonButton
        Me.ButTxt_Up = Me.Factory.CreateRibbonButton
        Me.ButTxt_Pro = Me.Factory.CreateRibbonButton
        Me.ButTxt_Pro2 = Me.Factory.CreateRibbonButton
        Me.But_Across = Me.Factory.CreateRibbonButton
        Me.But_MergeRow = Me.Factory.CreateRibbonButton
        Me.But_Merge = Me.Factory.CreateRibbonButton
        Me.sBut_swap = Me.Factory.CreateRibbonSplitButton
        Me.But_swap = Me.Factory.CreateRibbonButton
        Me.But_VaF = Me.Factory.CreateRibbonButton
        Me.But_SetPage = Me.Factory.CreateRibbonButton
        Me.Group2 = Me.Factory.CreateRibbonGroup
        Me.But_EndW = Me.Factory.CreateRibbonButton
        Me.But_Holiday = Me.Factory.CreateRibbonButton
        Me.But_Cap = Me.Factory.CreateRibbonButton
        Me.But_ConvertFont = Me.Factory.CreateRibbonButton
        Me.But_SendMail = Me.Factory.CreateRibbonButton
        Me.Group8 = Me.Factory.CreateRibbonGroup
        Me.But_PrintKCS2 = Me.Factory.CreateRibbonButton
        Me.But_NKTC = Me.Factory.CreateRibbonButton
        Me.But_FillNKTC = Me.Factory.CreateRibbonButton
        Me.But_KQTN = Me.Factory.CreateRibbonButton
        Me.But_Set = Me.Factory.CreateRibbonButton
        Me.But_Tasksheet = Me.Factory.CreateRibbonButton
        Me.But_PrintKCS = Me.Factory.CreateRibbonButton
        Me.Button2 = Me.Factory.CreateRibbonButton
        Me.But_pub = Me.Factory.CreateRibbonButton
        Me.But_Fill = Me.Factory.CreateRibbonButton
        Me.GroupCopilot = Me.Factory.CreateRibbonGroup()
        Me.But_Copilot = Me.Factory.CreateRibbonButton()
        Me.But_AiConfig = Me.Factory.CreateRibbonButton()
        Me.Group3 = Me.Factory.CreateRibbonGroup
        Me.But_Info = Me.Factory.CreateRibbonButton
        Me.But_update = Me.Factory.CreateRibbonButton
        Me.Tab1.SuspendLayout()
        Me.Group1.SuspendLayout()
        Me.Group4.SuspendLayout()
        Me.Group7.SuspendLayout()
        Me.Group2.SuspendLayout()
        Me.Group8.SuspendLayout()
        Me.GroupCopilot.SuspendLayout()
        Me.Group3.SuspendLayout()
        Me.SuspendLayout()
        '
        'Tab1
        '
        Me.Tab1.ControlId.ControlIdType = Microsoft.Office.Tools.Ribbon.RibbonControlIdType.Office
        Me.Tab1.Groups.Add(Me.Group1)
        Me.Tab1.Groups.Add(Me.Group4)
        Me.Tab1.Groups.Add(Me.Group7)
        Me.Tab1.Groups.Add(Me.Group2)
        Me.Tab1.Groups.Add(Me.Group8)
        Me.Tab1.Groups.Add(Me.GroupCopilot)
        Me.Tab1.Groups.Add(Me.Group3)
        Me.Tab1.Label = "AlviVex v2"
        Me.Tab1.Name = "Tab1"
        '
        'Group1
        '
        Me.Group1.Items.Add(Me.Menu3)
        Me.Group1.Items.Add(Me.Menu2)
        Me.Group1.Items.Add(Me.But_CreNames)
        Me.Group1.Items.Add(Me.Separator2)
        Me.Group1.Items.Add(Me.But_DelRow)
        Me.Group1.Items.Add(Me.But_DelCol)
        Me.Group1.Items.Add(Me.ButSh_DelHiddenCol)
        Me.Group1.Items.Add(Me.Separator1)
        Me.Group1.Items.Add(Me.But_HideCol)
        Me.Group1.Items.Add(Me.But_HideRow)
        Me.Group1.Items.Add(Me.ButSh_DelHiddenRow)
        Me.Group1.Items.Add(Me.Separator3)
        Me.Group1.Items.Add(Me.Menu4)
        Me.Group1.Label = "Sheet"
        Me.Group1.Name = "Group1"
        '
        'Menu3
        '
        Me.Menu3.Items.Add(Me.ButSh_Hide)
        Me.Menu3.Items.Add(Me.ButSh_Unhide)
        Me.Menu3.Items.Add(Me.ButSh_UnCol)
        Me.Menu3.Items.Add(Me.ButSh_UnRow)
        Me.Menu3.Items.Add(Me.ButSh_Del)
        Me.Menu3.Label = "Sheets"
        Me.Menu3.Name = "Menu3"
        Me.Menu3.OfficeImageId = "PageSetupSheetDialog"
        Me.Menu3.ScreenTip = "Quản lý sheet"
        Me.Menu3.ShowImage = True
        '
        'ButSh_Hide
        '
        Me.ButSh_Hide.Label = "Ẩn tất cả sheets"
        Me.ButSh_Hide.Name = "ButSh_Hide"
        Me.ButSh_Hide.OfficeImageId = "AccessListCustomDatasheet"
        Me.ButSh_Hide.ShowImage = True
        '
        'ButSh_Unhide
        '
        Me.ButSh_Unhide.Label = "Hiện tất cả sheets"
        Me.ButSh_Unhide.Name = "ButSh_Unhide"
        Me.ButSh_Unhide.OfficeImageId = "DatasheetColumnLookup"
        Me.ButSh_Unhide.ShowImage = True
        '
        'ButSh_UnCol
        '
        Me.ButSh_UnCol.Label = "Hiện tất cả cột đang ẩn"
        Me.ButSh_UnCol.Name = "ButSh_UnCol"
        Me.ButSh_UnCol.OfficeImageId = "TableStyleColumnHeaders"
        Me.ButSh_UnCol.ShowImage = True
        '
        'ButSh_UnRow
        '
        Me.ButSh_UnRow.Label = "Hiện tất cả hàng đang ẩn"
        Me.ButSh_UnRow.Name = "ButSh_UnRow"
        Me.ButSh_UnRow.OfficeImageId = "TableStyleBandedRows"
        Me.ButSh_UnRow.ShowImage = True
        '
        'ButSh_DelHiddenCol
        '
        Me.ButSh_DelHiddenCol.Label = "Xóa cột đang bị ẩn"
        Me.ButSh_DelHiddenCol.Name = "ButSh_DelHiddenCol"
        Me.ButSh_DelHiddenCol.OfficeImageId = "TableColumnsDelete"
        Me.ButSh_DelHiddenCol.ShowImage = True
        Me.ButSh_DelHiddenCol.SuperTip = "Xóa các cột đang bị ẩn trong worksheet hoặc vùng chọn."
        '
        'ButSh_DelHiddenRow
        '
        Me.ButSh_DelHiddenRow.Label = "Xóa dòng đang bị ẩn"
        Me.ButSh_DelHiddenRow.Name = "ButSh_DelHiddenRow"
        Me.ButSh_DelHiddenRow.OfficeImageId = "TableRowsDelete"
        Me.ButSh_DelHiddenRow.ShowImage = True
        Me.ButSh_DelHiddenRow.SuperTip = "Xóa các dòng đang bị ẩn trong worksheet hoặc vùng chọn."
        '
        'ButSh_Del
        '
        Me.ButSh_Del.Label = "Xóa tất cả sheets khác"
        Me.ButSh_Del.Name = "ButSh_Del"
        Me.ButSh_Del.OfficeImageId = "SheetDelete"
        Me.ButSh_Del.ShowImage = True
        '
        'Menu2
        '
        Me.Menu2.Items.Add(Me.ButName_Unhide)
        Me.Menu2.Items.Add(Me.ButName_Del)
        Me.Menu2.Items.Add(Me.ButName_DelHide)
        Me.Menu2.Label = "Names"
        Me.Menu2.Name = "Menu2"
        Me.Menu2.OfficeImageId = "NameManager"
        Me.Menu2.ScreenTip = "Dọn Name trong workbook"
        Me.Menu2.ShowImage = True
        '
        'ButName_Unhide
        '
        Me.ButName_Unhide.Label = "Hiển thị Names ẩn"
        Me.ButName_Unhide.Name = "ButName_Unhide"
        Me.ButName_Unhide.OfficeImageId = "NameCreateFromSelection"
        Me.ButName_Unhide.ShowImage = True
        '
        'ButName_Del
        '
        Me.ButName_Del.Label = "Xóa Names bị lỗi"
        Me.ButName_Del.Name = "ButName_Del"
        Me.ButName_Del.OfficeImageId = "ErrorChecking"
        Me.ButName_Del.ShowImage = True
        '
        'ButName_DelHide
        '
        Me.ButName_DelHide.Label = "Xóa Names ẩn"
        Me.ButName_DelHide.Name = "ButName_DelHide"
        Me.ButName_DelHide.OfficeImageId = "PivotClearAll"
        Me.ButName_DelHide.ShowImage = True
        '
        'But_CreNames
        '
        Me.But_CreNames.Image = My.Resources.Resources.trial
        Me.But_CreNames.Label = "Quản lý Names"
        Me.But_CreNames.Name = "But_CreNames"
        Me.But_CreNames.ShowImage = True
        Me.But_CreNames.SuperTip = "Mở trình quản lý Named Range."
        '
        'Separator2
        '
        Me.Separator2.Name = "Separator2"
        '
        'But_DelRow
        '
        Me.But_DelRow.Label = "Xóa hàng trống"
        Me.But_DelRow.Name = "But_DelRow"
        Me.But_DelRow.OfficeImageId = "TableRowsDelete"
        Me.But_DelRow.ShowImage = True
        Me.But_DelRow.SuperTip = "Xóa hàng không có giá trị trong vùng chọn."
        '
        'But_DelCol
        '
        Me.But_DelCol.Label = "Xóa cột trống"
        Me.But_DelCol.Name = "But_DelCol"
        Me.But_DelCol.OfficeImageId = "TableColumnsDelete"
        Me.But_DelCol.ShowImage = True
        Me.But_DelCol.SuperTip = "Xóa cột không có giá trị trong vùng chọn."
        '
        'Separator1
        '
        Me.Separator1.Name = "Separator1"
        '
        'But_HideCol
        '
        Me.But_HideCol.Image = My.Resources.Resources.column
        Me.But_HideCol.Label = "Ẩn cột trống"
        Me.But_HideCol.Name = "But_HideCol"
        Me.But_HideCol.ShowImage = True
        '
        'But_HideRow
        '
        Me.But_HideRow.Image = My.Resources.Resources.column__1_
        Me.But_HideRow.Label = "Ẩn hàng trống"
        Me.But_HideRow.Name = "But_HideRow"
        Me.But_HideRow.ShowImage = True
        '
        'Separator3
        '
        Me.Separator3.Name = "Separator3"
        '
        'Menu4
        '
        Me.Menu4.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.Menu4.Items.Add(Me.HL_Formula)
        Me.Menu4.Items.Add(Me.HL_Dup)
        Me.Menu4.Items.Add(Me.HL_Search)
        Me.Menu4.Label = "Highlight"
        Me.Menu4.Name = "Menu4"
        Me.Menu4.OfficeImageId = "ConditionalFormattingHighlightDuplicateValues"
        Me.Menu4.ScreenTip = "Tô màu ô theo điều kiện"
        Me.Menu4.ShowImage = True
        '
        'HL_Formula
        '
        Me.HL_Formula.Label = "Ô có công thức"
        Me.HL_Formula.Name = "HL_Formula"
        Me.HL_Formula.OfficeImageId = "FieldCodes"
        Me.HL_Formula.ShowImage = True
        '
        'HL_Dup
        '
        Me.HL_Dup.Label = "Ô có dữ liệu trùng"
        Me.HL_Dup.Name = "HL_Dup"
        Me.HL_Dup.OfficeImageId = "ObjectsRegroup"
        Me.HL_Dup.ShowImage = True
        '
        'HL_Search
        '
        Me.HL_Search.Label = "Ô có giá trị tìm kiếm"
        Me.HL_Search.Name = "HL_Search"
        Me.HL_Search.OfficeImageId = "FindDialog"
        Me.HL_Search.ShowImage = True
        '
        'Group4
        '
        Me.Group4.Items.Add(Me.ComboBoxSheets)
        Me.Group4.Items.Add(Me.Button1)
        Me.Group4.Label = "Chuyển tab nhanh"
        Me.Group4.Name = "Group4"
        '
        'ComboBoxSheets
        '
        Me.ComboBoxSheets.Label = "Chọn:"
        Me.ComboBoxSheets.Name = "ComboBoxSheets"
        Me.ComboBoxSheets.Text = Nothing
        '
        'Button1
        '
        Me.Button1.Image = My.Resources.Resources.gohome_action_ir_10235
        Me.Button1.Label = "Chuyển"
        Me.Button1.Name = "Button1"
        Me.Button1.ShowImage = True
        Me.Button1.SuperTip = "Chuyển tới sheet đã chọn trong danh sách."
        '
        'Group7
        '
        Me.Group7.Items.Add(Me.Menu1)
        Me.Group7.Items.Add(Me.But_Across)
        Me.Group7.Items.Add(Me.But_MergeRow)
        Me.Group7.Items.Add(Me.But_Merge)
        Me.Group7.Items.Add(Me.sBut_swap)
        Me.Group7.Items.Add(Me.But_SetPage)
        Me.Group7.Label = "Định dạng"
        Me.Group7.Name = "Group7"
        '
        'Menu1
        '
        Me.Menu1.Items.Add(Me.ButTxt_Nor)
        Me.Menu1.Items.Add(Me.ButTxt_Up)
        Me.Menu1.Items.Add(Me.ButTxt_Pro)
        Me.Menu1.Items.Add(Me.ButTxt_Pro2)
        Me.Menu1.Label = "Văn bản"
        Me.Menu1.Name = "Menu1"
        Me.Menu1.OfficeImageId = "Spelling"
        Me.Menu1.ScreenTip = "Chuyển kiểu chữ vùng chọn"
        Me.Menu1.ShowImage = True
        '
        'ButTxt_Nor
        '
        Me.ButTxt_Nor.Label = "chữ thường"
        Me.ButTxt_Nor.Name = "ButTxt_Nor"
        Me.ButTxt_Nor.OfficeImageId = "HyphenationOptions"
        Me.ButTxt_Nor.ShowImage = True
        '
        'ButTxt_Up
        '
        Me.ButTxt_Up.Label = "CHỮ IN HOA"
        Me.ButTxt_Up.Name = "ButTxt_Up"
        Me.ButTxt_Up.OfficeImageId = "FontSizeIncrease"
        Me.ButTxt_Up.ShowImage = True
        '
        'ButTxt_Pro
        '
        Me.ButTxt_Pro.Label = "In hoa đầu câu"
        Me.ButTxt_Pro.Name = "ButTxt_Pro"
        Me.ButTxt_Pro.OfficeImageId = "ChangeCaseDialogClassic"
        Me.ButTxt_Pro.ShowImage = True
        '
        'ButTxt_Pro2
        '
        Me.ButTxt_Pro2.Label = "In Hoa Từng Chữ"
        Me.ButTxt_Pro2.Name = "ButTxt_Pro2"
        Me.ButTxt_Pro2.OfficeImageId = "TextDirection"
        Me.ButTxt_Pro2.ShowImage = True
        '
        'But_Across
        '
        Me.But_Across.Label = "Căn giữa"
        Me.But_Across.Name = "But_Across"
        Me.But_Across.OfficeImageId = "MergeCellsAcross"
        Me.But_Across.ShowImage = True
        Me.But_Across.SuperTip = "Căn giữa ngang vùng chọn (Center Across Selection)."
        '
        'But_MergeRow
        '
        Me.But_MergeRow.Label = "Gộp ngang"
        Me.But_MergeRow.Name = "But_MergeRow"
        Me.But_MergeRow.OfficeImageId = "MergeCenter"
        Me.But_MergeRow.ShowImage = True
        Me.But_MergeRow.SuperTip = "Gộp ô theo từng hàng trong vùng chọn."
        '
        'But_Merge
        '
        Me.But_Merge.Label = "Tách/Gộp ô"
        Me.But_Merge.Name = "But_Merge"
        Me.But_Merge.OfficeImageId = "MergeCenter"
        Me.But_Merge.ShowImage = True
        Me.But_Merge.SuperTip = "Gộp hoặc tách ô, giữ nội dung."
        '
        'sBut_swap
        '
        Me.sBut_swap.Items.Add(Me.But_swap)
        Me.sBut_swap.Items.Add(Me.But_VaF)
        Me.sBut_swap.Label = "Hoán đổi"
        Me.sBut_swap.Name = "sBut_swap"
        Me.sBut_swap.OfficeImageId = "MailMergeMatchFields"
        Me.sBut_swap.SuperTip = "Chọn 2 vùng (Ctrl), hoặc 2 cột/hàng kề nhau, rồi hoán đổi."
        '
        'But_swap
        '
        Me.But_swap.Label = "Chỉ định dạng"
        Me.But_swap.Name = "But_swap"
        Me.But_swap.OfficeImageId = "MailMergeMatchFields"
        Me.But_swap.ShowImage = True
        '
        'But_VaF
        '
        Me.But_VaF.Label = "Giá trị + định dạng"
        Me.But_VaF.Name = "But_VaF"
        Me.But_VaF.OfficeImageId = "MailMergeMatchFields"
        Me.But_VaF.ShowImage = True
        '
        'But_SetPage
        '
        Me.But_SetPage.Label = "Căn lề A4"
        Me.But_SetPage.Name = "But_SetPage"
        Me.But_SetPage.OfficeImageId = "PrintSetupDialog"
        Me.But_SetPage.ShowImage = True
        Me.But_SetPage.SuperTip = "Căn lề chuẩn A4, không scale trang."
        '
        'Group2
        '
        Me.Group2.Items.Add(Me.But_EndW)
        Me.Group2.Items.Add(Me.But_Holiday)
        Me.Group2.Items.Add(Me.But_Cap)
        Me.Group2.Items.Add(Me.But_ConvertFont)
        Me.Group2.Items.Add(Me.But_SendMail)
        Me.Group2.Label = "Tiện ích"
        Me.Group2.Name = "Group2"
        '
        'But_EndW
        '
        Me.But_EndW.Image = My.Resources.Resources.calendar_with_day_off
        Me.But_EndW.Label = "Cuối tuần"
        Me.But_EndW.Name = "But_EndW"
        Me.But_EndW.ShowImage = True
        Me.But_EndW.SuperTip = "Ghi chú Thứ 7 / Chủ nhật trong vùng ngày đã chọn."
        '
        'But_Holiday
        '
        Me.But_Holiday.Image = My.Resources.Resources.calendar_with_day_off
        Me.But_Holiday.Label = "Ngày lễ"
        Me.But_Holiday.Name = "But_Holiday"
        Me.But_Holiday.ShowImage = True
        Me.But_Holiday.SuperTip = "Chọn cột hoặc vùng (Ctrl nhiều cột) để so khớp ngày với bảng lễ 2 cột AlviVex_NgayLe. Cột nguyên chỉ quét tới dòng dữ liệu cuối. Comment tên lễ + dòng ngày trùng, rồi chọn ô. Xóa Name để chọn lại bảng."
        '
        'But_Cap
        '
        Me.But_Cap.Image = My.Resources.Resources.data_capture
        Me.But_Cap.Label = "Chụp màn hình"
        Me.But_Cap.Name = "But_Cap"
        Me.But_Cap.ShowImage = True
        Me.But_Cap.SuperTip = "Chụp màn hình và lưu file PNG."
        '
        'But_ConvertFont
        '
        Me.But_ConvertFont.Image = My.Resources.Resources.exchange
        Me.But_ConvertFont.Label = "Đổi font"
        Me.But_ConvertFont.Name = "But_ConvertFont"
        Me.But_ConvertFont.ShowImage = True
        Me.But_ConvertFont.SuperTip = "Chuyển đổi font chữ vùng chọn."
        '
        'But_SendMail
        '
        Me.But_SendMail.OfficeImageId = "SendReceiveMenu"
        Me.But_SendMail.Label = "Gửi Mail"
        Me.But_SendMail.Name = "But_SendMail"
        Me.But_SendMail.ShowImage = True
        Me.But_SendMail.SuperTip = "Mở công cụ gửi email hàng loạt (Mail Merge) từ dữ liệu Excel."
        '
        'Group8
        '
        Me.Group8.Items.Add(Me.But_PrintKCS2)
        Me.Group8.Items.Add(Me.But_NKTC)
        Me.Group8.Items.Add(Me.But_FillNKTC)
        Me.Group8.Items.Add(Me.But_KQTN)
        Me.Group8.Items.Add(Me.But_Set)
        Me.Group8.Items.Add(Me.But_Tasksheet)
        Me.Group8.Items.Add(Me.But_PrintKCS)
        Me.Group8.Items.Add(Me.Button2)
        Me.Group8.Items.Add(Me.But_pub)
        Me.Group8.Items.Add(Me.But_Fill)
        Me.Group8.Label = "Hồ sơ"
        Me.Group8.Name = "Group8"
        '
        'GroupCopilot
        '
        Me.GroupCopilot.Items.Add(Me.But_Copilot)
        Me.GroupCopilot.Items.Add(Me.But_AiConfig)
        Me.GroupCopilot.Label = "AI"
        Me.GroupCopilot.Name = "GroupCopilot"
        '
        'But_Copilot
        '
        Me.But_Copilot.Label = "Trợ lý AI"
        Me.But_Copilot.Name = "But_Copilot"
        Me.But_Copilot.ShowImage = True
        Me.But_Copilot.SuperTip = "Mở khung chat bên phải: hỏi vùng chọn, gợi ý theo sheet, và ghi công thức sau khi " &
            "xác nhận. Dùng Cấu hình AI của add-in."
        '
        'But_AiConfig
        '
        Me.But_AiConfig.Label = "Cấu hình AI"
        Me.But_AiConfig.Name = "But_AiConfig"
        Me.But_AiConfig.ShowImage = True
        Me.But_AiConfig.SuperTip = "Nhà cung cấp, model và API key dùng chung cho Trợ lý AI và các tính năng AI khác. " &
            "Key lưu trên máy, không ghi vào workbook."
        '
        'But_PrintKCS2
        '
        Me.But_PrintKCS2.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.But_PrintKCS2.Image = My.Resources.Resources.printer
        Me.But_PrintKCS2.Label = "Print KCS"
        Me.But_PrintKCS2.Name = "But_PrintKCS2"
        Me.But_PrintKCS2.ShowImage = True
        Me.But_PrintKCS2.SuperTip = "Xuất hồ sơ KCS theo cấu hình."
        '
        'But_NKTC
        '
        Me.But_NKTC.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.But_NKTC.Image = My.Resources.Resources.agenda
        Me.But_NKTC.Label = "Nhật ký TC"
        Me.But_NKTC.Name = "But_NKTC"
        Me.But_NKTC.ShowImage = True
        Me.But_NKTC.SuperTip = "Xuất nhật ký thi công ra sheet NKTC_KQ."
        '
        'But_FillNKTC
        '
        Me.But_FillNKTC.Image = My.Resources.Resources.agenda
        Me.But_FillNKTC.Label = "Điền form NKTC"
        Me.But_FillNKTC.Name = "But_FillNKTC"
        Me.But_FillNKTC.ShowImage = True
        Me.But_FillNKTC.SuperTip = "Chọn ngày từ NKTC_KQ và điền thi công/nghiệm thu vào form NKTC."
        '
        'But_KQTN
        '
        Me.But_KQTN.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.But_KQTN.Image = My.Resources.Resources.agenda
        Me.But_KQTN.Label = "Xuất KQTN"
        Me.But_KQTN.Name = "But_KQTN"
        Me.But_KQTN.ShowImage = True
        Me.But_KQTN.SuperTip = "Xuất kết quả thí nghiệm ra sheet KQTN."
        '
        'But_Set
        '
        Me.But_Set.Image = My.Resources.Resources.settings
        Me.But_Set.Label = "Cấu hình chung"
        Me.But_Set.Name = "But_Set"
        Me.But_Set.ShowImage = True
        Me.But_Set.SuperTip = "Cấu hình dữ liệu dùng chung cho KCS, Nhật ký, KQTN và Danh mục."
        '
        'But_Tasksheet
        '
        Me.But_Tasksheet.Image = My.Resources.Resources.agenda
        Me.But_Tasksheet.Label = "Cấu hình NK"
        Me.But_Tasksheet.Name = "But_Tasksheet"
        Me.But_Tasksheet.ShowImage = True
        Me.But_Tasksheet.SuperTip = "Cấu hình xuất nhật ký thi công."
        '
        'But_PrintKCS
        '
        Me.But_PrintKCS.Image = My.Resources.Resources.inkjet
        Me.But_PrintKCS.Label = "In hàng loạt"
        Me.But_PrintKCS.Name = "But_PrintKCS"
        Me.But_PrintKCS.ShowImage = True
        Me.But_PrintKCS.SuperTip = "Mở công cụ in hồ sơ hàng loạt."
        '
        'Button2
        '
        Me.Button2.Image = My.Resources.Resources.trial
        Me.Button2.Label = "Tạo danh mục"
        Me.Button2.Name = "Button2"
        Me.Button2.ShowImage = True
        '
        'But_pub
        '
        Me.But_pub.Image = My.Resources.Resources.pdf
        Me.But_pub.Label = "Xuất PDF"
        Me.But_pub.Name = "But_pub"
        Me.But_pub.ShowImage = True
        Me.But_pub.SuperTip = "Xuất PDF theo vùng in của sheet hiện tại."
        '
        'But_Fill
        '
        Me.But_Fill.Image = My.Resources.Resources.gohome_action_ir_10235
        Me.But_Fill.Label = "Điền giá trị"
        Me.But_Fill.Name = "But_Fill"
        Me.But_Fill.ShowImage = True
        Me.But_Fill.SuperTip = "Điền cột đích theo điều kiện cột nguồn (chỉ dòng hiển thị)."
        '
        'Group3
        '
        Me.Group3.Items.Add(Me.But_Info)
        Me.Group3.Items.Add(Me.But_update)
        Me.Group3.Label = "Hệ thống"
        Me.Group3.Name = "Group3"
        '
        'But_Info
        '
        Me.But_Info.Image = My.Resources.Resources.authorization
        Me.But_Info.Label = "Tác giả"
        Me.But_Info.Name = "But_Info"
        Me.But_Info.ShowImage = True
        '
        'But_update
        '
        Me.But_update.Image = My.Resources.Resources.update
        Me.But_update.Label = "Cập nhật"
        Me.But_update.Name = "But_update"
        Me.But_update.ShowImage = True
        '
        'Main
        '
        Me.Name = "Main"
        Me.RibbonType = "Microsoft.Excel.Workbook"
        Me.Tabs.Add(Me.Tab1)
        Me.Tab1.ResumeLayout(False)
        Me.Tab1.PerformLayout()
        Me.Group1.ResumeLayout(False)
        Me.Group1.PerformLayout()
        Me.Group4.ResumeLayout(False)
        Me.Group4.PerformLayout()
        Me.Group7.ResumeLayout(False)
        Me.Group7.PerformLayout()
        Me.Group2.ResumeLayout(False)
        Me.Group2.PerformLayout()
        Me.Group8.ResumeLayout(False)
        Me.Group8.PerformLayout()
        Me.GroupCopilot.ResumeLayout(False)
        Me.GroupCopilot.PerformLayout()
        Me.Group3.ResumeLayout(False)
        Me.Group3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
