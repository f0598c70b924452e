' Stand-in for Excel's PageSetup: print area and print titles, kept in the ClosedXML sheet's page setup (issue [F]).
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class PageSetup
        Friend ReadOnly Ws As Worksheet

        Friend Sub New(ws As Worksheet)
            Me.Ws = ws
        End Sub

        ''' <summary>"$A$1:$F$20" (areas joined by ","), "" when none is set; setting "" or False clears it.</summary>
        Public Property PrintArea As String
            Get
                Return String.Join(",", Ws.Xl.PageSetup.PrintAreas.Select(Function(r) r.RangeAddress.ToStringFixed()))
            End Get
            Set(value As String)
                Ws.Xl.PageSetup.PrintAreas.Clear()
                If String.IsNullOrEmpty(value) OrElse value = "False" Then Return
                For Each part In Ws.ParseRange(value.Substring(value.LastIndexOf("!"c) + 1)).Areas_
                    Ws.Xl.PageSetup.PrintAreas.Add(part(0), part(1), part(2), part(3))
                Next
            End Set
        End Property

        ''' <summary>Rows repeated on each printed page ("$1:$2"), "" for none.</summary>
        Public Property PrintTitleRows As String
            Get
                Dim p = Ws.Xl.PageSetup
                Return If(p.FirstRowToRepeatAtTop > 0, "$" & p.FirstRowToRepeatAtTop & ":$" & p.LastRowToRepeatAtTop, "")
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) Then
                    Ws.Xl.PageSetup.SetRowsToRepeatAtTop(0, 0)
                Else
                    Dim a = Ws.ParseRange(value).Areas_(0)
                    Ws.Xl.PageSetup.SetRowsToRepeatAtTop(a(0), a(2))
                End If
            End Set
        End Property

        ''' <summary>Columns repeated on each printed page ("$A:$B"), "" for none.</summary>
        Public Property PrintTitleColumns As String
            Get
                Dim p = Ws.Xl.PageSetup
                If p.FirstColumnToRepeatAtLeft <= 0 Then Return ""
                Return "$" & XLHelper.GetColumnLetterFromNumber(p.FirstColumnToRepeatAtLeft) & ":$" & XLHelper.GetColumnLetterFromNumber(p.LastColumnToRepeatAtLeft)
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) Then
                    Ws.Xl.PageSetup.SetColumnsToRepeatAtLeft(0, 0)
                Else
                    Dim a = Ws.ParseRange(value).Areas_(0)
                    Ws.Xl.PageSetup.SetColumnsToRepeatAtLeft(a(1), a(3))
                End If
            End Set
        End Property
    End Class

    Partial Public Class Worksheet
        Public ReadOnly Property PageSetup As PageSetup
            Get
                Return New PageSetup(Me)
            End Get
        End Property

        Public ReadOnly Property HPageBreaks As HPageBreaks
            Get
                Return New HPageBreaks(Me)
            End Get
        End Property

        ''' <summary>Whether the sheet view draws page breaks (view state, not saved).</summary>
        Public Property DisplayPageBreaks As Boolean
    End Class

    ''' <summary>Manual page breaks above rows, kept in the ClosedXML sheet's row breaks.</summary>
    Partial Public Class HPageBreaks
        Private ReadOnly _ws As Worksheet

        Friend Sub New(ws As Worksheet)
            _ws = ws
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _ws.Xl.PageSetup.RowBreaks.Count
            End Get
        End Property

        ''' <summary>A break above the first row of Before.</summary>
        Public Function Add(Before As Object) As Object
            _ws.Xl.PageSetup.AddHorizontalPageBreak(CType(Before, Range).Row - 1)
            Return Nothing
        End Function
    End Class
End Namespace
