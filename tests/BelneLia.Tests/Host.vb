Imports Microsoft.Office.Tools.Ribbon

''' <summary>
''' Starts Excel's stand-in with the add-in once per test run, as the start program does, and
''' reaches the ribbon's controls by name. Use it inside Ui.Run.
''' </summary>
Public Module Host
    Private _app As Excel.Application
    Private _loader As Microsoft.Office.Tools.AddInLoader

    Public Function App() As Excel.Application
        If _app Is Nothing Then
            _app = New Excel.Application()
            _app.Workbooks.Add()
            _loader = Microsoft.Office.Tools.AddInLoader.Start(GetType(BelneLia.ThisAddIn).Assembly, _app)
        End If
        Return _app
    End Function

    Public Function Ribbon() As BelneLia.Main
        App()
        Return CType(_loader.Ribbons(0), BelneLia.Main)
    End Function

    ''' <summary>A new workbook, active, whose first sheet holds rows (a row per array).</summary>
    Public Function NewBook(ParamArray rows As Object()()) As Excel.Workbook
        Dim wb As Excel.Workbook = App().Workbooks.Add()
        Dim ws As Excel.Worksheet = wb.Worksheets(1)
        For r As Integer = 0 To rows.Length - 1
            For c As Integer = 0 To rows(r).Length - 1
                If rows(r)(c) IsNot Nothing Then ws.Cells(r + 1, c + 1).Value = rows(r)(c)
            Next
        Next
        wb.Activate()
        Return wb
    End Function

    ''' <summary>The ribbon control of that name, searched through tabs, groups, menus and split buttons.</summary>
    Public Function Control(Of T As RibbonControl)(name As String) As T
        For Each ribbonTab In Ribbon().Tabs
            For Each g In ribbonTab.Groups
                Dim found = Find(g.Items, name)
                If found IsNot Nothing Then Return CType(found, T)
            Next
        Next
        Throw New ArgumentException("No ribbon control " & name)
    End Function

    Private Function Find(items As IEnumerable(Of RibbonControl), name As String) As RibbonControl
        For Each item In items
            If item.Name = name Then Return item
            Dim inner As IEnumerable(Of RibbonControl) = Nothing
            If TypeOf item Is RibbonMenu Then inner = CType(item, RibbonMenu).Items
            If TypeOf item Is RibbonSplitButton Then inner = CType(item, RibbonSplitButton).Items
            If inner IsNot Nothing Then
                Dim found = Find(inner, name)
                If found IsNot Nothing Then Return found
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>Raises a ribbon control's Click as a click does, whether or not the licence lock disabled it.</summary>
    Public Sub Click(name As String)
        Dim ctrl = Control(Of RibbonControl)(name)
        Dim handlers = CType(ctrl.GetType().GetField("ClickEvent", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(ctrl), [Delegate])
        handlers?.DynamicInvoke(ctrl, New RibbonControlEventArgs(ctrl))
    End Sub
End Module
