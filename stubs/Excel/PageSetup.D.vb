' Stand-in for Excel's PageSetup: print area and print titles kept in the ClosedXML sheet's page setup.
Namespace Microsoft.Office.Interop.Excel
    Partial Public Class PageSetup
        Private ReadOnly _ws As Worksheet

        Friend Sub New(ws As Worksheet)
            _ws = ws
        End Sub

        Public Property PrintArea As String
            Get
                Dim a = _ws.Xl.PageSetup.PrintAreas.FirstOrDefault()
                Return If(a Is Nothing, "", a.RangeAddress.ToStringFixed())
            End Get
            Set(v As String)
                _ws.Xl.PageSetup.PrintAreas.Clear()
                If Not String.IsNullOrEmpty(v) Then _ws.Xl.PageSetup.PrintAreas.Add(v.Replace("$", ""))
            End Set
        End Property

        ''' <summary>"$1:$5" or "" (none).</summary>
        Public Property PrintTitleRows As String
            Get
                Dim p = _ws.Xl.PageSetup
                Return If(p.FirstRowToRepeatAtTop > 0, "$" & p.FirstRowToRepeatAtTop & ":$" & p.LastRowToRepeatAtTop, "")
            End Get
            Set(v As String)
                If String.IsNullOrEmpty(v) Then
                    _ws.Xl.PageSetup.SetRowsToRepeatAtTop(0, 0)
                Else
                    Dim a = _ws.ParseRange(v).Areas_(0)
                    _ws.Xl.PageSetup.SetRowsToRepeatAtTop(a(0), a(2))
                End If
            End Set
        End Property

        ''' <summary>"$A:$B" or "" (none).</summary>
        Public Property PrintTitleColumns As String
            Get
                Dim p = _ws.Xl.PageSetup
                Return If(p.FirstColumnToRepeatAtLeft > 0, "$" & ClosedXML.Excel.XLHelper.GetColumnLetterFromNumber(p.FirstColumnToRepeatAtLeft) & ":$" & ClosedXML.Excel.XLHelper.GetColumnLetterFromNumber(p.LastColumnToRepeatAtLeft), "")
            End Get
            Set(v As String)
                If String.IsNullOrEmpty(v) Then
                    _ws.Xl.PageSetup.SetColumnsToRepeatAtLeft(0, 0)
                Else
                    Dim a = _ws.ParseRange(v).Areas_(0)
                    _ws.Xl.PageSetup.SetColumnsToRepeatAtLeft(a(1), a(3))
                End If
            End Set
        End Property
    End Class
End Namespace
