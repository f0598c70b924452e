<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Frm_ConvertFont
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Gr1_Op3 = New System.Windows.Forms.RadioButton
        Me.Gr1_Op2 = New System.Windows.Forms.RadioButton
        Me.Gr1_Op1 = New System.Windows.Forms.RadioButton
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.Gr2_Op3 = New System.Windows.Forms.RadioButton
        Me.Gr2_Op2 = New System.Windows.Forms.RadioButton
        Me.Gr2_Op1 = New System.Windows.Forms.RadioButton
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.Gr3_Op4 = New System.Windows.Forms.RadioButton
        Me.Gr3_Op3 = New System.Windows.Forms.RadioButton
        Me.Gr3_Op2 = New System.Windows.Forms.RadioButton
        Me.Gr3_Op1 = New System.Windows.Forms.RadioButton
        Me.CheckBox1 = New System.Windows.Forms.CheckBox
        Me.But_OK = New System.Windows.Forms.Button
        Me.But_Exit = New System.Windows.Forms.Button
        Me.CheckBox2 = New System.Windows.Forms.CheckBox
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Gr1_Op3)
        Me.GroupBox1.Controls.Add(Me.Gr1_Op2)
        Me.GroupBox1.Controls.Add(Me.Gr1_Op1)
        Me.GroupBox1.Location = New System.Drawing.Point(13, 13)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(138, 91)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Mã nguồn"
        '
        'Gr1_Op3
        '
        Me.Gr1_Op3.AutoSize = True
        Me.Gr1_Op3.Location = New System.Drawing.Point(6, 66)
        Me.Gr1_Op3.Name = "Gr1_Op3"
        Me.Gr1_Op3.Size = New System.Drawing.Size(65, 17)
        Me.Gr1_Op3.TabIndex = 2
        Me.Gr1_Op3.TabStop = True
        Me.Gr1_Op3.Text = "Unicode"
        Me.Gr1_Op3.UseVisualStyleBackColor = True
        '
        'Gr1_Op2
        '
        Me.Gr1_Op2.AutoSize = True
        Me.Gr1_Op2.Location = New System.Drawing.Point(6, 43)
        Me.Gr1_Op2.Name = "Gr1_Op2"
        Me.Gr1_Op2.Size = New System.Drawing.Size(43, 17)
        Me.Gr1_Op2.TabIndex = 1
        Me.Gr1_Op2.TabStop = True
        Me.Gr1_Op2.Text = "VNI"
        Me.Gr1_Op2.UseVisualStyleBackColor = True
        '
        'Gr1_Op1
        '
        Me.Gr1_Op1.AutoSize = True
        Me.Gr1_Op1.Location = New System.Drawing.Point(7, 20)
        Me.Gr1_Op1.Name = "Gr1_Op1"
        Me.Gr1_Op1.Size = New System.Drawing.Size(60, 17)
        Me.Gr1_Op1.TabIndex = 0
        Me.Gr1_Op1.TabStop = True
        Me.Gr1_Op1.Text = "TCVN3"
        Me.Gr1_Op1.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Gr2_Op3)
        Me.GroupBox2.Controls.Add(Me.Gr2_Op2)
        Me.GroupBox2.Controls.Add(Me.Gr2_Op1)
        Me.GroupBox2.Location = New System.Drawing.Point(157, 13)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(138, 91)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Mã đích"
        '
        'Gr2_Op3
        '
        Me.Gr2_Op3.AutoSize = True
        Me.Gr2_Op3.Location = New System.Drawing.Point(6, 66)
        Me.Gr2_Op3.Name = "Gr2_Op3"
        Me.Gr2_Op3.Size = New System.Drawing.Size(65, 17)
        Me.Gr2_Op3.TabIndex = 2
        Me.Gr2_Op3.TabStop = True
        Me.Gr2_Op3.Text = "Unicode"
        Me.Gr2_Op3.UseVisualStyleBackColor = True
        '
        'Gr2_Op2
        '
        Me.Gr2_Op2.AutoSize = True
        Me.Gr2_Op2.Location = New System.Drawing.Point(6, 43)
        Me.Gr2_Op2.Name = "Gr2_Op2"
        Me.Gr2_Op2.Size = New System.Drawing.Size(43, 17)
        Me.Gr2_Op2.TabIndex = 1
        Me.Gr2_Op2.TabStop = True
        Me.Gr2_Op2.Text = "VNI"
        Me.Gr2_Op2.UseVisualStyleBackColor = True
        '
        'Gr2_Op1
        '
        Me.Gr2_Op1.AutoSize = True
        Me.Gr2_Op1.Location = New System.Drawing.Point(7, 20)
        Me.Gr2_Op1.Name = "Gr2_Op1"
        Me.Gr2_Op1.Size = New System.Drawing.Size(60, 17)
        Me.Gr2_Op1.TabIndex = 0
        Me.Gr2_Op1.TabStop = True
        Me.Gr2_Op1.Text = "TCVN3"
        Me.Gr2_Op1.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Gr3_Op4)
        Me.GroupBox3.Controls.Add(Me.Gr3_Op3)
        Me.GroupBox3.Controls.Add(Me.Gr3_Op2)
        Me.GroupBox3.Controls.Add(Me.Gr3_Op1)
        Me.GroupBox3.Location = New System.Drawing.Point(301, 13)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(138, 110)
        Me.GroupBox3.TabIndex = 2
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Lựa chọn"
        '
        'Gr3_Op4
        '
        Me.Gr3_Op4.AutoSize = True
        Me.Gr3_Op4.Location = New System.Drawing.Point(7, 89)
        Me.Gr3_Op4.Name = "Gr3_Op4"
        Me.Gr3_Op4.Size = New System.Drawing.Size(107, 17)
        Me.Gr3_Op4.TabIndex = 3
        Me.Gr3_Op4.TabStop = True
        Me.Gr3_Op4.Text = "Đầu câu viết hoa"
        Me.Gr3_Op4.UseVisualStyleBackColor = True
        '
        'Gr3_Op3
        '
        Me.Gr3_Op3.AutoSize = True
        Me.Gr3_Op3.Location = New System.Drawing.Point(7, 66)
        Me.Gr3_Op3.Name = "Gr3_Op3"
        Me.Gr3_Op3.Size = New System.Drawing.Size(76, 17)
        Me.Gr3_Op3.TabIndex = 2
        Me.Gr3_Op3.TabStop = True
        Me.Gr3_Op3.Text = "Chữ in hoa"
        Me.Gr3_Op3.UseVisualStyleBackColor = True
        '
        'Gr3_Op2
        '
        Me.Gr3_Op2.AutoSize = True
        Me.Gr3_Op2.Location = New System.Drawing.Point(7, 43)
        Me.Gr3_Op2.Name = "Gr3_Op2"
        Me.Gr3_Op2.Size = New System.Drawing.Size(80, 17)
        Me.Gr3_Op2.TabIndex = 1
        Me.Gr3_Op2.TabStop = True
        Me.Gr3_Op2.Text = "Chữ thường"
        Me.Gr3_Op2.UseVisualStyleBackColor = True
        '
        'Gr3_Op1
        '
        Me.Gr3_Op1.AutoSize = True
        Me.Gr3_Op1.Location = New System.Drawing.Point(7, 20)
        Me.Gr3_Op1.Name = "Gr3_Op1"
        Me.Gr3_Op1.Size = New System.Drawing.Size(92, 17)
        Me.Gr3_Op1.TabIndex = 0
        Me.Gr3_Op1.TabStop = True
        Me.Gr3_Op1.Text = "Giữ định dạng"
        Me.Gr3_Op1.UseVisualStyleBackColor = True
        '
        'CheckBox1
        '
        Me.CheckBox1.AutoSize = True
        Me.CheckBox1.Location = New System.Drawing.Point(13, 111)
        Me.CheckBox1.Name = "CheckBox1"
        Me.CheckBox1.Size = New System.Drawing.Size(209, 17)
        Me.CheckBox1.TabIndex = 3
        Me.CheckBox1.Text = "Chuyển font cho phù hợp với mã đích:"
        Me.CheckBox1.UseVisualStyleBackColor = True
        '
        'But_OK
        '
        Me.But_OK.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.But_OK.Location = New System.Drawing.Point(157, 129)
        Me.But_OK.Name = "But_OK"
        Me.But_OK.Size = New System.Drawing.Size(138, 23)
        Me.But_OK.TabIndex = 5
        Me.But_OK.Text = "OK"
        Me.But_OK.UseVisualStyleBackColor = True
        '
        'But_Exit
        '
        Me.But_Exit.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.But_Exit.Location = New System.Drawing.Point(301, 129)
        Me.But_Exit.Name = "But_Exit"
        Me.But_Exit.Size = New System.Drawing.Size(138, 23)
        Me.But_Exit.TabIndex = 6
        Me.But_Exit.Text = "Thoát"
        Me.But_Exit.UseVisualStyleBackColor = True
        '
        'CheckBox2
        '
        Me.CheckBox2.AutoSize = True
        Me.CheckBox2.Location = New System.Drawing.Point(13, 131)
        Me.CheckBox2.Name = "CheckBox2"
        Me.CheckBox2.Size = New System.Drawing.Size(93, 17)
        Me.CheckBox2.TabIndex = 3
        Me.CheckBox2.Text = "Giữ công thức"
        Me.CheckBox2.UseVisualStyleBackColor = True
        '
        'Frm_ConvertFont
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(448, 160)
        Me.Controls.Add(Me.But_Exit)
        Me.Controls.Add(Me.But_OK)
        Me.Controls.Add(Me.CheckBox2)
        Me.Controls.Add(Me.CheckBox1)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "Frm_ConvertFont"
        Me.Text = "Chuyển đổi font chữ"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Gr1_Op3 As System.Windows.Forms.RadioButton
    Friend WithEvents Gr1_Op2 As System.Windows.Forms.RadioButton
    Friend WithEvents Gr1_Op1 As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Gr2_Op3 As System.Windows.Forms.RadioButton
    Friend WithEvents Gr2_Op2 As System.Windows.Forms.RadioButton
    Friend WithEvents Gr2_Op1 As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Gr3_Op3 As System.Windows.Forms.RadioButton
    Friend WithEvents Gr3_Op2 As System.Windows.Forms.RadioButton
    Friend WithEvents Gr3_Op1 As System.Windows.Forms.RadioButton
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents But_OK As System.Windows.Forms.Button
    Friend WithEvents But_Exit As System.Windows.Forms.Button
    Friend WithEvents Gr3_Op4 As System.Windows.Forms.RadioButton
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
End Class
