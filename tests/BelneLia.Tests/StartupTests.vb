Imports Microsoft.Office.Tools.Ribbon

Public Class StartupTests
    <Fact>
    Public Sub Startup_registers_the_xll_and_locks_the_ribbon()
        Ui.Run(Sub()
                   Dim wb = Host.NewBook(New Object() {1234})
                   Dim ws As Excel.Worksheet = wb.Worksheets(1)
                   ws.Range("B1").Formula = "=VND(A1)"
                   Assert.Equal("Một nghìn, hai trăm ba mươi bốn đồng", ws.Range("B1").Value)
                   Assert.True(Host.Control(Of RibbonButton)("But_Info").Enabled)
                   Assert.True(Host.Control(Of RibbonButton)("But_update").Enabled)
                   Assert.False(Host.Control(Of RibbonButton)("ButSh_Hide").Enabled)
                   Assert.NotNull(Host.Control(Of RibbonButton)("Button1").Image)
               End Sub)
    End Sub
End Class
