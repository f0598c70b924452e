' Stand-in for Excel's WorksheetFunction: the worksheet functions the add-in calls from code.
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class WorksheetFunction
        ''' <summary>Non-empty cells of the ranges, plus each other non-empty argument.</summary>
        Public Function CountA(ParamArray Args() As Object) As Double
            Dim n = 0.0
            For Each a In Args
                If TypeOf a Is Range Then
                    For Each x In CType(a, Range).Areas_
                        n += CType(a, Range).Worksheet.Xl.Range(x(0), x(1), x(2), x(3)).CellsUsed(ClosedXML.Excel.XLCellsUsedOptions.Contents).Count(Function(c) Not c.IsEmpty())
                    Next
                ElseIf a IsNot Nothing AndAlso a IsNot Type.Missing Then
                    n += 1
                End If
            Next
            Return n
        End Function
    End Class
End Namespace
