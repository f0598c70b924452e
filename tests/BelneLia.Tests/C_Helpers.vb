Imports System.Windows.Forms

''' <summary>Answers for the [C] tests: the text typed into the next input dialog, then OK.</summary>
Public Module C_Helpers
    Public Sub Reply(text As String)
        Ui.Answer(Sub(f As Form)
                      Ui.AllControls(f).OfType(Of TextBox)().First().Text = text
                      Ui.Press(f, DialogResult.OK)
                  End Sub)
    End Sub

    Public Function Sheet1(wb As Excel.Workbook) As Excel.Worksheet
        Return CType(wb.Worksheets(1), Excel.Worksheet)
    End Function

    Public Function LastShown() As String
        Return Ui.Shown(Ui.Shown.Count - 1)
    End Function
End Module
