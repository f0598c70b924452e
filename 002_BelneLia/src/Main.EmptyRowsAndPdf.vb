' Ribbon button handlers that act on the current Excel selection or active sheet: they find empty
' rows or columns in the selection and delete or hide them, swap data and/or formatting between
' two areas through RunSwap, export the print area to PDF, start an update check and run the KCS
' export. Each handler first stores the application in the shared App field and reports its
' outcome through Helper.ThongBao or a message box. The row and column handlers share one pattern:
' test each line with CountA, gather the empty ones with Union, then act once on the gathered
' range.
Imports System.Web.Script.Serialization
Imports System.Windows.Forms
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Tools.Ribbon

Partial Public Class Main
    Inherits RibbonBase


    ''' <summary>
    ''' Deletes every row of the selection that holds no values; only the selected columns are
    ''' tested, but the whole sheet row is removed.
    ''' </summary>
    Private Sub But_DelRow_Click(sender As Object, e As RibbonControlEventArgs) Handles But_DelRow.Click
        App = Globals.ThisAddIn.Application
        Dim vung As Range = CType(App.Selection, Range)

        If vung Is Nothing Then
            MessageBox.Show("Bạn chưa chọn vùng!", "Thông báo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim rngToDelete As Range = Nothing
        Dim deletedCount As Integer = 0

        ' Captured before the Try so that the Finally block can put back the user's own
        ' calculation mode, not the manual mode set just before the delete.
        Dim oldCalc As XlCalculation = App.Calculation

        Try
            '-------------------------------------------------------
            ' 3. Duyệt từng hàng
            '-------------------------------------------------------
            For Each rowRange As Range In vung.Rows
                ' CountA counts any non-empty cell, including formulas that return empty text, so
                ' a row showing only such formulas is kept.
                Dim cellCount As Double = App.WorksheetFunction.CountA(rowRange)

                If cellCount = 0 Then
                    ' Hàng trống -> Thêm vào rngToDelete
                    deletedCount += 1
                    ' Empty rows are gathered first and deleted in one call after the loop, so
                    ' vung.Rows is not shifted while it is still being walked.
                    If rngToDelete Is Nothing Then
                        rngToDelete = rowRange
                    Else
                        rngToDelete = App.Union(rngToDelete, rowRange)
                    End If
                End If
            Next

            If rngToDelete IsNot Nothing Then
                App.ScreenUpdating = False
                App.Calculation = XlCalculation.xlCalculationManual
                ' Example: selection A1:C5 with rows 2 and 4 empty gives Union(A2:C2, A4:C4), and
                ' EntireRow deletes sheet rows 2 and 4, so the old row 5 becomes row 3.
                rngToDelete.EntireRow.Delete()
                Helper.ThongBao("Đã xoá các dòng trống.")
            Else
                Helper.ThongBao("Không có dòng trống nào.")
            End If

        Catch ex As Exception
            MessageBox.Show("Lỗi: " & ex.Message)
        Finally
            ' Runs on success, on an error and on the path with nothing to delete, so screen
            ' updating and the saved calculation mode are always restored.
            App.ScreenUpdating = True
            App.Calculation = oldCalc
        End Try

    End Sub

    Private Sub But_DelCol_Click(sender As Object, e As RibbonControlEventArgs) Handles But_DelCol.Click
        App = Globals.ThisAddIn.Application
        Dim vung As Range = CType(App.Selection, Range)

        If vung Is Nothing Then
            MessageBox.Show("Bạn chưa chọn vùng!", "Thông báo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim colCount As Integer = vung.Columns.Count
        Dim deletedCount As Integer = 0
        Dim rngToDelete As Range = Nothing

        Try
            ' Duyệt từng cột, dùng rngToDelete để gom nhật tất cả cột trống
            For c As Integer = 1 To colCount
                Dim colRange As Range = CType(vung.Columns(c), Range)
                Dim cellCount As Double = App.WorksheetFunction.CountA(colRange)

                If cellCount = 0 Then
                    deletedCount += 1
                    rngToDelete = If(rngToDelete Is Nothing, colRange, App.Union(rngToDelete, colRange))
                End If
            Next

            If rngToDelete Is Nothing Then
                Helper.ThongBao("Không có cột trống nào.")
                Exit Sub
            End If

            ' The delete runs inside an ExcelUiStateScope; the Using block disposes it whether
            ' Delete succeeds or throws.
            Using scope As New ExcelUiStateScope(App, True, False, False)
                rngToDelete.EntireColumn.Delete()
            End Using

            ' Example: selection B1:F10 with columns C and E empty gives deletedCount 2, and the
            ' message reports 2 columns deleted.
            Helper.ThongBao("Đã xoá " & deletedCount & " cột trống trong vùng chọn.")

        Catch ex As Exception
            MessageBox.Show("Lỗi: " & ex.Message)
        End Try
    End Sub
    Private Sub But_Update_Click(sender As Object, e As RibbonControlEventArgs) Handles But_update.Click
        UpdateService.CheckForUpdates(False)
    End Sub

    Private Sub SBut_swap_Click(sender As Object, e As RibbonControlEventArgs) Handles sBut_swap.Click

        ' The three swap buttons differ only in the two flags and their messages: (True, False)
        ' carries the data-swap messages, (False, True) the format-swap ones and (True, True)
        ' both.
        RunSwap(True, False,
            "Vui lòng chọn đúng 2 vùng (Ctrl), hoặc 2 cột/hàng kề nhau, để hoán đổi dữ liệu.",
            "Hai vùng không cùng số ô. Không thể hoán đổi.",
            "Hoán đổi dữ liệu giữa hai vùng đã chọn thành công!")
    End Sub

    Private Sub But_swap_Click(sender As Object, e As RibbonControlEventArgs) Handles But_swap.Click

        RunSwap(False, True,
            "Vui lòng chọn đúng 2 vùng (Ctrl), hoặc 2 cột/hàng kề nhau, để hoán đổi định dạng.",
            "Hai vùng không cùng số ô. Không thể hoán đổi định dạng.",
            "Hoán đổi định dạng giữa hai vùng đã chọn thành công!")
    End Sub

    Private Sub But_VaF_Click(sender As Object, e As RibbonControlEventArgs) Handles But_VaF.Click

        RunSwap(True, True,
            "Vui lòng chọn đúng 2 vùng (Ctrl), hoặc 2 cột/hàng kề nhau, để hoán đổi dữ liệu và định dạng.",
            "Hai vùng không cùng số ô. Không thể hoán đổi.",
            "Hoán đổi dữ liệu và định dạng giữa hai vùng đã chọn thành công!")
    End Sub

    Private Sub But_pub_Click(sender As Object, e As RibbonControlEventArgs) Handles But_pub.Click
        App = Globals.ThisAddIn.Application
        ' Kiểm tra xem workbook và sheet có tồn tại không
        If App IsNot Nothing AndAlso App.ActiveWorkbook IsNot Nothing AndAlso App.ActiveSheet IsNot Nothing Then
            Dim ws As Worksheet = CType(App.ActiveSheet, Worksheet)

            ' Tạo một hộp thoại lưu file
            Dim saveDialog As New SaveFileDialog()

            ' Kiểm tra xem vùng in đã được thiết lập hay chưa
            Dim printArea As String = ws.PageSetup.PrintArea

            ' An empty print area stops the export before the dialog is shown; the dialog is
            ' disposed on this path as well as after the normal path.
            If printArea = "" Then
                ' Nếu vùng in chưa được thiết lập, thông báo cho người dùng và thoát khỏi Sub
                MsgBox("Vui lòng thiết lập vùng in trước khi xuất PDF.", vbExclamation)
                saveDialog.Dispose()
                Exit Sub
            Else
                ' Nếu vùng in đã được thiết lập, tiếp tục xuất PDF

                ' Thiết lập đường dẫn mặc định và tên file
                saveDialog.Title = "Chọn nơi lưu file PDF"
                saveDialog.Filter = "PDF Files (*.pdf)|*.pdf"
                saveDialog.FileName = "Published_" & ws.Name & ".pdf"

                ' Hiển thị hộp thoại và kiểm tra xem người dùng đã chọn OK hay không
                If saveDialog.ShowDialog() = DialogResult.OK Then
                    Dim pdfPath As String = saveDialog.FileName

                    Try
                        ' The scope wraps the strip, the recalculation and the export, and it is
                        ' disposed before the success message; Calculate comes after the strip, so
                        ' the exported values come from the sheet as it stands after stripping.
                        Using suspend As ExcelExportCalcHelper.FormatStaleValuesScope = ExcelExportCalcHelper.SuspendFormatStaleValues(App)
                            ExcelExportCalcHelper.StripAtGetNamerangeOnSheet(ws)
                            ws.Calculate()
                            ' The arguments are PDF type, chosen path, standard quality, document
                            ' properties included, print areas not ignored, no page range and the
                            ' file not opened after publishing, so only the print area is
                            ' exported.
                            ws.ExportAsFixedFormat(XlFixedFormatType.xlTypePDF, pdfPath, XlFixedFormatQuality.xlQualityStandard, True, False, , , False)
                        End Using
                        Helper.ThongBao("Xuất PDF thành công: " & pdfPath)
                    Catch ex As Exception
                        Helper.ThongBao("Lỗi khi xuất PDF: " & ex.Message)
                    End Try
                End If
            End If
            ' This is reached after both a cancelled and a completed save dialog; when App, the
            ' workbook or the sheet is Nothing, the handler does nothing.
            saveDialog.Dispose()
        End If
    End Sub
    Private Sub But_PrintKCS2_Click(sender As Object, e As RibbonControlEventArgs) Handles But_PrintKCS2.Click
        Try
            App = Globals.ThisAddIn.Application
            Dim wb As Workbook = App.ActiveWorkbook
            ' A Nothing result from either check ends the handler quietly; any exception from the
            ' export appears in a warning box titled Print KCS.
            If WorkbookConfig.Require(wb, "KCS") Is Nothing Then Return

            Dim config As ConfigData = KcsExportService.LoadConfig(wb)
            If config Is Nothing Then Return

            KcsExportService.GetValuesBasedOnCondition(config)

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Print KCS", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same CountA test as the row deletion, but sets Hidden once on the gathered rows.
    ''' </summary>
    Private Sub But_HideRow_Click(sender As Object, e As RibbonControlEventArgs) Handles But_HideRow.Click
        App = Globals.ThisAddIn.Application
        Dim vung As Range = CType(App.Selection, Range)

        If vung Is Nothing Then
            MessageBox.Show("Bạn chưa chọn vùng!", "Thông báo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim rngToHide As Range = Nothing
        Dim hiddenCount As Integer = 0

        '-------------------------------------------------------
        ' 2. Duyệt tất cả các hàng trong vùng
        '-------------------------------------------------------
        For Each rowRange As Range In vung.Rows
            Dim cellCount As Double = App.WorksheetFunction.CountA(rowRange)


            If cellCount = 0 Then
                ' Hàng trống -> Gộp vào rngToHide
                rngToHide = If(rngToHide Is Nothing, rowRange, App.Union(rngToHide, rowRange))
                hiddenCount += 1
            End If
        Next

        '-------------------------------------------------------
        ' 3. Ẩn tất cả hàng trống
        '-------------------------------------------------------
        If rngToHide IsNot Nothing Then
            rngToHide.EntireRow.Hidden = True
        End If

        ' The count is reported even when it is 0; rows that were already hidden are counted again
        ' if they are empty.
        Helper.ThongBao("Đã ẩn " & hiddenCount & " hàng trống trong vùng chọn.")

    End Sub


End Class
