' The start program (stand-in for Excel and the VSTO loader): starts Excel's object model, the add-in, and the window.
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Office.Tools

Module Program
    ''' <summary>ExcelHost [workbook.xlsx ...]: loads BelneLia.dll (beside the exe) as VSTO does, then opens the workbooks (or a new one).</summary>
    <STAThread>
    Sub Main(args As String())
        Application.EnableVisualStyles()
        Dim app As New Microsoft.Office.Interop.Excel.Application()
        ' As in Excel: add-ins start first, then the workbooks open (raising WorkbookOpen).
        Dim loader = AddInLoader.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BelneLia.dll"), app)
        Dim form As New HostForm(app, loader)
        For Each a In args
            Try
                app.Workbooks.Open(a)
            Catch ex As Exception
                MessageBox.Show(a & ": " & ex.Message, "ExcelHost")
            End Try
        Next
        If args.Length = 0 Then app.Workbooks.Add()
        Application.Run(form)
    End Sub
End Module
