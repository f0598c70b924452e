' Shared helpers for a preview tree whose top-level nodes hold a PreviewItem in Tag and whose
' child nodes hold a sheet name string. They build node captions, snapshot check states and
' restore them by code and "code|sheet" keys, count and collect the checked items for export, and
' resolve which item and sheet a selected node points to. They also build preview cache keys and
' delete preview files, and KCS2PreviewFileCache relies on TryDeleteFile for its own deletions.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.Windows.Forms

Friend NotInheritable Class KCS2PreviewHelper
    Private Sub New()
    End Sub

    Friend Shared Function BuildParentNodeText(item As PreviewItem) As String
        Return $"{item.Code} | Ngày: {item.DateValue} ({item.ChecklistCount})"
    End Function

    Friend Shared Function BuildChildNodeText(item As PreviewItem, sheetName As String,
                                              showCode As Boolean, showName As Boolean, showDate As Boolean) As String
        Dim parts As New List(Of String)()

        ' The date stays "N/A" when SheetDates is Nothing, and the blank check below also covers a
        ' lookup that finds no value.
        Dim sheetDate As String = "N/A"
        If item.SheetDates IsNot Nothing Then
            item.SheetDates.TryGetValue(sheetName, sheetDate)
            If String.IsNullOrWhiteSpace(sheetDate) Then sheetDate = "N/A"
        End If

        ' The name falls back to the sheet name itself unless TenC holds a non-blank entry for
        ' that sheet.
        Dim sheetTenC As String = sheetName
        If item.TenC IsNot Nothing Then
            Dim tenCValue As String = Nothing
            If item.TenC.TryGetValue(sheetName, tenCValue) AndAlso Not String.IsNullOrWhiteSpace(tenCValue) Then
                sheetTenC = tenCValue
            End If
        End If

        If showCode Then parts.Add(sheetName)
        If showName Then parts.Add(sheetTenC)
        If showDate Then parts.Add(sheetDate)

        ' Parts join in a fixed order of code, name and date, for example "S1 - S1 - N/A". With
        ' all three flags off, the bare sheet name is returned, so the caption is never empty.
        If parts.Count > 0 Then
            Return String.Join(" - ", parts)
        End If

        Return sheetName
    End Function

    ''' <summary>
    ''' For example, code "A01" and sheet "S2" give "A01|S2", stored in the same dictionary as the
    ''' plain parent codes.
    ''' </summary>
    Friend Shared Function BuildChildCheckKey(code As String, sheetName As String) As String
        Return code & "|" & sheetName
    End Function

    ''' <summary>
    ''' A saved state always wins. For an unknown key, a node added to a tree that already had nodes
    ''' gets defaultWhenNew, while on a first fill every node starts checked.
    ''' </summary>
    Friend Shared Function GetRestoredCheck(state As Dictionary(Of String, Boolean),
                                            key As String,
                                            defaultWhenNew As Boolean,
                                            hadExistingNodes As Boolean) As Boolean
        Dim oldChecked As Boolean
        If state IsNot Nothing AndAlso state.TryGetValue(key, oldChecked) Then
            Return oldChecked
        End If

        Return If(hadExistingNodes, defaultWhenNew, True)
    End Function

    ''' <summary>
    ''' Parents without a PreviewItem or a code are skipped together with their children, and
    ''' children whose Tag is not a non-blank string are ignored. Pass the result to
    ''' GetRestoredCheck after the tree is rebuilt.
    ''' </summary>
    Friend Shared Function CaptureCheckState(tree As TreeView) As Dictionary(Of String, Boolean)
        Dim state As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        If tree Is Nothing Then Return state

        For Each parentNode As TreeNode In tree.Nodes
            Dim parentItem = TryCast(parentNode.Tag, PreviewItem)
            If parentItem Is Nothing OrElse String.IsNullOrWhiteSpace(parentItem.Code) Then
                Continue For
            End If

            state(parentItem.Code) = parentNode.Checked

            For Each childNode As TreeNode In parentNode.Nodes
                Dim childSheetName = TryCast(childNode.Tag, String)
                If Not String.IsNullOrWhiteSpace(childSheetName) Then
                    state(BuildChildCheckKey(parentItem.Code, childSheetName)) = childNode.Checked
                End If
            Next
        Next

        Return state
    End Function

    ''' <summary>
    ''' Children are counted only under checked parents, so a checked sheet under an unchecked
    ''' parent adds nothing to totalSheets.
    ''' </summary>
    Friend Shared Function CountSelection(tree As TreeView,
                                          ByRef totalSelected As Integer,
                                          ByRef totalSheets As Integer) As String
        totalSelected = 0
        totalSheets = 0
        If tree Is Nothing Then Return "Đã chọn: 0 hồ sơ · 0 checklist"

        For Each parentNode As TreeNode In tree.Nodes
            If Not parentNode.Checked Then
                Continue For
            End If

            totalSelected += 1
            For Each childNode As TreeNode In parentNode.Nodes
                If childNode.Checked Then
                    totalSheets += 1
                End If
            Next
        Next

        Return $"Đã chọn: {totalSelected} hồ sơ · {totalSheets} checklist"
    End Function

    ''' <summary>
    ''' True only for the OnlySheet2 and OnlySheet3 scopes.
    ''' </summary>
    Friend Shared Function IsChecklistSelectionLocked(scope As KcsExportService.PrintScope) As Boolean
        Return scope = KcsExportService.PrintScope.OnlySheet2 OrElse
               scope = KcsExportService.PrintScope.OnlySheet3
    End Function

    ''' <summary>
    ''' Returns new PreviewItem objects rather than the ones in the tree, so that SheetNames and
    ''' ChecklistCount reflect only the checked children. The other fields are carried over from the
    ''' tree's item.
    ''' </summary>
    Friend Shared Function CollectSelectedExportItems(tree As TreeView,
                                                      scope As KcsExportService.PrintScope) As List(Of PreviewItem)
        Dim selected As New List(Of PreviewItem)

        If tree Is Nothing Then Return selected

        For Each parentNode As TreeNode In tree.Nodes
            If Not parentNode.Checked Then
                Continue For
            End If

            Dim item = TryCast(parentNode.Tag, PreviewItem)
            If item Is Nothing Then
                Continue For
            End If

            Dim checkedSheets As New List(Of String)()
            For Each childNode As TreeNode In parentNode.Nodes
                If Not childNode.Checked Then
                    Continue For
                End If
                Dim sheetName = TryCast(childNode.Tag, String)
                If Not String.IsNullOrWhiteSpace(sheetName) Then
                    checkedSheets.Add(sheetName)
                End If
            Next

            ' Under OnlyChecklist, a checked parent with no checked sheets is dropped. Under other
            ' scopes it is kept with an empty SheetNames list and a count of 0.
            If scope = KcsExportService.PrintScope.OnlyChecklist AndAlso checkedSheets.Count = 0 Then
                Continue For
            End If

            selected.Add(New PreviewItem() With {
                .RowIndex = item.RowIndex,
                .Code = item.Code,
                .DateValue = item.DateValue,
                .ChecklistCount = checkedSheets.Count,
                .SheetNames = checkedSheets,
                .SheetDates = item.SheetDates,
                .TenC = item.TenC,
                .Checklist9PdfPath = item.Checklist9PdfPath,
                .CongTacNtValue = item.CongTacNtValue
            })
        Next

        Return selected
    End Function

    ''' <summary>
    ''' Items whose SheetNames is Nothing or empty count as having no checklist.
    ''' </summary>
    Friend Shared Function HasAnyCheckedChecklist(items As List(Of PreviewItem)) As Boolean
        If items Is Nothing Then Return False

        For Each it In items
            If it.SheetNames IsNot Nothing AndAlso it.SheetNames.Count > 0 Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' A level 0 node yields its item and an empty sheet name. A level 1 node yields its parent's
    ''' item and its own Tag, or its Text when the Tag is not a usable string. Deeper nodes, or
    ''' nodes without a PreviewItem, return False.
    ''' </summary>
    Friend Shared Function TryResolvePreviewTarget(node As TreeNode,
                                                   ByRef item As PreviewItem,
                                                   ByRef sheetName As String) As Boolean
        item = Nothing
        sheetName = ""
        If node Is Nothing Then Return False

        If node.Level = 0 Then
            item = TryCast(node.Tag, PreviewItem)
            sheetName = ""
            Return item IsNot Nothing
        End If

        If node.Level = 1 AndAlso node.Parent IsNot Nothing Then
            item = TryCast(node.Parent.Tag, PreviewItem)
            If item Is Nothing Then Return False

            sheetName = TryCast(node.Tag, String)
            If String.IsNullOrWhiteSpace(sheetName) Then sheetName = node.Text
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' The scope is formatted by its enum name. For example, OnlySheet2 with code "A01" and sheet
    ''' "S2" gives "OnlySheet2|A01|S2", so the same sheet under different scopes gets separate cache
    ''' entries. A parent target with an empty sheet name ends in "|".
    ''' </summary>
    Friend Shared Function BuildPreviewCacheKey(code As String,
                                                sheetName As String,
                                                scope As KcsExportService.PrintScope) As String
        Return $"{scope}|{code}|{sheetName}"
    End Function

    ''' <summary>
    ''' Only paths containing "Preview_", matched case-sensitively, are deleted, and other FilePath
    ''' values are left on disk.
    ''' </summary>
    Friend Shared Sub CleanupItemPreviewFiles(items As List(Of PreviewItem))
        If items Is Nothing Then Return

        For Each it In items
            If String.IsNullOrEmpty(it.FilePath) OrElse Not it.FilePath.Contains("Preview_") Then
                Continue For
            End If

            TryDeleteFile(it.FilePath)
        Next
    End Sub

    ''' <summary>
    ''' Any exception from the existence check or the delete is swallowed, so loops that call this
    ''' keep going when a single delete fails.
    ''' </summary>
    Friend Shared Sub TryDeleteFile(path As String)
        If String.IsNullOrWhiteSpace(path) Then Return
        Try
            If File.Exists(path) Then
                File.Delete(path)
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
