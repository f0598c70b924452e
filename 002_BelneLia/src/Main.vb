' Holds construction, disposal and control fields for an Excel ribbon class. The designer overload
' first runs the parameterless constructor, which builds the base ribbon from the add-in's ribbon
' factory and initializes components, then adds itself to any supplied container. Dispose releases
' the component list before the base ribbon.
Imports System.Data.OleDb
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Tools.Ribbon
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports System.Xml.XPath

Partial Public Class Main
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' Runs this class's own parameterless constructor first, so components exist before
        ' registration.
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        ' The base ribbon must come from the factory before any controls are initialized.
        MyBase.New(Globals.Factory.GetRibbonFactory())

        'This call is required by the Component Designer.
        Me.InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally guarantees base disposal even if releasing components throws.
        Try
            ' When disposing is False, managed components are left untouched.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses bind to these controls' events.
    ''' </summary>
    Friend WithEvents sBut_swap As Microsoft.Office.Tools.Ribbon.RibbonSplitButton
    Friend WithEvents Group7 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents Group8 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents GroupCopilot As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents ComboBoxSheets As Microsoft.Office.Tools.Ribbon.RibbonComboBox
    Friend WithEvents Group4 As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents Separator1 As Microsoft.Office.Tools.Ribbon.RibbonSeparator
    Friend WithEvents Separator3 As Microsoft.Office.Tools.Ribbon.RibbonSeparator

    ''' <summary>
    ''' Stays Nothing until assigned, so readers need it set first.
    ''' </summary>
    Dim App As Microsoft.Office.Interop.Excel.Application

End Class
