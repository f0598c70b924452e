' Stand-in for Excel's Range: Find and Formula2 (issue [F]).
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Range
        ''' <summary>
        ''' The first cell's formula as dynamic-array Excel shows it: the implicit intersection the file keeps
        ''' as _xlfn.SINGLE(x) reads "@x", and "@f(...)" written is kept as _xlfn.SINGLE(f(...)).
        ''' </summary>
        Public Property Formula2 As Object
            Get
                Dim f = CStr(Cells(1, 1).Formula)
                Dim i = f.IndexOf("_xlfn.SINGLE(", StringComparison.OrdinalIgnoreCase)
                While i >= 0
                    Dim close = Application.Matching(f, i + 12)
                    f = f.Substring(0, i) & "@" & f.Substring(i + 13, close - i - 13) & f.Substring(close + 1)
                    i = f.IndexOf("_xlfn.SINGLE(", StringComparison.OrdinalIgnoreCase)
                End While
                Return f
            End Get
            Set(value As Object)
                Dim f = CStr(value)
                Dim m = Regex.Match(f, "@[A-Za-z_][\w.]*\(")
                While f.StartsWith("=") AndAlso m.Success
                    Dim close = Application.Matching(f, m.Index + m.Length - 1)
                    f = f.Substring(0, m.Index) & "_xlfn.SINGLE(" & f.Substring(m.Index + 1, close - m.Index) & ")" & f.Substring(close + 1)
                    m = Regex.Match(f, "@[A-Za-z_][\w.]*\(")
                End While
                Formula = f
            End Set
        End Property

        ''' <summary>The first cell, row by row, whose shown text is What (xlWhole) or contains it; Nothing when none.</summary>
        Public Function Find(What As Object, Optional After As Object = Nothing, Optional LookIn As Object = Nothing, Optional LookAt As Object = Nothing, Optional SearchOrder As Object = Nothing, Optional SearchDirection As Object = Nothing, Optional MatchCase As Object = Nothing) As Range
            Dim whole = TypeOf LookAt Is XlLookAt AndAlso CType(LookAt, XlLookAt) = XlLookAt.xlWhole
            Dim cmp = If(TypeOf MatchCase Is Boolean AndAlso CBool(MatchCase), StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            For Each x In Areas_
                For Each c In Worksheet.Xl.Range(x(0), x(1), x(2), x(3)).CellsUsed().OrderBy(Function(k) k.Address.RowNumber).ThenBy(Function(k) k.Address.ColumnNumber)
                    Dim t = c.GetFormattedString()
                    If If(whole, String.Equals(t, CStr(What), cmp), t.IndexOf(CStr(What), cmp) >= 0) Then Return New Range(Worksheet, c.Address.RowNumber, c.Address.ColumnNumber, c.Address.RowNumber, c.Address.ColumnNumber)
                Next
            Next
            Return Nothing
        End Function
    End Class

    Public Enum XlLookAt
        xlWhole = 1
        xlPart = 2
    End Enum
End Namespace
