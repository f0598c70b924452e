' Stand-in for Excel's Range: hidden rows and columns, deleting with the shift of the cells after,
' merging, alignment, comments, SpecialCells, copying formats and End, kept in the ClosedXML sheet.
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Range
        ''' <summary>Whole rows (Rows, EntireRow, or areas spanning every column) rather than columns.</summary>
        Private ReadOnly Property OfRows As Boolean
            Get
                Return Kind = 1 OrElse (Kind = 0 AndAlso A(1) = 1 AndAlso A(3) = Worksheet.MaxCol)
            End Get
        End Property

        ''' <summary>Hidden state of the rows (or columns) of the range: True, False, or DBNull when mixed.</summary>
        Public Property Hidden As Object
            Get
                Dim n As Long = 0, hid As Long = 0
                For Each x In Areas_
                    Dim lo = If(OfRows, x(0), x(1)), hi = If(OfRows, x(2), x(3))
                    n += hi - lo + 1
                    hid += HiddenLines(lo, hi).Count
                Next
                If hid = 0 Then Return False
                Return If(hid = n, CObj(True), DBNull.Value)
            End Get
            Set(value As Object)
                ' A block that is not whole rows hides or shows its columns here, while Excel
                ' fails to set Hidden on a range that is not whole rows or columns.
                For Each x In Areas_
                    Dim lo = If(OfRows, x(0), x(1)), hi = If(OfRows, x(2), x(3))
                    If CBool(value) Then
                        For i = lo To hi
                            If OfRows Then Worksheet.Xl.Row(i).Hide() Else Worksheet.Xl.Column(i).Hide()
                        Next
                    Else
                        For Each i In HiddenLines(lo, hi)
                            If OfRows Then Worksheet.Xl.Row(i).Unhide() Else Worksheet.Xl.Column(i).Unhide()
                        Next
                    End If
                Next
            End Set
        End Property

        ''' <summary>The hidden rows (or columns) between lo and hi; only rows ClosedXML holds can be hidden.</summary>
        Private Function HiddenLines(lo As Integer, hi As Integer) As List(Of Integer)
            If OfRows Then Return Worksheet.Xl.Rows().Where(Function(r) r.IsHidden AndAlso r.RowNumber() >= lo AndAlso r.RowNumber() <= hi).Select(Function(r) r.RowNumber()).ToList()
            Return Worksheet.Xl.Columns().Where(Function(c) c.IsHidden AndAlso c.ColumnNumber() >= lo AndAlso c.ColumnNumber() <= hi).Select(Function(c) c.ColumnNumber()).ToList()
        End Function

        ''' <summary>Deletes whole rows / columns, or the cells shifting the rest up (or left); areas from the back.</summary>
        Public Function Delete(Optional Shift As Object = Nothing) As Object
            For Each x In Areas_.OrderByDescending(Function(a) a(0) * CLng(Worksheet.MaxCol) + a(1)).ToList()
                If OfRows Then
                    Worksheet.Xl.Rows(x(0), x(2)).Delete()
                ElseIf Kind = 2 OrElse (x(0) = 1 AndAlso x(2) = Worksheet.MaxRow) Then
                    Worksheet.Xl.Columns(x(1), x(3)).Delete()
                Else
                    ' Without Shift the cells always move up; Excel picks the direction from the
                    ' range's shape.
                    Dim left = Shift IsNot Nothing AndAlso Shift IsNot Type.Missing AndAlso CInt(Shift) = XlDirection.xlToLeft
                    Worksheet.Xl.Range(x(0), x(1), x(2), x(3)).Delete(If(left, XLShiftDeletedCells.ShiftCellsLeft, XLShiftDeletedCells.ShiftCellsUp))
                End If
            Next
            Edited()
            Return True
        End Function

        ''' <summary>Merges each area (each row of it when Across), keeping the top-left value as Excel does.</summary>
        Public Sub Merge(Optional Across As Object = Nothing)
            Dim rowWise = Across IsNot Nothing AndAlso Across IsNot Type.Missing AndAlso CBool(Across)
            For Each x In Areas_
                For r = x(0) To If(rowWise, x(2), x(0))
                    Dim m = Worksheet.Xl.Range(r, x(1), If(rowWise, r, x(2)), x(3))
                    If m.RangeAddress.FirstAddress.Equals(m.RangeAddress.LastAddress) Then Continue For
                    For Each c In m.Cells().Skip(1)
                        c.Clear(XLClearOptions.Contents)
                    Next
                    m.Merge()
                Next
            Next
        End Sub

        Public Sub UnMerge()
            For Each m In Worksheet.Xl.MergedRanges.ToList()
                Dim a = m.RangeAddress
                If IntersectWith(New Range(Worksheet, a.FirstAddress.RowNumber, a.FirstAddress.ColumnNumber, a.LastAddress.RowNumber, a.LastAddress.ColumnNumber)) IsNot Nothing Then m.Unmerge()
            Next
        End Sub

        ''' <summary>True when every cell is merged, False when none is, DBNull when mixed.</summary>
        Public ReadOnly Property MergeCells As Object
            Get
                ' Read-only here, while Excel also lets MergeCells be set to merge or unmerge.
                Dim n = XlCells().Count(Function(c) c.IsMerged())
                If n = 0 Then Return False
                Return If(n = Count, CObj(True), DBNull.Value)
            End Get
        End Property

        Private Shared ReadOnly HAligns As New Dictionary(Of Integer, XLAlignmentHorizontalValues) From {
            {XlHAlign.xlHAlignGeneral, XLAlignmentHorizontalValues.General}, {XlHAlign.xlHAlignCenter, XLAlignmentHorizontalValues.Center},
            {XlHAlign.xlHAlignCenterAcrossSelection, XLAlignmentHorizontalValues.CenterContinuous},
            {XlHAlign.xlHAlignLeft, XLAlignmentHorizontalValues.Left}, {XlHAlign.xlHAlignRight, XLAlignmentHorizontalValues.Right}}
        Private Shared ReadOnly VAligns As New Dictionary(Of Integer, XLAlignmentVerticalValues) From {
            {XlVAlign.xlVAlignBottom, XLAlignmentVerticalValues.Bottom}, {XlVAlign.xlVAlignCenter, XLAlignmentVerticalValues.Center},
            {XlVAlign.xlVAlignTop, XLAlignmentVerticalValues.Top}}

        Public Property HorizontalAlignment As Object
            Get
                ' Only the top-left cell is read, and an alignment missing from HAligns, such as
                ' justify or fill, throws; Excel gives Null for mixed cells.
                Dim h = Worksheet.Xl.Cell(A(0), A(1)).Style.Alignment.Horizontal
                Return HAligns.First(Function(p) p.Value = h).Key
            End Get
            Set(value As Object)
                ForXl(Sub(x) x.Style.Alignment.Horizontal = HAligns(CInt(value)))
            End Set
        End Property

        Public Property VerticalAlignment As Object
            Get
                ' Likewise top-left cell only, and a justify or distributed alignment throws here.
                Dim v = Worksheet.Xl.Cell(A(0), A(1)).Style.Alignment.Vertical
                Return VAligns.First(Function(p) p.Value = v).Key
            End Get
            Set(value As Object)
                ForXl(Sub(x) x.Style.Alignment.Vertical = VAligns(CInt(value)))
            End Set
        End Property

        Public Sub ClearComments()
            ForXl(Sub(x) x.Clear(XLClearOptions.Comments))
        End Sub

        ''' <summary>A comment on the first cell; fails, as in Excel, when it already has one.</summary>
        Public Function AddComment(Optional Text As Object = Nothing) As Comment
            Dim c = Worksheet.Xl.Cell(A(0), A(1))
            If c.HasComment Then Throw Application.BadRef()
            Dim result As New Comment(c.CreateComment())
            If Text IsNot Nothing AndAlso Text IsNot Type.Missing Then result.Text(Text)
            Return result
        End Function

        ''' <summary>Formula cells (within the used range), or the visible cells as row/column blocks; throws when none.</summary>
        Public Function SpecialCells(Type As XlCellType, Optional Value As Object = Nothing) As Range
            ' Value is ignored, so formula cells come back whatever their result type; Excel uses
            ' Value to filter by numbers, text, logicals or errors.
            Dim res As New List(Of Integer())
            ' Called on a single cell, Excel searches the whole used range; here only the range
            ' itself is searched.
            If Type = XlCellType.xlCellTypeFormulas Then
                For Each c In Worksheet.Xl.CellsUsed(Function(x) x.HasFormula)
                    Dim r = c.Address.RowNumber, k = c.Address.ColumnNumber
                    ' Each formula cell becomes its own area, where Excel joins neighbouring cells
                    ' into larger areas.
                    If Areas_.Any(Function(x) r >= x(0) AndAlso r <= x(2) AndAlso k >= x(1) AndAlso k <= x(3)) Then res.Add({r, k, r, k})
                Next
            ElseIf Type = XlCellType.xlCellTypeVisible Then
                For Each x In Areas_
                    Dim rowRuns = Runs(x(0), x(2), New Range(Worksheet, x(0), 1, x(2), Worksheet.MaxCol, 1).HiddenLines(x(0), x(2)))
                    Dim colRuns = Runs(x(1), x(3), New Range(Worksheet, 1, x(1), Worksheet.MaxRow, x(3), 2).HiddenLines(x(1), x(3)))
                    For Each rr In rowRuns
                        For Each cc In colRuns
                            res.Add({rr(0), cc(0), rr(1), cc(1)})
                        Next
                    Next
                Next
            Else
                ' Excel also handles constants, blanks and other types, which throw here.
                Throw New NotImplementedException()
            End If
            If res.Count = 0 Then Throw New COMException("No cells were found.", &H800A03EC)
            Return New Range(Worksheet, res)
        End Function

        ''' <summary>The runs lo..hi left between the hidden lines.</summary>
        Private Shared Function Runs(lo As Integer, hi As Integer, hidden As List(Of Integer)) As List(Of Integer())
            Dim l As New List(Of Integer())
            Dim start = lo
            For Each h In hidden.OrderBy(Function(i) i).Concat({hi + 1})
                If h > start Then l.Add({start, h - 1})
                start = h + 1
            Next
            Return l
        End Function

        ''' <summary>Copies to Destination (all), or marks the range for PasteSpecial (CutCopyMode).</summary>
        Public Function Copy(Optional Destination As Object = Nothing) As Object
            Application.Copied = Me
            If TypeOf Destination Is Range Then CType(Destination, Range).PasteSpecial()
            Return True
        End Function

        ''' <summary>Pastes the copied range's formats (or all of it) from the top-left cell of this range.</summary>
        Public Function PasteSpecial(Optional Paste As XlPasteType = XlPasteType.xlPasteAll, Optional Operation As Object = Nothing, Optional SkipBlanks As Object = Nothing, Optional Transpose As Object = Nothing) As Object
            Dim src = Application.Copied
            If src Is Nothing Then Throw Application.BadRef()
            Dim s = src.Areas_(0)
            For r = 0 To s(2) - s(0)
                For c = 0 To s(3) - s(1)
                    Dim from = src.Worksheet.Xl.Cell(s(0) + r, s(1) + c), [to] = Worksheet.Xl.Cell(A(0) + r, A(1) + c)
                    ' xlPasteValues and xlPasteFormulas copy everything here, like xlPasteAll, and
                    ' Operation, SkipBlanks and Transpose are ignored; Excel honours each of them.
                    If Paste = XlPasteType.xlPasteFormats Then [to].Style = from.Style Else [to].CopyFrom(from)
                Next
            Next
            If Paste <> XlPasteType.xlPasteFormats Then Edited()
            Return True
        End Function

        ''' <summary>Ctrl+arrow from the first cell: the edge of the filled block, or the next filled cell, or the sheet's edge.</summary>
        Public ReadOnly Property [End](Direction As XlDirection) As Range
            Get
                Dim vertical = Direction = XlDirection.xlUp OrElse Direction = XlDirection.xlDown
                Dim stp = If(Direction = XlDirection.xlUp OrElse Direction = XlDirection.xlToLeft, -1, 1)
                Dim pos = If(vertical, A(0), A(1)), last = If(vertical, Worksheet.MaxRow, Worksheet.MaxCol)
                Dim used = New HashSet(Of Integer)(If(vertical,
                    Worksheet.Xl.Column(A(1)).CellsUsed().Select(Function(c) c.Address.RowNumber),
                    Worksheet.Xl.Row(A(0)).CellsUsed().Select(Function(c) c.Address.ColumnNumber)))
                Dim edge = If(stp < 0, 1, last)
                If used.Contains(pos) AndAlso used.Contains(pos + stp) Then
                    While used.Contains(pos + stp) : pos += stp : End While
                Else
                    Dim ahead = used.Where(Function(i) (i - pos) * stp > 0)
                    pos = If(ahead.Any(), If(stp < 0, ahead.Max(), ahead.Min()), edge)
                End If
                Return If(vertical, New Range(Worksheet, pos, A(1), pos, A(1)), New Range(Worksheet, A(0), pos, A(0), pos))
            End Get
        End Property

        Public ReadOnly Property CountLarge As Object
            Get
                Return Areas_.Sum(Function(x) If(Kind = 2, 1L, x(2) - x(0) + 1L) * If(Kind = 1, 1L, x(3) - x(1) + 1L))
            End Get
        End Property
    End Class
End Namespace
