' Stand-in for Excel: compile-only declarations of members that open issues implement. Each issue
' moves the members its jobs call into a file of its own, implemented over ClosedXML.
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Worksheet
        ' [F]
        Public Sub ExportAsFixedFormat(Type As XlFixedFormatType, Optional Filename As Object = Nothing, Optional Quality As Object = Nothing, Optional IncludeDocProperties As Object = Nothing, Optional IgnorePrintAreas As Object = Nothing, Optional From As Object = Nothing, Optional [To] As Object = Nothing, Optional OpenAfterPublish As Object = Nothing, Optional FixedFormatExtClassPtr As Object = Nothing)
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace
