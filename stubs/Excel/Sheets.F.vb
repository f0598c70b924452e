' Stand-in for Excel's Sheets: a group of sheets picked by an array of names, selected together (issue [F]).
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Sheets
        ''' <summary>The sheets of a group made by Worksheets(names()); Nothing for a workbook's whole collection.</summary>
        Friend Group As List(Of Worksheet)

        ''' <summary>Selects the group: its first sheet becomes active, and exports print all of it.</summary>
        Public Sub [Select](Optional Replace As Object = Nothing)
            Group(0).Activate()
            Parent._group = Group
        End Sub
    End Class

    Partial Public Class Workbook
        ''' <summary>The selected sheet group; any sheet activated alone ends it.</summary>
        Friend _group As List(Of Worksheet)
    End Class
End Namespace
