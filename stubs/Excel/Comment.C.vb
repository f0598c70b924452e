' Stand-in for Excel's Comment (a cell note), kept as the ClosedXML comment of the cell.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Comment
        Private ReadOnly _c As IXLComment

        Friend Sub New(c As IXLComment)
            _c = c
        End Sub

        ''' <summary>Sets the text when Text_ is given (replacing it), and returns the text.</summary>
        Public Function Text(Optional Text_ As Object = Nothing, Optional Start As Object = Nothing, Optional Overwrite As Object = Nothing) As String
            If Text_ IsNot Nothing AndAlso Text_ IsNot Type.Missing Then
                _c.ClearText()
                _c.AddText(CStr(Text_))
            End If
            Return _c.Text
        End Function
    End Class
End Namespace
