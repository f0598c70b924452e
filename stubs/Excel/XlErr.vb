' Part of the Excel stand-in: converts between ClosedXML cell values and Excel's values (numbers as
' Double, text, Boolean, Date, Nothing for empty, errors as Integer codes such as #N/A = -2146826246).
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Friend Module XlErr
        Private ReadOnly Offsets As Integer() = {0, 7, 15, 23, 29, 36, 42}
        Private ReadOnly Texts As String() = {"#NULL!", "#DIV/0!", "#VALUE!", "#REF!", "#NAME?", "#NUM!", "#N/A"}
        Friend Const Base As Integer = -2146826288

        Friend Function ToCode(e As XLError) As Integer
            Return Base + Offsets(CInt(e))
        End Function

        ''' <summary>The text of an error code ("#VALUE!"), or Nothing when v is no error code.</summary>
        Friend Function ErrorText(v As Object) As String
            If Not TypeOf v Is Integer OrElse CInt(v) < Base OrElse CInt(v) > Base + Offsets.Last() Then Return Nothing
            Dim i = Array.IndexOf(Offsets, CInt(v) - Base)
            Return If(i < 0, Nothing, Texts(i))
        End Function

        Friend Function FromXl(v As XLCellValue, value2 As Boolean) As Object
            Select Case v.Type
                Case XLDataType.Blank : Return Nothing
                Case XLDataType.Boolean : Return v.GetBoolean()
                Case XLDataType.Number : Return v.GetNumber()
                Case XLDataType.Text : Return v.GetText()
                Case XLDataType.Error : Return ToCode(v.GetError())
                Case XLDataType.DateTime : Return If(value2, CObj(v.GetUnifiedNumber()), v.GetDateTime())
                Case Else : Return v.GetUnifiedNumber()
            End Select
        End Function

        Friend Function ToXl(v As Object) As XLCellValue
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return Blank.Value
            Dim t = ErrorText(v)
            If t IsNot Nothing Then Return CType(Array.IndexOf(Texts, t), XLError)
            If TypeOf v Is String Then Return CStr(v)
            If TypeOf v Is Boolean Then Return CBool(v)
            If TypeOf v Is Date Then Return CDate(v)
            Return CDbl(v)
        End Function
    End Module
End Namespace
