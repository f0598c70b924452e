Imports Microsoft.Office.Interop.Excel

Partial Friend NotInheritable Class CopilotHost
    ''' <summary>Hooks the Application events the On… handlers are written for, once.</summary>
    Private Shared Sub WireEvents()
        ' The _wired flag makes repeated calls harmless, so each handler is attached only once and
        ' runs once per event.
        If _wired Then Return
        Dim app = Globals.ThisAddIn.Application
        AddHandler app.WorkbookBeforeClose, AddressOf OnWorkbookBeforeClose
        AddHandler app.WindowActivate, AddressOf OnWindowActivate
        AddHandler app.SheetSelectionChange, AddressOf OnSheetSelectionChange
        _wired = True
    End Sub

    ''' <summary>
    ''' This mirrors WireEvents with the same AddressOf targets. Resetting the flag lets WireEvents
    ''' attach the handlers again later.
    ''' </summary>
    Private Shared Sub UnwireEvents()
        If Not _wired Then Return
        Dim app = Globals.ThisAddIn.Application
        RemoveHandler app.WorkbookBeforeClose, AddressOf OnWorkbookBeforeClose
        RemoveHandler app.WindowActivate, AddressOf OnWindowActivate
        RemoveHandler app.SheetSelectionChange, AddressOf OnSheetSelectionChange
        _wired = False
    End Sub
End Class
