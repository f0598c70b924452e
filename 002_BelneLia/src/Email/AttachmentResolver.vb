Imports System.IO
Imports System.Text.RegularExpressions

Namespace Email
''' <summary>
''' Resolve attachment paths from config + row data.
''' Supports: static files, folder+pattern, column (semicolons).
''' </summary>
Public Module AttachmentResolver

    ''' <summary>
    ''' Resolve từ FolderPattern mode.
    ''' - attachAll=True: lấy tất cả file trong folder.
    ''' - attachAll=False: áp pattern (hỗ trợ {Column} placeholder).
    ''' </summary>
    Public Function ResolveByFolder(folder As String, patternTemplate As String,
                                    rowData As Dictionary(Of String, String),
                                    attachAll As Boolean,
                                    warnings As List(Of String)) As List(Of String)
        Dim result As New List(Of String)

        ' A blank folder returns an empty list with no warning. Only a non-blank folder that does
        ' not exist adds a warning.
        If String.IsNullOrWhiteSpace(folder) OrElse Not Directory.Exists(folder) Then
            If Not String.IsNullOrWhiteSpace(folder) Then
                warnings.Add($"Thư mục không tồn tại: {folder}")
            End If
            Return result
        End If

        If attachAll Then
            ' This takes top-level files only and ignores the pattern template.
            For Each f In Directory.GetFiles(folder)
                result.Add(f)
            Next
            Return result
        End If

        If String.IsNullOrWhiteSpace(patternTemplate) Then
            Return result
        End If

        ' Each non-empty line of the template is a separate pattern. CRLF is listed first so a
        ' Windows line break splits once rather than leaving an empty piece.
        Dim patterns = patternTemplate.Split(New String() {vbCrLf, vbLf, vbCr},
                                            StringSplitOptions.RemoveEmptyEntries)
        For Each p In patterns
            Dim pTrim = p.Trim()
            If String.IsNullOrEmpty(pTrim) Then Continue For

            ' Substitute {Column} tokens
            Dim resolved = RenderPattern(pTrim, rowData)

            ' A pattern with no match adds a warning and the remaining patterns still run.
            Dim matches = FindByPattern(folder, resolved)
            If matches.Count = 0 Then
                warnings.Add($"Không tìm thấy file: {Path.Combine(folder, resolved)}")
            Else
                result.AddRange(matches)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Resolve từ ColumnPath mode: đọc path từ row data, split ';'.
    ''' </summary>
    Public Function ResolveByColumn(columnName As String,
                                     rowData As Dictionary(Of String, String)) As List(Of String)
        Dim result As New List(Of String)
        If String.IsNullOrEmpty(columnName) OrElse Not rowData.ContainsKey(columnName) Then
            Return result
        End If

        Dim raw = rowData(columnName)
        If String.IsNullOrWhiteSpace(raw) Then Return result

        ' Path có thể có token {Col} nếu đã map template — substitute để an toàn
        Dim resolved = RenderPattern(raw, rowData)

        ' Both ';' and '|' separate paths. Paths are not checked for existence here.
        Dim parts = resolved.Split(New Char() {";"c, "|"c}, StringSplitOptions.RemoveEmptyEntries)
        For Each p In parts
            Dim pt = p.Trim()
            If Not String.IsNullOrEmpty(pt) Then
                result.Add(pt)
            End If
        Next
        Return result
    End Function

    ' ──────────────────────────────────────────────────────────────────────
    '  HELPERS
    ' ──────────────────────────────────────────────────────────────────────

    Private Function FindByPattern(folder As String, pattern As String) As List(Of String)
        Dim result As New List(Of String)
        Try
            ' Support absolute path
            If Path.IsPathRooted(pattern) Then
                If File.Exists(pattern) Then result.Add(pattern)
                Return result
            End If

            ' Wildcards supported by Directory.GetFiles natively (*, ?)
            ' Invalid path characters make this throw. The caller then gets an empty list and
            ' reports the file as not found.
            Dim files = Directory.GetFiles(folder, pattern, SearchOption.TopDirectoryOnly)
            result.AddRange(files)
        Catch ex As Exception
            ' Ignore — just return empty
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Substitute {Column} tokens trong template với giá trị từ rowData.
    ''' </summary>
    Public Function RenderPattern(template As String, rowData As Dictionary(Of String, String)) As String
        If String.IsNullOrEmpty(template) OrElse rowData Is Nothing Then Return template
        Dim output = template
        For Each kv In rowData
            Dim token = "{" & kv.Key & "}"
            ' Tokens match case-insensitively and are replaced in dictionary order. A null value
            ' removes the token; "$" in a value is doubled so it is written as it is.
            output = Regex.Replace(output, Regex.Escape(token), If(kv.Value, "").Replace("$", "$$"), RegexOptions.IgnoreCase)
        Next
        Return output
    End Function

    ''' <summary>
    ''' Preview: resolve cho 1 row mẫu (dùng cho UI preview panel).
    ''' </summary>
    Public Function PreviewResolve(options As BatchOptions,
                                     sampleRow As Dictionary(Of String, String),
                                     ByRef warnings As List(Of String)) As List(Of String)
        ' Any list the caller passed is replaced. ColumnPath mode never adds warnings.
        warnings = New List(Of String)
        ' Static attachments always come first. Other modes add nothing beyond them.
        Dim result As New List(Of String)(options.StaticAttachments)

        Select Case options.AttachMode
            Case AttachmentMode.FolderPattern
                result.AddRange(ResolveByFolder(options.AttachmentFolder,
                    options.AttachmentPattern, sampleRow,
                    options.AttachAllInFolder, warnings))
            Case AttachmentMode.ColumnPath
                result.AddRange(ResolveByColumn(options.AttachmentColumnName, sampleRow))
        End Select

        Return result
    End Function

End Module
End Namespace
