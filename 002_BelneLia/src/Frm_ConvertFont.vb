Public Class Frm_ConvertFont
    ''' <summary>
    ''' Holds the last source value (0, 1 or 2) so the target handler can rebuild codekind from it.
    ''' </summary>
    Dim sourceKind
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Setting Checked here fires the CheckedChanged handlers, which set codekind and sourceKind
        ' before the explicit assignments below.
        Gr1_Op1.Checked = True
        Gr3_Op1.Checked = True
        CheckBox1.Checked = True
        CheckBox2.Checked = True
        codekind = 0
        casekind = 0
        changefont_bln = CheckBox1.Checked
        keepmyF_bln = CheckBox2.Checked
        Me.TopMost = True
    End Sub
    ''' <summary>
    ''' Runs for both the button losing the check and the one gaining it; the Checked tests make
    ''' both runs give the same result.
    ''' </summary>
    Private Sub Group1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Gr1_Op1.CheckedChanged, Gr1_Op2.CheckedChanged, Gr1_Op3.CheckedChanged
        If Gr1_Op1.Checked Then
            Gr1_Op2.Checked = False
            Gr1_Op3.Checked = False
            ' The target matching the source cannot be picked, so it is cleared. Choosing a
            ' source sets codekind to the bare source value; the target still checked adds its
            ' offset again below.
            Gr2_Op1.Enabled = False
            Gr2_Op1.Checked = False
            Gr2_Op2.Enabled = True
            Gr2_Op3.Enabled = True
            codekind = 0
            sourceKind = codekind
            '******************************************
        ElseIf Gr1_Op2.Checked Then
            Gr1_Op1.Checked = False
            Gr1_Op3.Checked = False
            Gr2_Op1.Enabled = True
            Gr2_Op2.Enabled = False
            Gr2_Op2.Checked = False
            Gr2_Op3.Enabled = True
            codekind = 1
            sourceKind = codekind
            '******************************************
        ElseIf Gr1_Op3.Checked Then
            Gr1_Op1.Checked = False
            Gr1_Op2.Checked = False
            Gr2_Op1.Enabled = True
            Gr2_Op2.Enabled = True
            Gr2_Op3.Enabled = False
            Gr2_Op3.Checked = False
            codekind = 2
            sourceKind = codekind
        End If
        Group2_CheckedChanged(sender, e)
    End Sub
    Private Sub Group2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Gr2_Op1.CheckedChanged, Gr2_Op2.CheckedChanged, Gr2_Op3.CheckedChanged
        If Gr2_Op1.Checked Then
            Gr2_Op2.Checked = False
            Gr2_Op3.Checked = False
            CheckBox1.Text = "Đổi font phù hợp với mã đích: .VnTime"
            codekind = sourceKind
            ' codekind is the source value plus a target offset: Unicode (2) to TCVN3 gives 5,
            ' TCVN3 (0) to Unicode gives 9. Starting from sourceKind stops repeated clicks from stacking
            ' offsets.
            codekind += 3
            '******************************************
        ElseIf Gr2_Op2.Checked Then
            Gr2_Op1.Checked = False
            Gr2_Op3.Checked = False
            CheckBox1.Text = "Đổi font phù hợp với mã đích: VNI-Times"
            codekind = sourceKind
            codekind += 6
            '******************************************
        ElseIf Gr2_Op3.Checked Then
            Gr2_Op1.Checked = False
            Gr2_Op2.Checked = False
            CheckBox1.Text = "Đổi font phù hợp với mã đích: Times New Roman"
            codekind = sourceKind
            codekind += 9
        End If
        ' casekind depends on codekind, so it is worked out again for the case button checked.
        Group3_CheckedChanged(sender, e)
    End Sub
    Private Sub Group3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Gr3_Op1.CheckedChanged, Gr3_Op2.CheckedChanged, Gr3_Op3.CheckedChanged, Gr3_Op4.CheckedChanged
        If Gr3_Op1.Checked Then
            Gr3_Op2.Checked = False
            Gr3_Op3.Checked = False
            Gr3_Op4.Checked = False
            casekind = 0
            '******************************************
        ElseIf Gr3_Op2.Checked Then
            Gr3_Op1.Checked = False
            Gr3_Op3.Checked = False
            Gr3_Op4.Checked = False
            ' Values 1, 6 and 8 select the case codes 4 to 6, all others 1 to 3. casekind is read
            ' from codekind when a case button changes and again after codekind changes.
            If codekind = 8 Or codekind = 6 Or codekind = 1 Then casekind = 5 Else casekind = 2
            '******************************************
        ElseIf Gr3_Op3.Checked Then
            Gr3_Op1.Checked = False
            Gr3_Op2.Checked = False
            Gr3_Op4.Checked = False
            If codekind = 8 Or codekind = 6 Or codekind = 1 Then casekind = 4 Else casekind = 1
            '******************************************
        ElseIf Gr3_Op4.Checked Then
            Gr3_Op1.Checked = False
            Gr3_Op2.Checked = False
            Gr3_Op3.Checked = False
            If codekind = 8 Or codekind = 6 Or codekind = 1 Then casekind = 6 Else casekind = 3
        End If
    End Sub
    Private Sub But_Exit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles But_Exit.Click
        Me.Close()
    End Sub
    Private Sub But_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles But_OK.Click
        ConvertFont()
    End Sub
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        changefont_bln = CheckBox1.Checked
    End Sub
    Private Sub CheckBox2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox2.CheckedChanged
        keepmyF_bln = CheckBox2.Checked
    End Sub
End Class
