' Stand-in for Microsoft.Web.WebView2.WinForms.WebView2: a control whose CoreWebView2 (see Core.vb)
' keeps the page and its messages. On screen it lists the messages posted to the page, and a line
' at the bottom sends what is typed there (JSON) as a message from the page.
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core

Namespace Microsoft.Web.WebView2.WinForms
    Public Class WebView2
        Inherits Control

        Private _core As CoreWebView2
        Private _source As Uri
        Private ReadOnly _log As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill}
        Private ReadOnly _input As New TextBox With {.Dock = DockStyle.Bottom}

        Public Event CoreWebView2InitializationCompleted As EventHandler(Of CoreWebView2InitializationCompletedEventArgs)

        Public Sub New()
            Controls.Add(_log)
            Controls.Add(_input)
            AddHandler _input.KeyDown, Sub(s, e)
                                           If e.KeyCode <> Keys.Enter OrElse _core Is Nothing Then Return
                                           Dim t = _input.Text
                                           _input.Clear()
                                           _core.SendFromPage(t)
                                       End Sub
        End Sub

        Public ReadOnly Property CoreWebView2 As CoreWebView2
            Get
                Return _core
            End Get
        End Property

        Public Function EnsureCoreWebView2Async(Optional environment As CoreWebView2Environment = Nothing) As Task
            If _core Is Nothing Then
                _core = New CoreWebView2
                AddHandler _core.PagePosted, Sub(s, json) _log.AppendText(json & vbCrLf)
                If _source IsNot Nothing Then _core.Navigate(_source.AbsoluteUri)
                RaiseEvent CoreWebView2InitializationCompleted(Me, New CoreWebView2InitializationCompletedEventArgs(Nothing))
            End If
            Return Task.FromResult(0)
        End Function

        ''' <summary>Setting it navigates once CoreWebView2 exists (as the real control does).</summary>
        Public Property Source As Uri
            Get
                Return _source
            End Get
            Set(value As Uri)
                _source = value
                If _core IsNot Nothing AndAlso value IsNot Nothing Then _core.Navigate(value.AbsoluteUri)
            End Set
        End Property
    End Class
End Namespace
