' Compile-only declarations of classes that open issues bring. Each issue deletes its block when its
' real classes (or its files, now outside the build) come in; nothing here is called by a job.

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


' [I]
Partial Friend Class Frm_SendMail
    Inherits Form
    Friend Shared ReadOnly Property Instance As Frm_SendMail
        Get
            Throw New NotImplementedException()
        End Get
    End Property
End Class
