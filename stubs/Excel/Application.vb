' Stand-in for Excel's Application object (Microsoft.Office.Interop.Excel.Application).
Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Application
        ''' <summary>The Application made last; the Excel-DNA stand-in answers ExcelDnaUtil.Application with it.</summary>
        Public Shared Property Running As Application

        Public Event WorkbookOpen(Wb As Workbook)
        Public Event WindowActivate(Wb As Workbook, Wn As Window)
        Public Event SheetCalculate(Sh As Object)
        Public Event SheetChange(Sh As Object, Target As Range)
        Public Event SheetSelectionChange(Sh As Object, Target As Range)
        Public Event SheetActivate(Sh As Object)
        Public Event WorkbookActivate(Wb As Workbook)
        Public Event WorkbookBeforeClose(Wb As Workbook, ByRef Cancel As Boolean)

        Public ReadOnly Property Workbooks As Workbooks
        Public Property ScreenUpdating As Boolean = True
        Public Property DisplayAlerts As Boolean = True
        Public Property EnableEvents As Boolean = True
        Public Property StatusBar As Object = False
        Public Property Calculation As XlCalculation = XlCalculation.xlCalculationAutomatic
        Friend _activeWorkbook As Workbook
        Private _selection As Range

        Public Sub New()
            Workbooks = New Workbooks(Me)
            Running = Me
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return _activeWorkbook
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return _activeWorkbook?.ActiveSheet
            End Get
        End Property

        Public ReadOnly Property Selection As Object
            Get
                ' The selection is kept for one sheet only, so any other active sheet gives its A1
                ' here, where Excel remembers each sheet's own selection.
                If _selection IsNot Nothing AndAlso _selection.Worksheet Is ActiveSheet Then Return _selection
                Return If(ActiveSheet Is Nothing, Nothing, CType(ActiveSheet, Worksheet).Cells(1, 1))
            End Get
        End Property

        Public ReadOnly Property ActiveCell As Range
            Get
                ' This is always the top-left cell of the selection here; in Excel the active cell
                ' can be any cell inside it, such as the cell where a drag began.
                Dim s = TryCast(Selection, Range)
                Return If(s Is Nothing, Nothing, s.Cells(1, 1))
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return _activeWorkbook?.Sheets
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return _activeWorkbook?.Worksheets
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return CType(ActiveSheet, Worksheet).Cells
            End Get
        End Property

        ''' <summary>A name, an address ("A1:B3", "Sheet1!A1") on the active sheet, or a Range.</summary>
        Public ReadOnly Property Range(Cell1 As Object) As Range
            Get
                If TypeOf Cell1 Is Range Then Return Cell1
                Return _activeWorkbook.Resolve(CStr(Cell1), CType(ActiveSheet, Worksheet))
            End Get
        End Property

        Public ReadOnly Property Range(Cell1 As Object, Cell2 As Object) As Range
            Get
                Return Me.Range(Cell1).Worksheet.Range(Me.Range(Cell1), Me.Range(Cell2))
            End Get
        End Property

        Public Function Intersect(Arg1 As Range, Arg2 As Range, ParamArray Args() As Object) As Range
            Dim r = Arg1.IntersectWith(Arg2)
            For Each a In Args
                If r Is Nothing OrElse a Is Nothing OrElse a Is Type.Missing Then Continue For
                r = r.IntersectWith(a)
            Next
            Return r
        End Function

        Public Function Union(Arg1 As Range, Arg2 As Range, ParamArray Args() As Object) As Range
            ' No check that the ranges share a sheet: areas of another sheet are simply added
            ' under Arg1's sheet, where Excel raises an error.
            Dim r As New Range(Arg1.Worksheet, Arg1.Areas_.Concat(Arg2.Areas_))
            For Each a In Args
                If TypeOf a Is Range Then r = New Range(r.Worksheet, r.Areas_.Concat(CType(a, Range).Areas_))
            Next
            Return r
        End Function

        Public Sub Calculate()
            For Each wb As Workbook In Workbooks
                wb.Calculate()
            Next
        End Sub

        Public Sub Quit()
            For Each wb In Workbooks.ToList()
                wb.Close()
            Next
            CloseAddIns()
        End Sub

        ' ---- used by the other stand-in classes ----

        Friend Sub OnSelect(r As Range)
            _selection = r
            If EnableEvents Then RaiseEvent SheetSelectionChange(r.Worksheet, r)
        End Sub

        Friend Sub OnSheetActivate(ws As Worksheet)
            If EnableEvents Then RaiseEvent SheetActivate(ws)
        End Sub

        Friend Sub OnWorkbookActivate(wb As Workbook)
            _activeWorkbook = wb
            If EnableEvents Then
                RaiseEvent WorkbookActivate(wb)
                RaiseEvent WindowActivate(wb, wb.Windows(1))
            End If
        End Sub

        Friend Sub OnWorkbookOpen(wb As Workbook)
            If EnableEvents Then RaiseEvent WorkbookOpen(wb)
        End Sub

        Friend Function OnBeforeClose(wb As Workbook) As Boolean
            Dim cancel As Boolean
            If EnableEvents Then RaiseEvent WorkbookBeforeClose(wb, cancel)
            Return cancel
        End Function

        ''' <summary>An edit through the object model: recalculates when automatic, then raises SheetChange.</summary>
        Friend Sub OnEdit(target As Range)
            If Calculation = XlCalculation.xlCalculationAutomatic Then target.Worksheet.Parent.Calculate()
            If EnableEvents Then RaiseEvent SheetChange(target.Worksheet, target)
        End Sub

        Friend Sub OnCalculated(ws As Worksheet)
            If EnableEvents Then RaiseEvent SheetCalculate(ws)
        End Sub

        Friend Shared Function BadRef() As Exception
            Return New COMException("Exception from HRESULT: 0x800A03EC", &H800A03EC)
        End Function
    End Class
End Namespace
