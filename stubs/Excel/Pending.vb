' Stand-in for Excel: compile-only declarations of members that open issues implement. Each issue
' moves the members its jobs call into a file of its own, implemented over ClosedXML.
Namespace Microsoft.Office.Interop.Excel
End Namespace
