''' <summary>
''' Public module that declares no members and contributes nothing.
''' </summary>
Public Module uiStrings
End Module
