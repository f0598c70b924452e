' Stand-in for Excel's Names collection (a workbook's, or a sheet's own), kept as ClosedXML defined names.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Names
        Implements IEnumerable

        Private ReadOnly _wb As Workbook
        Private ReadOnly _ws As Worksheet

        Friend Sub New(wb As Workbook, ws As Worksheet)
            _wb = wb
            _ws = ws
        End Sub

        Public ReadOnly Property Parent As Object
            Get
                Return If(CObj(_ws), _wb)
            End Get
        End Property

        ''' <summary>The workbook's names list both its own and the sheets' names, as Excel's Workbook.Names does.</summary>
        Private ReadOnly Property All As List(Of Name)
            Get
                Dim l = If(_ws Is Nothing, _wb.Xl.DefinedNames.Select(Function(d) New Name(_wb, Nothing, d)).ToList(), New List(Of Name))
                For Each x In _wb.Xl.Worksheets
                    If _ws Is Nothing OrElse _ws.Xl Is x Then l.AddRange(x.DefinedNames.Select(Function(d) New Name(_wb, _wb.Wrap(x), d)))
                Next
                Return l
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return All.Count
            End Get
        End Property

        ''' <summary>By 1-based index or by name ("Sheet1!myName" for a sheet's own name).</summary>
        Default Public ReadOnly Property Item(Index As Object) As Name
            Get
                If TypeOf Index Is String Then
                    Dim n = All.FirstOrDefault(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If n Is Nothing Then Throw Application.BadRef()
                    Return n
                End If
                Return All(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>Adds (or replaces) a name; RefersTo like "=Sheet1!$A$1:$B$3" or a Range. "Data!myName" is sheet Data's own name.</summary>
        Public Function Add(Name As String, Optional RefersTo As Object = Nothing, Optional Visible As Object = True) As Name
            Dim target = If(TypeOf RefersTo Is Range, CType(RefersTo, Range).Address(External:=True), CStr(RefersTo))
            target = target.TrimStart("="c)
            If target.Contains("]") Then target = target.Substring(target.IndexOf("]"c) + 1).TrimStart("'"c).Replace("'!", "!")
            Dim ws = Scope(_wb, Name, _ws)
            Dim names = If(ws Is Nothing, _wb.Xl.DefinedNames, ws.Xl.DefinedNames)
            If names.Contains(Name) Then names.Delete(Name)
            Dim d = names.Add(Name, target)
            If Visible IsNot Type.Missing Then d.Visible = CBool(Visible)
            Return New Name(_wb, ws, d)
        End Function

        ''' <summary>The sheet a "Data!myName" prefix names, which is taken off name; without a prefix, ws.</summary>
        Friend Shared Function Scope(wb As Workbook, ByRef name As String, ws As Worksheet) As Worksheet
            Dim bang = name.LastIndexOf("!"c)
            If bang <= 0 Then Return ws
            Dim sheet = wb.Resolve(name.Substring(0, bang) & "!A1", Nothing).Worksheet
            name = name.Substring(bang + 1)
            Return sheet
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return All.GetEnumerator()
        End Function
    End Class
End Namespace
