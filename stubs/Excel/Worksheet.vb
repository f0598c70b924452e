' Stand-in for Excel's Worksheet; wraps one ClosedXML worksheet.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Worksheet
        Friend Const MaxRow As Integer = 1048576
        Friend Const MaxCol As Integer = 16384
        ''' <summary>The ClosedXML worksheet that holds this sheet's cells.</summary>
        Public ReadOnly Property Xl As IXLWorksheet
        Public ReadOnly Property Parent As Workbook
        Public ReadOnly Property Names As Names
        ''' <summary>Values computed for cells whose formula calls a registered add-in function, by address.</summary>
        Friend ReadOnly Udf As New Dictionary(Of String, Object)

        Friend Sub New(wb As Workbook, x As IXLWorksheet)
            Parent = wb
            Xl = x
            Names = New Names(wb, Me)
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return Parent.Application
            End Get
        End Property

        Public Property Name As String
            Get
                Return Xl.Name
            End Get
            Set(value As String)
                Xl.Name = value
            End Set
        End Property

        Public ReadOnly Property Index As Integer
            Get
                Return Xl.Position
            End Get
        End Property

        Public Property Visible As XlSheetVisibility
            Get
                Select Case Xl.Visibility
                    Case XLWorksheetVisibility.Hidden : Return XlSheetVisibility.xlSheetHidden
                    Case XLWorksheetVisibility.VeryHidden : Return XlSheetVisibility.xlSheetVeryHidden
                    Case Else : Return XlSheetVisibility.xlSheetVisible
                End Select
            End Get
            Set(value As XlSheetVisibility)
                Select Case value
                    Case XlSheetVisibility.xlSheetHidden : Xl.Visibility = XLWorksheetVisibility.Hidden
                    Case XlSheetVisibility.xlSheetVeryHidden : Xl.Visibility = XLWorksheetVisibility.VeryHidden
                    Case Else : Xl.Visibility = XLWorksheetVisibility.Visible
                End Select
            End Set
        End Property

        ''' <summary>An address or name ("A1", "A1:B3", "myName"), or the box spanning two Ranges / addresses.</summary>
        Public ReadOnly Property Range(Cell1 As Object) As Range
            Get
                If TypeOf Cell1 Is Range Then Return Cell1
                Return Parent.Resolve(CStr(Cell1), Me)
            End Get
        End Property

        Public ReadOnly Property Range(Cell1 As Object, Cell2 As Object) As Range
            Get
                Dim a = Me.Range(Cell1).Areas_(0), b = Me.Range(Cell2).Areas_(0)
                Return New Range(Me, Math.Min(a(0), b(0)), Math.Min(a(1), b(1)), Math.Max(a(2), b(2)), Math.Max(a(3), b(3)))
            End Get
        End Property

        ''' <summary>All cells of the sheet; Cells(r, c) or Cells.Item(r, c) is one cell.</summary>
        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MaxRow, MaxCol)
            End Get
        End Property

        Public ReadOnly Property Cells(RowIndex As Object, ColumnIndex As Object) As Range
            Get
                Return Me.Cells.Item(RowIndex, ColumnIndex)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return Cells.Rows
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return Cells.Columns
            End Get
        End Property

        Public ReadOnly Property UsedRange As Range
            Get
                Dim u = Xl.RangeUsed()
                If u Is Nothing Then Return Cells(1, 1)
                Return New Range(Me, u.RangeAddress.FirstAddress.RowNumber, u.RangeAddress.FirstAddress.ColumnNumber,
                                 u.RangeAddress.LastAddress.RowNumber, u.RangeAddress.LastAddress.ColumnNumber)
            End Get
        End Property

        Public Sub Activate()
            Parent._active = Me
            Parent._group = Nothing
            If Application.ActiveWorkbook IsNot Parent Then Parent.Activate()
            Application.OnSheetActivate(Me)
        End Sub

        ''' <summary>
        ''' Replace is ignored. In Excel, Replace False adds this sheet to the selected group, while
        ''' here selecting always activates the sheet alone.
        ''' </summary>
        Public Sub [Select](Optional Replace As Object = Nothing)
            Activate()
        End Sub

        Public Sub Delete()
            ' There is no confirmation prompt here and no check for the last visible sheet,
            ' whereas Excel refuses to delete a workbook's only visible sheet.
            If Parent._active Is Me Then Parent._active = Nothing
            Parent.Forget(Me)
            Xl.Delete()
        End Sub

        ''' <summary>Computes cells calling add-in functions (ClosedXML computes the rest), raises SheetCalculate.</summary>
        Public Sub Calculate()
            Udf.Clear()
            Dim formulas = Xl.CellsUsed(Function(c) c.HasFormula).ToList()
            For Each c In formulas
                CellValue(c.Address.RowNumber, c.Address.ColumnNumber, True)
            Next
            If formulas.Count > 0 Then Application.OnCalculated(Me)
        End Sub

        ''' <summary>"A1:B3", "$A$1", "A:C", "2:4", several areas split by commas.</summary>
        Friend Function ParseRange(address As String) As Range
            Dim areas As New List(Of Integer())
            Try
                For Each part In address.Split(","c)
                    Dim a = Xl.Range(part.Trim()).RangeAddress
                    areas.Add({a.FirstAddress.RowNumber, a.FirstAddress.ColumnNumber, a.LastAddress.RowNumber, a.LastAddress.ColumnNumber})
                Next
            Catch ex As Exception
                Throw Application.BadRef()
            End Try
            Return New Range(Me, areas)
        End Function

        ''' <summary>A cell's value as Excel gives it (Value2: dates as serial numbers).</summary>
        Friend Function CellValue(row As Integer, col As Integer, value2 As Boolean) As Object
            Dim c = Xl.Cell(row, col)
            If c.HasFormula AndAlso Application.CallsUdf(c.FormulaA1) Then
                Dim key = c.Address.ToStringRelative()
                Dim v As Object = Nothing
                If Not Udf.TryGetValue(key, v) Then
                    Udf(key) = XlErr.ToCode(XLError.CellReference) ' a circular reference reads this
                    v = Application.EvalFormula(Me, row, col, c.FormulaA1)
                    Udf(key) = v
                End If
                Return v
            End If
            Try
                Return XlErr.FromXl(c.Value, value2)
            Catch ex As Exception
                Return XlErr.ToCode(XLError.NameNotRecognized)
            End Try
        End Function
    End Class
End Namespace
