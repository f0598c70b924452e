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

' [D]
Partial Public Class Frm_Config
    Inherits Form
    Public Sub New(Optional workbook As Excel.Workbook = Nothing, Optional feature As String = "Dữ liệu chung")
        Throw New NotImplementedException()
    End Sub
End Class
Partial Public Class WorkbookConfig
    Friend Shared Function Require(wb As Excel.Workbook, feature As String) As WorkbookConfig
        Throw New NotImplementedException()
    End Function
End Class
Partial Public Class ModuleDM
    Public Sub TaoDanhMuc(xlApp As Excel.Application)
        Throw New NotImplementedException()
    End Sub
End Class
Partial Public Class KqtnExportHelper
    Public Sub RunExport(app As Excel.Application)
        Throw New NotImplementedException()
    End Sub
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

' [H]
Partial Friend Class Frm_AiSettings
    Inherits Form
End Class
Partial Friend NotInheritable Class CopilotHost
    Friend Shared Sub Toggle()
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
