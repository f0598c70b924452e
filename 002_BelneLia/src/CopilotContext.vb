Imports System.Text
Imports Microsoft.Office.Interop

''' <summary>
''' A snapshot of what the user is looking at (sheet, used range, selection and the first cells of
''' the data) as prompt text for the AI, with a signature that tells whether it changed.
''' </summary>
Friend Class CopilotContext
    Private Const MaxRows As Integer = 30
    Private Const MaxCols As Integer = 12
    Private Const MaxCellText As Integer = 60

    Friend PromptText As String = ""
    Friend Signature As String = ""

    ''' <summary>Nothing when no worksheet is active.</summary>
    Friend Shared Function Capture(app As Excel.Application) As CopilotContext
        Dim ws = TryCast(app.ActiveSheet, Excel.Worksheet)
        If ws Is Nothing Then Return Nothing
        Dim used As Excel.Range = ws.UsedRange
        Dim sel = TryCast(app.Selection, Excel.Range)
        Dim usedAddr = used.Address(False, False)
        Dim selAddr = If(sel Is Nothing, "", sel.Address(False, False))

        Dim b As New StringBuilder()
        b.Append("Sheet: ").Append(ws.Name).Append(vbLf)
        b.Append("Vùng dữ liệu: ").Append(usedAddr).Append(vbLf)
        b.Append("Vùng chọn: ").Append(selAddr).Append(vbLf)
        Dim rows = Math.Min(MaxRows, used.Rows.Count), cols = Math.Min(MaxCols, used.Columns.Count)
        b.Append("Ô (tối đa ").Append(MaxRows).Append(" dòng x ").Append(MaxCols).Append(" cột):").Append(vbLf)
        For r = 1 To rows
            Dim line As New List(Of String)
            For c = 1 To cols
                Dim cell As Excel.Range = used.Cells(r, c)
                Dim f = Convert.ToString(cell.Formula)
                If f.Length = 0 Then Continue For
                If f.Length > MaxCellText Then f = f.Substring(0, MaxCellText) & "…"
                line.Add(cell.Address(False, False) & "=" & f)
            Next
            If line.Count > 0 Then b.Append(String.Join(" | ", line)).Append(vbLf)
        Next
        Dim wbName = If(TryCast(ws.Parent, Excel.Workbook)?.Name, "")
        Return New CopilotContext With {
            .PromptText = b.ToString(),
            .Signature = wbName & "|" & ws.Name & "|" & usedAddr & "|" & selAddr}
    End Function
End Class
