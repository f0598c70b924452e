Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Win32
Imports System.Diagnostics.Eventing
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports PdfSharp

Partial Public Class Main
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase
    Private Sub ButSh_DelHiddenCol_Click(sender As Object, e As RibbonControlEventArgs) Handles ButSh_DelHiddenCol.Click
        ' --- 1. Get Excel Application object and validate ---
        App = Globals.ThisAddIn.Application ' Initialize App using global instance
        If App Is Nothing OrElse App.ActiveWorkbook Is Nothing Then Return

        Dim activeWorksheet As Worksheet = TryCast(App.ActiveSheet, Worksheet)
        If activeWorksheet Is Nothing Then
            MessageBox.Show("Hãy chọn một worksheet (không phải chart).", "Thông báo", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' --- End Get Excel Application object ---

        Dim selection As Microsoft.Office.Interop.Excel.Range = TryCast(App.Selection, Microsoft.Office.Interop.Excel.Range)
        Dim startCol As Integer
        Dim endCol As Integer
        Dim isSelectionValid As Boolean = False

        ' --- 2. Determine the range to search (selection or entire sheet) ---
        ' Heuristic: If selection exists, consists of more than one column but less than total columns, assume it's the search range.
        ' Otherwise, search the entire used range.
        If selection IsNot Nothing AndAlso selection.Columns.Count > 1 AndAlso selection.Columns.Count < activeWorksheet.Columns.Count Then
            ' For a multi-area selection, Column and Columns.Count come from the first area only.
            ' Selecting a single column, or every column, falls back to the used-range scan.
            startCol = selection.Column
            endCol = selection.Column + selection.Columns.Count - 1
            isSelectionValid = True
        Else
            ' Use UsedRange as default
            Dim usedRange As Microsoft.Office.Interop.Excel.Range = activeWorksheet.UsedRange
            ' The scan always starts at column 1, even when UsedRange starts later, so hidden
            ' columns left of the data are found too. For example, UsedRange C5:F10 gives Column 3
            ' and Columns.Count 4, so columns 1 to 6 are scanned.
            startCol = 1 ' Default start column
            If usedRange IsNot Nothing Then
                endCol = usedRange.Column + usedRange.Columns.Count - 1
            Else
                endCol = 1 ' Default end column if UsedRange is nil
            End If
        End If
        ' Ensure search range is within sheet bounds
        endCol = Math.Min(endCol, activeWorksheet.Columns.Count)
        ' Neither bound is checked against the other; if endCol is below startCol, the loop runs
        ' zero times and the "none found" message is shown.
        startCol = Math.Max(1, startCol)

        ' --- 3. Find hidden column ranges ---
        Dim hiddenRanges As New List(Of Tuple(Of Integer, Integer))
        Dim currentHiddenStart As Integer = -1 ' Start column of current hidden range (-1 if none)
        Dim hiddenColCount As Integer = 0 ' Total hidden columns found

        For i As Integer = startCol To endCol
            Dim isHidden As Boolean = False
            ' A column whose Hidden property cannot be read counts as visible, so it also ends any
            ' run in progress.
            Try
                ' Check if column is hidden
                isHidden = CBool(CType(activeWorksheet.Columns(i), Microsoft.Office.Interop.Excel.Range).Hidden)
            Catch ex As Exception
                ' Ignore columns causing errors (e.g., Columns(i) may fail)
            End Try

            If isHidden Then
                ' If column is hidden
                hiddenColCount += 1 ' Increment hidden column count
                ' hiddenColCount counts single columns while hiddenRanges holds runs. For example,
                ' hidden columns 2, 3 and 5 give the runs (2,3) and (5,5) and a count of 3.
                If currentHiddenStart = -1 Then
                    ' If not already tracking a hidden range, start new range
                    currentHiddenStart = i
                End If
            Else
                ' If column is not hidden
                If currentHiddenStart <> -1 Then
                    ' If was tracking hidden range, add to list
                    hiddenRanges.Add(Tuple.Create(currentHiddenStart, i - 1))
                    currentHiddenStart = -1 ' Reset start column
                End If
            End If
        Next i
        ' Add last hidden range if still tracking when loop ends
        If currentHiddenStart <> -1 Then
            ' Closes a run that reaches the last scanned column, because no visible column after
            ' it ended the run inside the loop.
            hiddenRanges.Add(Tuple.Create(currentHiddenStart, endCol))
        End If
        ' --- End Find hidden column ranges ---

        If hiddenColCount = 0 Then
            Dim msg As String = If(isSelectionValid, "Không tìm thấy cột nào đang bị ẩn trong vùng đã chọn.", "Không tìm thấy cột nào đang bị ẩn trong sheet hiện tại.")
            MessageBox.Show(msg, "Thông báo", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' --- 4. Confirm deletion ---
        Dim rangeDescription As String = If(isSelectionValid, "trong vùng chọn", "trong sheet hiện tại")
        Dim confirmMessage As String = $"Tìm thấy {hiddenColCount} cột đang bị ẩn {rangeDescription}." & vbCrLf & "Bạn có chắc chắn muốn xóa tất cả các cột này không?"
        If MessageBox.Show(confirmMessage, "Xác nhận xóa cột ẩn", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            ' --- 5. Delete hidden columns (bottom-up) ---
            Try
                ' The scope is disposed when the Using block exits, including when a Delete
                ' throws. Ranges already deleted before an error stay deleted, and the success
                ' message is skipped.
                Using scope As New ExcelUiStateScope(App, True, True, True)
                    ' Ranges were collected left to right, so deleting from the last one backwards
                    ' keeps the column numbers of the ranges not yet deleted valid; deleting front
                    ' to back would shift them left.
                    For i As Integer = hiddenRanges.Count - 1 To 0 Step -1
                        Dim rangeToDelete As Tuple(Of Integer, Integer) = hiddenRanges(i)
                        Dim sCol As Integer = rangeToDelete.Item1
                        Dim eCol As Integer = rangeToDelete.Item2
                        activeWorksheet.Range(activeWorksheet.Columns(sCol), activeWorksheet.Columns(eCol)).EntireColumn.Delete()
                    Next i
                End Using
                Helper.ThongBao($"Đã xóa thành công {hiddenColCount} cột đang bị ẩn.")

            Catch ex As Exception
                MessageBox.Show("Lỗi khi xóa cột ẩn: " & ex.Message, "Thông báo lỗi", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            ' --- End Delete hidden columns ---
        End If
        ' --- End Confirm deletion ---

    End Sub
    Private Sub ButSh_DelHiddenRow_Click(sender As Object, e As RibbonControlEventArgs) Handles ButSh_DelHiddenRow.Click
        ' --- 1. Get Excel Application object and validate ---
        App = Globals.ThisAddIn.Application ' Initialize App using global instance
        If App Is Nothing OrElse App.ActiveWorkbook Is Nothing Then Return

        Dim activeWorksheet As Worksheet = TryCast(App.ActiveSheet, Worksheet)
        If activeWorksheet Is Nothing Then
            MessageBox.Show("Hãy chọn một worksheet (không phải chart).", "Thông báo", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' --- End Get Excel Application object ---

        Dim selection As Microsoft.Office.Interop.Excel.Range = TryCast(App.Selection, Microsoft.Office.Interop.Excel.Range)
        Dim startRow As Integer
        Dim endRow As Integer
        Dim isSelectionValid As Boolean = False

        ' --- 2. Determine the range to search (selection or entire sheet) ---
        ' Heuristic: If selection exists, consists of more than one row but less than total rows, assume it's the search range.
        ' Otherwise, search the entire used range.
        If selection IsNot Nothing AndAlso selection.Rows.Count > 1 AndAlso selection.Rows.Count < activeWorksheet.Rows.Count Then
            startRow = selection.Row
            endRow = selection.Row + selection.Rows.Count - 1
            isSelectionValid = True
        Else
            ' Use UsedRange as default
            Dim usedRange As Microsoft.Office.Interop.Excel.Range = activeWorksheet.UsedRange
            ' As with columns, the scan starts at row 1, so hidden rows above the used range are
            ' included.
            startRow = 1 ' Default start row
            If usedRange IsNot Nothing Then
                endRow = usedRange.Row + usedRange.Rows.Count - 1
            Else
                endRow = 1 ' Default end row if UsedRange is nil
            End If
        End If
        ' Ensure search range is within sheet bounds
        endRow = Math.Min(endRow, activeWorksheet.Rows.Count)
        startRow = Math.Max(1, startRow)

        ' --- 3. Find hidden row ranges ---
        Dim hiddenRanges As New List(Of Tuple(Of Integer, Integer))
        Dim currentHiddenStart As Integer = -1 ' Start row of current hidden range (-1 if none)
        Dim hiddenRowCount As Integer = 0 ' Total hidden rows found

        For i As Integer = startRow To endRow
            Dim isHidden As Boolean = False
            Try
                ' Check if row is hidden
                isHidden = CBool(CType(activeWorksheet.Rows(i), Microsoft.Office.Interop.Excel.Range).Hidden)
            Catch ex As Exception
                ' Ignore rows causing errors (e.g., Rows(i) may fail)
            End Try

            If isHidden Then
                ' If row is hidden
                hiddenRowCount += 1 ' Increment hidden row count
                If currentHiddenStart = -1 Then
                    ' If not already tracking a hidden range, start new range
                    currentHiddenStart = i
                End If
            Else
                ' If row is not hidden
                If currentHiddenStart <> -1 Then
                    ' If was tracking hidden range, add to list
                    hiddenRanges.Add(Tuple.Create(currentHiddenStart, i - 1))
                    currentHiddenStart = -1 ' Reset start row
                End If
            End If
        Next i
        ' Add last hidden range if still tracking when loop ends
        If currentHiddenStart <> -1 Then
            ' Closes a hidden run that reaches endRow.
            hiddenRanges.Add(Tuple.Create(currentHiddenStart, endRow))
        End If
        ' --- End Find hidden row ranges ---

        If hiddenRowCount = 0 Then
            Dim msg As String = If(isSelectionValid, "Không tìm thấy dòng nào đang bị ẩn trong vùng đã chọn.", "Không tìm thấy dòng nào đang bị ẩn trong sheet hiện tại.")
            MessageBox.Show(msg, "Thông báo", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' --- 4. Confirm deletion ---
        Dim rangeDescription As String = If(isSelectionValid, "trong vùng chọn", "trong sheet hiện tại")
        Dim confirmMessage As String = $"Tìm thấy {hiddenRowCount} dòng đang bị ẩn {rangeDescription}." & vbCrLf & "Bạn có chắc chắn muốn xóa tất cả các dòng này không?"
        If MessageBox.Show(confirmMessage, "Xác nhận xóa dòng ẩn", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
            ' --- 5. Delete hidden rows (bottom-up) ---
            Try
                Using scope As New ExcelUiStateScope(App, True, True, True)
                    ' Rows are deleted from the bottom run upwards for the same reason as columns:
                    ' deleting an upper run first would renumber the runs below it.
                    For i As Integer = hiddenRanges.Count - 1 To 0 Step -1
                        Dim rangeToDelete As Tuple(Of Integer, Integer) = hiddenRanges(i)
                        Dim sRow As Integer = rangeToDelete.Item1
                        Dim eRow As Integer = rangeToDelete.Item2
                        activeWorksheet.Range(activeWorksheet.Rows(sRow), activeWorksheet.Rows(eRow)).EntireRow.Delete()
                    Next i
                End Using
                Helper.ThongBao($"Đã xóa thành công {hiddenRowCount} dòng đang bị ẩn.")

            Catch ex As Exception
                MessageBox.Show("Lỗi khi xóa dòng ẩn: " & ex.Message, "Thông báo lỗi", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
            ' --- End Delete hidden rows ---
        End If
        ' --- End Confirm deletion ---

    End Sub
    Private Sub ButName_Del_Click(sender As Object, e As RibbonControlEventArgs) Handles ButName_Del.Click
        App = Globals.ThisAddIn.Application
        If App Is Nothing OrElse App.ActiveWorkbook Is Nothing Then Return

        Dim garbageNames = CollectNames(App.ActiveWorkbook, AddressOf IsGarbageOrBrokenName)
        DeleteNamesWithPreview(garbageNames, "xoá Name rác/lỗi")
    End Sub
    Private Sub ButName_DelHide_Click(sender As Object, e As RibbonControlEventArgs) Handles ButName_DelHide.Click
        App = Globals.ThisAddIn.Application
        If App Is Nothing OrElse App.ActiveWorkbook Is Nothing Then Return

        ' If reading Visible throws, CollectNames still adds the name, so this list can include
        ' names that are not hidden.
        Dim hiddenNames = CollectNames(App.ActiveWorkbook, Function(n) Not n.Visible)
        DeleteNamesWithPreview(hiddenNames, "xoá Name ẩn")
    End Sub
    Private Sub ButName_Unhide_Click(sender As Object, e As RibbonControlEventArgs) Handles ButName_Unhide.Click
        ' --- Get Excel Application object and validate ---
        App = Globals.ThisAddIn.Application ' Initialize App using global instance
        If App Is Nothing OrElse App.ActiveWorkbook Is Nothing Then Return
        ' --- End Get Excel Application object ---

        ' --- Main logic for making names visible ---
        Dim unHiddenCount As Integer = 0
        ' Iterate through each Name object in the workbook
        For Each nameObj As Name In App.ActiveWorkbook.Names
            ' If Name is hidden (Visible property = False)
            If nameObj.Visible = False Then
                ' Set Visible to True to make it visible
                nameObj.Visible = True
                unHiddenCount += 1
            End If
        Next nameObj

        ' --- End main logic ---

        ' --- Display completion message ---
        Helper.ThongBao("Đã hiển thị " & unHiddenCount & " Name bị ẩn.")
        ' --- End display completion message ---

    End Sub

    ' --- Helper collectors and deleters to reduce duplication ---
    Private Function CollectNames(wb As Microsoft.Office.Interop.Excel.Workbook, predicate As Func(Of Microsoft.Office.Interop.Excel.Name, Boolean)) As List(Of Microsoft.Office.Interop.Excel.Name)
        Dim result As New List(Of Microsoft.Office.Interop.Excel.Name)

        ' Any name whose predicate throws becomes a deletion candidate. Names that cannot even be
        ' inspected are treated like broken ones.
        For Each nm As Microsoft.Office.Interop.Excel.Name In wb.Names
            Try
                If predicate(nm) Then result.Add(nm)
            Catch
                ' If accessing properties fails (e.g., broken name), treat it as a candidate
                result.Add(nm)
            End Try
        Next

        Return result
    End Function

    Private Function IsGarbageOrBrokenName(n As Microsoft.Office.Interop.Excel.Name) As Boolean
        Dim refersTo As String = ""
        Dim refersToR1C1 As String = ""
        Dim isRefError As Boolean = False

        Try
            ' A null RefersTo becomes "", so the blank test below treats it as empty.
            refersTo = CStr(If(n.RefersTo, ""))
            refersToR1C1 = CStr(If(n.RefersToR1C1, ""))
            ' This is a case-insensitive substring match on both notations. Any reference text
            ' containing #REF! or #N/A anywhere is flagged, not only whole-error references.
            isRefError = refersTo.IndexOf("#REF!", StringComparison.OrdinalIgnoreCase) >= 0 _
                      OrElse refersToR1C1.IndexOf("#REF!", StringComparison.OrdinalIgnoreCase) >= 0 _
                      OrElse refersTo.IndexOf("#N/A", StringComparison.OrdinalIgnoreCase) >= 0 _
                      OrElse refersToR1C1.IndexOf("#N/A", StringComparison.OrdinalIgnoreCase) >= 0
        Catch
            ' A name whose references cannot be read is classed as broken.
            Return True
        End Try

        If isRefError Then Return True
        ' A name with no reference text in either notation counts as garbage.
        If String.IsNullOrWhiteSpace(refersTo) AndAlso String.IsNullOrWhiteSpace(refersToR1C1) Then Return True
        Return False
    End Function

    Private Sub DeleteNamesWithPreview(targets As List(Of Microsoft.Office.Interop.Excel.Name), actionText As String)
        If targets Is Nothing OrElse targets.Count = 0 Then
            Helper.ThongBao("Không có Name phù hợp để " & actionText & ".")
            Return
        End If

        ' The dialog lists at most 8 names. With 20 targets, it lists 8 and then adds "... và 12
        ' Name khác."
        Dim previewCount As Integer = Math.Min(8, targets.Count)
        Dim previewNames As New List(Of String)
        For i = 0 To previewCount - 1
            previewNames.Add("- " & targets(i).Name)
        Next

        Dim msg As String = "Tìm thấy " & targets.Count & " Name sẽ " & actionText & "." & vbCrLf & String.Join(vbCrLf, previewNames)
        If targets.Count > previewCount Then
            msg &= vbCrLf & "... và " & (targets.Count - previewCount) & " Name khác."
        End If
        msg &= vbCrLf & vbCrLf & "Bạn có muốn tiếp tục không?"

        If MessageBox.Show(msg, "Xác nhận", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then
            Return
        End If

        Dim deletedCount As Integer = 0
        ' Names whose Delete fails are skipped and not counted, so the final message can show
        ' fewer deleted than found, for example 18/20.
        For Each nm In targets
            Try
                nm.Delete()
                deletedCount += 1
                ' A progress message appears after every 20 successful deletions, not after every
                ' attempt.
                If deletedCount Mod 20 = 0 Then
                    Helper.ThongBao("Đang " & actionText & "... " & deletedCount & "/" & targets.Count)
                End If
            Catch
                ' Skip entries that cannot be deleted (e.g., workbook-level restrictions).
            End Try
        Next

        Helper.ThongBao("Hoàn tất: đã xử lý " & deletedCount & "/" & targets.Count & " Name.")
    End Sub
    Private Sub ButTxt_Up_Click(sender As Object, e As RibbonControlEventArgs) Handles ButTxt_Up.Click
        TransformSelectionText(Function(s) s.ToUpper())
    End Sub
    Private Sub ButTxt_Nor_Click(sender As Object, e As RibbonControlEventArgs) Handles ButTxt_Nor.Click
        TransformSelectionText(Function(s) s.ToLower())
    End Sub
    Private Sub ButTxt_Pro_Click(sender As Object, e As RibbonControlEventArgs) Handles ButTxt_Pro.Click
        TransformSelectionText(Function(s)
                                   ' Only the first character is capitalised and the rest
                                   ' lowercased, so "hELLO wORLD" becomes "Hello world". An empty
                                   ' string is returned as is, because Left and Mid need a
                                   ' character.
                                   If s.Length = 0 Then Return s
                                   Return StrConv(Left(s, 1), VbStrConv.ProperCase) & Mid(s, 2).ToLower()
                               End Function)
    End Sub
    Private Sub ButTxt_Pro2_Click(sender As Object, e As RibbonControlEventArgs) Handles ButTxt_Pro2.Click
        ' Every word is capitalised, so "hELLO wORLD" becomes "Hello World".
        TransformSelectionText(Function(s) StrConv(s, VbStrConv.ProperCase))
    End Sub
    ' Shared helper to transform text in selection while skipping formulas
    Private Sub TransformSelectionText(transform As Func(Of String, String))
        ' Use latest Excel application instance
        App = Globals.ThisAddIn.Application

        Dim selection As Microsoft.Office.Interop.Excel.Range = TryCast(App.Selection, Microsoft.Office.Interop.Excel.Range)
        If selection Is Nothing Then
            MessageBox.Show("Bạn chưa chọn vùng!", "Thông báo", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        ' Each area of a multi-area selection has its own Value2 array, so each one is read and
        ' written separately.
        For Each area As Microsoft.Office.Interop.Excel.Range In selection.Areas
            Dim numRows = area.Rows.Count
            Dim numCols = area.Columns.Count
            Dim values As Object = area.Value2
            ' Value2 of a single empty cell is Nothing; such an area has nothing to transform.
            If values Is Nothing Then Continue For

            ' The loops index from 1 to numRows and 1 to numCols, so both arrays must use 1-based
            ' bounds of that size.
            Dim formulas As System.Array = ToExcel2DArray(area.Formula, numRows, numCols)
            Dim vals As System.Array = ToExcel2DArray(values, numRows, numCols)
            Dim anyChanged As Boolean = False
            For i = 1 To numRows
                For j = 1 To numCols
                    Dim f = TryCast(formulas.GetValue(i, j), String)
                    ' Cells whose formula text starts with "=" are not passed to transform; their
                    ' formula goes back in the array, so writing it back keeps them formulas.
                    If f IsNot Nothing AndAlso f.StartsWith("=", StringComparison.Ordinal) Then vals.SetValue(f, i, j) : Continue For
                    Dim cellValue = vals.GetValue(i, j)
                    If cellValue Is Nothing Then Continue For
                    Dim original = cellValue.ToString()
                    Dim newValue = transform(original)
                    ' Only values whose text actually changes are replaced, and anyChanged records
                    ' whether any were.
                    If newValue <> original Then
                        vals.SetValue(newValue, i, j)
                        anyChanged = True
                    End If
                Next
            Next

            If anyChanged Then
                ' Each area is written back in one call, and only when at least one value changed.
                area.Value2 = vals
            End If
        Next
    End Sub
    Private Sub But_SetPage_Click(sender As Object, e As RibbonControlEventArgs) Handles But_SetPage.Click
        App = Globals.ThisAddIn.Application
        With App.ActiveSheet.PageSetup
            .PaperSize = XlPaperSize.xlPaperA4
            ' A numeric Zoom prints at a fixed 100% scale instead of fitting the sheet to a page
            ' count.
            .Zoom = 100
            ' InchesToPoints converts using 72 points per inch, so 0.3 inch gives 21.6 points and
            ' 0.25 inch gives 18 points.
            .LeftMargin = App.InchesToPoints(0.3)
            .RightMargin = App.InchesToPoints(0.2)
            .TopMargin = App.InchesToPoints(0.25)
            .BottomMargin = App.InchesToPoints(0.25)
            .HeaderMargin = App.InchesToPoints(0)
            .FooterMargin = App.InchesToPoints(0)
        End With
        Helper.ThongBao("Đã căn lề cho khổ giấy A4.")
    End Sub
    Private Sub But_MergeRow_Click(sender As Object, e As RibbonControlEventArgs) Handles But_MergeRow.Click
        App = Globals.ThisAddIn.Application
        Dim rng As Microsoft.Office.Interop.Excel.Range = CType(App.Selection, Microsoft.Office.Interop.Excel.Range)
        ' The merge runs only when Helper.KiemTraVungChon returns True for the selection.
        If Helper.KiemTraVungChon(rng) Then
            Using scope As New ExcelUiStateScope(App, False, True, False)
                Helper.MergeRangeByRow(rng)
            End Using
            Helper.ThongBao("Đã gộp vùng theo hàng.")
        End If
    End Sub
    Private Sub But_Merge_Click(sender As Object, e As RibbonControlEventArgs) Handles But_Merge.Click
        App = Globals.ThisAddIn.Application
        Dim rng As Microsoft.Office.Interop.Excel.Range = CType(App.Selection, Microsoft.Office.Interop.Excel.Range)
        If Helper.KiemTraVungChon(rng) Then
            Dim mergedText As String = ""
            Using scope As New ExcelUiStateScope(App, False, True, False)
                ' MergeCells returns Null rather than a Boolean when merged and unmerged cells are
                ' mixed. That case fails the TypeOf test and takes the merge branch instead of
                ' throwing in CBool.
                Dim mergeState As Object = rng.MergeCells
                If TypeOf mergeState Is Boolean AndAlso CBool(mergeState) Then
                    ' Already merged: split the cells
                    rng.UnMerge()
                Else
                    ' Join the text of all non-empty cells, then merge
                    For Each cell As Microsoft.Office.Interop.Excel.Range In rng
                        If Helper.CellHasValue(cell) Then
                            ' The displayed Text is joined, so numbers and dates keep their
                            ' formatting. Each value is followed by a space, and the trailing
                            ' space is trimmed later.
                            mergedText &= cell.Text & " "
                        End If
                    Next
                    ' The text is collected before Merge because merging keeps only the top-left
                    ' value. The joined text is then written into the merged cell.
                    rng.Merge()
                    rng.Value = mergedText.Trim()
                End If
                ' Centering is applied after both splitting and merging.
                rng.HorizontalAlignment = XlHAlign.xlHAlignCenter
                rng.VerticalAlignment = XlVAlign.xlVAlignCenter
            End Using
        End If
    End Sub
    Private Sub But_Across_Click(sender As Object, e As RibbonControlEventArgs) Handles But_Across.Click
        App = Globals.ThisAddIn.Application
        Dim rng As Microsoft.Office.Interop.Excel.Range = CType(App.Selection, Microsoft.Office.Interop.Excel.Range)
        If rng Is Nothing Then
            MessageBox.Show("Bạn chưa chọn vùng!", "Thông báo", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If
        ' At least two cells are required, because centering across one cell has no effect beyond
        ' normal centering.
        If rng.Cells.Count = 1 Then
            MessageBox.Show("Hãy chọn ít nhất 2 ô để áp dụng 'Căn giữa'.", "Thông báo", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' The Finally block restores ScreenUpdating on every exit path, including the Return
            ' after Cancel.
            App.ScreenUpdating = False
            ' A selection that mixes merged and unmerged cells makes MergeCells return Null. CBool
            ' then throws, and the catch reports the error.
            If CBool(rng.MergeCells) Then
                Dim answer As DialogResult = MessageBox.Show("Vùng đang được gộp. Bạn muốn tách ô trước khi áp dụng 'Căn giữa'?" & vbCrLf & "(Yes = Tách rồi áp dụng; No = Bỏ qua tách và cố gắng áp dụng)", "Xác nhận", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
                If answer = DialogResult.Cancel Then
                    Return
                End If
                If answer = DialogResult.Yes Then
                    rng.UnMerge()
                End If
            End If
            ' Center Across Selection centres the text over the range while leaving the cells
            ' separate.
            rng.HorizontalAlignment = XlHAlign.xlHAlignCenterAcrossSelection
            rng.VerticalAlignment = XlVAlign.xlVAlignCenter
            Helper.ThongBao("Đã áp dụng 'Căn giữa' cho vùng đã chọn")
        Catch ex As Exception
            Helper.BaoLoi("Lỗi khi áp dụng 'Căn giữa': " & ex.Message)
        Finally
            App.ScreenUpdating = True
        End Try
    End Sub
    Private Sub But_EndW_Click(sender As Object, e As RibbonControlEventArgs) Handles But_EndW.Click
        Dim rng As Microsoft.Office.Interop.Excel.Range = CType(Globals.ThisAddIn.Application.Selection, Microsoft.Office.Interop.Excel.Range)
        ' The check runs only when Helper.InputR returns True.
        If Helper.InputR(rng, "Chọn vùng chứa ngày cần kiểm tra") Then
            Try
                ' Every comment in the range is removed first, so marks from an earlier run do not
                ' remain. A failure here is ignored and the scan still runs.
                rng.ClearComments()
            Catch ex As Exception
                ' Ignore errors when clearing existing comments
            End Try
            For Each area As Microsoft.Office.Interop.Excel.Range In rng.Areas
                Dim numRows As Integer = area.Rows.Count
                Dim numCols As Integer = area.Columns.Count
                Dim values As Object = area.Value2
                ' An area that is a single empty cell has Nothing for Value2 and is skipped.
                If values IsNot Nothing Then
                    Dim vals As System.Array = ToExcel2DArray(values, numRows, numCols)
                    For i = 1 To numRows
                        For j = 1 To numCols
                            ' Value2 gives dates as serial numbers, not Date values, so the raw
                            ' number is what gets passed on.
                            AddWeekendCommentIfNeeded(CType(area.Cells(i, j), Microsoft.Office.Interop.Excel.Range), vals.GetValue(i, j))
                        Next
                    Next
                End If
            Next
        End If
    End Sub

End Class
