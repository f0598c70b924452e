Imports System.Reflection
Imports System.Windows.Forms
Imports BelneLia

''' <summary>[H] tests: the local AI server (stubs/AiServer) with settings pointing at it, and the pane's page.</summary>
Friend Module H_Rig
    ''' <summary>
    ''' Zero until the first UseServer call; after that it holds the port the server process was
    ''' started on, and being non-zero is what marks the server as already running.
    ''' </summary>
    Private _port As Integer

    ''' <summary>Starts the server once; saves settings (base URL, key) to a test store.</summary>
    Friend Function UseServer(Optional key As String = "local-key") As String
        ' Only the first call picks a port and launches the process, so a later call with a
        ' different key only rewrites the saved settings for the same server.
        If _port = 0 Then
            ' Binding to port 0 lets the OS pick a free loopback port; the listener is stopped
            ' straight away so the Python script can bind that port itself.
            Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            l.Start() : _port = CType(l.LocalEndpoint, Net.IPEndPoint).Port : l.Stop()
            Dim dir = AppDomain.CurrentDomain.BaseDirectory
            ' Walks up from the test output folder, one parent at a time, until a folder
            ' containing stubs/AiServer is found; trailing separators are trimmed so
            ' GetDirectoryName moves up a level instead of returning the same path.
            While Not IO.Directory.Exists(IO.Path.Combine(dir, "stubs", "AiServer")) : dir = IO.Path.GetDirectoryName(dir.TrimEnd("/"c, "\"c)) : End While
            ' Needs python3 on PATH; the script path is quoted so spaces survive, and the port is
            ' its only argument.
            Dim p = Process.Start(New ProcessStartInfo("python3", """" & IO.Path.Combine(dir, "stubs", "AiServer", "ai_server.py") & """ " & _port) With {
                .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
            ' Both redirected streams are read asynchronously so the child never blocks on a full
            ' pipe.
            p.BeginErrorReadLine() : p.BeginOutputReadLine()
            ' Killing the process on unload and on exit keeps the server from outliving the test
            ' run.
            AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() If Not p.HasExited Then p.Kill()
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If Not p.HasExited Then p.Kill()
            ' Polls up to 100 times, 50 ms apart (about 5 seconds), until a TCP connect succeeds;
            ' if none does, the loop just ends and later requests fail instead.
            For i = 1 To 100
                Try
                    Using c As New Net.Sockets.TcpClient("127.0.0.1", _port) : End Using
                    Exit For
                Catch ex As Exception
                    Threading.Thread.Sleep(50)
                End Try
            Next
        End If
        ' The store file name carries the port, for example h_ai_5000.xml in the temp folder, so
        ' this server's settings go to their own file.
        AiConfig.StorePath = IO.Path.Combine(IO.Path.GetTempPath(), "h_ai_" & _port & ".xml")
        Dim s As New AiSettings With {.BaseUrl = "http://127.0.0.1:" & _port & "/v1", .TimeoutSeconds = 10}
        s.SetApiKey(key)
        AiConfig.Save(s)
        Return s.BaseUrl
    End Function

    ''' <summary>Shows the pane control (its Load starts the web view) and returns the page (CoreWebView2).</summary>
    Friend Function Page(ctrl As Control) As Object
        Dim f As New Form With {.ShowInTaskbar = False}
        f.Controls.Add(ctrl)
        f.Show()
        ' The form must be shown so the control's Load runs and creates the web view; the private
        ' _web field is read by reflection and CoreWebView2 is reached late-bound.
        Return Field(ctrl, "_web").CoreWebView2
    End Function

    ''' <summary>The last message of that type posted to the page.</summary>
    Friend Function Posted(page As Object, type As String) As String
        ' Matches by the substring "type":"<type>", so the posted JSON must have no spaces there;
        ' Last throws when no message matches.
        Return CType(page.PageMessages, List(Of String)).Last(Function(m) m.Contains("""type"":""" & type & """"))
    End Function

    Friend Function Field(o As Object, name As String) As Object
        ' Finds only non-public instance fields visible on the runtime type; a wrong name returns
        ' Nothing from GetField, which then fails on GetValue.
        Return o.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(o)
    End Function

    Friend Function CallShared(t As Type, name As String, ParamArray args As Object()) As Object
        Try
            Return t.GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, args)
        Catch ex As TargetInvocationException
            ' Rethrows the inner exception so tests can assert on the real exception type rather
            ' than TargetInvocationException.
            Throw ex.InnerException
        End Try
    End Function
End Module
