' Stand-in for Microsoft.Web.WebView2.Core: no browser runs here. CoreWebView2 keeps the page it is
' given (NavigateToString / Source) and passes messages both ways: PostWebMessageAsJson lands in
' PageMessages (and raises PagePosted); SendFromPage(json) speaks as the page (WebMessageReceived).
Namespace Microsoft.Web.WebView2.Core
    Public Class CoreWebView2EnvironmentOptions
        Public Property AdditionalBrowserArguments As String
        Public Property AreBrowserExtensionsEnabled As Boolean

        Public Sub New(Optional additionalBrowserArguments As String = Nothing)
            Me.AdditionalBrowserArguments = additionalBrowserArguments
        End Sub
    End Class

    Public Class CoreWebView2Environment
        Public ReadOnly Property UserDataFolder As String

        Public Shared Function CreateAsync(Optional browserExecutableFolder As String = Nothing, Optional userDataFolder As String = Nothing,
                                           Optional options As CoreWebView2EnvironmentOptions = Nothing) As Task(Of CoreWebView2Environment)
            Return Task.FromResult(New CoreWebView2Environment(userDataFolder))
        End Function

        Private Sub New(folder As String)
            UserDataFolder = folder
        End Sub
    End Class

    Public Class CoreWebView2Settings
        Public Property AreDefaultContextMenusEnabled As Boolean = True
        Public Property AreDevToolsEnabled As Boolean = True
        Public Property IsGeneralAutofillEnabled As Boolean = True
        Public Property IsPasswordAutosaveEnabled As Boolean
        Public Property IsSwipeNavigationEnabled As Boolean = True
        Public Property AreBrowserAcceleratorKeysEnabled As Boolean = True
    End Class

    Public Class CoreWebView2WebMessageReceivedEventArgs
        Inherits EventArgs
        Public ReadOnly Property WebMessageAsJson As String

        Friend Sub New(json As String)
            WebMessageAsJson = json
        End Sub
    End Class

    Public Class CoreWebView2InitializationCompletedEventArgs
        Inherits EventArgs
        Public ReadOnly Property IsSuccess As Boolean
        Public ReadOnly Property InitializationException As Exception

        Friend Sub New(ex As Exception)
            IsSuccess = ex Is Nothing
            InitializationException = ex
        End Sub
    End Class

    Public Class CoreWebView2
        Public ReadOnly Property Settings As New CoreWebView2Settings
        ''' <summary>The page last given: its HTML (NavigateToString) or "" when navigated to Source.</summary>
        Public Property PageHtml As String = ""
        Public Property Source As String = "about:blank"
        ''' <summary>Every JSON message posted to the page, in order.</summary>
        Public ReadOnly Property PageMessages As New List(Of String)
        Public Event WebMessageReceived As EventHandler(Of CoreWebView2WebMessageReceivedEventArgs)
        ''' <summary>Raised with each JSON message posted to the page (for whoever plays the page).</summary>
        Public Event PagePosted As EventHandler(Of String)

        Friend Sub New()
        End Sub

        Public Sub NavigateToString(htmlContent As String)
            PageHtml = htmlContent
            Source = "about:blank"
            PageMessages.Clear()
        End Sub

        Public Sub Navigate(uri As String)
            Source = uri
            PageHtml = ""
            PageMessages.Clear()
        End Sub

        Public Sub PostWebMessageAsJson(webMessageAsJson As String)
            PageMessages.Add(webMessageAsJson)
            RaiseEvent PagePosted(Me, webMessageAsJson)
        End Sub

        ''' <summary>Speaks as the page: window.chrome.webview.postMessage(json).</summary>
        Public Sub SendFromPage(json As String)
            RaiseEvent WebMessageReceived(Me, New CoreWebView2WebMessageReceivedEventArgs(json))
        End Sub
    End Class
End Namespace
