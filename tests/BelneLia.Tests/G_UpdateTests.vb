Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports BelneLia

Public Class G_UpdateTests
    ''' <summary>A local update server on 127.0.0.1 serving files by name and noting what was asked.</summary>
    Private Class Server
        Implements IDisposable
        ''' <summary>
        ''' Holds request paths without the leading slash, in arrival order; Serve adds to it under
        ''' SyncLock because listener callbacks run off the test thread.
        ''' </summary>
        Public ReadOnly Requests As New List(Of String)
        Public ReadOnly Url As String
        Private ReadOnly _files As Dictionary(Of String, String)
        Private ReadOnly _listener As New HttpListener()

        Public Sub New(files As Dictionary(Of String, String))
            _files = files
            ' Binding a TcpListener to port 0 makes the OS pick a free port; it is stopped again
            ' so HttpListener can take that port under the prefix.
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Url = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
            probe.Stop()
            _listener.Prefixes.Add(Url)
            _listener.Start()
            ' Only one BeginGetContext is pending at a time; Serve arms the next one.
            _listener.BeginGetContext(AddressOf Serve, Nothing)
            ' The setting still names this port after Dispose, so a later check with no server
            ' finds nothing listening there.
            MySettings.Default.UpdateBaseUrl = Url
        End Sub

        Private Sub Serve(ar As IAsyncResult)
            Dim ctx As HttpListenerContext
            Try
                ' EndGetContext throws once Dispose has closed the listener; returning here ends
                ' the chain of callbacks.
                ctx = _listener.EndGetContext(ar)
            Catch
                Return
            End Try
            ' Re-arming before writing the response lets another request be accepted while this
            ' one is served.
            _listener.BeginGetContext(AddressOf Serve, Nothing)
            Dim name = ctx.Request.Url.AbsolutePath.TrimStart("/"c)
            SyncLock Requests
                Requests.Add(name)
            End SyncLock
            Dim body As String = Nothing
            If _files.TryGetValue(name, body) Then
                Dim bytes = Text.Encoding.UTF8.GetBytes(body)
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            Else
                ' Names not in the dictionary get a 404 with an empty body.
                ctx.Response.StatusCode = 404
            End If
            ctx.Response.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _listener.Close()
        End Sub
    End Class

    ''' <summary>
    ''' The file set holds only update.json, whose JSON carries the given version; the notes contain
    ''' a blank line between two entries, written as \n escapes inside the JSON string.
    ''' </summary>
    Private Shared Function Manifest(version As String) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {
            {"update.json", "{""version"": """ & version & """, ""releaseDate"": ""01/12/2026"", ""title"": ""Bản tháng 12"", " &
                            """releaseNotes"": ""✨ Trợ lý AI nhanh hơn\n\n- Sửa lỗi in KCS"", ""mandatory"": false}"}}
    End Function

    ''' <summary>
    ''' Called anew each time because the dialog's buttons and captions change as a download moves
    ''' on.
    ''' </summary>
    Private Shared Function Buttons(f As Form) As List(Of Button)
        Return Ui.AllControls(f).OfType(Of Button)().ToList()
    End Function

    <Fact>
    Public Sub Cap_nhat_shows_a_newer_version_else_says_up_to_date_or_unreachable()
        Ui.Run(Sub()
                   ' 99.1 is expected to be above the running version, so the dialog must show
                   ' both versions, the date, the title, each note line and the remind-later
                   ' button.
                   Using server As New Server(Manifest("99.1"))
                       Host.Click("But_update")
                       Dim shown = Ui.Shown.Last()
                       Assert.StartsWith("Cập nhật AlviVex", shown)
                       For Each part In {"Đang dùng: v" & UpdateService.GetDisplayVersion(), "Bản mới: v99.1", "Ngày: 01/12/2026",
                                         "Bản tháng 12", "Trợ lý AI nhanh hơn", "Sửa lỗi in KCS", "Nhắc tôi sau"}
                           Assert.Contains(part, shown)
                       Next
                   End Using
                   ' Serving the running version itself must count as not newer.
                   Using server As New Server(Manifest(UpdateService.GetDisplayVersion()))
                       Host.Click("But_update")
                       Assert.Contains("Bạn đang dùng phiên bản mới nhất", Ui.Shown.Last())
                   End Using
                   ' Both servers are disposed, but the base URL still names the last one, so the
                   ' check cannot connect.
                   Host.Click("But_update")
                   Assert.Contains("Không thể kết nối máy chủ cập nhật", Ui.Shown.Last())
               End Sub)
    End Sub

    <Fact>
    Public Sub Versions_compare_by_parts_and_notes_split_into_lines()
        Assert.True(UpdateService.IsNewer("1.0.1", "1.0.0.0"))
        Assert.True(UpdateService.IsNewer("1.10", "1.9.9.9"))
        Assert.False(UpdateService.IsNewer("1.2", "1.2.0.0"))
        Assert.False(UpdateService.IsNewer("1.0", "1.0.0.1"))

        ' Notes split on both CRLF and LF with blank lines dropped, so a\r\n\r\nb\nc gives three
        ' lines; a missing downloadUrl reads as "", and a manifest without releaseNotes gives an
        ' empty list.
        Dim info = UpdateService.ParseManifest("{""version"": ""2.0"", ""releaseNotes"": ""a\r\n\r\nb\nc"", ""mandatory"": true, ""vstoUrl"": ""v""}")
        Assert.Equal({"a", "b", "c"}, info.ReleaseNotes)
        Assert.True(info.Mandatory)
        Assert.Equal("", info.DownloadUrl)
        Assert.Equal("v", info.VstoUrl)
        Assert.Empty(UpdateService.ParseManifest("{""version"": ""2.0""}").ReleaseNotes)
    End Sub

    <Fact>
    Public Sub Download_takes_DownloadUrl_then_VstoUrl_then_the_server_installer()
        Ui.Run(Sub()
                   Using server As New Server(New Dictionary(Of String, String) From {
                           {"Setup.exe", "setup"}, {"Other.vsto", "vsto"}, {"AlviVex.vsto", "default"}})
                       ' Each case is a (DownloadUrl, VstoUrl) pair, with an empty name leaving
                       ' that URL empty; preference runs DownloadUrl, then VstoUrl, then
                       ' AlviVex.vsto under the server base.
                       For Each c In {({"Setup.exe", "Other.vsto"}), ({"", "Other.vsto"}), ({"", ""})}
                           Dim info As New UpdateService.UpdateManifestInfo With {
                               .CurrentVersion = "1.0", .LatestVersion = "2.0", .Mandatory = True,
                               .DownloadUrl = If(c(0) = "", "", server.Url & c(0)), .VstoUrl = If(c(1) = "", "", server.Url & c(1))}
                           Using dlg As New Form_UpdateDialog(info, False)
                               dlg.Show()
                               ' With Mandatory set, the remind-later button is expected to be
                               ' hidden.
                               Assert.False(Buttons(dlg).Single(Function(b) b.Text = "Nhắc tôi sau").Visible)
                               ' Cleared just before the click so that only the download request
                               ' is counted.
                               server.Requests.Clear()
                               Buttons(dlg).Single(Function(b) b.Text.Contains("Cập nhật ngay")).PerformClick()
                               ' The download completes while messages are pumped; the loop waits
                               ' up to 10 seconds for the install caption, and the asserts below
                               ' tell whether it came.
                               Dim until = DateTime.Now.AddSeconds(10)
                               While Not Buttons(dlg).Any(Function(b) b.Text.Contains("Cài đặt")) AndAlso DateTime.Now < until
                                   Ui.Pump(50)
                               End While
                               Dim expected = If(c(0) <> "", c(0), If(c(1) <> "", c(1), "AlviVex.vsto"))
                               Assert.Equal({expected}, server.Requests)
                               Assert.True(Buttons(dlg).Any(Function(b) b.Text.Contains("Cài đặt & Khởi động lại")))
                               ' The file is expected in the temp folder's AlviVex_Update
                               ' subfolder under its served name.
                               Assert.True(File.Exists(Path.Combine(Path.GetTempPath(), "AlviVex_Update", expected)))
                               If c(1) = "" Then
                                   ' The file is no program: its start fails, is told, and Excel stays.
                                   Buttons(dlg).Single(Function(b) b.Text.Contains("Cài đặt")).PerformClick()
                                   Assert.Contains("Không thể chạy bộ cài", Ui.Shown.Last())
                                   Assert.NotEqual(0, Host.App().Workbooks.Count)
                               End If
                           End Using
                       Next
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub Remind_later_holds_silent_checks_until_its_time()
        Ui.Run(Sub()
                   Using server As New Server(Manifest("99.1"))
                       ' The dialog is built from the manifest the server serves, so no request is
                       ' made before CheckForUpdates.
                       Dim info = UpdateService.ParseManifest(Manifest("99.1")("update.json"))
                       Using dlg As New Form_UpdateDialog(info, False)
                           dlg.Show()
                           Buttons(dlg).Single(Function(b) b.Text = "Nhắc tôi sau").PerformClick()
                       End Using
                       ' Remind later puts the reminder about a day ahead; the range allows for
                       ' time that passes during the test.
                       Assert.InRange(MySettings.Default.UpdateRemindAfter, DateTime.Now.AddHours(23), DateTime.Now.AddDays(1))
                       ' A silent check before the reminder time must make no request at all.
                       UpdateService.CheckForUpdates(True)
                       Assert.Empty(server.Requests)

                       ' With the reminder moved into the past, the next silent check must fetch
                       ' update.json once and show exactly one new message.
                       UpdateService.SetRemindLaterTime(DateTime.Now.AddMinutes(-1))
                       Dim count = Ui.Shown.Count
                       UpdateService.CheckForUpdates(True)
                       Assert.Equal({"update.json"}, server.Requests)
                       Assert.StartsWith("Cập nhật AlviVex", Ui.Shown.Last())
                       Assert.Equal(count + 1, Ui.Shown.Count)
                   End Using
               End Sub)
    End Sub
End Class
