Option Strict On
Option Explicit On

Imports Microsoft.Office.Tools.Ribbon

Partial Class ThisRibbonCollection

    Inherits Global.Microsoft.Office.Tools.Ribbon.RibbonCollectionBase

End Class
