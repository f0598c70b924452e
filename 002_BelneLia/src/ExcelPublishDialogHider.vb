''' <summary>
''' While an export runs, hides the host's "Publishing..." progress window (a window of the host
''' whose title starts with "Publishing"), so only the add-in's own progress shows. It acts whenever
''' messages are pumped, which the progress window does between records.
''' </summary>
Friend NotInheritable Class ExcelPublishDialogHider
    Private _timer As Timer
    Private _hostHwnd As Integer

    Friend Sub Start(hostHwnd As Integer)
        _hostHwnd = hostHwnd
        _timer = New Timer With {.Interval = 50}
        AddHandler _timer.Tick, AddressOf HidePublishingWindows
        _timer.Start()
    End Sub

    Private Sub HidePublishingWindows(sender As Object, e As EventArgs)
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If f.Visible AndAlso f.Text.StartsWith("Publishing", StringComparison.OrdinalIgnoreCase) AndAlso
               (f.Owner Is Nothing OrElse f.Owner.Handle.ToInt32() = _hostHwnd) Then f.Hide()
        Next
    End Sub

    Friend Sub StopHider()
        If _timer Is Nothing Then Return
        _timer.Stop()
        _timer.Dispose()
        _timer = Nothing
    End Sub
End Class
