' Stand-in for Excel's Application: ConvertFormula.
Imports System.Text.RegularExpressions

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Application
        ''' <summary>A1 to A1 only: with xlAbsolute every cell reference outside quotes gets $ on row and column.</summary>
        Public Function ConvertFormula(Formula As Object, FromReferenceStyle As XlReferenceStyle, Optional ToReferenceStyle As Object = Nothing, Optional ToAbsolute As Object = Nothing, Optional RelativeTo As Object = Nothing) As Object
            ' An omitted ToAbsolute makes references relative here, unlike Excel, which keeps
            ' their type; ToReferenceStyle and RelativeTo are ignored.
            Dim kind = If(ToAbsolute Is Nothing OrElse ToAbsolute Is System.Type.Missing, XlReferenceType.xlRelative, CType(CInt(ToAbsolute), XlReferenceType))
            Dim parts = CStr(Formula).Split(""""c)
            For i = 0 To parts.Length - 1 Step 2
                parts(i) = Regex.Replace(parts(i), "(?<![A-Za-z0-9_.$])\$?([A-Za-z]{1,3})\$?(\d+)(?![A-Za-z0-9_(])",
                    Function(m) If(kind = XlReferenceType.xlAbsolute OrElse kind = XlReferenceType.xlRelRowAbsColumn, "$", "") & m.Groups(1).Value &
                                If(kind = XlReferenceType.xlAbsolute OrElse kind = XlReferenceType.xlAbsRowRelColumn, "$", "") & m.Groups(2).Value)
            Next
            Return String.Join("""", parts)
        End Function
    End Class
End Namespace
