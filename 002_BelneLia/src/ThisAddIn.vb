' Runs the Excel add-in's lifetime. At startup it extracts an embedded XLL and the ExcelDna
' IntelliSense DLL into a cache folder under local application data, registers the XLL with Excel,
' and prunes old cache folders in the background. A named mutex per cache folder serializes
' extraction and cleanup across Excel processes. A lease file that stays open for the session
' keeps other processes from deleting a folder still in use. Workbook, window and NKTC sheet
' events are debounced through timers before the ribbon sheet list is refreshed or the NKTC form
' is filled.
Imports System.IO
Imports System.IO.File
Imports System.Windows.Forms
Imports System.Text
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Deployment.Application
Imports System.Security.Cryptography
Imports System.Threading
<Global.Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0)>
<Global.System.Security.Permissions.PermissionSet(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")>
Public NotInheritable Class ThisAddIn
    Inherits Global.Microsoft.Office.Tools.AddInBase

    ''' <summary>
    ''' Holds the same object as Application; it is assigned in LoadExcelDnaAddIn and passed to
    ''' XllFunctionHelper.
    ''' </summary>
    Dim app As Excel.Application
    ''' <summary>
    ''' Created lazily by ScheduleSheetListRefresh and then reused, so every refresh request shares
    ''' one debounce countdown.
    ''' </summary>
    Private _sheetListTimer As System.Windows.Forms.Timer

    Friend WithEvents CustomTaskPanes As Global.Microsoft.Office.Tools.CustomTaskPaneCollection
    Friend WithEvents VstoSmartTags As Global.Microsoft.Office.Tools.SmartTagCollection
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")>
    Friend WithEvents Application As Excel.Application

    ''' <summary>
    ''' Resolves a failed assembly load by looking for "&lt;simple name&gt;.dll" next to the
    ''' add-in's own assembly. Version and culture in args.Name are ignored. Returning Nothing lets
    ''' the normal load failure proceed, and any exception inside is swallowed the same way.
    ''' </summary>
    Private Function CurrentDomain_AssemblyResolve(ByVal sender As Object, ByVal args As System.ResolveEventArgs) As System.Reflection.Assembly
        Try
            Dim assemblyName = New System.Reflection.AssemblyName(args.Name)
            Dim dir = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            If String.IsNullOrEmpty(dir) Then Return Nothing
            Dim dllPath = Path.Combine(dir, assemblyName.Name & ".dll")
            If File.Exists(dllPath) Then Return System.Reflection.Assembly.LoadFrom(dllPath)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    'Nhúng file XLL (Hàm tự tạo trong Excel)
    Private _nktcFillTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Holds the most recent NKTC sheet to process; each schedule overwrites it, so the last event
    ''' before a tick wins.
    ''' </summary>
    Private _pendingNktcWorksheet As Worksheet
    ''' <summary>
    ''' Set during CheckAndFillNktc so that a re-entrant tick skips the fill instead of nesting it.
    ''' </summary>
    Private _nktcFillRunning As Boolean
    ''' <summary>
    ''' Stays open with read sharing after startup. While it is held, any FileShare.None open of
    ''' this folder's instance.lock fails, which is what stops CleanupInactiveXllCaches in other
    ''' processes from deleting the folder.
    ''' </summary>
    Private _xllCacheLease As FileStream

    ''' <summary>
    ''' Runs from ThisAddIn_Startup after Initialize has set Globals.ThisAddIn.Application. The
    ''' cache folder name depends on process bitness plus a hash of the add-in stamp, so a new build
    ''' or version lands in a fresh folder. Any failure is shown to the user through Helper.ThongBao
    ''' rather than thrown into Excel.
    ''' </summary>
    Private Sub LoadExcelDnaAddIn()
        Try
            Me.app = Globals.ThisAddIn.Application
            Dim cacheRoot As String
            cacheRoot = IO.Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "AlviVexXllCache")

            If Not Directory.Exists(cacheRoot) Then
                Directory.CreateDirectory(cacheRoot)
            End If

            ' A 64-bit Excel process needs the 64-bit XLL, so bitness selects both the resource
            ' and the folder prefix.
            Dim is64BitProcess As Boolean = Environment.Is64BitProcess
            Dim resourceName As String = If(is64BitProcess,
                "Class_Library_AddIn64_packed.xll",
                "Class_Library_AddIn_packed.xll")
            Dim stamp As String = GetXllCacheStamp()
            ' For example, a 64-bit process yields "x64_" plus 16 hex characters, which gives a
            ' 20-character folder name.
            Dim cacheFolderName As String = If(is64BitProcess, "x64_", "x86_") & ComputeCacheKey(stamp)
            Dim cacheFolder As String = Path.Combine(cacheRoot, cacheFolderName)
            Dim intellisensePath As String = Path.Combine(cacheFolder, "ExcelDna.IntelliSense.dll")
            Dim extractedXllPath As String = Path.Combine(cacheFolder, resourceName)
            Dim stampPath As String = Path.Combine(cacheFolder, "xll.ver")
            Dim leasePath As String = Path.Combine(cacheFolder, "instance.lock")

            ' The mutex is named after the folder, so Excel processes in the same session that use
            ' the same cache contend for it, while different versions use different mutexes.
            Using cacheMutex As New Mutex(False, GetCacheMutexName(cacheFolderName))
                Dim hasCacheMutex As Boolean = False
                Try
                    Try
                        ' This waits up to 15 seconds for another process to finish extracting; on
                        ' timeout the TimeoutException below is reported by the outer Catch.
                        hasCacheMutex = cacheMutex.WaitOne(TimeSpan.FromSeconds(15))
                    Catch ex As AbandonedMutexException
                        ' An abandoned mutex is still acquired by this thread, so the code
                        ' proceeds as the owner.
                        hasCacheMutex = True
                    End Try

                    If Not hasCacheMutex Then
                        Throw New TimeoutException("Hết thời gian chờ tạo XLL cache.")
                    End If

                    If Not Directory.Exists(cacheFolder) Then
                        Directory.CreateDirectory(cacheFolder)
                    End If

                    ' Files are rewritten only when one is missing or xll.ver differs from the
                    ' current stamp.
                    If Not FilesAreCurrent(extractedXllPath, intellisensePath, stampPath, stamp) Then
                        ' The exclusive lease blocks cleanup and other writers during the write.
                        ' If another process holds its read lease on this folder, the open throws
                        ' and the outer Catch reports it.
                        Using leaseStream = New FileStream(
                            leasePath,
                            FileMode.OpenOrCreate,
                            FileAccess.ReadWrite,
                            FileShare.None)
                            WriteXllCache(extractedXllPath, intellisensePath, stampPath, stamp, is64BitProcess)
                        End Using
                    End If

                    ' This opens with FileMode.Open, so it relies on instance.lock having been
                    ' created by the write step above or by an earlier run.
                    _xllCacheLease = New FileStream(leasePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Finally
                    ' The mutex is released only if it was acquired, because ReleaseMutex on an
                    ' unowned mutex throws.
                    If hasCacheMutex Then
                        cacheMutex.ReleaseMutex()
                    End If
                End Try
            End Using

            ' Registration happens after the mutex is released; the lease opened above still
            ' protects the folder.
            XllFunctionHelper.RegisterXll(app, extractedXllPath)
            XllFunctionHelper.RemoveShadowingUdfNames(app)
            ' Cleanup runs on the thread pool so that its per-folder mutex waits do not delay
            ' Excel startup.
            Task.Run(Sub() CleanupInactiveXllCaches(cacheRoot, cacheFolder))
        Catch ex As Exception
            Helper.ThongBao("Lỗi khởi động Add-in: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The stamp is written last. If the process stops before that point, FilesAreCurrent sees a
    ''' missing or old stamp and rewrites everything next time.
    ''' </summary>
    Private Sub WriteXllCache(
        ByVal xllPath As String,
        ByVal dllPath As String,
        ByVal stampPath As String,
        ByVal stamp As String,
        ByVal is64BitExcel As Boolean)
        Dim xllBytes As Byte() = If(is64BitExcel,
            My.Resources.Class_Library_AddIn64_packed,
            My.Resources.Class_Library_AddIn_packed)
        File.WriteAllBytes(xllPath, xllBytes)

        File.WriteAllBytes(dllPath, My.Resources.ExcelDna_IntelliSense)
        File.WriteAllText(stampPath, stamp, Encoding.UTF8)
    End Sub

    ''' <summary>
    ''' The stamp is the display version, a "|", and the add-in assembly's UTC last-write ticks. If
    ''' the assembly file is not found, the ticks part is "0". Rebuilding the add-in without a
    ''' version change still produces a new stamp.
    ''' </summary>
    Private Function GetXllCacheStamp() As String
        Dim version As String = UpdateService.GetDisplayVersion()
        Dim addInPath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
        Dim addInWriteTicks As Long = 0

        If File.Exists(addInPath) Then
            addInWriteTicks = File.GetLastWriteTimeUtc(addInPath).Ticks
        End If

        Return version & "|" & addInWriteTicks.ToString()
    End Function

    Private Function ComputeCacheKey(ByVal stamp As String) As String
        Using sha As SHA256 = SHA256.Create()
            ' The SHA-256 hex is 64 characters with dashes removed. The first 16 are kept and
            ' lower-cased, which gives 64 bits of the hash as a stable, path-safe folder key.
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(stamp))) _
                .Replace("-", "") _
                .Substring(0, 16) _
                .ToLowerInvariant()
        End Using
    End Function

    Private Function GetCacheMutexName(ByVal cacheKey As String) As String
        ' The "Local\" prefix scopes the mutex to the current session.
        Return "Local\AlviVexXllCache_" & cacheKey
    End Function

    ''' <summary>
    ''' Reports true only when all three files exist and the trimmed contents of xll.ver equal the
    ''' stamp exactly (ordinal comparison). Trim tolerates trailing whitespace or newlines.
    ''' </summary>
    Private Function FilesAreCurrent(
        ByVal xllPath As String,
        ByVal dllPath As String,
        ByVal stampPath As String,
        ByVal stamp As String) As Boolean
        If Not File.Exists(xllPath) OrElse Not File.Exists(dllPath) OrElse Not File.Exists(stampPath) Then
            Return False
        End If

        Try
            ' An unreadable stamp file counts as stale, so a read error leads to a rewrite rather
            ' than a failure.
            Return String.Equals(File.ReadAllText(stampPath).Trim(), stamp, StringComparison.Ordinal)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes sibling cache folders that were last written more than 30 days ago and are not
    ''' leased by any process. Any error skips that folder or, at the top level, ends the pass
    ''' silently.
    ''' </summary>
    Private Sub CleanupInactiveXllCaches(ByVal cacheRoot As String, ByVal currentCacheFolder As String)
        Try
            For Each folder In Directory.GetDirectories(cacheRoot)
                ' The folder this process just leased is never considered.
                If String.Equals(folder, currentCacheFolder, StringComparison.OrdinalIgnoreCase) Then Continue For

                Dim lastWriteUtc As DateTime = Directory.GetLastWriteTimeUtc(folder)
                ' For example, a folder last written 10 days ago is kept, and one written 45 days
                ' ago goes on to the lock checks.
                If lastWriteUtc > DateTime.UtcNow.AddDays(-30) Then Continue For

                Dim cacheFolderName As String = Path.GetFileName(folder)
                Dim leasePath As String = Path.Combine(folder, "instance.lock")
                ' This uses the same mutex name LoadExcelDnaAddIn uses for that folder, so cleanup
                ' cannot run while another process is extracting into it.
                Using cacheMutex As New Mutex(False, GetCacheMutexName(cacheFolderName))
                    Dim hasCacheMutex As Boolean = False
                    Try
                        Try
                            hasCacheMutex = cacheMutex.WaitOne(TimeSpan.FromSeconds(2))
                        Catch ex As AbandonedMutexException
                            hasCacheMutex = True
                        End Try
                        ' A short 2-second wait suffices; a busy folder is simply left for a later
                        ' run. Continue For still passes through the Finally below.
                        If Not hasCacheMutex Then Continue For

                        ' The lease is opened and closed at once purely as a probe. If any process
                        ' holds instance.lock, this throws IOException and the folder is skipped.
                        Using leaseStream As New FileStream(
                            leasePath,
                            FileMode.OpenOrCreate,
                            FileAccess.ReadWrite,
                            FileShare.None)
                        End Using

                        ' Deletion happens while the mutex is still held, so no process can start
                        ' extracting into this folder at the same time.
                        Directory.Delete(folder, True)
                    Catch ex As IOException
                    Catch ex As UnauthorizedAccessException
                    Finally
                        If hasCacheMutex Then cacheMutex.ReleaseMutex()
                    End Try
                End Using
            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Application_WorkbookOpen(ByVal Wb As Workbook) Handles Application.WorkbookOpen
        ' The shadowing-name removal runs per workbook here, in addition to the application-wide
        ' call made at startup.
        XllFunctionHelper.RemoveShadowingUdfNames(Wb)
        ScheduleSheetListRefresh()
    End Sub

    Private Sub Application_WindowActivate(ByVal Wb As Microsoft.Office.Interop.Excel.Workbook, ByVal Wn As Microsoft.Office.Interop.Excel.Window) Handles Application.WindowActivate
        ScheduleSheetListRefresh()
    End Sub

    ''' <summary>
    ''' Debounces refresh requests. Stop followed by Start restarts the 200 ms countdown, so five
    ''' activations within 150 ms produce one refresh, 200 ms after the last one.
    ''' </summary>
    Private Sub ScheduleSheetListRefresh()
        If _sheetListTimer Is Nothing Then
            _sheetListTimer = New System.Windows.Forms.Timer With {.Interval = 200}
            AddHandler _sheetListTimer.Tick, AddressOf SheetListTimer_Tick
        End If

        _sheetListTimer.Stop()
        _sheetListTimer.Start()
    End Sub

    Private Sub SheetListTimer_Tick(sender As Object, e As EventArgs)
        ' The timer is stopped first so that each debounced burst fires exactly once.
        If _sheetListTimer IsNot Nothing Then _sheetListTimer.Stop()

        Try
            ' Failures from the ribbon (for example, while it is not yet loaded) are ignored so
            ' that event handling keeps working.
            Globals.Ribbons.Ribbon1.RefreshSheetList(False)
        Catch ex As Exception
        End Try
    End Sub

    'Tự động điền NKTC khi Ô N4 thay đổi (tính toán hoặc nhập tay)
    Private _lastNktcDate As Double = 0

    Private Sub Application_SheetCalculate(ByVal sh As Object) Handles Application.SheetCalculate
        Try
            Dim ws = TryCast(sh, Worksheet)
            ' Recalculation of any sheet not named exactly "NKTC" is ignored.
            If ws Is Nothing OrElse ws.Name <> "NKTC" Then Return
            ScheduleNktcFill(ws)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A 250 ms debounce shared by the SheetCalculate and SheetChange paths: a burst of
    ''' recalculations and edits collapses into one fill against the last sheet recorded.
    ''' </summary>
    Private Sub ScheduleNktcFill(ByVal ws As Worksheet)
        _pendingNktcWorksheet = ws

        If _nktcFillTimer Is Nothing Then
            _nktcFillTimer = New System.Windows.Forms.Timer With {.Interval = 250}
            AddHandler _nktcFillTimer.Tick, AddressOf NktcFillTimer_Tick
        End If

        _nktcFillTimer.Stop()
        _nktcFillTimer.Start()
    End Sub

    ''' <summary>
    ''' Runs on the UI thread, because this is a Windows Forms timer. A tick that arrives during a
    ''' fill returns early and leaves the pending sheet in place until the next schedule.
    ''' </summary>
    Private Sub NktcFillTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        _nktcFillTimer.Stop()
        If _nktcFillRunning Then Return

        Dim ws As Worksheet = _pendingNktcWorksheet
        ' The pending sheet is cleared before the fill, so a schedule made during the fill records
        ' a fresh request.
        _pendingNktcWorksheet = Nothing
        If ws Is Nothing Then Return

        _nktcFillRunning = True
        Try
            CheckAndFillNktc(ws)
        Catch
        Finally
            _nktcFillRunning = False
        End Try
    End Sub

    ''' <summary>
    ''' Fills the form only when N4 holds a number that differs from _lastNktcDate. That comparison
    ''' prevents recalculation caused by the fill itself from triggering an endless refill. Because
    ''' _lastNktcDate starts at 0, an initial value of 0 is treated as unchanged.
    ''' </summary>
    Private Sub CheckAndFillNktc(ByVal ws As Worksheet)
        Dim dVal = ws.Range("N4").Value2
        ' Value2 returns dates as plain OLE Automation numbers, so blanks, errors and text are
        ' rejected here.
        If dVal IsNot Nothing AndAlso Not IsDBNull(dVal) AndAlso IsNumeric(dVal) Then
            Dim numVal As Double = CDbl(dVal)
            ' The raw value is compared, so a change only in the time fraction still counts as
            ' new, even though targetDate is truncated to the day.
            If numVal <> _lastNktcDate Then
                _lastNktcDate = numVal
                Dim targetDate As Date
                Try
                    ' FromOADate throws for values outside its range; such input is dropped after
                    ' _lastNktcDate has already been updated.
                    targetDate = Date.FromOADate(numVal).Date
                Catch
                    Return
                End Try
                ' Small serial numbers are excluded; for example, 1 converts to a year before 2000
                ' and is skipped.
                If targetDate.Year >= 2000 Then
                    NhatKyThiCongHelper.FillNktcFormForDate(Application, ws, targetDate)
                End If
            End If
        End If
    End Sub

    Private Sub Application_SheetChange(ByVal sh As Object, ByVal target As Microsoft.Office.Interop.Excel.Range) Handles Application.SheetChange
        Try
            Dim ws = TryCast(sh, Worksheet)
            If ws Is Nothing OrElse ws.Name <> "NKTC" Then Return
            Dim cellN4 As Microsoft.Office.Interop.Excel.Range = ws.Range("N4")
            ' Edits that do not touch N4 are ignored; pasting a range that includes N4 still
            ' qualifies.
            If Application.Intersect(target, cellN4) Is Nothing Then Return
            ScheduleNktcFill(ws)
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' The resolve handler is attached before the XLL is loaded, so assemblies the add-in needs
    ''' during load can be found in its own folder.
    ''' </summary>
    Private Sub ThisAddIn_Startup() Handles Me.Startup
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf CurrentDomain_AssemblyResolve
        LoadExcelDnaAddIn()
        ' Scheduled after the XLL load attempt, which reports its own errors and does not throw.
        CopilotHost.SchedulePrewarm()
    End Sub
    ''' <summary>
    ''' Mirrors the startup call; CopilotHost.Shutdown runs when Excel unloads the add-in.
    ''' </summary>
    Private Sub ThisAddIn_Shutdown() Handles Me.Shutdown
        CopilotHost.Shutdown()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub New(ByVal factory As Global.Microsoft.Office.Tools.Excel.ApplicationFactory, ByVal serviceProvider As Global.System.IServiceProvider)
        ' The factory is stored globally because InitializeControls later uses Globals.Factory to
        ' build the collections.
        MyBase.New(factory, serviceProvider, "AddIn", "ThisAddIn")
        Globals.Factory = factory
    End Sub

    ''' <summary>
    ''' Runs before Startup. It binds Application to Excel and publishes this instance through
    ''' Globals.ThisAddIn, both of which LoadExcelDnaAddIn and the event handlers rely on.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        Me.Application = Me.GetHostItem(Of Excel.Application)(GetType(Excel.Application), "Application")
        Globals.ThisAddIn = Me
        Global.System.Windows.Forms.Application.EnableVisualStyles()
        Me.InitializeCachedData()
        Me.InitializeControls()
        Me.InitializeComponents()
        Me.InitializeData()
    End Sub

    ''' <summary>
    ''' Raises Startup, which runs ThisAddIn_Startup once initialization is complete.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub FinishInitialization()
        Me.OnStartup()
    End Sub

    ''' <summary>
    ''' Begin and end initialization bracket data binding; BindToData is empty here.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub InitializeDataBindings()
        Me.BeginInitialization()
        Me.BindToData()
        Me.EndInitialization()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeCachedData()
        ' Cached data is filled only when a data host exists and its cache is initialized.
        If (Not (Me.DataHost) Is Nothing) AndAlso Me.DataHost.IsCacheInitialized Then
            Me.DataHost.FillCachedData(Me)
        End If
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub BindToData()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Sub StartCaching(ByVal MemberName As String)
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

    ''' <summary>
    ''' BeginInitialization and EndInitialization pair up, and the End calls run in reverse order of
    ''' the Begin calls.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub BeginInitialization()
        Me.BeginInit()
        Me.CustomTaskPanes.BeginInit()
        Me.VstoSmartTags.BeginInit()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub EndInitialization()
        Me.VstoSmartTags.EndInit()
        Me.CustomTaskPanes.EndInit()
        Me.EndInit()
    End Sub

    ''' <summary>
    ''' Both collections are built from the factory saved in the constructor, with this add-in as
    ''' owner.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeControls()
        Me.CustomTaskPanes = Globals.Factory.CreateCustomTaskPaneCollection(Nothing, Nothing, "CustomTaskPanes", "CustomTaskPanes", Me)
        Me.VstoSmartTags = Globals.Factory.CreateSmartTagCollection(Nothing, Nothing, "VstoSmartTags", "VstoSmartTags", Me)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Private Sub InitializeComponents()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function

    ''' <summary>
    ''' Disposes the collections in reverse order of their creation before the base shutdown runs.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "17.0.0.0")>
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)>
    Protected Overrides Sub OnShutdown()
        CType(Me.VstoSmartTags, Global.System.IDisposable).Dispose()
        CType(Me.CustomTaskPanes, Global.System.IDisposable).Dispose()
        MyBase.OnShutdown()
    End Sub

End Class
