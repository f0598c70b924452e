' Stand-in for Excel's Range: one or more rectangular areas of a worksheet, read and written through ClosedXML.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Range
        Implements IEnumerable

        Public ReadOnly Property Worksheet As Worksheet
        ''' <summary>Areas as {firstRow, firstCol, lastRow, lastCol}, 1-based.</summary>
        Friend ReadOnly Areas_ As List(Of Integer())
        ''' <summary>0 = cells, 1 = rows (Range.Rows), 2 = columns (Range.Columns): what Count, Item and For Each walk.</summary>
        Friend ReadOnly Kind As Integer

        Friend Sub New(ws As Worksheet, areas As IEnumerable(Of Integer()), Optional kind As Integer = 0)
            Worksheet = ws
            Areas_ = areas.ToList()
            Me.Kind = kind
        End Sub

        Friend Sub New(ws As Worksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer, Optional kind As Integer = 0)
            Me.New(ws, {New Integer() {r1, c1, r2, c2}}, kind)
        End Sub

        Private ReadOnly Property A As Integer()
            Get
                Return Areas_(0)
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return Worksheet
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Worksheet.Application
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return A(0)
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return A(1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                ' Rows.Count and Columns.Count count the first area only, as Excel does.
                Return If(Kind = 0, Areas_, Areas_.Take(1)).Sum(Function(x) If(Kind = 2, 1, x(2) - x(0) + 1) * If(Kind = 1, 1, x(3) - x(1) + 1))
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Worksheet, Areas_, 1)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Worksheet, Areas_, 2)
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Worksheet, Areas_)
            End Get
        End Property

        Public ReadOnly Property Cells(RowIndex As Object, ColumnIndex As Object) As Range
            Get
                Return Me.Cells.Item(RowIndex, ColumnIndex)
            End Get
        End Property

        ''' <summary>Item(row, col) relative to the top-left cell; Item(i) is the i-th cell (or row / column).</summary>
        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
            Get
                If Kind <> 0 AndAlso TypeOf RowIndex Is String Then Return New Range(Worksheet, Worksheet.ParseRange(CStr(RowIndex)).Areas_, Kind) ' Columns("A:E"), Rows("2:4")
                Dim i = CInt(RowIndex)
                If ColumnIndex Is Nothing OrElse ColumnIndex Is Type.Missing Then
                    If Kind = 1 Then Return New Range(Worksheet, A(0) + i - 1, A(1), A(0) + i - 1, A(3), 1)
                    If Kind = 2 Then Return New Range(Worksheet, A(0), A(1) + i - 1, A(2), A(1) + i - 1, 2)
                    Dim w = A(3) - A(1) + 1
                    Return New Range(Worksheet, A(0) + (i - 1) \ w, A(1) + (i - 1) Mod w, A(0) + (i - 1) \ w, A(1) + (i - 1) Mod w)
                End If
                Dim c = If(TypeOf ColumnIndex Is String, XLHelper.GetColumnNumberFromLetter(CStr(ColumnIndex)), CInt(ColumnIndex))
                Return New Range(Worksheet, A(0) + i - 1, A(1) + c - 1, A(0) + i - 1, A(1) + c - 1)
            End Get
        End Property

        Public ReadOnly Property Areas As Areas
            Get
                Return New Areas(Me)
            End Get
        End Property

        Public Function Offset(Optional RowOffset As Object = 0, Optional ColumnOffset As Object = 0) As Range
            Dim dr = CInt(If(RowOffset Is Type.Missing, 0, RowOffset)), dc = CInt(If(ColumnOffset Is Type.Missing, 0, ColumnOffset))
            ' There is no sheet-edge check, so an offset past row or column 1 gives indexes below
            ' 1 here, whereas Excel raises an error.
            Return New Range(Worksheet, Areas_.Select(Function(x) New Integer() {x(0) + dr, x(1) + dc, x(2) + dr, x(3) + dc}), Kind)
        End Function

        Public Function Resize(Optional RowSize As Object = Nothing, Optional ColumnSize As Object = Nothing) As Range
            Dim rs = If(RowSize Is Nothing OrElse RowSize Is Type.Missing, A(2) - A(0) + 1, CInt(RowSize))
            Dim cs = If(ColumnSize Is Nothing OrElse ColumnSize Is Type.Missing, A(3) - A(1) + 1, CInt(ColumnSize))
            Return New Range(Worksheet, A(0), A(1), A(0) + rs - 1, A(1) + cs - 1)
        End Function

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(Worksheet, Areas_.Select(Function(x) New Integer() {x(0), 1, x(2), Worksheet.MaxCol}), 1)
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Worksheet, Areas_.Select(Function(x) New Integer() {1, x(1), Worksheet.MaxRow, x(3)}), 2)
            End Get
        End Property

        ''' <summary>A single cell gives a scalar (dates as Date); several cells a 1-based Object(,).</summary>
        Public Property Value As Object
            Get
                Return Grid(Function(r, c) Worksheet.CellValue(r, c, False))
            End Get
            Set(v As Object)
                SetCells(v, False)
            End Set
        End Property

        ''' <summary>As Value, but dates come as serial numbers (Double).</summary>
        Public Property Value2 As Object
            Get
                Return Grid(Function(r, c) Worksheet.CellValue(r, c, True))
            End Get
            Set(v As Object)
                SetCells(v, False)
            End Set
        End Property

        Public Property Formula As Object
            Get
                Return Grid(Function(r, c) If(Worksheet.Xl.Cell(r, c).HasFormula, "=" & Worksheet.Xl.Cell(r, c).FormulaA1, Convert.ToString(Worksheet.CellValue(r, c, True), Globalization.CultureInfo.InvariantCulture)))
            End Get
            Set(v As Object)
                SetCells(v, False)
            End Set
        End Property

        Public Property FormulaR1C1 As Object
            Get
                Return Grid(Function(r, c) If(Worksheet.Xl.Cell(r, c).HasFormula, "=" & Worksheet.Xl.Cell(r, c).FormulaR1C1, Convert.ToString(Worksheet.CellValue(r, c, True), Globalization.CultureInfo.InvariantCulture)))
            End Get
            Set(v As Object)
                SetCells(v, True)
            End Set
        End Property

        ''' <summary>True when every cell has a formula, False when none has, DBNull when mixed.</summary>
        Public ReadOnly Property HasFormula As Object
            Get
                Dim n = XlCells().Count(Function(c) c.HasFormula)
                If n = 0 Then Return False
                If n = Count Then Return True
                Return DBNull.Value
            End Get
        End Property

        ''' <summary>The shown text of the first cell (errors as "#VALUE!").</summary>
        Public ReadOnly Property Text As Object
            Get
                Dim c = Worksheet.Xl.Cell(A(0), A(1))
                Dim v = Worksheet.CellValue(A(0), A(1), True)
                If ErrorText(v) IsNot Nothing Then Return ErrorText(v)
                ' Only the first cell is read, and no "###" is shown for a column too narrow,
                ' whereas Excel gives Null for several cells showing different text and "###" when
                ' the column is too narrow.
                If Not (c.HasFormula AndAlso Application.CallsUdf(c.FormulaA1)) Then Return c.GetFormattedString()
                If TypeOf v Is Double Then Return CDbl(v).ToString(Globalization.CultureInfo.InvariantCulture)
                If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
                Return If(v, "").ToString()
            End Get
        End Property

        Public Property NumberFormat As Object
            Get
                ' Only the first cell's format is read, whereas Excel gives Null when the cells'
                ' formats differ.
                Dim f = Worksheet.Xl.Cell(A(0), A(1)).Style.NumberFormat
                If Not String.IsNullOrEmpty(f.Format) Then Return f.Format
                Dim builtIn As New Dictionary(Of Integer, String) From {{0, "General"}, {1, "0"}, {2, "0.00"}, {3, "#,##0"}, {4, "#,##0.00"},
                    {9, "0%"}, {10, "0.00%"}, {14, "m/d/yyyy"}, {20, "h:mm"}, {22, "m/d/yyyy h:mm"}, {49, "@"}}
                ' A built-in format id outside this table reads as "General", whereas Excel
                ' reports that id's real format.
                Return If(builtIn.ContainsKey(f.NumberFormatId), builtIn(f.NumberFormatId), "General")
            End Get
            Set(v As Object)
                ForXl(Sub(x) x.Style.NumberFormat.Format = CStr(v))
            End Set
        End Property

        ''' <summary>"$A$1:$B$3" (several areas joined by ","); External adds "[Book]Sheet!".</summary>
        Public ReadOnly Property Address(Optional RowAbsolute As Object = True, Optional ColumnAbsolute As Object = True,
                                         Optional ReferenceStyle As Object = XlReferenceStyle.xlA1, Optional External As Object = False,
                                         Optional RelativeTo As Object = Nothing) As String
            Get
                ' ReferenceStyle and RelativeTo are ignored and the result is always A1 style,
                ' whereas Excel gives an R1C1 address for xlR1C1.
                Dim ra = RowAbsolute Is Type.Missing OrElse CBool(RowAbsolute), ca = ColumnAbsolute Is Type.Missing OrElse CBool(ColumnAbsolute)
                Dim one = Function(r As Integer, c As Integer) If(ca, "$", "") & XLHelper.GetColumnLetterFromNumber(c) & If(ra, "$", "") & r
                Dim s = String.Join(",", Areas_.Select(Function(x) one(x(0), x(1)) & If(x(0) = x(2) AndAlso x(1) = x(3), "", ":" & one(x(2), x(3)))))
                If External Is Type.Missing OrElse Not CBool(External) Then Return s
                Dim sheet = "[" & Worksheet.Parent.Name & "]" & Worksheet.Name
                If sheet.Contains(" ") Then sheet = "'" & sheet & "'"
                Return sheet & "!" & s
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public Function [Select]() As Object
            ' When the range's sheet is not active, its sheet is activated first, whereas Excel
            ' raises an error when selecting on an inactive sheet.
            If Application.ActiveSheet IsNot Worksheet Then Worksheet.Activate()
            Application.OnSelect(Me)
            Return True
        End Function

        Public Function Activate() As Object
            Return [Select]()
        End Function

        Public Function Clear() As Object
            ForXl(Sub(x) x.Clear())
            Edited()
            Return True
        End Function

        Public Function ClearContents() As Object
            ForXl(Sub(x) x.Clear(XLClearOptions.Contents))
            Edited()
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim all As New List(Of Range)
            For Each x In Areas_
                If Kind = 1 Then
                    For r = x(0) To x(2) : all.Add(New Range(Worksheet, r, x(1), r, x(3), 1)) : Next
                ElseIf Kind = 2 Then
                    For c = x(1) To x(3) : all.Add(New Range(Worksheet, x(0), c, x(2), c, 2)) : Next
                Else
                    For r = x(0) To x(2)
                        For c = x(1) To x(3) : all.Add(New Range(Worksheet, r, c, r, c)) : Next
                    Next
                End If
            Next
            Return all.GetEnumerator()
        End Function

        ' ---- helpers ----

        Friend Function IntersectWith(o As Range) As Range
            Dim res As New List(Of Integer())
            For Each x In Areas_
                For Each y In o.Areas_
                    Dim r = New Integer() {Math.Max(x(0), y(0)), Math.Max(x(1), y(1)), Math.Min(x(2), y(2)), Math.Min(x(3), y(3))}
                    If r(0) <= r(2) AndAlso r(1) <= r(3) Then res.Add(r)
                Next
            Next
            Return If(res.Count = 0 OrElse o.Worksheet IsNot Worksheet, Nothing, New Range(Worksheet, res))
        End Function

        ''' <summary>The ClosedXML ranges of the areas.</summary>
        Friend Sub ForXl(f As Action(Of IXLRange))
            For Each x In Areas_
                f(Worksheet.Xl.Range(x(0), x(1), x(2), x(3)))
            Next
        End Sub

        Friend Iterator Function XlCells() As IEnumerable(Of IXLCell)
            For Each x In Areas_
                For r = x(0) To x(2)
                    For c = x(1) To x(3)
                        Yield Worksheet.Xl.Cell(r, c)
                    Next
                Next
            Next
        End Function

        ''' <summary>One cell gives f(row, col); several give a 1-based Object(,) over the first area.</summary>
        Private Function Grid(f As Func(Of Integer, Integer, Object)) As Object
            If A(0) = A(2) AndAlso A(1) = A(3) Then Return f(A(0), A(1))
            Dim arr = CType(Array.CreateInstance(GetType(Object), {A(2) - A(0) + 1, A(3) - A(1) + 1}, {1, 1}), Object(,))
            For r = A(0) To A(2)
                For c = A(1) To A(3)
                    arr(r - A(0) + 1, c - A(1) + 1) = f(r, c)
                Next
            Next
            Return arr
        End Function

        ''' <summary>
        ''' A 2-D array fills cell by cell, anything else goes to every cell; "=..." text becomes a formula,
        ''' and text that reads as a number becomes one unless the cell is formatted as text ("@") or led by an apostrophe, as typed input does.
        ''' </summary>
        Private Sub SetCells(v As Object, r1c1 As Boolean)
            Dim arr = TryCast(v, Array)
            If arr Is Nothing AndAlso Not r1c1 AndAlso Count > 1 AndAlso TypeOf v Is String AndAlso CStr(v).StartsWith("=") AndAlso CStr(v).Length > 1 Then
                ' One A1 formula over several cells is filled relatively, as Excel does.
                Worksheet.Xl.Cell(A(0), A(1)).FormulaA1 = CStr(v).Substring(1)
                v = "=" & Worksheet.Xl.Cell(A(0), A(1)).FormulaR1C1 : r1c1 = True
            End If
            For r = A(0) To A(2)
                For c = A(1) To A(3)
                    Dim x = v
                    If arr IsNot Nothing AndAlso arr.Rank = 2 Then
                        Dim i = arr.GetLowerBound(0) + r - A(0), j = arr.GetLowerBound(1) + c - A(1)
                        x = If(i <= arr.GetUpperBound(0) AndAlso j <= arr.GetUpperBound(1), arr.GetValue(i, j), XlErr.ToCode(XLError.NoValueAvailable))
                    End If
                    Dim cell = Worksheet.Xl.Cell(r, c), num As Double
                    If TypeOf x Is String AndAlso CStr(x).StartsWith("'") Then
                        cell.Value = CStr(x).Substring(1) ' a leading apostrophe keeps typed input as text
                        Continue For
                    End If
                    ' Only text that reads as a number is converted, whereas Excel also turns text
                    ' that reads as a date, time, percentage or TRUE/FALSE into that type.
                    If TypeOf x Is String AndAlso cell.Style.NumberFormat.Format <> "@" AndAlso cell.Style.NumberFormat.NumberFormatId <> 49 AndAlso
                        Double.TryParse(CStr(x), Globalization.NumberStyles.Float, Globalization.CultureInfo.CurrentCulture, num) Then x = num
                    If TypeOf x Is String AndAlso CStr(x).StartsWith("=") AndAlso CStr(x).Length > 1 Then
                        If r1c1 Then cell.FormulaR1C1 = CStr(x).Substring(1) Else cell.FormulaA1 = CStr(x).Substring(1)
                    Else
                        cell.Value = XlErr.ToXl(x)
                    End If
                Next
            Next
            Edited()
        End Sub

        Private Sub Edited()
            Worksheet.Udf.Clear() ' add-in cells compute again when read
            Application.OnEdit(Me)
        End Sub
    End Class
End Namespace
