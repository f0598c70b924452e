' Stand-in for Excel's Range: Find (issue [F]).
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Range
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
