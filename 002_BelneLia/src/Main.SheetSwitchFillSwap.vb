' Ribbon click handlers for an Excel add-in that hide empty columns in the selection, open
' configuration and name-manager forms, keep a sheet dropdown in step with the active workbook,
' fill a value into one column on visible rows whose condition column matches, and swap the
' contents of two selected ranges. Most handlers store Globals.ThisAddIn.Application in the shared
' App field before using it, while But_Fill_Click uses its own local App. Bulk writes run inside
' an ExcelUiStateScope Using block, so the scope is disposed even when a write throws. Range data
' is read and written as 1-based 2D arrays built by ToExcel2DArray.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Tools.Ribbon
Imports PdfSharp
Imports System.Windows.Forms

Partial Public Class Main
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

#Region "Hide Empty"
    ''' <summary>
    ''' Collects every column of the selection where CountA finds no non-empty cell, then hides them
    ''' in one step; for example, if B:E is selected and C and E are empty, columns C and E are
    ''' hidden and the message reports 2.
    ''' </summary>
    Private Sub But_HideCol_Click(sender As Object, e As RibbonControlEventArgs) Handles But_HideCol.Click
        App = Globals.ThisAddIn.Application
        Dim rng As Excel.Range = CType(App.Selection, Excel.Range)

        If rng Is Nothing Then
            MessageBox.Show("Bạn chưa chọn vùng!", "Thông báo", MessageBoxButtons.OK,
                       MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        Dim rngToHide As Excel.Range = Nothing
        Dim hiddenCount As Integer = 0

        For Each colRange As Excel.Range In rng.Columns
            If App.WorksheetFunction.CountA(colRange) = 0 Then
                If rngToHide Is Nothing Then
                    rngToHide = colRange
                Else
                    ' Union merges the empty columns into one range, so Hidden is set once rather
                    ' than once per column.
                    rngToHide = App.Union(rngToHide, colRange)
                End If
                hiddenCount += 1
            End If
        Next

        If rngToHide IsNot Nothing Then
            ' EntireColumn hides the whole sheet column, not just the selected rows of it.
            rngToHide.EntireColumn.Hidden = True
        End If

        Helper.ThongBao("Đã ẩn " & hiddenCount & " cột trống trong vùng chọn.")
    End Sub
#End Region

    Private Sub But_Set_Click(sender As Object, e As RibbonControlEventArgs) Handles But_Set.Click
        Try
            Using f As New Frm_Config
                f.ShowDialog()
            End Using
        Catch ex As Exception
            ' Any exception from building or showing the form is shown as a message instead of
            ' reaching the ribbon.
            MessageBox.Show(ex.Message, "Cấu hình chung", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

#Region "Task sheet"
    Private Sub But_Tasksheet_Click(sender As Object, e As RibbonControlEventArgs) Handles But_Tasksheet.Click
        ' The form gets the active workbook and a fixed sheet-name string; what it does with them
        ' is decided inside Frm_Config.
        Using f As New Frm_Config(Globals.ThisAddIn.Application.ActiveWorkbook, "Nhật ký")
            f.ShowDialog()
        End Using
    End Sub
#End Region

#Region "Luu y: ko su dung"
    ''' <summary>
    ''' Activates the sheet named in ComboBoxSheets, refilling the list when it is empty and falling
    ''' back to the first listed sheet when no name is typed.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As RibbonControlEventArgs) Handles Button1.Click
        App = Globals.ThisAddIn.Application
        If App Is Nothing Then
            MsgBox("Không có Workbook nào đang mở.", MsgBoxStyle.Exclamation, vbNullString)
            Exit Sub
        End If

        Dim wb As Excel.Workbook = App.ActiveWorkbook
        If wb Is Nothing Then
            MsgBox("Không có Workbook nào đang mở.", MsgBoxStyle.Exclamation, vbNullString)
            Exit Sub
        End If

        ' Nếu danh sách trống thì nạp lại
        If ComboBoxSheets.Items.Count = 0 Then
            RefreshSheetList(True)
        End If

        Dim sheetName As String = ComboBoxSheets.Text

        ' Nếu combobox đang trống → lấy sheet đầu tiên
        If String.IsNullOrEmpty(sheetName) Then
            If ComboBoxSheets.Items.Count > 0 Then
                sheetName = ComboBoxSheets.Items.Item(0).Label
                ComboBoxSheets.Text = sheetName
            Else
                MessageBox.Show("Không tìm thấy Sheet nào hiển thị.", "Thông báo",
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If
        End If

        Try
            ' Worksheets(name) throws when no sheet has that name, and the catch then rebuilds the
            ' dropdown from the current workbook.
            CType(wb.Worksheets(sheetName), Excel.Worksheet).Activate()
        Catch ex As Exception
            MessageBox.Show("Không tìm thấy sheet: " & sheetName & vbCrLf &
                            "Danh sách sẽ được làm mới.", "Lỗi",
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
            RefreshSheetList(True)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds ComboBoxSheets from the active workbook's worksheets and selects the active sheet's
    ''' name; pass showAlerts = False to exit silently when there is no workbook, no sheet, or an
    ''' error.
    ''' </summary>
    Public Sub RefreshSheetList(Optional showAlerts As Boolean = True)
        App = Globals.ThisAddIn.Application
        If App Is Nothing Then
            If showAlerts Then
                MsgBox("Không có Workbook nào đang mở.", MsgBoxStyle.Exclamation, vbNullString)
            End If
            Exit Sub
        End If

        Dim wb As Excel.Workbook = App.ActiveWorkbook
        If wb Is Nothing Then
            If showAlerts Then
                MsgBox("Không có Workbook nào đang mở.", MsgBoxStyle.Exclamation, vbNullString)
            End If
            Exit Sub
        End If

        ' The dropdown is checked after the workbook checks, so the list is only cleared when
        ' there is a workbook to refill it from.
        If ComboBoxSheets Is Nothing Then Exit Sub

        ComboBoxSheets.Items.Clear()
        ComboBoxSheets.Text = ""

        If wb.Worksheets.Count = 0 Then
            If showAlerts Then
                MsgBox(" Không có sheet nào", MsgBoxStyle.Exclamation, vbNullString)
            End If
            Exit Sub
        End If

        Try
            For Each ws As Excel.Worksheet In wb.Worksheets
                Dim itm As Microsoft.Office.Tools.Ribbon.RibbonDropDownItem = Globals.Factory.GetRibbonFactory().CreateRibbonDropDownItem()
                ' Hidden and very hidden sheets are skipped, so the dropdown only offers sheets
                ' that can be activated from it.
                If ws.Visible = Excel.XlSheetVisibility.xlSheetVisible Then
                    itm.Label = ws.Name
                    ComboBoxSheets.Items.Add(itm)
                End If
            Next

            If App.ActiveSheet IsNot Nothing Then
                ' TryCast leaves the text empty when the active sheet is a chart sheet rather than
                ' a worksheet.
                Dim ws As Excel.Worksheet = TryCast(App.ActiveSheet, Excel.Worksheet)
                If ws IsNot Nothing Then
                    ComboBoxSheets.Text = ws.Name
                End If
            End If

        Catch ex As Exception
            If showAlerts Then
                MessageBox.Show("Không làm mới được danh sách sheet: " & ex.Message,
                                "Lỗi", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Asks for a condition column, the values to match, a target column and a fill value, then
    ''' writes the fill value into the target column on every visible row whose condition cell
    ''' matches.
    ''' </summary>
    Private Sub But_Fill_Click(sender As Object, e As RibbonControlEventArgs) Handles But_Fill.Click
        Dim App As Excel.Application = Globals.ThisAddIn.Application
        Dim ws As Excel.Worksheet = CType(App.ActiveSheet, Excel.Worksheet)

        Try
            ' 1. Chọn cột chứa điều kiện tìm kiếm
            Dim rngColSearch = App.InputBox("Chọn cột 1 (Cột điều kiện):", "Chọn vùng", Type:=8)
            ' InputBox returns the Boolean False on Cancel, so a Boolean result means the user
            ' backed out.
            If TypeOf rngColSearch Is Boolean AndAlso CBool(rngColSearch) = False Then Exit Sub
            ' Only the column number of the picked range is used, so picking any one cell of the
            ' column is enough.
            Dim targetColSearch As Integer = CType(rngColSearch, Excel.Range).Column

            ' 2. Nhập giá trị cần tìm (cho phép nhiều giá trị)
            Dim inputValue = App.InputBox("Nhập giá trị cần tìm trong cột 1 (vd: 1,3 = 1 và 3; 1-3 = 1,2,3):", "Giá trị tìm kiếm")
            If TypeOf inputValue Is Boolean AndAlso CBool(inputValue) = False Then Exit Sub

            Dim searchStr As String = Convert.ToString(inputValue)
            If String.IsNullOrEmpty(searchStr) Then Exit Sub

            Dim searchValuesSet As HashSet(Of String) = ParseFillMatchTokens(searchStr)
            If searchValuesSet Is Nothing OrElse searchValuesSet.Count = 0 Then
                MessageBox.Show("Không có giá trị tìm kiếm hợp lệ.", "Thông báo",
                                MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            ' 3. Chọn cột cần điền dữ liệu
            Dim rngColFill = App.InputBox("Chọn cột 2 (Cột sẽ điền):", "Chọn vùng", Type:=8)
            If TypeOf rngColFill Is Boolean AndAlso CBool(rngColFill) = False Then Exit Sub
            Dim targetColFill As Integer = CType(rngColFill, Excel.Range).Column

            ' 4. Nhập giá trị cần điền
            Dim inputFill = App.InputBox("Nhập giá trị sẽ điền vào cột 2:", "Giá trị nhập")
            If TypeOf inputFill Is Boolean AndAlso CBool(inputFill) = False Then Exit Sub
            Dim fillValue As String = Convert.ToString(inputFill)

            ' 5. Tìm dòng cuối cùng
            Dim lastRow As Integer = ws.Cells(ws.Rows.Count, targetColSearch).End(Excel.XlDirection.xlUp).Row
            If lastRow < 1 Then
                MessageBox.Show("Không tìm thấy dữ liệu trong cột 1.", "Thông báo", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Exit Sub
            End If

            ' The range starts at row 1, so a header row is tested like any other row.
            Dim searchRange As Excel.Range = ws.Range(ws.Cells(1, targetColSearch), ws.Cells(lastRow, targetColSearch))
            Dim visibleCells As Excel.Range = Nothing
            Try
                ' SpecialCells throws when no cell in the range is visible, which is why that case
                ' is reported from the catch.
                visibleCells = searchRange.SpecialCells(Excel.XlCellType.xlCellTypeVisible)
            Catch exVisible As Exception
                MessageBox.Show("Không có dữ liệu nào đang hiển thị để xử lý.", "Thông báo", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End Try

            Using st As New ExcelUiStateScope(App, setManualCalc:=False, setEnableEventsFalse:=False)
                Dim matchCount As Integer = 0
                ' Filtering splits the visible cells into areas of consecutive rows; for example,
                ' visible rows 1–3 and 7–9 give two areas of 3 rows, and each is paired with the
                ' same rows of the fill column.
                For Each area As Excel.Range In visibleCells.Areas
                    Dim areaRows As Integer = area.Rows.Count
                    Dim r1 As Integer = area.Row
                    Dim fillRng As Excel.Range = ws.Range(ws.Cells(r1, targetColFill), ws.Cells(r1 + areaRows - 1, targetColFill))

                    ' A one-cell range returns a scalar from Value2, so ToExcel2DArray turns every
                    ' read into a 1-based array indexed (row, 1).
                    Dim searchData As System.Array = ToExcel2DArray(area.Value2, areaRows, 1)
                    Dim fillData As System.Array = ToExcel2DArray(fillRng.Value2, areaRows, 1)
                    Dim fillFormulas As System.Array = ToExcel2DArray(fillRng.Formula, areaRows, 1)

                    For i As Integer = 1 To areaRows
                        ' Matched rows take fillValue; unmatched rows keep the Value2 already in
                        ' fillData, except formula cells, which get their formula text back.
                        If CellMatchesFillSearch(Convert.ToString(searchData.GetValue(i, 1)), searchValuesSet) Then
                            fillData.SetValue(fillValue, i, 1)
                            matchCount += 1
                        ElseIf Convert.ToString(fillFormulas.GetValue(i, 1)).StartsWith("=") Then
                            fillData.SetValue(fillFormulas.GetValue(i, 1), i, 1)
                        End If
                    Next

                    ' The fill column is written back once per area instead of once per cell.
                    ' Unmatched rows get back the values read from that same range, and formula
                    ' cells their formulas.
                    fillRng.Value2 = fillData
                Next

                ' matchCount totals matched rows over all areas, including row 1 when it matches.
                Helper.ThongBao("Hoàn thành! Đã cập nhật " & matchCount & " dòng.")
            End Using

        Catch ex As Exception
            MessageBox.Show("Có lỗi xảy ra: " & ex.Message, "Lỗi", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Splits the input on commas into case-insensitive tokens, expanding numeric ranges: "1,3"
    ''' gives {1, 3}, "1-3" and "3-1" both give {1, 2, 3}, and "a-b" stays the literal "a-b".
    ''' </summary>
    Private Shared Function ParseFillMatchTokens(searchInput As String) As HashSet(Of String)
        Dim searchSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If String.IsNullOrWhiteSpace(searchInput) Then Return searchSet

        Dim arr As String() = searchInput.Split(","c)

        For Each item As String In arr
            Dim s As String = item.Trim()
            If s.Length = 0 Then Continue For

            Dim dashIndex As Integer = s.IndexOf("-"c)

            ' The first dash must sit between other characters; "-5" and "3-" are kept as literal
            ' text, and in "1-2-3" the right part "2-3" fails to parse, so the whole token is kept
            ' as text.
            If dashIndex > 0 AndAlso dashIndex < s.Length - 1 Then
                Dim part1 As String = s.Substring(0, dashIndex).Trim()
                Dim part2 As String = s.Substring(dashIndex + 1).Trim()

                Dim startVal As Integer
                Dim endVal As Integer

                If Int32.TryParse(part1, startVal) AndAlso Int32.TryParse(part2, endVal) Then
                    Dim minVal As Integer = Math.Min(startVal, endVal)
                    Dim maxVal As Integer = Math.Max(startVal, endVal)

                    ' Each integer in the range adds its own string, so "1-1000" adds 1000 entries
                    ' to the set.
                    For i As Integer = minVal To maxVal
                        searchSet.Add(i.ToString())
                    Next
                Else
                    ' Không parse được số → chuỗi thường
                    searchSet.Add(s)
                End If
            Else
                ' Không có dấu "-" → chuỗi bình thường
                searchSet.Add(s)
            End If
        Next

        Return searchSet
    End Function

    ''' <summary>
    ''' Tests the trimmed cell text against the tokens, first as text and then as a whole number, so
    ''' a cell value of 3 read as "3.0" still matches the token "3".
    ''' </summary>
    Private Shared Function CellMatchesFillSearch(cellVal As Object, tokens As HashSet(Of String)) As Boolean
        If tokens Is Nothing OrElse tokens.Count = 0 Then Return False
        If cellVal Is Nothing OrElse IsDBNull(cellVal) Then Return False
        Dim cellStr As String = cellVal.ToString().Trim()
        ' The set's OrdinalIgnoreCase comparer makes text tokens match regardless of case.
        If tokens.Contains(cellStr) Then Return True
        Dim cellNum As Double
        If Double.TryParse(cellStr, cellNum) Then
            ' Only values within 1e-7 of an integer are rounded and retried; 3.5 gets no numeric
            ' match, while 2.99999999 is compared as "3".
            If Math.Abs(cellNum - Math.Round(cellNum)) < 0.0000001 Then
                Return tokens.Contains(Math.Round(cellNum).ToString())
            End If
        End If
        Return False
    End Function

#Region "Cre Names"
    Private Sub But_CreNames_Click(sender As Object, e As RibbonControlEventArgs) Handles But_CreNames.Click
        ' Show opens the shared Instance without blocking, unlike the ShowDialog calls used for
        ' the config forms.
        Call FrmNameManager.Instance.Show()
    End Sub

#End Region

#Region "Swap"
    ''' <summary>
    ''' Swap formula/value giữa hai vùng đã chọn (cùng sheet). Nếu kích thước khác nhau thì swap từng ô.
    ''' </summary>
    Private Sub RunSwap(swapValues As Boolean, swapFormats As Boolean, invalidAreaMsg As String, sizeMismatchMsg As String, successMsg As String)
        ' Continues only when TryGetSwapRanges returns True and fills r1 and r2; both message
        ' strings are passed on to it, and successMsg is shown only if no exception occurs.
        App = Globals.ThisAddIn.Application
        If App Is Nothing OrElse App.ActiveSheet Is Nothing Then Exit Sub
        Dim sel As Excel.Range = TryCast(App.Selection, Excel.Range)
        Dim r1 As Excel.Range = Nothing
        Dim r2 As Excel.Range = Nothing
        If Not TryGetSwapRanges(sel, invalidAreaMsg, sizeMismatchMsg, r1, r2) Then Exit Sub
        Dim targetWs As Excel.Worksheet = TryCast(App.ActiveSheet, Excel.Worksheet)
        ' The original selection is kept so it can be selected again in the Finally block.
        Dim originalSel As Excel.Range = sel

        Try
            ' BẮT BUỘC KHÓA UI VÀ MODE SELECTION
            Using uiState As New ExcelUiStateScope(App, setManualCalc:=True, setEnableEventsFalse:=False)
                ' Values are swapped before formats when both flags are set, and both run inside
                ' the scope created with setManualCalc True.
                If swapValues Then SwapRangeValues(r1, r2)
                If swapFormats Then SwapRangeFormats(r1, r2)
            End Using

            Helper.ThongBao(successMsg)
        Catch ex As Exception
            Helper.BaoLoi("Không hoán đổi được: " & ex.Message)
        Finally
            ' Tắt chế độ Copy/Cut của Excel
            Try
                ' Errors from resetting CutCopyMode are ignored, so cleanup cannot hide the
                ' outcome already shown.
                App.CutCopyMode = False
            Catch ex_cut As Exception
            End Try

            ' Khôi phục vùng chọn để thao tác tiếp theo trơn tru
            Try
                ' The sheet is activated first because Range.Select fails when its sheet is not
                ' the active one.
                If targetWs IsNot Nothing Then targetWs.Activate()
                If originalSel IsNot Nothing Then originalSel.Select()
            Catch ex_sel As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Ranges with the same shape are swapped with two bulk reads followed by two bulk writes, and
    ''' both reads finish before anything is written; ranges with different shapes go cell by cell.
    ''' </summary>
    Private Sub SwapRangeValues(r1 As Excel.Range, r2 As Excel.Range)
        If r1.Rows.Count <> r2.Rows.Count OrElse r1.Columns.Count <> r2.Columns.Count Then
            SwapRangeValuesCellByCell(r1, r2)
            Return
        End If

        ' Formula returns formulas as text and constants as their values, so the swap carries
        ' formulas across instead of computed results.
        Dim data1 As Object = ToExcel2DArray(r1.Formula, r1.Rows.Count, r1.Columns.Count)
        Dim data2 As Object = ToExcel2DArray(r2.Formula, r2.Rows.Count, r2.Columns.Count)
        WriteSwapArray(r1, data2)
        WriteSwapArray(r2, data1)
    End Sub

    ''' <summary>
    ''' Pairs cells by row-major position, so a 2x3 and a 3x2 range swap their six cells in reading
    ''' order; the loop runs over r1's cell count, so r2 must have at least that many cells.
    ''' </summary>
    Private Shared Sub SwapRangeValuesCellByCell(r1 As Excel.Range, r2 As Excel.Range)
        Dim cells1 As List(Of Excel.Range) = GetCellsRowMajor(r1)
        Dim cells2 As List(Of Excel.Range) = GetCellsRowMajor(r2)
        For i As Integer = 0 To cells1.Count - 1
            ' Both formulas are read before either is written, so the second assignment does not
            ' pick up the first one's result.
            Dim formula1 As Object = cells1(i).Formula
            Dim formula2 As Object = cells2(i).Formula
            cells1(i).Formula = formula2
            cells2(i).Formula = formula1
        Next
    End Sub

    ''' <summary>
    ''' Normalizes the data to the range's shape, writes a single cell as a scalar, and for larger
    ''' ranges uses Formula when ArrayHasFormula returns True, otherwise Value2.
    ''' </summary>
    Private Shared Sub WriteSwapArray(rng As Excel.Range, data As Object)
        Dim rc As Integer = rng.Rows.Count
        Dim cc As Integer = rng.Columns.Count
        Dim arr As System.Array = ToExcel2DArray(data, rc, cc)

        ' Ghi cell theo công thức để Excel không giữ formula cũ trong vùng đích.
        If rc = 1 AndAlso cc = 1 Then
            rng.Formula = arr.GetValue(1, 1)
            Return
        End If

        If ArrayHasFormula(arr) Then
            rng.Formula = arr
        Else
            rng.Value2 = arr
        End If
    End Sub

    ''' <summary>
    ''' Passes straight through to Helper.ToExcel2DArray so this class's callers can use the short
    ''' name.
    ''' </summary>
    Private Shared Function ToExcel2DArray(data As Object, rows As Integer, cols As Integer) As System.Array
        Return Helper.ToExcel2DArray(data, rows, cols)
    End Function
#End Region

End Class
