Imports Microsoft.Office.Tools.Ribbon

''' <summary>Raises a ribbon button's Click even while the licence lock keeps it disabled (Host.Click honours Enabled).</summary>
Friend Module D_Host
    Friend Sub ClickLocked(name As String)
        Dim button = Host.Control(Of RibbonButton)(name)
        Dim handler = CType(GetType(RibbonButton).GetField("ClickEvent", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(button), EventHandler(Of RibbonControlEventArgs))
        handler?.Invoke(button, Nothing)
    End Sub
End Module
