' Stand-in for Excel's WorksheetFunction: the worksheet functions the add-in calls from code.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class WorksheetFunction
        ''' <summary>Non-empty cells of the ranges (a formula giving "" counts), plus the other arguments given.</summary>
        Public Function CountA(ParamArray Args() As Object) As Double
            Dim n As Double = 0
            For Each a In Args
                Dim r = TryCast(a, Range)
                If r Is Nothing Then
                    If a IsNot Nothing AndAlso a IsNot Type.Missing Then n += 1
                    Continue For
                End If
                r.ForXl(Sub(x) n += x.CellsUsed(XLCellsUsedOptions.Contents).Count(Function(c) c.HasFormula OrElse Not c.IsEmpty()))
            Next
            Return n
        End Function
    End Class
End Namespace
