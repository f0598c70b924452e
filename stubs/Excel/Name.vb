' Stand-in for Excel's Name (a defined name), over a ClosedXML defined name.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Name
        Private ReadOnly _wb As Workbook
        Private _ws As Worksheet
        Public Property Xl As IXLDefinedName

        Friend Sub New(wb As Workbook, ws As Worksheet, d As IXLDefinedName)
            _wb = wb
            _ws = ws
            Xl = d
        End Sub

        Public ReadOnly Property Parent As Object
            Get
                Return If(CObj(_ws), _wb)
            End Get
        End Property

        ''' <summary>
        ''' "myName", or "Sheet1!myName" for a sheet's own name, as Excel shows it. Set to "Data!myName", it
        ''' becomes sheet Data's own name.
        ''' </summary>
        Public Property Name As String
            Get
                Return If(_ws Is Nothing, "", If(_ws.Name.Contains(" "), "'" & _ws.Name & "'", _ws.Name) & "!") & Xl.Name
            End Get
            Set(v As String)
                Dim ws = Names.Scope(_wb, v, _ws)
                If ws Is _ws Then Xl.Name = v : Return
                Dim moved = New Names(_wb, ws).Add(v, "=" & Xl.RefersTo, Xl.Visible)
                Xl.Delete()
                _ws = ws
                Xl = moved.Xl
            End Set
        End Property

        Public Property RefersTo As Object
            Get
                Return "=" & Xl.RefersTo
            End Get
            Set(v As Object)
                Xl.SetRefersTo(CStr(v).TrimStart("="c))
            End Set
        End Property

        Public Property Value As Object
            Get
                Return RefersTo
            End Get
            Set(v As Object)
                RefersTo = v
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return Xl.Visible
            End Get
            Set(v As Boolean)
                Xl.Visible = v
            End Set
        End Property

        ''' <summary>The range it names; throws (as Excel does) when it names no range, e.g. "=#REF!$A$1".</summary>
        Public ReadOnly Property RefersToRange As Range
            Get
                Return _wb.Resolve(Xl.RefersTo, If(_ws, TryCast(_wb.ActiveSheet, Worksheet)))
            End Get
        End Property

        Public Sub Delete()
            Xl.Delete()
        End Sub
    End Class
End Namespace
