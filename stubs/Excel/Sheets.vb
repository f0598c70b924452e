' Stand-in for Excel's Sheets / Worksheets collection of a workbook.
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Sheets
        Implements IEnumerable

        Public ReadOnly Property Parent As Workbook

        Friend Sub New(wb As Workbook)
            Parent = wb
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return Parent.Application
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Parent.Xl.Worksheets.Count
            End Get
        End Property

        ''' <summary>By 1-based index or by sheet name; typed Object as in Excel's interop.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                If TypeOf Index Is Array Then Return New Sheets(Parent) With {.Group = CType(Index, Array).Cast(Of Object)().Select(Function(n) CType(Item(n), Worksheet)).ToList()}
                If TypeOf Index Is String Then
                    Dim x As ClosedXML.Excel.IXLWorksheet = Nothing
                    If Not Parent.Xl.TryGetWorksheet(CStr(Index), x) Then Throw Application.BadRef()
                    Return Parent.Wrap(x)
                End If
                Return Parent.Wrap(Parent.Xl.Worksheet(CInt(Index)))
            End Get
        End Property

        ''' <summary>Adds "SheetN" before or after a sheet (default: before the active one), and activates it.</summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing, Optional Count As Object = Nothing, Optional Type As Object = Nothing) As Object
            ' Count and Type are ignored, so one worksheet is added each time, whereas Excel adds
            ' Count sheets.
            Dim n = Me.Count + 1
            While Parent.Xl.Worksheets.Contains("Sheet" & n)
                n += 1
            End While
            Dim pos As Integer
            If TypeOf After Is Worksheet Then
                pos = CType(After, Worksheet).Index + 1
            ElseIf TypeOf Before Is Worksheet Then
                pos = CType(Before, Worksheet).Index
            Else
                pos = CType(Parent.ActiveSheet, Worksheet).Index
            End If
            Dim ws = Parent.Wrap(Parent.Xl.Worksheets.Add("Sheet" & n, pos))
            ws.Activate()
            Return ws
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Parent.Xl.Worksheets.Select(Function(x) Parent.Wrap(x)).ToList().GetEnumerator()
        End Function
    End Class
End Namespace
