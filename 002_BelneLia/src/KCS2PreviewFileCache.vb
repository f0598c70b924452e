' Maps cache keys, compared without regard to case, to generated preview file paths, and manages
' those files on disk. Saving a new path for a key deletes the file recorded before it. A lookup
' succeeds only while the recorded file still exists. Clear deletes every file and empties the
' map, while DeleteCachedFiles deletes the files but keeps the entries, so later lookups fail at
' the existence check.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.IO

Friend Class KCS2PreviewFileCache
    Private ReadOnly _cache As Dictionary(Of String, String)

    Public Sub New()
        _cache = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    End Sub

    Friend Function TryGetExistingPath(cacheKey As String, ByRef path As String) As Boolean
        path = Nothing
        Dim cachedPath As String = Nothing
        If Not _cache.TryGetValue(cacheKey, cachedPath) Then
            Return False
        End If

        If String.IsNullOrWhiteSpace(cachedPath) OrElse Not File.Exists(cachedPath) Then
            Return False
        End If

        path = cachedPath
        Return True
    End Function

    Friend Sub Save(cacheKey As String, generatedPath As String)
        If String.IsNullOrWhiteSpace(generatedPath) Then Return

        Dim oldPath As String = Nothing
        ' Deletion is skipped when the same path is saved again, since that would remove the file
        ' just recorded.
        If _cache.TryGetValue(cacheKey, oldPath) AndAlso
           Not String.Equals(oldPath, generatedPath, StringComparison.OrdinalIgnoreCase) Then
            KCS2PreviewHelper.TryDeleteFile(oldPath)
        End If

        _cache(cacheKey) = generatedPath
    End Sub

    Friend Sub Clear()
        For Each kv In _cache
            KCS2PreviewHelper.TryDeleteFile(kv.Value)
        Next
        _cache.Clear()
    End Sub

    Friend Sub DeleteCachedFiles()
        For Each kv In _cache
            KCS2PreviewHelper.TryDeleteFile(kv.Value)
        Next
    End Sub
End Class
