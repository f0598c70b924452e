' Helpers for a ribbon that swaps the formats of two cell ranges. TryGetSwapRanges splits a
' selection into two rectangles and trims whole-row or whole-column selections to the used extent.
' It then rejects pairs that differ in cell count or that overlap, and shows a message box when it
' does. The format swap passes through a temporary worksheet added at the end of the workbook: the
' first range goes to the temp sheet, the second goes onto the first, and the temp copy goes onto
' the second. Same-shape ranges move as one block, and other pairs move cell by cell in row-major
' order; afterwards the temp sheet is deleted and copy mode is cleared. The file also holds a
' formula check for cell-value arrays, a ribbon button handler and a generated ribbon accessor.
Imports System.Reflection
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.Win32

Partial Public Class Main
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

#Region "Kiểm tra nội dung vùng chọn có chứa công thức hay không"
    ''' <summary>
    ''' Returns True when any string element of a one- or two-dimensional array, or a lone string,
    ''' begins with "=". Non-string elements are skipped, and arrays of rank three or more return
    ''' False without being scanned; for example {"1","=A1"} gives True, while the number 5 gives
    ''' False.
    ''' </summary>
    Private Shared Function ArrayHasFormula(data As Object) As Boolean
        If data Is Nothing Then Return False

        If TypeOf data Is Array Then
            Dim arr As Array = CType(data, Array)

            If arr.Rank = 1 Then
                ' Bounds are read from the array itself, so the 1-based arrays that Excel returns
                ' are handled the same as 0-based ones.
                For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                    Dim s As String = TryCast(arr.GetValue(i), String)
                    If s IsNot Nothing AndAlso s.StartsWith("=", StringComparison.Ordinal) Then
                        Return True
                    End If
                Next
            ElseIf arr.Rank = 2 Then
                For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                    For j As Integer = arr.GetLowerBound(1) To arr.GetUpperBound(1)
                        Dim s As String = TryCast(arr.GetValue(i, j), String)
                        If s IsNot Nothing AndAlso s.StartsWith("=", StringComparison.Ordinal) Then
                            Return True
                        End If
                    Next
                Next
            End If

            Return False
        End If

        ' Single-cell string
        Dim text As String = TryCast(data, String)
        Return text IsNot Nothing AndAlso text.StartsWith("=", StringComparison.Ordinal)
    End Function
#End Region

#Region "Công cụ hoán đổi giá trị 2 vùng được chọn"
    ''' <summary>
    ''' Only formats move (xlPasteFormats), not values. Ranges whose row or column counts differ,
    ''' such as 2x3 against 3x2, go to the per-cell path instead.
    ''' </summary>
    Private Sub SwapRangeFormats(r1 As Excel.Range, r2 As Excel.Range)

        'Nếu không cùng kích thước (rows/cols), hoán đổi từng ô
        If r1.Rows.Count <> r2.Rows.Count OrElse r1.Columns.Count <> r2.Columns.Count Then

            SwapRangeFormatsCellByCell(r1, r2)
            Return

        End If

        Dim app As Excel.Application = r1.Application
        Dim wb As Excel.Workbook = CType(r1.Worksheet.Parent, Excel.Workbook)

        Dim tempWs As Excel.Worksheet = Nothing

        Try
            'Tạo sheet tạm
            tempWs = wb.Worksheets.Add(Before:=Type.Missing, After:=wb.Worksheets(wb.Worksheets.Count))

            ' The block is anchored at A1 of the temp sheet and sized from r1, which matches r2 on
            ' this path, so pasting it back fits r2 exactly.
            Dim tempRange As Excel.Range = tempWs.Range(tempWs.Cells(1, 1), tempWs.Cells(r1.Rows.Count, r1.Columns.Count))

            'Trạng thái 1
            r1.Copy()
            ' The temp copy has to come first because pasting r2 onto r1 would otherwise destroy
            ' r1's formats before r2 could receive them.
            tempRange.PasteSpecial(Excel.XlPasteType.xlPasteFormats)

            'Trạng thái 2
            r2.Copy()
            r1.PasteSpecial(Excel.XlPasteType.xlPasteFormats)

            'Trạng thái 3
            tempRange.Copy()
            r2.PasteSpecial(Excel.XlPasteType.xlPasteFormats)

            ' Clears Excel's copy mode so no copy marquee is left on the sheet after the three
            ' copies.
            app.CutCopyMode = 0

        Finally

            'Xóa sheet tạm nếu còn
            If tempWs IsNot Nothing Then
                Try
                    ' Errors from deleting are ignored so that they cannot replace an exception
                    ' thrown during the swap.
                    tempWs.Delete()
                Catch ex As Exception

                End Try
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Pairs cells by position in row-major order and swaps each pair through cell A1 of a temp
    ''' sheet. cells1 drives the loop, so the caller must already have ensured equal counts. For
    ''' example, with a 2x3 r1 and a 3x2 r2, the fourth cell of r1, at row 2 column 1, pairs with
    ''' the fourth cell of r2, at row 2 column 2.
    ''' </summary>
    Private Shared Sub SwapRangeFormatsCellByCell(r1 As Excel.Range, r2 As Excel.Range)

        Dim app As Excel.Application = r1.Application
        Dim wb As Excel.Workbook = CType(r1.Worksheet.Parent, Excel.Workbook)
        Dim tempWs As Excel.Worksheet = Nothing

        Try

            tempWs = CType(wb.Worksheets.Add(Before:=Type.Missing, After:=wb.Worksheets(wb.Worksheets.Count)), Excel.Worksheet)

            Dim tempCell As Excel.Range = CType(tempWs.Cells(1, 1), Excel.Range)

            Dim cells1 As List(Of Excel.Range) = GetCellsRowMajor(r1)
            Dim cells2 As List(Of Excel.Range) = GetCellsRowMajor(r2)

            For i As Integer = 0 To cells1.Count - 1
                ' Trạng thái 1: A -> temp
                cells1(i).Copy()
                tempCell.PasteSpecial(Excel.XlPasteType.xlPasteFormats)

                ' Trạng thái 2: B -> A
                cells2(i).Copy()
                cells1(i).PasteSpecial(Excel.XlPasteType.xlPasteFormats)

                ' Trạng thái 3: temp -> B
                tempCell.Copy()
                cells2(i).PasteSpecial(Excel.XlPasteType.xlPasteFormats)
            Next

            app.CutCopyMode = 0

        Finally
            If tempWs IsNot Nothing Then
                Try
                    tempWs.Delete()
                Catch ex As Exception

                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Cells indices are relative to the range's top-left corner, so a 2x2 range gives top-left,
    ''' top-right, bottom-left, bottom-right.
    ''' </summary>
    Private Shared Function GetCellsRowMajor(rng As Excel.Range) As List(Of Excel.Range)

        Dim result As New List(Of Excel.Range)()

        For r As Integer = 1 To rng.Rows.Count
            For c As Integer = 1 To rng.Columns.Count
                result.Add(CType(rng.Cells(r, c), Excel.Range))
            Next
        Next

        Return result

    End Function

    Private Function TryGetSwapRanges(rng As Excel.Range,
                                      invalidAreaMsg As String,
                                      sizeMismatchMsg As String,
                                      ByRef range1 As Excel.Range,
                                      ByRef range2 As Excel.Range) As Boolean

        ' The outputs are cleared first, so a caller sees Nothing when validation fails before any
        ' split.
        range1 = Nothing
        range2 = Nothing

        If rng Is Nothing Then
            MsgBox(invalidAreaMsg, vbExclamation)
            Return False
        End If

        If rng.Areas.Count = 2 Then

            ' Two separately selected areas are each reduced to the rectangle given by SolidRect.
            range1 = SolidRect(rng.Areas(1))
            range2 = SolidRect(rng.Areas(2))

        ElseIf rng.Areas.Count = 1 Then

            ' The column test runs before the row test, so a 2x2 block splits into left and right
            ' columns rather than top and bottom rows.
            If rng.Columns.Count = 2 Then
                range1 = rng.Worksheet.Range(rng.Cells(1, 1), rng.Cells(rng.Rows.Count, 1))
                range2 = rng.Worksheet.Range(rng.Cells(1, 2), rng.Cells(rng.Rows.Count, 2))
            ElseIf rng.Rows.Count = 2 Then
                range1 = rng.Worksheet.Range(rng.Cells(1, 1), rng.Cells(1, rng.Columns.Count))
                range2 = rng.Worksheet.Range(rng.Cells(2, 1), rng.Cells(2, rng.Columns.Count))
            Else
                ' Any other single block, such as 3x3, cannot be split into two ranges.
                MsgBox(invalidAreaMsg, vbExclamation)
                Return False
            End If

        Else
            MsgBox(invalidAreaMsg, vbExclamation)
            Return False
        End If

        ' Trimming runs before counting so that two whole columns are compared by their used
        ' extent, not by the full sheet height.
        ShrinkEntireSwapRanges(range1, range2)

        ' Only the total cell counts are compared, so 2x3 and 3x2 pass here and are later swapped
        ' cell by cell.
        If GetRangeCellCount(range1) <> GetRangeCellCount(range2) Then
            MsgBox(sizeMismatchMsg, vbExclamation)
            Return False
        End If

        Dim overlapRange As Excel.Range = Nothing
        ' If Intersect throws, overlapRange stays Nothing and the pair is accepted.
        Try
            overlapRange = rng.Application.Intersect(range1, range2)
        Catch ex As Exception
        End Try

        If overlapRange IsNot Nothing Then
            MsgBox("Hai vùng bị chồng lấn. Không thể hoán đổi.", vbExclamation)
            Return False
        End If

        Return True
    End Function

    Private Shared Function SolidRect(rng As Excel.Range) As Excel.Range
        Return rng.Worksheet.Range(rng.Cells(1, 1), rng.Cells(rng.Rows.Count, rng.Columns.Count))
    End Function

    ''' <summary>
    ''' Returns a Double because a whole-sheet count exceeds the Integer range; the fallback
    ''' multiplies rows by columns as Doubles for the same reason.
    ''' </summary>
    Private Shared Function GetRangeCellCount(rng As Excel.Range) As Double
        If rng Is Nothing Then Return 0

        Try
            Return CDbl(rng.CountLarge)
        Catch ex As Exception
            Return CDbl(rng.Rows.Count) * CDbl(rng.Columns.Count)
        End Try
    End Function

    ''' <summary>
    ''' Shrinks only when both ranges span the full sheet height, or both span the full width. Both
    ''' are cut to the same last used line, so they stay equal in size. For example, columns A and C
    ''' with data down to rows 40 and 12 become A1:A40 and C1:C40.
    ''' </summary>
    Private Shared Sub ShrinkEntireSwapRanges(ByRef r1 As Excel.Range, ByRef r2 As Excel.Range)
        If r1 Is Nothing OrElse r2 Is Nothing Then Exit Sub

        Dim ws1 As Excel.Worksheet = r1.Worksheet
        Dim ws2 As Excel.Worksheet = r2.Worksheet

        Dim maxRows As Integer = ws1.Rows.Count
        Dim maxCols As Integer = ws1.Columns.Count

        ' Entire Column
        ' Dòng trả 1048576
        ' Cột trả 16384
        If r1.Rows.Count = maxRows AndAlso r2.Rows.Count = maxRows Then
            Dim lastRow As Integer = Math.Max(LastUsedRow(ws1, r1), LastUsedRow(ws2, r2))
            ' LastUsedRow already returns at least 1; this guard keeps the Cells index valid
            ' whatever it returns.
            If lastRow < 1 Then lastRow = 1

            r1 = r1.Worksheet.Range(r1.Cells(1, 1), r1.Cells(lastRow, r1.Columns.Count))
            r2 = r2.Worksheet.Range(r2.Cells(1, 1), r2.Cells(lastRow, r2.Columns.Count))
        End If

        ' Entire Row
        ' Dòng trả 1048576
        ' Cột trả 16384
        If r1.Columns.Count = maxCols AndAlso r2.Columns.Count = maxCols Then
            ' Runs after the row trim, so a range spanning both whole rows and whole columns is
            ' trimmed on both axes.
            Dim lastUsedCol As Integer = Math.Max(LastUsedColumn(ws1, r1), LastUsedColumn(ws2, r2))
            If lastUsedCol < 1 Then lastUsedCol = 1

            r1 = r1.Worksheet.Range(r1.Cells(1, 1), r1.Cells(r1.Rows.Count, lastUsedCol))
            r2 = r2.Worksheet.Range(r2.Cells(1, 1), r2.Cells(r2.Rows.Count, lastUsedCol))
        End If
    End Sub

    ''' <summary>
    ''' Returns the bottom row of the part of rng inside UsedRange, or 1 when they do not meet. For
    ''' example, UsedRange B3:F20 with rng as column D gives D3:D20, and 3 + 18 - 1 = 20.
    ''' </summary>
    Private Shared Function LastUsedRow(ws As Excel.Worksheet, rng As Excel.Range) As Integer
        Dim result As Integer = 1

        Dim usedIntersect As Excel.Range = Nothing
        Try
            usedIntersect = ws.Application.Intersect(rng, ws.UsedRange)
        Catch ex As Exception
        End Try

        If usedIntersect Is Nothing Then
            Return result
        End If

        result = usedIntersect.Row + usedIntersect.Rows.Count - 1
        Return result
    End Function

    ''' <summary>
    ''' Works like LastUsedRow but on columns: UsedRange B3:F20 with rng as row 5 gives B5:F5, and 2
    ''' + 5 - 1 = 6.
    ''' </summary>
    Private Shared Function LastUsedColumn(ws As Excel.Worksheet, rng As Excel.Range) As Integer
        Dim result As Integer = 1

        Dim usedIntersect As Excel.Range = Nothing
        Try
            usedIntersect = ws.Application.Intersect(rng, ws.UsedRange)
        Catch ex As Exception
        End Try

        If usedIntersect Is Nothing Then
            Return result
        End If

        result = usedIntersect.Column + usedIntersect.Columns.Count - 1
        Return result
    End Function

#End Region

    ''' <summary>
    ''' Passes the host Excel Application to ModuleDM.TaoDanhMuc and reports any exception's message
    ''' in a warning box instead of letting it escape the ribbon event.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As RibbonControlEventArgs) Handles Button2.Click
        Try
            Dim dm As New ModuleDM()
            dm.TaoDanhMuc(Globals.ThisAddIn.Application)

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Tạo danh mục", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

End Class

<System.Diagnostics.DebuggerNonUserCode()>
<System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")>
Partial Friend NotInheritable Class ThisRibbonCollection
    Inherits Microsoft.Office.Tools.Ribbon.RibbonCollectionBase

    <System.Diagnostics.DebuggerNonUserCode()>
    Friend ReadOnly Property Ribbon1() As Main
        Get
            ' Returns the Main ribbon instance kept by the ribbon collection.
            Return Me.GetRibbon(Of Main)()
        End Get
    End Property

    Friend Sub New(ByVal factory As Microsoft.Office.Tools.Ribbon.RibbonFactory)
        MyBase.New(factory)
    End Sub
End Class
