' Compile-only declarations of classes that open issues bring. Each issue deletes its block when its
' real classes (or its files, now outside the build) come in; nothing here is called by a job.

' [F]
Partial Public Class KcsExportService
    ' Copied from KcsExportService.vb for WorkbookConfig / KCS2ConfigHelper until that file comes in.
    Friend Shared Function TryExtractRowNumber(ByVal input As String, ByRef rowNumber As Integer) As Boolean
        rowNumber = 0
        Dim s As String = (If(input, String.Empty)).Trim()
        If String.IsNullOrWhiteSpace(s) Then Return False
        If Integer.TryParse(s, rowNumber) Then Return rowNumber > 0
        Dim m = System.Text.RegularExpressions.Regex.Match(s, "\$?[A-Za-z]+\$?(\d+)")
        If m.Success AndAlso Integer.TryParse(m.Groups(1).Value, rowNumber) Then Return rowNumber > 0
        m = System.Text.RegularExpressions.Regex.Match(s, "\$?(\d+)")
        If m.Success AndAlso Integer.TryParse(m.Groups(1).Value, rowNumber) Then Return rowNumber > 0
        Return False
    End Function
    Public Shared Function LoadConfig(wb As Excel.Workbook) As ConfigData
        Throw New NotImplementedException()
    End Function
    Public Shared Sub GetValuesBasedOnCondition(config As ConfigData)
        Throw New NotImplementedException()
    End Sub
End Class
Partial Friend NotInheritable Class ExcelExportCalcHelper
    Friend NotInheritable Class FormatStaleValuesScope
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
    Friend Shared Function SuspendFormatStaleValues(app As Excel.Application) As FormatStaleValuesScope
        Throw New NotImplementedException()
    End Function
    Friend Shared Sub StripAtGetNamerangeOnSheet(ws As Excel.Worksheet)
        Throw New NotImplementedException()
    End Sub
End Class
Partial Friend Class Frm_Inhangloat
    Inherits Form
    Friend Shared ReadOnly Property Instance As Frm_Inhangloat
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class

' [I]
Partial Friend Class Frm_SendMail
    Inherits Form
    Friend Shared ReadOnly Property Instance As Frm_SendMail
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class
