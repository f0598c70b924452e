<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form_UpdateDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' Form_UpdateDialog
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(540, 520)
        Font = New Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point, CByte(0))
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "Form_UpdateDialog"
        ShowIcon = False
        ShowInTaskbar = True
        StartPosition = FormStartPosition.CenterScreen
        Text = "Cập nhật AlviVex"
        ResumeLayout(False)
    End Sub

    Private pnlHeader As Panel
    Private pnlBody As Panel
    Private pnlFooter As Panel

    Private lblHeaderTitle As Label
    Private lblHeaderSub As Label

    ' Body elements
    Private pnlVersionBadge As Panel
    Private lblCurrentVer As Label
    Private lblNewVer As Label
    Private lblReleaseDate As Label
    Private lblReleaseTitle As Label
    Private rtbNotes As RichTextBox

    Private pnlProgress As Panel
    Private pbDownload As ProgressBar
    Private lblProgressStatus As Label
    Private lblProgressDetail As Label

    ' Footer buttons
    Private btnAction As Button
    Private btnCancelOrRemind As Button
    Private btnWebsite As Button

End Class
