Imports System.Deployment.Application
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

''' <summary>
''' Version and update checks for the add-in.
''' </summary>
Public NotInheritable Class UpdateService

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The add-in's version, as the assembly carries it.
    ''' </summary>
    Public Shared Function GetDisplayVersion() As String
        Return GetType(UpdateService).Assembly.GetName().Version.ToString()
    End Function

    ''' <summary>
    ''' What the update manifest (update.json on the update server) tells, beside the running version.
    ''' </summary>
    Public Class UpdateManifestInfo
        Public Property CurrentVersion As String
        Public Property LatestVersion As String
        Public Property ReleaseDate As String
        Public Property Title As String
        Public Property ReleaseNotes As List(Of String)
        Public Property Mandatory As Boolean
        Public Property DownloadUrl As String
        Public Property VstoUrl As String
    End Class

    ''' <summary>
    ''' Reads the manifest from the update server and shows the update dialog when it names a newer
    ''' version. Silent checks say nothing when up to date or unreachable, and wait for the remind time.
    ''' </summary>
    Public Shared Sub CheckForUpdates(silent As Boolean)
        If silent AndAlso DateTime.Now < My.Settings.UpdateRemindAfter Then Return
        Dim info As UpdateManifestInfo
        Try
            Using client As New WebClient With {.Encoding = Encoding.UTF8}
                info = ParseManifest(client.DownloadString(GetUpdateBaseUrl() & "update.json"))
            End Using
        Catch ex As Exception
            If Not silent Then MessageBox.Show("Không thể kết nối máy chủ cập nhật: " & ex.Message, "Cập nhật", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        If IsNewer(info.LatestVersion, info.CurrentVersion) Then
            ' ApplicationDeployment.IsNetworkDeployed asks the same of the activation context; the
            ' ClickOnce type itself is only touched on the ClickOnce path.
            Using dlg As New Form_UpdateDialog(info, AppDomain.CurrentDomain.ActivationContext IsNot Nothing)
                dlg.ShowDialog()
            End Using
        ElseIf Not silent Then
            MessageBox.Show("Bạn đang dùng phiên bản mới nhất (v" & info.CurrentVersion & ").", "Cập nhật", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' The manifest is JSON: version, releaseDate, title, releaseNotes (one note a line),
    ''' mandatory, downloadUrl, vstoUrl.
    ''' </summary>
    Friend Shared Function ParseManifest(json As String) As UpdateManifestInfo
        Dim m = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(json)
        Dim text = Function(key As String) If(m.ContainsKey(key) AndAlso m(key) IsNot Nothing, CStr(m(key)), "")
        Return New UpdateManifestInfo With {
            .CurrentVersion = GetDisplayVersion(),
            .LatestVersion = text("version"),
            .ReleaseDate = text("releaseDate"),
            .Title = text("title"),
            .ReleaseNotes = text("releaseNotes").Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).ToList(),
            .Mandatory = m.ContainsKey("mandatory") AndAlso CBool(m("mandatory")),
            .DownloadUrl = text("downloadUrl"),
            .VstoUrl = text("vstoUrl")}
    End Function

    ''' <summary>
    ''' True when latest is a higher version than current; missing parts count as 0 ("1.2" = "1.2.0.0").
    ''' </summary>
    Friend Shared Function IsNewer(latest As String, current As String) As Boolean
        Dim full = Function(v As String) Version.Parse(v & String.Concat(Enumerable.Repeat(".0", 3 - v.Count(Function(c) c = "."c))))
        Return full(latest) > full(current)
    End Function

    Public Shared Sub SetRemindLaterTime(time As DateTime)
        My.Settings.UpdateRemindAfter = time
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' The update server's address from the UpdateBaseUrl setting, ending in "/".
    ''' </summary>
    Public Shared Function GetUpdateBaseUrl() As String
        Return My.Settings.UpdateBaseUrl.TrimEnd("/"c) & "/"
    End Function

    ''' <summary>
    ''' The installer the server keeps for a manifest naming no download.
    ''' </summary>
    Public Shared Function GetVstoInstallUrl() As String
        Return GetUpdateBaseUrl() & "AlviVex.vsto"
    End Function

    ''' <summary>
    ''' Downloads the ClickOnce update of a network-deployed add-in; the new version runs after a restart.
    ''' </summary>
    Public Shared Sub DownloadClickOnceUpdateAsync(progress As Action(Of Integer, Long, Long), completed As Action(Of Boolean, String))
        Dim deployment = ApplicationDeployment.CurrentDeployment
        AddHandler deployment.UpdateProgressChanged, Sub(s, e) progress(e.ProgressPercentage, e.BytesCompleted, e.BytesTotal)
        AddHandler deployment.UpdateCompleted,
            Sub(s, e) completed(e.Error Is Nothing AndAlso Not e.Cancelled, If(e.Error Is Nothing, "Đã hủy cập nhật.", e.Error.Message))
        deployment.UpdateAsync()
    End Sub

    ''' <summary>
    ''' Starts the downloaded installer, then restarts Excel; an installer that can't start (refused
    ''' elevation, not a program) is told and Excel stays.
    ''' </summary>
    Public Shared Sub ExecuteInstallerAndRestartExcel(installerPath As String)
        Try
            Process.Start(New ProcessStartInfo(installerPath) With {.UseShellExecute = True})
        Catch ex As ComponentModel.Win32Exception
            MessageBox.Show("Không thể chạy bộ cài: " & ex.Message, "Cập nhật", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        RestartExcelApplication()
    End Sub

    ''' <summary>
    ''' Saves the workbooks that have a file, starts Excel again on them and quits this Excel.
    ''' </summary>
    Public Shared Sub RestartExcelApplication()
        Dim app As Excel.Application = Globals.ThisAddIn.Application
        Dim files As New List(Of String)
        For Each wb As Excel.Workbook In app.Workbooks
            If wb.Path <> "" Then
                wb.Save()
                files.Add("""" & wb.FullName & """")
            End If
        Next
        Process.Start(Environment.GetCommandLineArgs()(0), String.Join(" ", files))
        app.Quit()
    End Sub
End Class
