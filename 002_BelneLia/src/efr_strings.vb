''' <summary>
''' Declares no members; HideModuleName only affects how members are qualified.
''' </summary>
<Global.Microsoft.VisualBasic.HideModuleName()>
Friend Module efr_strings

End Module
