' Stand-in for Excel's Range: merging, alignment, borders, row heights, copy / paste, End and AutoFit, kept in ClosedXML.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel
    Partial Public Class Range
        ''' <summary>Merges each area (Across: each row of it).</summary>
        Public Sub Merge(Optional Across As Object = Nothing)
            UnMerge()
            For Each x In Areas_
                If Across IsNot Nothing AndAlso Across IsNot Type.Missing AndAlso CBool(Across) Then
                    For r = x(0) To x(2) : Worksheet.Xl.Range(r, x(1), r, x(3)).Merge() : Next
                Else
                    Worksheet.Xl.Range(x(0), x(1), x(2), x(3)).Merge()
                End If
            Next
        End Sub

        ''' <summary>Unmerges every merged block that touches the range.</summary>
        Public Sub UnMerge()
            Dim hit = Worksheet.Xl.MergedRanges.Where(Function(m) IntersectWith(New Range(Worksheet,
                m.RangeAddress.FirstAddress.RowNumber, m.RangeAddress.FirstAddress.ColumnNumber,
                m.RangeAddress.LastAddress.RowNumber, m.RangeAddress.LastAddress.ColumnNumber)) IsNot Nothing).ToList()
            For Each m In hit : m.Unmerge() : Next
        End Sub

        Public Property HorizontalAlignment As Object
            Get
                Select Case Worksheet.Xl.Cell(Row, Column).Style.Alignment.Horizontal
                    Case XLAlignmentHorizontalValues.Center : Return XlHAlign.xlHAlignCenter
                    Case XLAlignmentHorizontalValues.Left : Return XlHAlign.xlHAlignLeft
                    Case XLAlignmentHorizontalValues.Right : Return XlHAlign.xlHAlignRight
                    Case XLAlignmentHorizontalValues.CenterContinuous : Return XlHAlign.xlHAlignCenterAcrossSelection
                    Case Else : Return XlHAlign.xlHAlignGeneral
                End Select
            End Get
            Set(v As Object)
                Dim h = XLAlignmentHorizontalValues.General
                Select Case CInt(v)
                    Case XlHAlign.xlHAlignCenter : h = XLAlignmentHorizontalValues.Center
                    Case XlHAlign.xlHAlignLeft : h = XLAlignmentHorizontalValues.Left
                    Case XlHAlign.xlHAlignRight : h = XLAlignmentHorizontalValues.Right
                    Case XlHAlign.xlHAlignCenterAcrossSelection : h = XLAlignmentHorizontalValues.CenterContinuous
                End Select
                ForXl(Sub(x) x.Style.Alignment.Horizontal = h)
            End Set
        End Property

        Public Property VerticalAlignment As Object
            Get
                Select Case Worksheet.Xl.Cell(Row, Column).Style.Alignment.Vertical
                    Case XLAlignmentVerticalValues.Center : Return XlVAlign.xlVAlignCenter
                    Case XLAlignmentVerticalValues.Top : Return XlVAlign.xlVAlignTop
                    Case Else : Return XlVAlign.xlVAlignBottom
                End Select
            End Get
            Set(v As Object)
                Dim a = XLAlignmentVerticalValues.Bottom
                If CInt(v) = XlVAlign.xlVAlignCenter Then a = XLAlignmentVerticalValues.Center
                If CInt(v) = XlVAlign.xlVAlignTop Then a = XLAlignmentVerticalValues.Top
                ForXl(Sub(x) x.Style.Alignment.Vertical = a)
            End Set
        End Property

        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Me)
            End Get
        End Property

        ''' <summary>As Interior, the fill shown (conditional formats are not computed here).</summary>
        Public ReadOnly Property DisplayFormat As DisplayFormat
            Get
                Return New DisplayFormat(Me)
            End Get
        End Property

        ''' <summary>Height in points of the first row; setting it sets every row of the range.</summary>
        Public Property RowHeight As Object
            Get
                Return Worksheet.Xl.Row(Row).Height
            End Get
            Set(v As Object)
                For Each x In Areas_
                    For r = x(0) To x(2) : Worksheet.Xl.Row(r).Height = CDbl(v) : Next
                Next
            End Set
        End Property

        Public Function ClearFormats() As Object
            ForXl(Sub(x) x.Clear(XLClearOptions.AllFormats))
            Return True
        End Function

        ''' <summary>Widths of the columns (heights of Rows / EntireRow) fitted to their contents.</summary>
        Public Function AutoFit() As Object
            For Each x In Areas_
                If Kind = 1 Then Worksheet.Xl.Rows(x(0), x(2)).AdjustToContents() : Continue For
                Worksheet.Xl.Columns(x(1), x(3)).AdjustToContents()
            Next
            Return True
        End Function

        ''' <summary>With a destination, copies there at once; without, marks the range for PasteSpecial.</summary>
        Public Function Copy(Optional Destination As Object = Nothing) As Object
            If TypeOf Destination Is Range Then
                CopyTo(CType(Destination, Range), XlPasteType.xlPasteAll)
            Else
                Application.CutCopyMode = XlCutCopyMode.xlCopy
                Application.CopiedRange = Me
            End If
            Return True
        End Function

        ''' <summary>Pastes the range marked by Copy at this range's top-left cell.</summary>
        Public Function PasteSpecial(Optional Paste As XlPasteType = XlPasteType.xlPasteAll, Optional Operation As Object = Nothing, Optional SkipBlanks As Object = Nothing, Optional Transpose As Object = Nothing) As Object
            If Application.CopiedRange Is Nothing Then Throw Application.BadRef()
            Application.CopiedRange.CopyTo(Me, Paste)
            Return True
        End Function

        Private Sub CopyTo(dest As Range, paste As XlPasteType)
            Dim a = Areas_(0)
            Dim src = Worksheet.Xl.Range(a(0), a(1), a(2), a(3))
            Dim target = dest.Worksheet.Xl.Cell(dest.Row, dest.Column)
            If paste = XlPasteType.xlPasteAll Then
                src.CopyTo(target)
            Else
                Dim h = a(2) - a(0), w = a(3) - a(1)
                For r = 0 To h
                    For c = 0 To w
                        Dim s = src.Cell(r + 1, c + 1), t = dest.Worksheet.Xl.Cell(dest.Row + r, dest.Column + c)
                        If paste = XlPasteType.xlPasteFormats Then
                            t.Style = s.Style
                        ElseIf paste = XlPasteType.xlPasteValues Then
                            t.Value = s.Value
                        ElseIf s.HasFormula Then
                            t.FormulaR1C1 = s.FormulaR1C1
                        Else
                            t.Value = s.Value
                        End If
                    Next
                Next
            End If
            dest.Edited()
        End Sub

        ''' <summary>Ctrl+arrow from the first cell: to the edge of a filled run, or to the next filled cell, or the sheet's edge.</summary>
        Public ReadOnly Property [End](Direction As XlDirection) As Range
            Get
                Dim dr = 0, dc = 0
                Select Case Direction
                    Case XlDirection.xlUp : dr = -1
                    Case XlDirection.xlDown : dr = 1
                    Case XlDirection.xlToLeft : dc = -1
                    Case Else : dc = 1
                End Select
                Dim last = Worksheet.Xl.LastCellUsed(XLCellsUsedOptions.Contents)
                Dim lastR = If(last Is Nothing, 0, last.Address.RowNumber), lastC = If(last Is Nothing, 0, last.Address.ColumnNumber)
                Dim filled = Function(rr As Integer, cc As Integer) rr <= lastR AndAlso cc <= lastC AndAlso Not Worksheet.Xl.Cell(rr, cc).IsEmpty()
                Dim inside = Function(rr As Integer, cc As Integer) rr >= 1 AndAlso cc >= 1 AndAlso rr <= Worksheet.MaxRow AndAlso cc <= Worksheet.MaxCol
                Dim r = Row, c = Column
                If Not inside(r + dr, c + dc) Then Return New Range(Worksheet, r, c, r, c)
                If filled(r, c) AndAlso filled(r + dr, c + dc) Then
                    While inside(r + dr, c + dc) AndAlso filled(r + dr, c + dc)
                        r += dr : c += dc
                    End While
                Else
                    r += dr : c += dc
                    ' Beyond the used area every cell is empty: jump to its edge (or to the sheet's edge).
                    If dr = -1 AndAlso r > lastR Then r = Math.Max(1, lastR)
                    If dc = -1 AndAlso c > lastC Then c = Math.Max(1, lastC)
                    While Not filled(r, c)
                        If (dr = 1 AndAlso r > lastR) OrElse (dc = 1 AndAlso c > lastC) Then
                            r = If(dr = 1, Worksheet.MaxRow, r) : c = If(dc = 1, Worksheet.MaxCol, c) : Exit While
                        End If
                        If Not inside(r + dr, c + dc) Then Exit While
                        r += dr : c += dc
                    End While
                End If
                Return New Range(Worksheet, r, c, r, c)
            End Get
        End Property
    End Class
End Namespace
