Imports Microsoft.Office.Interop

''' <summary>Validates and executes Copilot write actions, and restores what was overwritten
'''   so an accepted action can be undone.</summary>
Friend NotInheritable Class CopilotActionRunner

    ''' <summary>
    ''' Upper bound on the cells one action may touch, checked as rows times columns, so 50 x 40
    ''' passes and 45 x 45 (2025) is refused.
    ''' </summary>
    Private Const MaxCells As Long = 2000
    Private Shared ReadOnly AddressPattern As New System.Text.RegularExpressions.Regex(
        "^[A-Za-z]{1,3}\d+(?::[A-Za-z]{1,3}\d+)?$",
        System.Text.RegularExpressions.RegexOptions.Compiled)

    ''' <summary>
    ''' All members are Shared; the private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Applies one action, snapshotting everything it overwrites, and returns
    '''   the undo record. If a write fails midway, what already changed is rolled back
    '''   and the error is rethrown.</summary>
    Friend Shared Function Apply(app As Excel.Application, action As CopilotAction) As CopilotUndoRecord
        If app Is Nothing Then Throw New InvalidOperationException("Excel chưa sẵn sàng.")
        If action Is Nothing Then Throw New InvalidOperationException("Không có thao tác.")

        Dim wb = app.ActiveWorkbook
        If wb Is Nothing Then Throw New InvalidOperationException("Không có workbook đang mở.")

        ' A missing kind becomes empty text, so it falls through to the rejected-action branch
        ' rather than failing on Nothing.
        Dim kind = If(action.Kind, "")
        Dim ws = ResolveSheet(wb, app, action.SheetName)
        Dim address = NormalizeAddress(action.Address, ws.Name)
        Dim target As Excel.Range = ws.Range(address)
        ' Every action except setValues works on exactly the addressed range.
        Dim block As Excel.Range = target

        ' setValues writes a block the size of the values, anchored at the first cell
        ' of the address, so the size check runs on the values themselves.
        If kind = "setValues" Then
            Dim valueRows As Integer = action.Values.Count
            Dim valueCols As Integer = Widest(action.Values)
            If valueRows < 1 OrElse valueCols < 1 Then Throw New InvalidOperationException("Không có giá trị để ghi.")
            ' The 2000-cell ceiling is a safety guard and must stay.
            EnsureCellCount(valueRows, valueCols)
            ' Only the top-left cell of the address matters here: with address B2:F9 and 3 rows of
            ' 2 values, the block written and snapshotted is B2:C4.
            block = CType(target.Cells(1, 1).Resize(valueRows, valueCols), Excel.Range)
        Else
            EnsureRangeSize(block)
        End If

        Dim record As New CopilotUndoRecord With {
            .WorkbookFullName = wb.FullName,
            .WorkbookName = wb.Name,
            .SheetName = ws.Name
        }

        ' The caller's settings are saved and put back in Finally, whether the write succeeds or
        ' throws.
        Dim previousUpdating = app.ScreenUpdating
        Dim previousEvents = app.EnableEvents
        app.ScreenUpdating = False
        ' With events off, sheet event handlers do not run for each cell written.
        app.EnableEvents = False

        Try
            If kind = "autofit" Then
                ' AutoFit changes only column widths, so widths are recorded instead of cell
                ' contents.
                SnapshotWidths(block, record)
                block.Columns.AutoFit()
            Else
                ' The snapshot is taken before any write, so a rollback can restore every cell in
                ' the block.
                SnapshotCells(block, record)
                Select Case kind
                    Case "setFormula"
                        WriteFormula(block, action.Formula)
                    Case "setValues"
                        WriteValues(block, action.Values)
                    Case "numberFormat"
                        If String.IsNullOrWhiteSpace(action.NumberFormat) Then Throw New InvalidOperationException("Thiếu mã định dạng.")
                        block.NumberFormat = action.NumberFormat
                    Case "createTable"
                        Dim table = ws.ListObjects.Add(Excel.XlListObjectSourceType.xlSrcRange, block, Type.Missing, Excel.XlYesNoGuess.xlYes)
                        ' The table name is kept so Undo can find the table and unlist it.
                        record.CreatedTableName = table.Name
                    Case Else
                        ' Only the reviewed list of actions runs here.
                        Throw New InvalidOperationException("Thao tác không được phép.")
                End Select
            End If
        Catch ex As Exception
            ' Restore what already changed before the error reaches the chat, so the
            ' sheet is not left partly overwritten. A rollback that itself fails must
            ' not mask the original error.
            Try
                Undo(app, record)
            Catch
                ' The original error is rethrown below.
            End Try
            ' A bare Throw keeps the original stack trace.
            Throw
        Finally
            app.EnableEvents = previousEvents
            app.ScreenUpdating = previousUpdating
        End Try

        ' An undo record is returned only when the write completed.
        Return record
    End Function

    ''' <summary>Restores every snapshotted cell, re-applies the widths it changed and
    '''   removes a table it created.</summary>
    Friend Shared Sub Undo(app As Excel.Application, record As CopilotUndoRecord)
        If app Is Nothing OrElse record Is Nothing Then Return

        Dim wb = app.ActiveWorkbook
        If wb Is Nothing OrElse Not String.Equals(wb.FullName, record.WorkbookFullName, StringComparison.OrdinalIgnoreCase) Then
            ' The recorded ranges belong to the workbook the action ran on; acting on
            ' another workbook would rewrite the wrong file.
            Throw New InvalidOperationException("Hãy mở lại workbook " & record.WorkbookName & " để hoàn tác.")
        End If

        Dim ws = FindSheet(wb, record.SheetName)
        If ws Is Nothing Then Throw New InvalidOperationException("Không thấy sheet để hoàn tác.")

        Dim previousUpdating = app.ScreenUpdating
        Dim previousEvents = app.EnableEvents
        app.ScreenUpdating = False
        app.EnableEvents = False
        Try
            ' The table is unlisted before cell contents are restored, so the restored values land
            ' in a plain range.
            If record.CreatedTableName.Length > 0 Then
                For Each table As Excel.ListObject In ws.ListObjects
                    If String.Equals(table.Name, record.CreatedTableName, StringComparison.OrdinalIgnoreCase) Then
                        table.Unlist()
                        Exit For
                    End If
                Next
            End If

            For Each cell In record.Cells
                Dim target As Excel.Range = ws.Range(cell.Address)
                ' An empty format means none was captured, and the current format is left as it
                ' is. The format goes back first, so text kept under "@" is written back as text.
                If cell.NumberFormat.Length > 0 Then target.NumberFormat = cell.NumberFormat
                ' An empty snapshot means the cell was blank or could not be read, so it is
                ' cleared rather than written.
                If String.IsNullOrEmpty(cell.Formula) Then
                    target.ClearContents()
                Else
                    target.Formula = cell.Formula
                End If
            Next

            For Each width In record.ColumnWidths
                ' Widths are restored by column number on the recorded sheet.
                ws.Columns(width.Column).ColumnWidth = width.Width
            Next
        Finally
            app.EnableEvents = previousEvents
            app.ScreenUpdating = previousUpdating
        End Try
    End Sub

    Private Shared Sub WriteFormula(target As Excel.Range, formula As String)
        Dim formulaText = (If(formula, "")).Trim()
        If formulaText.Length = 0 OrElse Not formulaText.StartsWith("=") Then
            Throw New InvalidOperationException("Công thức phải bắt đầu bằng =.")
        End If
        RejectExternal(formulaText)
        ' Formulas are expected in US style (comma separators). A semicolon means the
        ' text uses the local list separator, so it goes through FormulaLocal instead.
        If formulaText.Contains(";") Then
            target.FormulaLocal = formulaText
        Else
            target.Formula = formulaText
        End If
    End Sub

    Private Shared Sub WriteValues(target As Excel.Range, values As List(Of List(Of String)))
        Dim rowIndex = 0
        For Each rowValues In values
            rowIndex += 1
            Dim columnIndex = 0
            ' A Nothing row writes no cells but still advances the row index, so values of (a),
            ' Nothing, (b) fill rows 1 and 3.
            For i = 0 To (If(rowValues Is Nothing, 0, rowValues.Count)) - 1
                columnIndex += 1
                Dim raw = If(rowValues(i), "")
                ' Leading blanks are ignored, so " =SUM(A1)" is refused here as well.
                If raw.TrimStart().StartsWith("=") Then
                    Throw New InvalidOperationException("setValues không ghi công thức. Dùng setFormula.")
                End If
                RejectExternal(raw)
                Dim cell As Object = target.Cells(rowIndex, columnIndex)
                Dim number As Double
                If TryParseNumber(raw, number) Then
                    ' Numbers are stored as numbers.
                    cell.Value2 = number
                ElseIf raw.Length = 0 Then
                    ' Empty text clears the cell instead of storing an empty string.
                    cell.ClearContents()
                Else
                    ' Other text is written as it is; text led by "+" or "-" gets an apostrophe,
                    ' since Excel would read it as a formula, and stays text.
                    cell.Value2 = If(raw.StartsWith("+") OrElse raw.StartsWith("-"), "'" & raw, raw)
                End If
            Next
        Next
    End Sub

    ''' <summary>Accepts plain numbers in the invariant or the current culture; text that
    '''   contains a slash, colon or blank is never treated as a number.</summary>
    Private Shared Function TryParseNumber(raw As String, ByRef number As Double) As Boolean
        Dim trimmed = (If(raw, "")).Trim()
        If trimmed.Length = 0 Then Return False
        ' Dates, times and spaced text stay text; "1/2" or "8:30" are never converted to a number.
        If trimmed.IndexOfAny({"/"c, ":"c, " "c}) >= 0 Then Return False
        ' The invariant culture goes first, so "1.5" is 1.5 on any machine. Float does not allow
        ' thousands separators, so under a comma-decimal culture "1,5" fails here and becomes 1.5
        ' below.
        If Double.TryParse(trimmed, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then
            Return True
        End If
        ' A Vietnamese Windows locale writes the decimal separator as a comma. Only
        ' allow this fallback for plain numerics, never for the shapes above.
        Return Double.TryParse(trimmed, Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, number)
    End Function

    Private Shared Sub SnapshotCells(target As Excel.Range, record As CopilotUndoRecord)
        For Each cell As Excel.Range In target.Cells
            Dim snapshot As New CopilotCellSnapshot With {
                .Address = cell.Address(False, False)
            }
            Try
                If cell.Formula IsNot Nothing Then snapshot.Formula = CStr(cell.Formula)
            Catch
                ' Unreadable cells are cleared on undo.
                snapshot.Formula = ""
            End Try
            Try
                If cell.NumberFormat IsNot Nothing Then snapshot.NumberFormat = CStr(cell.NumberFormat)
            Catch
                ' No stable number format to restore.
            End Try
            record.Cells.Add(snapshot)
        Next
    End Sub

    Private Shared Sub SnapshotWidths(target As Excel.Range, record As CopilotUndoRecord)
        ' AutoFit changes ColumnWidth as a side effect; record the widths first so
        ' undo has something to restore.
        Dim columns As Excel.Range = target.Columns
        For index = 1 To columns.Count
            Dim column As Object = columns(index)
            record.ColumnWidths.Add(New CopilotColumnWidth With {
                .Column = CInt(column.Column),
                .Width = CDbl(column.ColumnWidth)
            })
        Next
    End Sub

    Private Shared Function ResolveSheet(wb As Excel.Workbook, app As Excel.Application, requested As String) As Excel.Worksheet
        Dim sheetName = (If(requested, "")).Trim()
        If sheetName.Length = 0 Then
            Dim active = TryCast(app.ActiveSheet, Excel.Worksheet)
            ' The active sheet must belong to the active workbook; a chart sheet or another
            ' workbook's sheet is refused.
            If active Is Nothing OrElse active.Parent IsNot wb Then
                Throw New InvalidOperationException("Không có sheet đang mở.")
            End If
            Return active
        End If

        Dim found = FindSheet(wb, sheetName)
        If found Is Nothing Then Throw New InvalidOperationException("Không thấy sheet """ & sheetName & """ trong workbook đang mở.")
        Return found
    End Function

    Private Shared Function FindSheet(wb As Excel.Workbook, name As String) As Excel.Worksheet
        ' Sheet names are matched without regard to case, and only worksheets are searched.
        For Each sheet As Excel.Worksheet In wb.Worksheets
            If String.Equals(sheet.Name, name, StringComparison.OrdinalIgnoreCase) Then Return sheet
        Next
        Return Nothing
    End Function

    Friend Shared Function NormalizeAddress(address As String, sheetName As String) As String
        ' Dollar signs are dropped first and blanks once the sheet part is split off (sheet names may
        ' hold blanks), so " $A$1 : $B$2 " becomes "A1:B2".
        Dim value = (If(address, "")).Trim().Replace("$", "")
        If value.Length = 0 Then Throw New InvalidOperationException("Thiếu địa chỉ ô.")
        RejectExternal(value)

        ' A qualified address may only name the target sheet, so a write cannot be
        ' moved onto another tab.
        Dim bang = value.IndexOf("!"c)
        If bang >= 0 Then
            ' "'Data'!B2" becomes sheet "Data" and address "B2"; "!B2" has an empty sheet part and
            ' is accepted as-is.
            Dim sheetPart = value.Substring(0, bang).Trim().Trim("'"c)
            value = value.Substring(bang + 1).Trim()
            If sheetPart.Length > 0 AndAlso Not String.Equals(sheetPart, sheetName, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("Địa chỉ không được trỏ sang sheet khác.")
            End If
        End If
        value = value.Replace(" ", "")

        ' Only one cell or a two-corner range passes; names, whole columns like "A:A" and whole
        ' rows like "1:1" are rejected.
        If Not AddressPattern.IsMatch(value) Then Throw New InvalidOperationException("Địa chỉ không hợp lệ: " & value)
        Return value
    End Function

    Private Shared Sub RejectExternal(text As String)
        Dim value = If(text, "")
        ' Brackets mark external-workbook references; other workbooks and web links
        ' are off limits for writes.
        If value.IndexOf("["c) >= 0 OrElse value.IndexOf("]"c) >= 0 Then Throw New InvalidOperationException("Không ghi liên kết workbook khác.")
        If value.IndexOf("http://", StringComparison.OrdinalIgnoreCase) >= 0 OrElse value.IndexOf("https://", StringComparison.OrdinalIgnoreCase) >= 0 Then Throw New InvalidOperationException("Không ghi liên kết ngoài.")
    End Sub

    Private Shared Sub EnsureRangeSize(target As Excel.Range)
        Dim rows = CLng(target.Rows.Count)
        Dim cols = CLng(target.Columns.Count)
        EnsureCellCount(rows, cols)
    End Sub

    Private Shared Sub EnsureCellCount(rows As Long, cols As Long)
        ' Each side is also checked alone, so a zero or negative count is refused along with
        ' oversized ones.
        If rows < 1 OrElse cols < 1 OrElse rows > MaxCells OrElse cols > MaxCells OrElse rows * cols > MaxCells Then _
            Throw New InvalidOperationException("Vùng vượt quá 2000 ô.")
    End Sub

    Private Shared Function Widest(values As List(Of List(Of String))) As Integer
        Dim width = 0
        ' Returns the longest row. Shorter rows leave their trailing cells untouched, though those
        ' cells are still snapshotted.
        If values Is Nothing Then Return 0
        For Each row In values
            If row IsNot Nothing AndAlso row.Count > width Then width = row.Count
        Next
        Return width
    End Function

End Class
