' Compile-only declarations of classes that open issues bring. Each issue deletes its block when its
' real classes (or its files, now outside the build) come in; nothing here is called by a job.

' [C]
Partial Friend NotInheritable Class HolidayCheckHelper
    Friend Shared Sub Run(app As Excel.Application)
        Throw New NotImplementedException()
    End Sub
End Class
Partial Friend Class FrmNameManager
    Inherits Form
    Friend Shared ReadOnly Property Instance As FrmNameManager
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class

' [E]
Partial Public Class NhatKyThiCongHelper
    Public Sub RunSmartExport(app As Excel.Application)
        Throw New NotImplementedException()
    End Sub
    Public Shared Sub FillNktcFormFromKqSheet(app As Excel.Application)
        Throw New NotImplementedException()
    End Sub
    Public Shared Sub FillNktcFormForDate(app As Excel.Application, ws As Excel.Worksheet, d As Date)
        Throw New NotImplementedException()
    End Sub
End Class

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
Partial Friend Class Frm_Inhangloat
    Inherits Form
    Friend Shared ReadOnly Property Instance As Frm_Inhangloat
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class

' [G]
Partial Public NotInheritable Class UpdateService
    Public Shared Sub CheckForUpdates(silent As Boolean)
        Throw New NotImplementedException()
    End Sub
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
