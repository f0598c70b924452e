Imports System.IO
Imports System.Reflection
Imports Microsoft.Office.Tools.Ribbon

Public Class B_StartupTests
    <Fact>
    Public Sub Startup_registers_the_xll_and_locks_the_ribbon()
        ' VND is a worksheet function, so B1 only shows the spelled-out amount for 1234 if startup
        ' has made it callable. The info and update buttons are expected enabled, while the
        ' sheet-hiding and text-case buttons start disabled.
        Ui.Run(Sub()
                   Dim wb = Host.NewBook(New Object() {1234})
                   Dim ws As Excel.Worksheet = wb.Worksheets(1)
                   ws.Range("B1").Formula = "=VND(A1)"
                   Assert.Equal("Một nghìn, hai trăm ba mươi bốn đồng", ws.Range("B1").Value)
                   Assert.True(Host.Control(Of RibbonButton)("But_Info").Enabled)
                   Assert.True(Host.Control(Of RibbonButton)("But_update").Enabled)
                   Assert.False(Host.Control(Of RibbonButton)("ButSh_Hide").Enabled)
                   Assert.False(Host.Control(Of RibbonButton)("ButTxt_Up").Enabled)
                   Assert.NotNull(Host.Control(Of RibbonButton)("Button1").Image)
               End Sub)
    End Sub

    <Fact>
    Public Sub Opening_a_workbook_removes_names_that_shadow_the_functions()
        Ui.Run(Sub()
                   ' A fresh GUID in the file name keeps each run from reopening a workbook saved
                   ' by an earlier run.
                   Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "shadow_" & Guid.NewGuid().ToString("N") & ".xlsx")
                   Dim wb = Host.NewBook(New Object() {5})
                   ' VND refers to a cell but has a worksheet function's name. SUMCOLOR's
                   ' definition is a quoted path string. Other is an ordinary name. Only VND is
                   ' expected to be missing after reopening.
                   wb.Names.Add("VND", "=Sheet1!$A$1")
                   wb.Names.Add("SUMCOLOR", "=""C:\addins\x.xll""")
                   wb.Names.Add("Other", "=Sheet1!$A$1")
                   wb.SaveAs(path)
                   wb.Close()
                   ' Names are read from the reopened book, not from wb, because the removal is
                   ' expected to happen when the saved file is opened.
                   Dim reopened = Host.App().Workbooks.Open(path)
                   Dim names = reopened.Names.Cast(Of Excel.Name)().Select(Function(n) n.Name).ToList()
                   Assert.DoesNotContain("VND", names)
                   Assert.Contains("SUMCOLOR", names)
                   Assert.Contains("Other", names)
               End Sub)
    End Sub

    <Fact>
    Public Sub Xll_cache_is_stamped_and_cleanup_keeps_recent_and_leased_folders()
        Ui.Run(Sub()
                   ' Host.App() is called first so that the running instance's cache folder exists
                   ' before the root is searched.
                   Host.App()
                   Dim root = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "AlviVexXllCache")
                   ' The current cache is the one folder whose instance.lock is held by another
                   ' handle, which IsLeased detects. Single throws if none or several folders
                   ' qualify.
                   Dim current = Directory.GetDirectories(root).Single(Function(d) File.Exists(IO.Path.Combine(d, "instance.lock")) AndAlso IsLeased(d))
                   ' Only the prefix up to and including the pipe is compared: the display
                   ' version, then "|". Whatever follows the pipe in xll.ver is not checked here.
                   Assert.Equal(BelneLia.UpdateService.GetDisplayVersion() & "|", File.ReadAllText(IO.Path.Combine(current, "xll.ver")).Substring(0, BelneLia.UpdateService.GetDisplayVersion().Length + 1))

                   ' Ages in days are 40 for old and leased and 5 for recent. Cleanup is expected
                   ' to remove only old: recent is kept by age, leased by its held lock, and
                   ' current because it is passed as the folder to keep.
                   Dim old = MakeFolder(root, "x64_old", 40)
                   Dim recent = MakeFolder(root, "x64_recent", 5)
                   Dim leased = MakeFolder(root, "x64_leased", 40)
                   ' Opening instance.lock with FileShare.Read holds a lease for the whole cleanup
                   ' call. The folder's write time is set back afterwards because creating the
                   ' lock file inside it updates that time.
                   Using lease As New FileStream(IO.Path.Combine(leased, "instance.lock"), FileMode.OpenOrCreate, FileAccess.Read, FileShare.Read)
                       Directory.SetLastWriteTimeUtc(leased, DateTime.UtcNow.AddDays(-40))
                       Dim addIn = Globals_ThisAddIn()
                       ' CleanupInactiveXllCaches is a non-public instance method, so it is
                       ' invoked by reflection with the cache root and the folder that must
                       ' survive.
                       addIn.GetType().GetMethod("CleanupInactiveXllCaches", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(addIn, New Object() {root, current})
                   End Using
                   Assert.False(Directory.Exists(old))
                   Assert.True(Directory.Exists(recent), "recent")
                   Assert.True(Directory.Exists(leased), "leased")
                   Assert.True(Directory.Exists(current), "current")
                   ' The two folders that survived are removed by hand. old is already gone.
                   Directory.Delete(recent, True)
                   Directory.Delete(leased, True)

                   ' A stamp that differs, or a missing file, makes the cache be written again.
                   Dim filesAreCurrent = GetType(BelneLia.ThisAddIn).GetMethod("FilesAreCurrent", BindingFlags.NonPublic Or BindingFlags.Instance)
                   Dim xll = Directory.GetFiles(current, "*.xll").Single()
                   Dim dll = IO.Path.Combine(current, "ExcelDna.IntelliSense.dll")
                   Dim stampPath = IO.Path.Combine(current, "xll.ver")
                   Dim stamp = File.ReadAllText(stampPath)
                   ' Writing the stamp with an extra trailing CRLF must still count as current, so
                   ' the comparison tolerates a trailing line break.
                   File.WriteAllText(stampPath, stamp & vbCrLf)
                   Assert.True(CBool(filesAreCurrent.Invoke(Globals_ThisAddIn(), New Object() {xll, dll, stampPath, stamp})))
                   ' The file is restored to the exact stamp so that each of the next two calls
                   ' changes only one input: first the expected stamp, then the xll path.
                   File.WriteAllText(stampPath, stamp)
                   Assert.False(CBool(filesAreCurrent.Invoke(Globals_ThisAddIn(), New Object() {xll, dll, stampPath, stamp & "x"})))
                   Assert.False(CBool(filesAreCurrent.Invoke(Globals_ThisAddIn(), New Object() {xll & ".gone", dll, stampPath, stamp})))
               End Sub)
    End Sub

    <Fact>
    Public Sub Sheet_list_follows_the_active_workbook_and_Chuyen_switches_sheet()
        Ui.Run(Sub()
                   Dim wb = Host.NewBook()
                   CType(wb.Worksheets(1), Excel.Worksheet).Name = "Đầu"
                   Dim hidden As Excel.Worksheet = wb.Worksheets.Add(After:=wb.Worksheets(1))
                   hidden.Name = "Ẩn"
                   hidden.Visible = Excel.XlSheetVisibility.xlSheetHidden
                   Dim last As Excel.Worksheet = wb.Worksheets.Add(After:=wb.Worksheets(2))
                   last.Name = "Cuối"
                   CType(wb.Worksheets(1), Excel.Worksheet).Activate()
                   wb.Activate()
                   ' Pumping messages lets the add-in handle the sheet and workbook activation and
                   ' refill the combo box before it is read.
                   Ui.Pump(500)
                   Dim combo = Host.Control(Of RibbonComboBox)("ComboBoxSheets")
                   ' The hidden middle sheet is left out, so the list holds the visible sheets in
                   ' tab order. The combo text shows the active sheet.
                   Assert.Equal({"Đầu", "Cuối"}, combo.Items.Select(Function(i) i.Label).ToArray())
                   Assert.Equal("Đầu", combo.Text)

                   ' Typing a sheet name into the combo and clicking Button1 is what switches
                   ' sheets. The active sheet's name confirms the switch.
                   combo.Text = "Cuối"
                   Host.Click("Button1")
                   Assert.Equal("Cuối", CType(Host.App().ActiveSheet, Excel.Worksheet).Name)
               End Sub)
    End Sub

    <Fact>
    Public Sub Helper_rules()
        Dim dt As Date
        ' The serial 45292 converts to 1 January 2024. Text is read day first, so "31/12/2024" is
        ' 31 December.
        Assert.True(BelneLia.Helper.TryCoerceExcelDate(45292.0, dt))
        Assert.Equal(New Date(2024, 1, 1), dt)
        Assert.True(BelneLia.Helper.TryCoerceExcelDate("31/12/2024", dt))
        Assert.Equal(New Date(2024, 12, 31), dt)
        ' A zero serial and text that is not a date both make TryCoerceExcelDate return False.
        Assert.False(BelneLia.Helper.TryCoerceExcelDate(0.0, dt))
        Assert.False(BelneLia.Helper.TryCoerceExcelDate("không phải ngày", dt))

        ' A single value is wrapped into a 1-by-1 array indexed from 1. A zero-based 2-by-2 array
        ' comes back with lower bound 1, so the source's last element 4 sits at (2,2).
        Dim wrapped = BelneLia.Helper.ToExcel2DArray("=A1", 1, 1)
        Assert.Equal("=A1", wrapped.GetValue(1, 1))
        Dim copied = BelneLia.Helper.ToExcel2DArray(New Object(,) {{1, 2}, {3, 4}}, 2, 2)
        Assert.Equal(1, copied.GetLowerBound(0))
        Assert.Equal(4, copied.GetValue(2, 2))
        copied.SetValue("x", 1, 1)
    End Sub

    ''' <summary>
    ''' The lock file is opened with FileShare.None. An IOException means another handle holds it,
    ''' so the folder counts as leased. A missing file also raises an IOException, which is why
    ''' callers check File.Exists first.
    ''' </summary>
    Private Shared Function IsLeased(folder As String) As Boolean
        Try
            Using New FileStream(IO.Path.Combine(folder, "instance.lock"), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            End Using
            Return False
        Catch ex As IOException
            Return True
        End Try
    End Function

    ''' <summary>
    ''' The folder's last write time is moved back by daysOld days, so a folder of any age can be
    ''' made without waiting.
    ''' </summary>
    Private Shared Function MakeFolder(root As String, name As String, daysOld As Integer) As String
        Dim folder = IO.Path.Combine(root, name)
        Directory.CreateDirectory(folder)
        Directory.SetLastWriteTimeUtc(folder, DateTime.UtcNow.AddDays(-daysOld))
        Return folder
    End Function

    ''' <summary>
    ''' Globals is not public, so its static non-public ThisAddIn property is read by reflection.
    ''' Host.App() runs first so that the host is up before the property is read.
    ''' </summary>
    Private Shared Function Globals_ThisAddIn() As Object
        Host.App()
        Return GetType(BelneLia.ThisAddIn).Assembly.GetType("BelneLia.Globals").GetProperty("ThisAddIn", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
    End Function
End Class
