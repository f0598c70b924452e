Imports System.Text.RegularExpressions

''' <summary>
''' Calculation and print state around a PDF export: the PDF shows freshly calculated values, the
''' implicit-intersection "@" Excel writes before GetNamerange is taken out of formulas, and settings
''' that slow an export are switched off for its length. Every scope puts back only what it changed.
''' </summary>
Friend NotInheritable Class ExcelExportCalcHelper
    Private Sub New()
    End Sub

    ' "=@GetNamerange(...)" gives "=GetNamerange(...)"; other "@" uses are left alone.
    Private Shared ReadOnly AtGetNamerange As New Regex("@(\s*GetNamerange\s*\()", RegexOptions.IgnoreCase)
    ' "FullName|Sheet" of sheets already stripped since the last ResetPreparedSheetCache.
    Private Shared ReadOnly PreparedSheets As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>Puts Application.FormatStaleValues back on Dispose, when it was changed.</summary>
    Friend NotInheritable Class FormatStaleValuesScope
        Implements IDisposable
        Private ReadOnly _app As Excel.Application
        Private ReadOnly _old As Boolean
        Private _changed As Boolean

        Friend Sub New(app As Excel.Application, old As Boolean, changed As Boolean)
            _app = app
            _old = old
            _changed = changed
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not _changed Then Return
            _changed = False
            Try
                _app.FormatStaleValues = _old
            Catch ex As Exception
            End Try
        End Sub
    End Class

    Private NotInheritable Class RestoreScope
        Implements IDisposable
        Private _restore As Action

        Friend Sub New(restore As Action)
            _restore = restore
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dim restore = _restore
            _restore = Nothing
            If restore Is Nothing Then Return
            Try
                restore()
            Catch ex As Exception
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Stale values are not struck through in the exported pages. Excel versions without
    ''' FormatStaleValues give a scope that does nothing.
    ''' </summary>
    Friend Shared Function SuspendFormatStaleValues(app As Excel.Application) As FormatStaleValuesScope
        Dim old As Boolean = False
        Dim changed As Boolean = False
        Try
            old = app.FormatStaleValues
            If old Then
                app.FormatStaleValues = False
                changed = True
            End If
        Catch ex As Exception
        End Try
        Return New FormatStaleValuesScope(app, old, changed)
    End Function

    ''' <summary>Rewrites only the formulas of ws that hold "@GetNamerange(" (as Formula2 shows them).</summary>
    Friend Shared Sub StripAtGetNamerangeOnSheet(ws As Excel.Worksheet)
        For Each cell As Excel.Range In ws.UsedRange.Cells
            If Not Equals(cell.HasFormula, True) Then Continue For
            Dim formula As String = CStr(cell.Formula2)
            If AtGetNamerange.IsMatch(formula) Then cell.Formula2 = AtGetNamerange.Replace(formula, "$1")
        Next
    End Sub

    ''' <summary>
    ''' While a batch runs, the active printer is a local one whose name holds "PDF" when one is
    ''' installed, so page layout never waits on a network printer.
    ''' </summary>
    Friend Shared Function SwitchToLocalPdfPrinter(app As Excel.Application) As IDisposable
        Try
            Dim old As String = app.ActivePrinter
            If old.IndexOf("PDF", StringComparison.OrdinalIgnoreCase) >= 0 Then Return New RestoreScope(Nothing)
            For Each printer As String In Drawing.Printing.PrinterSettings.InstalledPrinters
                If printer.IndexOf("PDF", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    app.ActivePrinter = printer
                    Return New RestoreScope(Sub() app.ActivePrinter = old)
                End If
            Next
        Catch ex As Exception
        End Try
        Return New RestoreScope(Nothing)
    End Function

    ''' <summary>Page breaks are not drawn on the workbook's sheets while the scope lasts.</summary>
    Friend Shared Function SuppressPageBreaks(wb As Excel.Workbook) As IDisposable
        Dim shown As New List(Of Excel.Worksheet)
        For Each ws As Excel.Worksheet In wb.Worksheets
            Try
                If ws.DisplayPageBreaks Then
                    ws.DisplayPageBreaks = False
                    shown.Add(ws)
                End If
            Catch ex As Exception
            End Try
        Next
        Return New RestoreScope(Sub() shown.ForEach(Sub(ws) ws.DisplayPageBreaks = True))
    End Function

    Friend Shared Sub ResetPreparedSheetCache()
        PreparedSheets.Clear()
    End Sub

    ''' <summary>
    ''' In the order given: strips each sheet once per batch, then calculates it (calculation is manual
    ''' during a batch). Names that are not sheets of wb are skipped.
    ''' </summary>
    Friend Shared Sub PrepareSheetsBeforeExport(wb As Excel.Workbook, sheetNames As IEnumerable(Of String))
        If sheetNames Is Nothing Then Return
        For Each sheetName In sheetNames
            Dim ws As Excel.Worksheet = Nothing
            Try
                ws = CType(wb.Sheets(sheetName), Excel.Worksheet)
            Catch ex As Exception
                Continue For
            End Try
            If PreparedSheets.Add(wb.FullName & "|" & ws.Name) Then StripAtGetNamerangeOnSheet(ws)
            ws.Calculate()
        Next
    End Sub
End Class
