''' <summary>
''' Keeps what an undo needs for one sheet: each cell's former formula and number format, earlier
''' column widths, and any created table's name.
''' </summary>
Friend Class CopilotUndoRecord
    Friend WorkbookFullName As String = ""
    Friend WorkbookName As String = ""
    Friend SheetName As String = ""
    Friend Cells As New List(Of CopilotCellSnapshot)()
    Friend CreatedTableName As String = ""
    Friend ColumnWidths As New List(Of CopilotColumnWidth)()
End Class

Friend Class CopilotCellSnapshot
    Friend Address As String = ""
    Friend Formula As String = ""
    Friend NumberFormat As String = ""
End Class

Friend Class CopilotColumnWidth
    Friend Column As Integer
    Friend Width As Double
End Class
