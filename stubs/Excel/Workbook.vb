' Stand-in for Excel's Workbook; its cells, names and styles live in a ClosedXML workbook.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Workbook
        ''' <summary>The ClosedXML workbook that holds this workbook's content.</summary>
        Public ReadOnly Property Xl As XLWorkbook
        Public ReadOnly Property Application As Application
        Public Property FullName As String
        Public ReadOnly Property Worksheets As Sheets
        Public ReadOnly Property Windows As Windows
        Public ReadOnly Property Names As Names
        Friend _active As Worksheet
        Private ReadOnly _sheets As New Dictionary(Of IXLWorksheet, Worksheet)

        Friend Sub New(app As Application, x As XLWorkbook, fullName As String)
            Application = app
            Xl = x
            Me.FullName = fullName
            Worksheets = New Sheets(Me)
            Windows = New Windows(Me)
            Names = New Names(Me, Nothing)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return IO.Path.GetFileName(FullName)
            End Get
        End Property

        Public ReadOnly Property Path As String
            Get
                Return If(IO.Path.GetDirectoryName(FullName), "")
            End Get
        End Property

        Public ReadOnly Property Parent As Object
            Get
                Return Application
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return Worksheets
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                If _active Is Nothing OrElse Not _sheets.ContainsValue(_active) Then _active = Wrap(Xl.Worksheets.First())
                Return _active
            End Get
        End Property

        Public Sub Activate()
            Application.OnWorkbookActivate(Me)
        End Sub

        Public Sub Save()
            SaveXl(FullName)
        End Sub

        Public Sub SaveAs(Filename As Object, ParamArray Rest() As Object)
            ' Arguments after Filename, such as FileFormat or Password, are ignored here, whereas
            ' Excel applies them.
            SaveXl(IO.Path.GetFullPath(CStr(Filename)))
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing)
            If Application.OnBeforeClose(Me) Then Return
            ' A Filename saves even when SaveChanges is False, and an omitted SaveChanges drops
            ' changes without asking, whereas Excel does not save on False and prompts the user
            ' when SaveChanges is omitted.
            If TypeOf Filename Is String Then SaveAs(Filename) Else If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) Then Save()
            Application.Workbooks.Remove(Me)
        End Sub

        Public Sub Calculate()
            Try
                Xl.RecalculateAllFormulas()
            Catch
            End Try
            For Each ws In Xl.Worksheets.ToList()
                Wrap(ws).Calculate()
            Next
        End Sub

        ''' <summary>One Worksheet object per ClosedXML sheet, so identity holds as in Excel.</summary>
        Friend Function Wrap(x As IXLWorksheet) As Worksheet
            Dim ws As Worksheet = Nothing
            If Not _sheets.TryGetValue(x, ws) Then
                ws = New Worksheet(Me, x)
                _sheets(x) = ws
            End If
            Return ws
        End Function

        Friend Sub Forget(ws As Worksheet)
            _sheets.Remove(ws.Xl)
        End Sub

        ''' <summary>Resolves "Sheet1!A1", "'[Book.xlsx]My Sheet'!A1:B2", a defined name or an address on sheet ws.</summary>
        Friend Function Resolve(text As String, ws As Worksheet) As Range
            text = text.Trim().TrimStart("="c)
            Dim bang = text.LastIndexOf("!"c)
            If bang > 0 Then
                Dim sn = text.Substring(0, bang).Trim("'"c)
                If sn.Contains("]") Then sn = sn.Substring(sn.IndexOf("]"c) + 1)
                Dim x As IXLWorksheet = Nothing
                If Not Xl.TryGetWorksheet(sn, x) Then Throw Application.BadRef()
                Return Wrap(x).ParseRange(text.Substring(bang + 1))
            End If
            Dim dn As IXLDefinedName = Nothing
            If (ws IsNot Nothing AndAlso ws.Xl.DefinedNames.TryGetValue(text, dn)) OrElse Xl.DefinedNames.TryGetValue(text, dn) Then
                Return Resolve(dn.RefersTo, ws)
            End If
            If ws Is Nothing Then Throw Application.BadRef()
            Return ws.ParseRange(text)
        End Function
    End Class
End Namespace
