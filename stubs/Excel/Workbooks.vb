' Stand-in for Excel's Workbooks collection.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Workbooks
        Implements IEnumerable(Of Workbook)

        Private ReadOnly _list As New List(Of Workbook)
        Private _made As Integer
        Public ReadOnly Property Application As Application
        Public ReadOnly Property Parent As Object

        Friend Sub New(app As Application)
            Application = app
            Parent = app
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        ''' <summary>By 1-based index or by workbook name.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Workbook
            Get
                If TypeOf Index Is String Then
                    Dim wb = _list.FirstOrDefault(Function(w) String.Equals(w.Name, Index, StringComparison.OrdinalIgnoreCase))
                    If wb Is Nothing Then Throw Application.BadRef()
                    Return wb
                End If
                ' An index out of range gives .NET's ArgumentOutOfRangeException here, where Excel
                ' raises a COM subscript-out-of-range error.
                Return _list(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>Opens an .xlsx file, raises WorkbookOpen and calculates it.</summary>
        Public Function Open(Filename As String) As Workbook
            Dim full = IO.Path.GetFullPath(Filename)
            Dim wb As New Workbook(Application, New XLWorkbook(full), full)
            _list.Add(wb)
            Application.OnWorkbookOpen(wb)
            wb.Activate()
            wb.Calculate()
            Return wb
        End Function

        ''' <summary>A new workbook "BookN" with one sheet "Sheet1".</summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            ' Template is ignored here, unlike Excel, which builds the new workbook from the given
            ' template file or type.
            Dim x As New XLWorkbook()
            x.AddWorksheet("Sheet1")
            _made += 1
            Dim wb As New Workbook(Application, x, "Book" & _made)
            _list.Add(wb)
            wb.Activate()
            Return wb
        End Function

        Friend Sub Remove(wb As Workbook)
            _list.Remove(wb)
            If Application._activeWorkbook Is wb Then Application._activeWorkbook = _list.LastOrDefault()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Workbook) Implements IEnumerable(Of Workbook).GetEnumerator
            Return _list.ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class
End Namespace
