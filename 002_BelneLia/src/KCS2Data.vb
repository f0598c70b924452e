' Two plain data holders with no behavior of their own: a per-item record with list, map and path
' fields, and a settings object holding an Excel interop workbook with sheet, range, title and row
' settings.
Imports Microsoft.Office.Interop.Excel

Public Class PreviewItem
    Public Property RowIndex As Integer
    Public Property Code As String
    Public Property DateValue As String
    Public Property ChecklistCount As Integer
    ''' <summary>
    ''' SheetNames and SheetDates start as Nothing, so callers must assign them before use; TenC is
    ''' created empty with each instance.
    ''' </summary>
    Public Property SheetNames As List(Of String)
    Public Property SheetDates As Dictionary(Of String, String)
    Public Property TenC As New Dictionary(Of String, String)
    ''' <summary>
    ''' These three strings default to empty rather than Nothing.
    ''' </summary>
    Public Property FilePath As String = ""
    Public Property Checklist9PdfPath As String = ""
    Public Property CongTacNtValue As String = ""
End Class
Public Class ConfigData
    ''' <summary>
    ''' Holds a live Excel interop Workbook object, not a file path.
    ''' </summary>
    Public Property SourceWorkbook As Workbook
    Public Property Sheet1 As String
    Public Property Sheet2 As String
    Public Property Sheet3 As String
    Public Property OutputFolder As String
    Public Property RangeAddress As String
    Public Property HideMarker As String
    Public Property SheetList As List(Of String)
    Public Property SheetListSet As HashSet(Of String)
    Public Property ChecklistTitles As List(Of String)
    Public Property ConditionValue As String
    Public Property ConditionTitle As String

    Public Property TitleRow As Integer
    Public Property RowTitle As Integer
    Public Property RepeatTitle As String
    Public Property Checklist9PdfTitle As String
    Public Property Checklist10FieldTitle As String

End Class
