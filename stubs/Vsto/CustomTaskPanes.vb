' Stand-in for the VSTO runtime: custom task panes and the (empty) smart tag collection.
Imports System.Windows.Forms

Namespace Microsoft.Office.Tools
    Public NotInheritable Class CustomTaskPane
        Private _visible As Boolean
        Public ReadOnly Property Control As UserControl
        Public ReadOnly Property Title As String
        Public ReadOnly Property Window As Object
        Public Property DockPosition As Global.Microsoft.Office.Core.MsoCTPDockPosition = Global.Microsoft.Office.Core.MsoCTPDockPosition.msoCTPDockPositionRight
        ''' <summary>
        ''' Any width is accepted here whatever DockPosition is, whereas Office raises an error when
        ''' Width is set on a pane docked at the top or bottom.
        ''' </summary>
        Public Property Width As Integer = 300
        Public Event VisibleChanged As EventHandler

        Friend Sub New(control As UserControl, title As String, window As Object)
            Me.Control = control
            Me.Title = title
            Me.Window = window
        End Sub

        ''' <summary>A new pane is hidden; the host shows the visible ones beside the grid.</summary>
        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                If value = _visible Then Return
                _visible = value
                RaiseEvent VisibleChanged(Me, EventArgs.Empty)
            End Set
        End Property
    End Class

    Public NotInheritable Class CustomTaskPaneCollection
        Implements IDisposable
        Friend ReadOnly Panes As New List(Of CustomTaskPane)

        Friend Sub New()
        End Sub

        Public Function Add(control As UserControl, title As String, window As Object) As CustomTaskPane
            Dim pane As New CustomTaskPane(control, title, window)
            Panes.Add(pane)
            Return pane
        End Function

        Public Function Remove(pane As CustomTaskPane) As Boolean
            Return Panes.Remove(pane)
        End Function

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each p In Panes.ToArray()
                p.Visible = False
                Panes.Remove(p)
            Next
        End Sub
    End Class

    Public NotInheritable Class SmartTagCollection
        Implements IDisposable

        Friend Sub New()
        End Sub

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
