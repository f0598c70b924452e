' Stand-in for Excel's PageSetup: print area and print titles kept in the ClosedXML sheet's page setup.
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class PageSetup
        Public Property PrintArea As String
            Get
                ' Only the first print area is returned; Excel lists every area, separated by
                ' commas.
                Dim a = _p.PrintAreas.FirstOrDefault()
                Return If(a Is Nothing, "", a.RangeAddress.ToStringFixed())
            End Get
            Set(v As String)
                _p.PrintAreas.Clear()
                If Not String.IsNullOrEmpty(v) Then _p.PrintAreas.Add(v.Replace("$", ""))
            End Set
        End Property

        ''' <summary>"$1:$5" or "" (none).</summary>
        Public Property PrintTitleRows As String
            Get
                Return If(_p.FirstRowToRepeatAtTop > 0, "$" & _p.FirstRowToRepeatAtTop & ":$" & _p.LastRowToRepeatAtTop, "")
            End Get
            Set(v As String)
                Dim m = Regex.Matches(If(v, ""), "\d+")
                If m.Count = 0 Then _p.SetRowsToRepeatAtTop(0, 0) Else _p.SetRowsToRepeatAtTop(CInt(m(0).Value), CInt(m(m.Count - 1).Value))
            End Set
        End Property

        ''' <summary>"$A:$B" or "" (none).</summary>
        Public Property PrintTitleColumns As String
            Get
                Return If(_p.FirstColumnToRepeatAtLeft > 0, "$" & XLHelper.GetColumnLetterFromNumber(_p.FirstColumnToRepeatAtLeft) & ":$" & XLHelper.GetColumnLetterFromNumber(_p.LastColumnToRepeatAtLeft), "")
            End Get
            Set(v As String)
                Dim m = Regex.Matches(If(v, ""), "[A-Za-z]+")
                If m.Count = 0 Then
                    _p.SetColumnsToRepeatAtLeft(0, 0)
                Else
                    _p.SetColumnsToRepeatAtLeft(XLHelper.GetColumnNumberFromLetter(m(0).Value), XLHelper.GetColumnNumberFromLetter(m(m.Count - 1).Value))
                End If
            End Set
        End Property
    End Class
End Namespace
