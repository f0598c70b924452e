Partial Class Main
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    Friend WithEvents Tab1 As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents Group1 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents Menu1 As Microsoft.Office.Tools.Ribbon.RibbonMenu
    Friend WithEvents ButTxt_Nor As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButTxt_Up As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButTxt_Pro As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButTxt_Pro2 As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Menu2 As Microsoft.Office.Tools.Ribbon.RibbonMenu
    Friend WithEvents Menu3 As Microsoft.Office.Tools.Ribbon.RibbonMenu
    Friend WithEvents ButName_Unhide As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButName_Del As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButSh_Hide As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButSh_Unhide As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButSh_UnCol As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButSh_UnRow As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButSh_DelHiddenCol As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButSh_DelHiddenRow As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Group2 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents But_Merge As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Menu4 As Microsoft.Office.Tools.Ribbon.RibbonMenu
    Friend WithEvents HL_Formula As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents HL_Dup As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents HL_Search As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButSh_Del As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_DelCol As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_DelRow As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_MergeRow As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_SetPage As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Separator2 As Microsoft.Office.Tools.Ribbon.RibbonSeparator
    Friend WithEvents But_PrintKCS As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_ConvertFont As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents Group3 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents But_EndW As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_Holiday As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_Info As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents ButName_DelHide As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_Cap As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_NKTC As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_KQTN As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents But_FillNKTC As Microsoft.Office.Tools.Ribbon.RibbonButton
End Class
