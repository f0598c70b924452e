' Stand-in for Excel's Name: RefersTo in R1C1 notation.
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Name
        ''' <summary>RefersTo with its absolute references ($A$1) written as R1C1.</summary>
        Public ReadOnly Property RefersToR1C1 As Object
            Get
                Return Regex.Replace(CStr(RefersTo), "\$([A-Za-z]{1,3})\$(\d+)", Function(m) "R" & m.Groups(2).Value & "C" & XLHelper.GetColumnNumberFromLetter(m.Groups(1).Value))
            End Get
        End Property
    End Class
End Namespace
