' Runs the ribbon's startup, its license gating and its sheet-management buttons in Excel. On
' load, icons are resized and attached to the buttons. Then every control in every tab and group
' is enabled or disabled from LicenseService.IsLocked, walking into menus and split buttons so
' nested items follow the same rule. Three of the sheet handlers first read the running Excel
' application into the shared App field, and two of them turn off an application setting that a
' Finally block restores. The remaining handlers open the AI settings dialog, toggle CopilotHost
' or show the mail form.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class Main
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    ''' <summary>
    ''' These buttons are declared WithEvents so the Handles clauses below can attach Click handlers
    ''' to them; Button1 and Button2 only receive icons here.
    ''' </summary>
    Friend WithEvents But_update As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_Across As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_swap As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_VaF As Microsoft.Office.Tools.Ribbon.RibbonButton
    Public WithEvents But_pub As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_PrintKCS2 As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_Tasksheet As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_SendMail As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_HideRow As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_HideCol As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_Copilot As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_AiConfig As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_Set As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Button1 As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_Fill As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_CreNames As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Button2 As Microsoft.Office.Tools.Ribbon.RibbonButton

    ''' <summary>
    ''' Runs when the ribbon loads, setting icons first and then Enabled states from the current
    ''' license state; because ApplyLicenseLock is Friend, other code in the assembly can apply it
    ''' again.
    ''' </summary>
    Private Sub Main_RibbonLoad(sender As Object, e As RibbonUIEventArgs) Handles MyBase.Load
        ApplyRibbonIcons()
        ApplyLicenseLock(LicenseService.IsLocked)
    End Sub

    ''' <summary>
    ''' Tắt toàn bộ nút Ribbon khi license bị khóa (chưa đăng ký hoặc hết hạn),
    ''' chỉ giữ lại Thông tin / Cập nhật.
    ''' </summary>
    Friend Sub ApplyLicenseLock(ByVal locked As Boolean)
        ' An exception anywhere in the walk ends it silently, so controls after the failing one
        ' keep their previous Enabled state.
        Try
            For Each tab As RibbonTab In Me.Tabs
                ' Tabs or groups with no collection are skipped rather than allowed to throw
                ' inside the loop.
                If tab Is Nothing OrElse tab.Groups Is Nothing Then Continue For
                For Each group As RibbonGroup In tab.Groups
                    If group Is Nothing OrElse group.Items Is Nothing Then Continue For
                    For Each ctrl As RibbonControl In group.Items
                        SetRibbonItemEnabled(ctrl, locked)
                    Next
                Next
            Next
        Catch ex As Exception
            ' Tránh crash Ribbon nếu có control đặc biệt
        End Try
    End Sub

    Private Sub SetRibbonItemEnabled(ByVal item As RibbonControl, ByVal locked As Boolean)
        If item Is Nothing Then Exit Sub
        ' Các nút KHÔNG bị khóa trong bản demo / hết hạn:
        Dim alwaysAllowed As Boolean = (item Is But_Info OrElse item Is But_update)
        ' The Try wraps only the assignment, so a control that rejects Enabled still has its
        ' sub-items processed below.
        Try
            item.Enabled = If(locked, alwaysAllowed, True)
        Catch
            ' Bỏ qua control không cho phép đặt Enabled
        End Try
        ' Xử lý đệ quy Menu / SplitButton
        Dim menu As RibbonMenu = TryCast(item, RibbonMenu)
        ' Children are visited even when the parent menu is itself disabled, so a later call with
        ' locked=False re-enables the whole subtree.
        If menu IsNot Nothing AndAlso menu.Items IsNot Nothing Then
            For Each subItem As RibbonControl In menu.Items
                SetRibbonItemEnabled(subItem, locked)
            Next
        Else
            ' Split buttons are checked only when the item is not a RibbonMenu.
            Dim split As RibbonSplitButton = TryCast(item, RibbonSplitButton)
            If split IsNot Nothing AndAlso split.Items IsNot Nothing Then
                For Each subItem As RibbonControl In split.Items
                    SetRibbonItemEnabled(subItem, locked)
                Next
            End If
        End If
    End Sub

    Private Sub ApplyRibbonIcons()
        ' Several buttons share one source image (trial, agenda, settings,
        ' gohome_action_ir_10235); each call passes it through SetButtonIcon separately.
        SetButtonIcon(Button1, My.Resources.gohome_action_ir_10235)            ' Home
        SetButtonIcon(But_CreNames, My.Resources.trial)                 ' Tên
        SetButtonIcon(But_HideRow, My.Resources.column__1_)                   ' Hàng 
        SetButtonIcon(But_HideCol, My.Resources.column)                     ' Cột
        SetButtonIcon(But_EndW, My.Resources.calendar_with_day_off)             ' Kết thúc tuần
        SetButtonIcon(But_Holiday, My.Resources.calendar_with_day_off)               ' Ngày lễ
        SetButtonIcon(But_Cap, My.Resources.data_capture)                   ' Sao chép nhóm ô
        SetButtonIcon(But_ConvertFont, My.Resources.exchange)             ' Chuyển đổi Font
        SetButtonIcon(But_Fill, My.Resources.gohome_action_ir_10235)                ' Tích ô
        SetButtonIcon(Button2, My.Resources.trial)                   ' Tên
        SetButtonIcon(But_PrintKCS2, My.Resources.printer)                ' In KCS 
        SetButtonIcon(But_Set, My.Resources.settings)                   ' Cài đặt
        SetButtonIcon(But_NKTC, My.Resources.agenda)                ' NKTCMS
        SetButtonIcon(But_FillNKTC, My.Resources.agenda)            ' T Kho CXT
        SetButtonIcon(But_KQTN, My.Resources.agenda)            ' Báo cáo KQTN
        SetButtonIcon(But_Tasksheet, My.Resources.agenda)           ' Nhật ký công việc
        SetButtonIcon(But_PrintKCS, My.Resources.inkjet)              ' In KCS  
        SetButtonIcon(But_pub, My.Resources.pdf)                 ' Xuất PDF
        SetButtonIcon(But_Info, My.Resources.authorization)               ' Thông tin
        SetButtonIcon(But_update, My.Resources.update)               ' Cập nhật
        SetButtonIcon(But_AiConfig, My.Resources.settings)               ' Cài đặt AI
        SetButtonIcon(But_Copilot, My.Resources.trial)               ' Trợ lý AI
    End Sub

    Private Sub But_AiConfig_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles But_AiConfig.Click
        Try
            ' The Using block disposes the form once the modal ShowDialog returns; a failure while
            ' building or showing it goes to Helper.BaoLoi with a prefix.
            Using f As New Frm_AiSettings()
                f.ShowDialog()
            End Using
        Catch ex As Exception
            Helper.BaoLoi("Lỗi cấu hình AI: " & ex.Message)
        End Try
    End Sub

    Private Sub But_Copilot_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles But_Copilot.Click
        Try
            ' Any exception from CopilotHost.Toggle is caught and passed to Helper.BaoLoi, so the
            ' ribbon callback does not throw.
            CopilotHost.Toggle()
        Catch ex As Exception
            Helper.BaoLoi("Lỗi Trợ lý AI: " & ex.Message)
        End Try
    End Sub


    Private Sub But_SendMail_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles But_SendMail.Click
        ' Shows the shared Instance modelessly; BringToFront raises it when it is already open
        ' behind other windows.
        Frm_SendMail.Instance.Show()
        Frm_SendMail.Instance.BringToFront()
    End Sub


    Private Shared Sub SetButtonIcon(ByVal btn As RibbonButton, ByVal source As Image)
        ' Forces regular size and scales the image to RibbonIconHelper.RegularIconSize; ShowImage
        ' must be True or the ribbon does not display the image.
        btn.ControlSize = RibbonControlSize.RibbonControlSizeRegular
        btn.Image = RibbonIconHelper.ResizeForRibbon(source, RibbonIconHelper.RegularIconSize)
        btn.ShowImage = True
    End Sub

    Private Sub ButSh_Hide_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButSh_Hide.Click
        ' App is reassigned from the add-in on every click before any workbook check.
        App = Globals.ThisAddIn.Application
        ' Kiểm tra an toàn
        If App Is Nothing OrElse App.ActiveWorkbook Is Nothing OrElse App.ActiveSheet Is Nothing Then Exit Sub

        ' Matching is by name, so the active sheet stays visible and Excel's rule that at least
        ' one sheet stays visible is kept. Only the Worksheets collection is walked, so chart
        ' sheets are left as they are.
        Dim currentName As String = App.ActiveSheet.Name
        For Each ws As Worksheet In App.ActiveWorkbook.Worksheets
            If ws.Name <> currentName Then
                ws.Visible = XlSheetVisibility.xlSheetHidden
            End If
        Next

        Helper.ThongBao("Đã ẩn tất cả sheet trừ sheet đang chọn.")
    End Sub

    Private Sub ButSh_Unhide_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButSh_Unhide.Click
        App = Globals.ThisAddIn.Application

        If App Is Nothing OrElse App.ActiveWorkbook Is Nothing Then Exit Sub
        ' Tránh màn hình nhấp nháy khi thao tác hàng loạt
        App.ScreenUpdating = False
        ' ScreenUpdating is switched off before the Try, and the Finally sets it to True rather
        ' than to a saved value.
        Try
            ' Duyệt theo Sheets (cả Worksheet và Chart)
            For Each sh In App.ActiveWorkbook.Sheets
                ' sh is untyped, so Visible is set by late binding and works for both worksheets
                ' and chart sheets; a failing sheet is skipped and the loop goes on.
                Try
                    sh.Visible = XlSheetVisibility.xlSheetVisible
                Catch ex As Exception
                    ' Một số chart đặc biệt có thể không đổi được visibility – bỏ qua
                End Try
            Next
        Finally
            App.ScreenUpdating = True
        End Try
        Helper.ThongBao("Đã hiện tất cả sheet.")
    End Sub

    Private Sub ButSh_Del_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButSh_Del.Click
        App = Globals.ThisAddIn.Application
        If App Is Nothing OrElse App.ActiveWorkbook Is Nothing OrElse App.ActiveSheet Is Nothing Then Exit Sub
        ' Lưu lại tên sheet đang active
        Dim currentSheetName As String = App.ActiveSheet.Name
        Dim wb As Workbook = App.ActiveWorkbook

        ' Giữ lại ít nhất 1 sheet trong workbook
        Dim keepCount As Integer = Math.Max(0, wb.Worksheets.Count - 1)

        ' The prior DisplayAlerts value is saved and restored exactly. Turning it off suppresses
        ' Excel's confirmation prompt for each Delete.
        Dim oldDisplay = App.DisplayAlerts
        Try
            App.DisplayAlerts = False
            ' The loop runs backwards because each Delete shifts the indexes of later sheets. With
            ' three sheets and "Sheet2" active: i=3 deletes Sheet3, i=2 skips, and i=1 deletes
            ' Sheet1. Chart sheets are not in Worksheets and are kept.
            For i As Integer = wb.Worksheets.Count To 1 Step -1
                Dim ws As Worksheet = CType(wb.Worksheets(i), Worksheet)
                If ws.Name <> currentSheetName Then
                    ws.Delete()
                End If
            Next
        Finally
            App.DisplayAlerts = oldDisplay
        End Try

        Helper.ThongBao("Đã xoá các sheet khác.")
    End Sub

    Private Sub ButSh_UnCol_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButSh_UnCol.Click
        ' TryCast yields Nothing when the active sheet is a chart sheet, which leads to the
        ' message and an early return; setting Hidden on the whole Columns range unhides every
        ' column in one call.
        Dim sh As Worksheet = TryCast(Globals.ThisAddIn.Application.ActiveSheet, Worksheet)

        If sh Is Nothing Then
            MessageBox.Show("Hãy chọn một worksheet (không phải chart).", "Thông báo", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Bung mọi cột
        sh.Columns.Hidden = False
    End Sub

    Private Sub ButSh_UnRow_Click(ByVal sender As System.Object, ByVal e As Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs) Handles ButSh_UnRow.Click
        Dim sh As Worksheet = TryCast(Globals.ThisAddIn.Application.ActiveSheet, Worksheet)
        ' The same chart-sheet guard as for columns applies here; setting Rows.Hidden on the whole
        ' sheet unhides every row at once.
        If sh Is Nothing Then
            MessageBox.Show("Hãy chọn một worksheet (không phải chart).", "Thông báo", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Bung mọi hàng
        sh.Rows.Hidden = False
    End Sub

End Class
