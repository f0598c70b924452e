''' <summary>
''' Describes one workbook action by kind, sheet and address, with optional formula, number format
''' and a grid of string values held as rows.
''' </summary>
Friend Class CopilotAction
    Friend Id As String = ""
    Friend Kind As String = ""
    Friend Title As String = ""
    Friend SheetName As String = ""
    Friend Address As String = ""
    Friend Formula As String = ""
    Friend NumberFormat As String = ""
    Friend Values As New List(Of List(Of String))()
    Friend Detail As String = ""
End Class

''' <summary>
''' Groups reply text with suggestion strings and a list of actions.
''' </summary>
Friend Class CopilotReply
    Friend Reply As String = ""
    Friend Suggestions As New List(Of String)()
    Friend Actions As New List(Of CopilotAction)()
End Class
