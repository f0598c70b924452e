' Reads recipient rows from an Excel worksheet and sends one templated email per row on a
' BackgroundWorker thread, through SMTP or Outlook. ReadRows turns every non-empty header into a
' dictionary key for each data row, and it also picks out the recipient address and any earlier
' send status. StartBatch hands those rows to RunBatch on the worker. RunBatch changes each
' EmailRow's Status, ErrorMessage and attachment lists in place, and it reports each row through
' ReportProgress, which the ProgressChanged handler raises again as this class's event. When the
' worker ends, the completion handler counts statuses over the whole row list and raises
' BatchCompleted.
Imports System.Threading
Imports System.ComponentModel

Namespace Email
''' <summary>
''' Engine chính gửi email hàng loạt.
''' Chạy hoàn toàn trên background thread (BackgroundWorker).
''' PRINCIPLE: WebView2 xử lý UI; engine này chỉ lo logic + Excel COM.
''' </summary>
Public Class EmailBatchEngine

    ' ── Events ──
    Public Event ProgressChanged(args As BatchProgressArgs)
    Public Event BatchCompleted(sentCount As Integer, failedCount As Integer, skippedCount As Integer)
    ''' <summary>
    ''' Raised only from the completion handler, with isError True, when RunBatch threw an
    ''' exception.
    ''' </summary>
    Public Event LogMessage(msg As String, isError As Boolean)

    ''' <summary>
    ''' Replaced on every StartBatch and signalled by Cancel together with the worker.
    ''' </summary>
    Private _cancelToken As CancellationTokenSource
    ''' <summary>
    ''' Holds the worker from the latest StartBatch and stays assigned after it finishes, so
    ''' IsRunning and Cancel check IsBusy rather than Nothing alone.
    ''' </summary>
    Private _worker As BackgroundWorker

    ' ── Properties ──
    Public ReadOnly Property IsRunning As Boolean
        Get
            ' False before the first StartBatch and again once the worker has completed.
            Return _worker IsNot Nothing AndAlso _worker.IsBusy
        End Get
    End Property

    ' ══════════════════════════════════════════════════
    '  ĐỌC DANH SÁCH TỪ EXCEL
    ' ══════════════════════════════════════════════════

    ''' <summary>
    ''' Đọc tất cả dòng từ sheet, trả về danh sách EmailRow.
    ''' emailColumn: tên header của cột chứa email người nhận.
    ''' headerRow: số dòng header.
    ''' Dynamic Mapping: Tự động lấy tất cả cột header có tên.
    ''' Format dates to dd/MM/yyyy.
    ''' Mặc định EmailRowStatus.Idle cho trạng thái gửi.
    ''' </summary>
    Public Shared Function ReadRows(ws As Microsoft.Office.Interop.Excel.Worksheet,
                                     headerRow As Integer,
                                     emailColumn As String,
                                     Optional statusColumn As String = "") As List(Of EmailRow)
        Dim rows As New List(Of EmailRow)
        ' A missing sheet gives an empty list rather than an exception.
        If ws Is Nothing Then Return rows

        Try
            Dim usedRange = ws.UsedRange
            If usedRange Is Nothing Then Return rows

            ' UsedRange need not start at A1, so bounds are absolute; a used range starting at row
            ' 3 with 10 rows gives lastRow 12.
            Dim lastRow = usedRange.Row + usedRange.Rows.Count - 1
            Dim firstCol = usedRange.Column
            Dim lastCol = usedRange.Column + usedRange.Columns.Count - 1

            ' Validate headerRow is within used range
            If headerRow > lastRow OrElse firstCol > lastCol Then Return rows

            ' ── Dynamic Mapping: Scan the headerRow for non-empty headers ──
            Dim colMap As New Dictionary(Of Integer, String)
            ' Case-insensitive, so a later "EMAIL" collides with "Email" and is renamed.
            Dim usedHeaders As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For c As Integer = firstCol To lastCol
                Dim hRng = CType(ws.Cells(headerRow, c), Microsoft.Office.Interop.Excel.Range)
                Dim hName As String = ""
                ' The displayed Text is preferred; the raw Value is used only when Text is blank.
                If hRng.Text IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(hRng.Text.ToString()) Then
                    hName = hRng.Text.ToString().Trim()
                ElseIf hRng.Value IsNot Nothing Then
                    hName = hRng.Value.ToString().Trim()
                End If

                If Not String.IsNullOrEmpty(hName) Then
                    ' Handle duplicate header names by adding suffix
                    Dim uniqueName = hName
                    Dim suffix = 2
                    ' Suffixes build on the original name: three "Name" headers become Name,
                    ' Name_2 and Name_3, and if Name_2 is already taken the loop moves on to
                    ' Name_3.
                    While usedHeaders.Contains(uniqueName)
                        uniqueName = $"{hName}_{suffix}"
                        suffix += 1
                    End While
                    usedHeaders.Add(uniqueName)
                    colMap(c) = uniqueName
                End If
            Next

            ' Without any named header there are no keys to read, so no rows are returned.
            If colMap.Count = 0 Then Return rows

            ' ── Resolve key column indices for special handling ──
            Dim emailColIdx As Integer = 0
            ' Zero means not found, because Excel columns start at 1; mapped names are unique
            ' ignoring case, so at most one column can match each name.
            Dim statusColIdx As Integer = 0

            For Each kvp In colMap
                If String.Compare(kvp.Value, emailColumn, StringComparison.OrdinalIgnoreCase) = 0 Then emailColIdx = kvp.Key
                If Not String.IsNullOrEmpty(statusColumn) AndAlso String.Compare(kvp.Value, statusColumn, StringComparison.OrdinalIgnoreCase) = 0 Then statusColIdx = kvp.Key
            Next

            ' Every mapped cell in every data row is read separately through COM, down to the last
            ' used row.
            For r As Integer = headerRow + 1 To lastRow
                Dim row As New EmailRow()
                row.RowIndex = r

                ' Read ALL mapped columns into Data dictionary
                For Each kvp In colMap
                    Dim cellRng = CType(ws.Cells(r, kvp.Key), Microsoft.Office.Interop.Excel.Range)
                    Dim val As String = ""
                    If cellRng.Value IsNot Nothing Then
                        ' Dates always come out as dd/MM/yyyy, whatever their cell format; other
                        ' values keep their displayed text, such as number formatting, and fall
                        ' back to Value when that text is blank.
                        If TypeOf cellRng.Value Is DateTime Then
                            val = CDate(cellRng.Value).ToString("dd/MM/yyyy")
                        ElseIf cellRng.Text IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(cellRng.Text.ToString()) Then
                            val = cellRng.Text.ToString().Trim()
                        Else
                            val = cellRng.Value.ToString().Trim()
                        End If
                    End If
                    ' Keys are the unique header names, which the template renderers receive as
                    ' row.Data.
                    row.Data(kvp.Value) = val
                Next

                ' Email polish: set dedicated ToAddress
                If emailColIdx > 0 Then
                    ' When no header matches emailColumn, ToAddress stays Nothing and the check at
                    ' the end of the loop drops every row.
                    Dim eRng = CType(ws.Cells(r, emailColIdx), Microsoft.Office.Interop.Excel.Range)
                    If eRng.Text IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(eRng.Text.ToString()) Then
                        row.ToAddress = eRng.Text.ToString().Trim()
                    ElseIf eRng.Value IsNot Nothing Then
                        row.ToAddress = eRng.Value.ToString().Trim()
                    Else
                        row.ToAddress = ""
                    End If
                End If

                ' Resume Logic: Read existing status if ANY status column is mapped
                If statusColIdx > 0 Then
                    Dim sRng = CType(ws.Cells(r, statusColIdx), Microsoft.Office.Interop.Excel.Range)
                    Dim stText = If(sRng.Value IsNot Nothing, sRng.Value.ToString().Trim(), "")
                    ' Only Value is checked; text containing a sent or error marker sets Sent or
                    ' Failed, and anything else leaves the default Idle so the row is sent.
                    If stText.Contains("Đã gửi") OrElse stText.Contains("✅") Then
                        row.Status = EmailRowStatus.Sent
                    ElseIf stText.Contains("Lỗi") OrElse stText.Contains("❌") Then
                        row.Status = EmailRowStatus.Failed
                    End If
                End If

                ' Rows without an address are left out, so their RowIndex values have gaps.
                If Not String.IsNullOrWhiteSpace(row.ToAddress) Then
                    rows.Add(row)
                End If
            Next

        Catch ex As Exception
            ' Graceful fallback - return rows read so far
        End Try

        ' An exception stops the scan, and the rows gathered until then are still returned.
        Return rows
    End Function

    ' ══════════════════════════════════════════════════
    '  BẮT ĐẦU GỬI BATCH
    ' ══════════════════════════════════════════════════
    Public Sub StartBatch(rows As List(Of EmailRow),
                          template As EmailTemplate,
                          profile As SmtpProfile,
                          options As BatchOptions)
        ' A call while a batch is still running is ignored with no event.
        If IsRunning Then Return

        _cancelToken = New CancellationTokenSource()
        _worker = New BackgroundWorker() With {
            .WorkerReportsProgress = True,
            .WorkerSupportsCancellation = True
        }

        ' RunBatch runs on a thread-pool thread; the rows list is shared, so callers see its
        ' Status values change while the batch runs.
        AddHandler _worker.DoWork, Sub(s, e) RunBatch(rows, template, profile, options, _worker)
        ' BackgroundWorker raises this on the starting thread's synchronization context, so
        ' handlers started from the UI thread may touch UI.
        AddHandler _worker.ProgressChanged, Sub(s, e)
                                                 If TypeOf e.UserState Is BatchProgressArgs Then
                                                     RaiseEvent ProgressChanged(DirectCast(e.UserState, BatchProgressArgs))
                                                 End If
                                             End Sub
        AddHandler _worker.RunWorkerCompleted, Sub(s, e)
                                                   ' Counts span every row passed in, not just those
                                                   ' processed, so rows already Sent when read are
                                                   ' included. An error that stopped the batch is
                                                   ' logged before the counts are reported.
                                                   If e.Error IsNot Nothing Then RaiseEvent LogMessage(e.Error.Message, True)
                                                   Dim sent = rows.AsEnumerable().Count(Function(r) r.Status = EmailRowStatus.Sent)
                                                   Dim fail = rows.AsEnumerable().Count(Function(r) r.Status = EmailRowStatus.Failed)
                                                   Dim skip = rows.AsEnumerable().Count(Function(r) r.Status = EmailRowStatus.Skipped)
                                                   RaiseEvent BatchCompleted(sent, fail, skip)
                                               End Sub

        _worker.RunWorkerAsync()
    End Sub

    ' ══════════════════════════════════════════════════
    '  HỦY GỬI
    ' ══════════════════════════════════════════════════
    Public Sub Cancel()
        ' Does nothing when idle. CancelAsync only sets CancellationPending, which RunBatch reads
        ' before each row.
        If _worker IsNot Nothing AndAlso _worker.IsBusy Then
            _worker.CancelAsync()
            _cancelToken?.Cancel()
        End If
    End Sub

    ' ══════════════════════════════════════════════════
    '  CORE BATCH LOOP (chạy trên background thread)
    ' ══════════════════════════════════════════════════
    Private Sub RunBatch(rows As List(Of EmailRow),
                          template As EmailTemplate,
                          profile As SmtpProfile,
                          options As BatchOptions,
                          worker As BackgroundWorker)

        Dim sentCount As Integer = 0
        Dim failedCount As Integer = 0
        Dim skippedCount As Integer = 0

        ' Lọc rows cần gửi
        Dim toProcess = If(options.OnlyUnsent,
                           rows.Where(Function(r) r.Status <> EmailRowStatus.Sent).ToList(),
                           rows)

        ' With OnlyUnsent, only Sent rows are left out, so Failed and Skipped rows are tried
        ' again; otherwise the caller's list is used directly, and total sizes the progress
        ' counts.
        Dim total = toProcess.Count

        For i As Integer = 0 To total - 1
            ' The current row's sends, retry waits and delay finish before cancellation is
            ' noticed.
            If worker.CancellationPending Then Exit For

            Dim row = toProcess(i)

            ' Skip email không hợp lệ
            If Not IsValidEmail(row.ToAddress) Then
                ' No send is tried; the row is reported with a failed SendResult but counted as
                ' Skipped.
                row.Status = EmailRowStatus.Skipped
                row.ErrorMessage = "Email không hợp lệ"
                skippedCount += 1
                ReportProgress(worker, i + 1, total, row, SendResult.Fail(row.ToAddress, row.ErrorMessage),
                               sentCount, failedCount, skippedCount)
                Continue For
            End If

            ' Render subject & body
            Dim subject = template.RenderSubject(row.Data)
            Dim body As String = template.RenderBody(row.Data)

            ' Resolve attachments for this row
            Dim attachments As New List(Of String)(options.StaticAttachments)
            ' Static paths are copied into a new list so the shared options list is not changed;
            ' StaticOnly adds nothing more, and warnings are gathered only in FolderPattern mode.
            Dim dynamicWarns As New List(Of String)
            ' Check for dynamic columns mapping based on AttachMode
            Select Case options.AttachMode
                Case AttachmentMode.FolderPattern
                    attachments.AddRange(AttachmentResolver.ResolveByFolder(
                        options.AttachmentFolder, options.AttachmentPattern, row.Data,
                        options.AttachAllInFolder, dynamicWarns))
                Case AttachmentMode.ColumnPath
                    attachments.AddRange(AttachmentResolver.ResolveByColumn(
                        options.AttachmentColumnName, row.Data))
            End Select

            ' Store resolved attachments on row for UI display
            row.Attachments = attachments
            row.AttachmentWarnings = dynamicWarns

            ' Gửi với retry
            Dim result As SendResult = Nothing
            Dim attempt As Integer = 0
            ' MaxRetries 1 gives two attempts; zero or a negative value still gives one.
            Dim maxAttempts As Integer = Math.Max(1, options.MaxRetries + 1)

            While attempt < maxAttempts
                attempt += 1
                If options.Method = SendMethod.OutlookCom Then
                    result = EmailSender.SendViaOutlook(row.ToAddress, subject, body, attachments, "", options.SaveDraftOnly)
                Else
                    result = EmailSender.SendSmtp(profile, row.ToAddress, subject, body, attachments)
                End If

                If result.Success Then Exit While
                ' No wait follows the final attempt.
                If attempt < maxAttempts Then Thread.Sleep(2000) ' chờ trước retry
            End While

            ' Cập nhật trạng thái
            If result.Success Then
                row.Status = EmailRowStatus.Sent
                sentCount += 1
            Else
                ' ErrorMessage comes from the last attempt only.
                row.Status = EmailRowStatus.Failed
                row.ErrorMessage = result.ErrorMessage
                failedCount += 1
            End If

            ReportProgress(worker, i + 1, total, row, result, sentCount, failedCount, skippedCount)

            ' Delay giữa các email (chống SMTP throttle)
            If options.DelaySeconds > 0 AndAlso i < total - 1 Then
                ' Skipped rows and the final row get no delay; DelaySeconds 2 sleeps 2000 ms
                ' between sends.
                Thread.Sleep(options.DelaySeconds * 1000)
            End If
        Next

    End Sub

    Private Shared Sub ReportProgress(worker As BackgroundWorker,
                                       current As Integer, total As Integer,
                                       row As EmailRow, result As SendResult,
                                       sent As Integer, failed As Integer, skipped As Integer)
        ' total is at least 1 here because ReportProgress is called only inside the loop; 3 of 8
        ' gives 37.5, which CInt rounds to 38.
        Dim pct = CInt(current / total * 100)
        Dim args As New BatchProgressArgs() With {
            .Current = current,
            .Total = total,
            .Row = row,
            .Result = result,
            .SentCount = sent,
            .FailedCount = failed,
            .SkippedCount = skipped
        }
        worker.ReportProgress(pct, args)
    End Sub

    Public Shared Function IsValidEmail(email As String) As Boolean
        If String.IsNullOrWhiteSpace(email) Then Return False
        Try
            Dim addr = New System.Net.Mail.MailAddress(email.Trim())
            ' MailAddress also parses forms with a display name in angle brackets, whose Address
            ' differs from the input, so only a bare address passes.
            Return addr.Address = email.Trim()
        Catch
            Return False
        End Try
    End Function

End Class
End Namespace
