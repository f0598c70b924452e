Imports System.Windows.Forms

''' <summary>Answers for the [C] tests: the text typed into the next input dialog, then OK.</summary>
Public Module C_Helpers
    Public Sub Reply(text As String)
        Ui.Answer(Sub(f As Form)
                      Ui.AllControls(f).OfType(Of TextBox)().First().Text = text
                      Ui.Press(f, DialogResult.OK)
                  End Sub)
    End Sub

    ''' <summary>Raises the ribbon button's Click behind the licence lock (PerformClick honours Enabled).</summary>
    Public Sub Click(name As String)
        Dim b = Host.Control(Of Microsoft.Office.Tools.Ribbon.RibbonControl)(name)
        Dim handler = CType(b.GetType().GetField("ClickEvent", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(b), [Delegate])
        handler.DynamicInvoke(b, New Microsoft.Office.Tools.Ribbon.RibbonControlEventArgs(b))
    End Sub

    Public Function Sheet1(wb As Excel.Workbook) As Excel.Worksheet
        Return CType(wb.Worksheets(1), Excel.Worksheet)
    End Function

    Public Function LastShown() As String
        Return Ui.Shown(Ui.Shown.Count - 1)
    End Function
End Module
