' Handles the add-in's ribbon buttons for working on the active Excel workbook. Most handlers
' first refresh the shared App field from Globals.ThisAddIn.Application, then hand the work to
' helper classes or forms, and show errors in a message box. The highlight handlers share one
' path: they check the selection with Helper.KiemTraVungChon, walk each area of a selection that
' may have several areas, and read Value2 into a 2D array through ToExcel2DArray. They then join
' the matching cells with App.Union and colour the result in one step.
Imports System.Reflection
Imports System.Web.Script.Serialization
Imports System.Windows.Forms
Imports Microsoft.Office.Tools.Ribbon
Imports Excel = Microsoft.Office.Interop.Excel

Imports System.Drawing
Imports System.Drawing.Imaging

Partial Public Class Main
    Inherits RibbonBase

#Region "15 Thí nghiệm"

    Private Sub But_Holiday_Click(sender As Object, e As RibbonControlEventArgs) Handles But_Holiday.Click
        Try
            ' Any exception from the holiday check ends up in Helper.BaoLoi, with the message
            ' prefixed in Vietnamese.
            HolidayCheckHelper.Run(Globals.ThisAddIn.Application)
        Catch ex As Exception
            Helper.BaoLoi("Lỗi khi kiểm tra ngày lễ: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Chức năng ngoài"
    ''' <summary>
    ''' Adds a comment only when the value converts to a date on a Saturday or a Sunday; a null
    ''' cell, a value that does not convert, or any weekday leaves the cell unchanged.
    ''' </summary>
    Private Shared Sub AddWeekendCommentIfNeeded(cell As Excel.Range, value As Object)
        If cell Is Nothing Then Exit Sub

        Dim dt As Date
        If Not TryCoerceExcelDate(value, dt) Then Exit Sub

        ' Weekday counts from Sunday by default, so Sunday gives 1 and Saturday gives 7, the same
        ' numbers as FirstDayOfWeek.Sunday and FirstDayOfWeek.Saturday.
        Select Case Weekday(dt)
            Case FirstDayOfWeek.Sunday
                ' Missing.Value creates the comment with no text, and Text then fills it in.
                cell.AddComment(Missing.Value).Text("Chủ nhật")
            Case FirstDayOfWeek.Saturday
                cell.AddComment(Missing.Value).Text("Thứ 7")
        End Select
    End Sub

    ''' <summary>
    ''' dt holds a usable date only when this returns True.
    ''' </summary>
    Private Shared Function TryCoerceExcelDate(value As Object, ByRef dt As Date) As Boolean
        Return Helper.TryCoerceExcelDate(value, dt)
    End Function
    Private Sub But_Info_Click(sender As Object, e As RibbonControlEventArgs) Handles But_Info.Click
        ' Opens the shared single instance as a modeless window, so Excel stays usable.
        Frm_Author.Instance.Show()
    End Sub

#End Region
#Region "Nhật ký thi công"
    Private Sub But_NKTC_Click(sender As Object, e As RibbonControlEventArgs) Handles But_NKTC.Click
        ' App is refreshed on every click so the export works on the current Excel application.
        App = Globals.ThisAddIn.Application
        Helper.ThongBao("Đang xử lý dữ liệu nhật ký... Vui lòng đợi.")
        Try
            Dim nktcHelper As New NhatKyThiCongHelper()
            nktcHelper.RunSmartExport(App)
        Catch ex As Exception
            Windows.Forms.MessageBox.Show("Lỗi: " & ex.Message, "Lỗi", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
        Finally
            ' Runs on success and on failure, giving the status bar back to Excel.
            App.StatusBar = False
        End Try
    End Sub

    Private Sub But_FillNKTC_Click(sender As Object, e As RibbonControlEventArgs) Handles But_FillNKTC.Click
        App = Globals.ThisAddIn.Application
        Try
            NhatKyThiCongHelper.FillNktcFormFromKqSheet(App)
        Catch ex As Exception
            Windows.Forms.MessageBox.Show("Lỗi: " & ex.Message, "Điền form NKTC", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
        Finally
            App.StatusBar = False
        End Try
    End Sub
#End Region
#Region "Kết quả TN"
    Private Sub But_KQTN_Click(sender As Object, e As RibbonControlEventArgs) Handles But_KQTN.Click
        App = Globals.ThisAddIn.Application
        Helper.ThongBao("Đang xuất kết quả thí nghiệm... Vui lòng đợi.")
        Try
            Dim kqtnHelper As New KqtnExportHelper()
            kqtnHelper.RunExport(App)
        Catch ex As Exception
            Windows.Forms.MessageBox.Show("Lỗi: " & ex.Message, "Lỗi", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Error)
        Finally
            App.StatusBar = False
        End Try
    End Sub

#End Region
#Region "chụp màn hình"
    Private Sub But_Cap_Click(sender As Object, e As RibbonControlEventArgs) Handles But_Cap.Click
        ' Takes the working area (without the taskbar) of the monitor under the cursor. X and Y
        ' can be negative on a secondary monitor, so they are used as the source offset while
        ' drawing starts at 0,0 in the bitmap.
        Dim screenBounds As Rectangle = Screen.FromPoint(Cursor.Position).WorkingArea
        Using screenshot As New Bitmap(screenBounds.Width, screenBounds.Height, Imaging.PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(screenshot)
                g.CopyFromScreen(screenBounds.X, screenBounds.Y, 0, 0, screenBounds.Size, CopyPixelOperation.SourceCopy)
            End Using
            ' The image is saved only if the user confirms a file name; on cancel it is thrown
            ' away when the outer Using disposes the bitmap.
            Using sfd As New SaveFileDialog()
                sfd.Filter = "PNG Image|*.png"
                If sfd.ShowDialog() = DialogResult.OK Then
                    screenshot.Save(sfd.FileName, ImageFormat.Png)
                    Helper.ThongBao("Màn hình đã được chụp và lưu thành công.")
                End If
            End Using
        End Using
    End Sub
#End Region
#Region "In phiếu KCS"
    Private Sub But_PrintKCS_Click(sender As Object, e As RibbonControlEventArgs) Handles But_PrintKCS.Click
        ' BringToFront brings an already open instance in front of Excel.
        Frm_Inhangloat.Instance.Show()
        Frm_Inhangloat.Instance.BringToFront()
    End Sub
#End Region

#Region "Chuyển Font"
    Private Sub But_ConvertFont_Click(sender As Object, e As RibbonControlEventArgs) Handles But_ConvertFont.Click
        ' Modal dialog; Using disposes the form once it closes.
        Using frm = New Frm_ConvertFont
            frm.ShowDialog()
        End Using
    End Sub
#End Region


#Region "Highline PKCS"
    Private Sub HL_Formula_Click(sender As Object, e As RibbonControlEventArgs) Handles HL_Formula.Click
        App = Globals.ThisAddIn.Application
        Dim selection As Excel.Range = App.Selection
        If Helper.KiemTraVungChon(selection) Then
            Try
                Dim found = False

                ' SpecialCells raises an error when an area has no formula cells. The inner Try
                ' skips that area so the others are still coloured, and found becomes True if at
                ' least one area had formulas.
                For Each area As Excel.Range In selection.Areas
                    Try
                        area.SpecialCells(Excel.XlCellType.xlCellTypeFormulas).Interior.Color = RGB(255, 255, 153)
                        found = True
                    Catch ex As Exception
                    End Try
                Next

                If found Then
                    Helper.ThongBao("Đã tô màu các ô có công thức.")
                Else
                    Helper.ThongBao("Không tìm thấy ô chứa công thức trong vùng chọn.")
                End If
            Catch ex As Exception
                ' Any other failure shows the same "not found" message.
                Helper.ThongBao("Không tìm thấy ô chứa công thức trong vùng chọn.")
            End Try
        End If
    End Sub

    Private Sub HL_Dup_Click(sender As Object, e As RibbonControlEventArgs) Handles HL_Dup.Click
        App = Globals.ThisAddIn.Application
        Dim selection As Excel.Range = App.Selection
        If Helper.KiemTraVungChon(selection) Then
            ' Keys are the trimmed text of each cell, compared without regard to case, so " ABC"
            ' and "abc" count as duplicates; numbers are compared as their string form.
            Dim valueToRanges = New Dictionary(Of String, List(Of Excel.Range))(StringComparer.OrdinalIgnoreCase)

            For Each area As Excel.Range In selection.Areas
                Dim values = area.Value2
                ' An empty one-cell area gives Nothing for Value2.
                If values Is Nothing Then Continue For

                Dim rowCount As Integer = area.Rows.Count
                Dim colCount As Integer = area.Columns.Count
                ' The loops read from index 1 up to rowCount and colCount, so the array from
                ' ToExcel2DArray is used as 1-based whatever shape Value2 had.
                Dim data As Array = ToExcel2DArray(values, rowCount, colCount)

                For i = 1 To rowCount
                    For j = 1 To colCount
                        Dim v = data.GetValue(i, j)
                        If v Is Nothing Then Continue For
                        Dim key As String = Convert.ToString(v).Trim()
                        If key.Length = 0 Then Continue For

                        If Not valueToRanges.ContainsKey(key) Then
                            valueToRanges(key) = New List(Of Excel.Range)()
                        End If
                        ' area.Cells(i, j) is relative to the area, so the cell matches the array
                        ' position read above.
                        valueToRanges(key).Add(CType(area.Cells(i, j), Excel.Range))
                    Next
                Next
            Next

            ' Eight light colours; groups past the eighth reuse them in a cycle.
            Dim palette As New List(Of Long) From {
                RGB(255, 204, 204),
                RGB(204, 255, 204),
                RGB(204, 204, 255),
                RGB(255, 255, 153),
                RGB(255, 204, 255),
                RGB(204, 255, 255),
                RGB(255, 230, 153),
                RGB(204, 255, 153)
            }

            Dim colorIndex = 0
            For Each kvp In valueToRanges
                ' Only values found in more than one cell are coloured; values that appear once
                ' are left as they are.
                If kvp.Value.Count > 1 Then
                    Dim dupRange As Excel.Range = Nothing
                    For Each cell In kvp.Value
                        dupRange = If(dupRange Is Nothing, cell, App.Union(dupRange, cell))
                    Next
                    If dupRange IsNot Nothing Then
                        ' Example: the ninth duplicate group has colorIndex 8, and 8 Mod 8 = 0
                        ' gives it the same pink as the first group.
                        dupRange.Interior.Color = palette(colorIndex Mod palette.Count)
                        colorIndex += 1
                    End If
                End If
            Next

            ' This message appears even when no duplicates were found.
            Helper.ThongBao("Đã tô màu các ô có giá trị trùng nhau.")
        End If

    End Sub



    Private Sub HL_Search_Click(sender As Object, e As RibbonControlEventArgs) Handles HL_Search.Click
        App = Globals.ThisAddIn.Application
        Dim selection As Excel.Range = App.Selection
        If Helper.KiemTraVungChon(selection) Then
            ' Yes picks a cell as the source of the search value, No asks for typed text, and
            ' Cancel stops.
            Dim confirmation = MessageBox.Show("Bạn có muốn chọn 1 ô có sẵn để làm giá trị tìm kiếm không?" & vbCrLf & "Chọn 'Yes' để chọn ô, 'No' để nhập thủ công.", "Chọn cách tìm", MessageBoxButtons.YesNoCancel)
            If confirmation = DialogResult.Cancel Then Exit Sub

            Dim searchValue As String = ""

            If confirmation = DialogResult.Yes Then
                ' Type:=8 makes Excel's InputBox return a Range. On cancel it returns a non-Range
                ' value, which goes to the "no cell chosen" branch.
                Dim rangeChosen As Object = App.InputBox("Chọn ô chứa giá trị cần tìm:", "Chọn giá trị", Type:=8)
                If TypeOf rangeChosen Is Excel.Range Then
                    ' For an empty cell Value2 is Nothing and the ?. operator gives Nothing, which
                    ' the blank check below rejects.
                    searchValue = CType(rangeChosen, Excel.Range).Value2?.ToString().Trim()
                Else
                    MessageBox.Show("Bạn chưa chọn ô!", "Thông báo")
                    Exit Sub
                End If

            ElseIf confirmation = DialogResult.No Then
                ' The VB InputBox returns an empty string on cancel, so a cancelled entry also
                ' fails the check below.
                searchValue = InputBox("Nhập giá trị cần tìm:", "Tìm giá trị").Trim()
            End If

            If String.IsNullOrWhiteSpace(searchValue) Then
                MessageBox.Show("Giá trị cần tìm không hợp lệ.", "Lỗi")
                Exit Sub
            End If

            Dim foundCount As Integer = 0
            Dim matchedCells As Excel.Range = Nothing

            For Each area As Excel.Range In selection.Areas
                Dim values = area.Value2
                If values Is Nothing Then Continue For

                Dim rowCount As Integer = area.Rows.Count
                Dim colCount As Integer = area.Columns.Count
                Dim data As Array = ToExcel2DArray(values, rowCount, colCount)

                For i = 1 To rowCount
                    For j = 1 To colCount
                        Dim v = data.GetValue(i, j)
                        ' Whole-value match after trimming, ignoring case, not a substring match:
                        ' "ab" does not match "abc".
                        If v IsNot Nothing AndAlso Convert.ToString(v).Trim().Equals(searchValue, StringComparison.OrdinalIgnoreCase) Then
                            Dim targetCell As Excel.Range = area.Cells(i, j)
                            matchedCells = If(matchedCells Is Nothing, targetCell, App.Union(matchedCells, targetCell))
                            foundCount += 1
                        End If
                    Next
                Next
            Next

            If matchedCells IsNot Nothing Then
                ' Every match turns pure yellow in one call; colours set on earlier runs are not
                ' cleared.
                matchedCells.Interior.Color = RGB(255, 255, 0)
            End If

            ' foundCount is the number of matching cells across all areas, so 0 means nothing
            ' matched anywhere in the selection.
            If foundCount = 0 Then
                MessageBox.Show("Không tìm thấy giá trị """ & searchValue & """ trong vùng chọn.", "Kết quả")
            Else
                Helper.ThongBao("Tìm thấy " & foundCount & " ô chứa """ & searchValue & """ và đã được tô màu.")
            End If
        End If
    End Sub

#End Region


End Class
