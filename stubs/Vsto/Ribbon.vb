' Stand-in for the VSTO runtime: ribbons (RibbonBase, RibbonFactory, the controls and their events).
Imports System.ComponentModel
Imports System.Drawing
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Tools.Ribbon
    ''' <summary>
    ''' This stub has no RibbonUI property, whereas VSTO's RibbonUIEventArgs carries the Office
    ''' IRibbonUI of the loaded ribbon.
    ''' </summary>
    Public Class RibbonUIEventArgs
        Inherits EventArgs
    End Class

    Public Class RibbonControlEventArgs
        Inherits EventArgs
        Public ReadOnly Property Control As RibbonControl
        Public Sub New(control As RibbonControl)
            Me.Control = control
        End Sub
    End Class

    Public Enum RibbonControlIdType
        Custom = 0
        Office = 1
    End Enum

    Public Class RibbonControlId
        Public Property ControlIdType As RibbonControlIdType
    End Class

    ''' <summary>Creates the ribbon parts; keeps the ribbons made with it so GetRibbon(Of T) finds them.</summary>
    Public NotInheritable Class RibbonFactory
        Friend ReadOnly Ribbons As New List(Of RibbonBase)

        Friend Sub New()
        End Sub

        Public Function CreateRibbonTab() As RibbonTab
            Return New RibbonTab()
        End Function
        Public Function CreateRibbonGroup() As RibbonGroup
            Return New RibbonGroup()
        End Function
        Public Function CreateRibbonButton() As RibbonButton
            Return New RibbonButton()
        End Function
        Public Function CreateRibbonMenu() As RibbonMenu
            Return New RibbonMenu()
        End Function
        Public Function CreateRibbonSeparator() As RibbonSeparator
            Return New RibbonSeparator()
        End Function
        Public Function CreateRibbonSplitButton() As RibbonSplitButton
            Return New RibbonSplitButton()
        End Function
        Public Function CreateRibbonComboBox() As RibbonComboBox
            Return New RibbonComboBox()
        End Function
        Public Function CreateRibbonDropDownItem() As RibbonDropDownItem
            Return New RibbonDropDownItem()
        End Function
    End Class

    Public MustInherit Class RibbonBase
        Inherits Component
        Public ReadOnly Property Factory As RibbonFactory
        Public ReadOnly Property Tabs As IList(Of RibbonTab) = New List(Of RibbonTab)
        Public Property Name As String
        Public Property RibbonType As String
        Public Event Load As EventHandler(Of RibbonUIEventArgs)

        Protected Sub New(factory As RibbonFactory)
            Me.Factory = factory
            factory.Ribbons.Add(Me)
        End Sub

        Friend Sub OnLoad()
            RaiseEvent Load(Me, New RibbonUIEventArgs())
        End Sub

        Public Sub SuspendLayout()
        End Sub
        Public Sub ResumeLayout(performLayout As Boolean)
        End Sub
    End Class

    Public MustInherit Class RibbonCollectionBase
        Private ReadOnly _factory As RibbonFactory

        Protected Sub New(factory As RibbonFactory)
            _factory = factory
        End Sub

        ''' <summary>The ribbon of type T that the loader created (Nothing if none).</summary>
        Protected Function GetRibbon(Of T As RibbonBase)() As T
            Return _factory.Ribbons.OfType(Of T)().FirstOrDefault()
        End Function
    End Class

    Public MustInherit Class RibbonComponent
        Public Property Name As String
        Public Property Label As String
        Public Sub SuspendLayout()
        End Sub
        Public Sub ResumeLayout(performLayout As Boolean)
        End Sub
        Public Sub PerformLayout()
        End Sub
    End Class

    Public Class RibbonTab
        Inherits RibbonComponent
        Public ReadOnly Property ControlId As New RibbonControlId()
        Public ReadOnly Property Groups As IList(Of RibbonGroup) = New List(Of RibbonGroup)
    End Class

    Public Class RibbonGroup
        Inherits RibbonComponent
        Public ReadOnly Property Items As IList(Of RibbonControl) = New List(Of RibbonControl)
    End Class

    ''' <summary>
    ''' Controls have no Visible property here, unlike VSTO's ribbon controls, which can be shown or
    ''' hidden at run time.
    ''' </summary>
    Public MustInherit Class RibbonControl
        Inherits RibbonComponent
        Public Property Enabled As Boolean = True
        Public Property Image As Image
        Public Property ShowImage As Boolean
        Public Property ControlSize As RibbonControlSize
        Public Property OfficeImageId As String
        Public Property ScreenTip As String
        Public Property SuperTip As String
    End Class

    Public Class RibbonSeparator
        Inherits RibbonControl
    End Class

    Public Class RibbonButton
        Inherits RibbonControl
        Public Event Click As EventHandler(Of RibbonControlEventArgs)

        ''' <summary>What Office does on a click: raises Click, unless the control is disabled.</summary>
        Public Sub PerformClick()
            If Enabled Then RaiseEvent Click(Me, New RibbonControlEventArgs(Me))
        End Sub
    End Class

    Public Class RibbonSplitButton
        Inherits RibbonControl
        Public ReadOnly Property Items As IList(Of RibbonControl) = New List(Of RibbonControl)
        Public Event Click As EventHandler(Of RibbonControlEventArgs)

        Public Sub PerformClick()
            If Enabled Then RaiseEvent Click(Me, New RibbonControlEventArgs(Me))
        End Sub
    End Class

    Public Class RibbonMenu
        Inherits RibbonControl
        Public ReadOnly Property Items As IList(Of RibbonControl) = New List(Of RibbonControl)
    End Class

    Public Class RibbonComboBox
        Inherits RibbonControl
        Public ReadOnly Property Items As IList(Of RibbonDropDownItem) = New List(Of RibbonDropDownItem)
        ''' <summary>
        ''' Setting Text raises nothing here, and the class has no TextChanged event, unlike VSTO's
        ''' RibbonComboBox, which raises TextChanged when the user changes the text.
        ''' </summary>
        Public Property Text As String
    End Class

    Public Class RibbonDropDownItem
        Public Property Label As String
    End Class
End Namespace
