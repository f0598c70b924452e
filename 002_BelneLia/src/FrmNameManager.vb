Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Trình quản lý Named Range: các Name của workbook đang mở và vùng chúng tham chiếu; thêm, sửa,
''' xoá một Name.
''' </summary>
Friend Class FrmNameManager
    Inherits Form

    ''' <summary>
    ''' This is the single shared window handed out by Instance.
    ''' </summary>
    Private Shared _instance As FrmNameManager
    ''' <summary>
    ''' With single selection, SelectedItems(0) is the only selected Name. HideSelection False keeps
    ''' the row highlighted while the user types in the text boxes.
    ''' </summary>
    Private ReadOnly lstNames As New ListView With {.View = View.Details, .FullRowSelect = True, .HideSelection = False, .MultiSelect = False}
    Private ReadOnly txtName As New TextBox
    Private ReadOnly txtRefersTo As New TextBox
    Private ReadOnly btnAdd As New Button With {.Text = "Thêm"}
    Private ReadOnly btnEdit As New Button With {.Text = "Sửa"}
    Private ReadOnly btnDelete As New Button With {.Text = "Xoá"}
    Private ReadOnly btnClose As New Button With {.Text = "Đóng"}

    Friend Shared ReadOnly Property Instance As FrmNameManager
        Get
            ' A closed form is disposed, so a new one is built (as Frm_Author's Instance does).
            If _instance Is Nothing OrElse _instance.IsDisposed Then _instance = New FrmNameManager()
            Return _instance
        End Get
    End Property

    Public Sub New()
        Text = "Quản lý Names"
        ClientSize = New Size(560, 380)
        StartPosition = FormStartPosition.CenterScreen
        lstNames.Bounds = New Rectangle(10, 10, 540, 250)
        lstNames.Columns.Add("Name", 180)
        lstNames.Columns.Add("Tham chiếu", 340)
        Controls.Add(lstNames)
        Controls.Add(New Label With {.Text = "Tên:", .Bounds = New Rectangle(10, 272, 80, 22)})
        txtName.Bounds = New Rectangle(95, 270, 455, 22)
        Controls.Add(txtName)
        Controls.Add(New Label With {.Text = "Tham chiếu:", .Bounds = New Rectangle(10, 302, 80, 22)})
        txtRefersTo.Bounds = New Rectangle(95, 300, 455, 22)
        Controls.Add(txtRefersTo)
        ' The buttons sit 100 px apart and are 90 px wide: 150, 250, 350 and 450, so the last one
        ' ends at 540 inside the 560 px client area.
        Dim x As Integer = 150
        For Each b In {btnAdd, btnEdit, btnDelete, btnClose}
            b.Bounds = New Rectangle(x, 340, 90, 28)
            Controls.Add(b)
            x += 100
        Next
        AddHandler btnAdd.Click, Sub() AddName()
        AddHandler btnEdit.Click, Sub() EditName()
        AddHandler btnDelete.Click, Sub() DeleteName()
        AddHandler btnClose.Click, Sub() Close()
        AddHandler lstNames.SelectedIndexChanged, Sub() ShowSelected()
    End Sub

    ''' <summary>
    ''' The active workbook is read again on every access, so each action works on whichever
    ''' workbook is active at that moment, not on a stored reference.
    ''' </summary>
    Private ReadOnly Property Wb As Workbook
        Get
            Return Globals.ThisAddIn.Application.ActiveWorkbook
        End Get
    End Property

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        LoadNames()
    End Sub

    ''' <summary>Loaded again each time the window is activated, so the list shows the names of the workbook now active.</summary>
    Protected Overrides Sub OnActivated(e As EventArgs)
        MyBase.OnActivated(e)
        LoadNames()
    End Sub

    Friend Sub LoadNames()
        ' The list is cleared first, so repeated loads from OnLoad and OnActivated never duplicate
        ' rows. With no active workbook, the list stays empty.
        lstNames.Items.Clear()
        If Wb Is Nothing Then Return
        For Each nm As Name In Wb.Names
            Dim refersTo As String = ""
            ' Reading RefersTo can throw for some names. Such a name is still listed, with an
            ' empty reference, instead of stopping the load.
            Try
                refersTo = CStr(nm.RefersTo)
            Catch ex As Exception
            End Try
            lstNames.Items.Add(New ListViewItem({nm.Name, refersTo}))
        Next
    End Sub

    ''' <summary>
    ''' The selected row is copied into the text boxes, so Sửa starts from the current values.
    ''' Losing the selection leaves the boxes unchanged.
    ''' </summary>
    Private Sub ShowSelected()
        If lstNames.SelectedItems.Count = 0 Then Return
        txtName.Text = lstNames.SelectedItems(0).Text
        txtRefersTo.Text = lstNames.SelectedItems(0).SubItems(1).Text
    End Sub

    ''' <summary>
    ''' The lookup uses the listed text in the active workbook's Names. When nothing is selected, it
    ''' shows a hint and returns Nothing, and the callers stop on that.
    ''' </summary>
    Private Function SelectedName() As Name
        If lstNames.SelectedItems.Count = 0 Then
            MessageBox.Show("Hãy chọn một Name trong danh sách.", "Quản lý Names", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return Nothing
        End If
        Return Wb.Names.Item(lstNames.SelectedItems(0).Text)
    End Function

    Private Sub AddName()
        Try
            ' The reference always gets exactly one leading "=": "A1", "=A1" and "==A1" all become
            ' "=A1". Errors raised by Excel, such as an invalid name, are reported through
            ' Helper.BaoLoi.
            Wb.Names.Add(txtName.Text.Trim(), "=" & txtRefersTo.Text.Trim().TrimStart("="c))
            LoadNames()
        Catch ex As Exception
            Helper.BaoLoi("Không thêm được Name: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Changes what the selected Name refers to, and renames it when the name box differs.</summary>
    Private Sub EditName()
        Dim nm = SelectedName()
        If nm Is Nothing Then Return
        Try
            ' The reference is changed before the rename, so if the rename fails, the new
            ' reference has already been applied when the error is shown.
            nm.RefersTo = "=" & txtRefersTo.Text.Trim().TrimStart("="c)
            If txtName.Text.Trim() <> nm.Name Then nm.Name = txtName.Text.Trim()
            LoadNames()
        Catch ex As Exception
            Helper.BaoLoi("Không sửa được Name: " & ex.Message)
        End Try
    End Sub

    Private Sub DeleteName()
        Dim nm = SelectedName()
        If nm Is Nothing Then Return
        ' Nothing is deleted unless the user answers Yes. The text boxes are cleared afterwards
        ' because they described the deleted Name.
        If MessageBox.Show("Xoá Name " & nm.Name & "?", "Quản lý Names", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        nm.Delete()
        LoadNames()
        txtName.Text = ""
        txtRefersTo.Text = ""
    End Sub
End Class
