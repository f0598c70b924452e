' Temporarily turns off Excel screen updating and, on request, automatic calculation, alerts and
' events, then puts the captured values back when disposed. The constructor reads each setting
' through TryRead before changing anything. Only settings that were read successfully are changed
' and later restored, so a failed COM read leaves that setting untouched on both ends.
Imports Microsoft.Office.Interop.Excel
''' Scope qui réduit/restore l'état UI Excel (anti-flicker et accélération).
Friend Structure ExcelUiStateScope
    Implements IDisposable

    Private ReadOnly _app As Application
    Private ReadOnly _oldScreenUpdating As Boolean
    Private ReadOnly _restoreScreenUpdating As Boolean
    Private ReadOnly _oldCalculation As XlCalculation
    Private ReadOnly _restoreCalculation As Boolean
    Private ReadOnly _oldDisplayAlerts As Boolean
    Private ReadOnly _restoreDisplayAlerts As Boolean
    Private ReadOnly _oldEnableEvents As Boolean
    Private ReadOnly _restoreEnableEvents As Boolean
    ''' <summary>
    ''' Set on the first Dispose so that later calls do nothing.
    ''' </summary>
    Private _disposed As Boolean

    ''' Initialise un scope pour `app` et applique les réglages demandés.
    Friend Sub New(app As Application, Optional setManualCalc As Boolean = True, Optional setDisplayAlertsFalse As Boolean = False, Optional setEnableEventsFalse As Boolean = False)
        _app = app
        _disposed = False

        ' Fallback values that are kept only when a read fails, in which case the matching restore
        ' flag is False and the value is never written back.
        Dim oldScreenUpdating = True
        Dim oldCalculation = XlCalculation.xlCalculationAutomatic
        Dim oldDisplayAlerts = True
        Dim oldEnableEvents = True

        ' AndAlso skips the read when app is Nothing, so all four restore flags end up False and
        ' neither the constructor nor Dispose touches Excel.
        _restoreScreenUpdating = app IsNot Nothing AndAlso TryRead(Function() app.ScreenUpdating, oldScreenUpdating)
        _restoreCalculation = app IsNot Nothing AndAlso TryRead(Function() app.Calculation, oldCalculation)
        _restoreDisplayAlerts = app IsNot Nothing AndAlso TryRead(Function() app.DisplayAlerts, oldDisplayAlerts)
        _restoreEnableEvents = app IsNot Nothing AndAlso TryRead(Function() app.EnableEvents, oldEnableEvents)

        _oldScreenUpdating = oldScreenUpdating
        _oldCalculation = oldCalculation
        _oldDisplayAlerts = oldDisplayAlerts
        _oldEnableEvents = oldEnableEvents

        If app IsNot Nothing Then
            ' Screen updating is always switched off when it could be read; there is no option to
            ' keep it on.
            If _restoreScreenUpdating Then app.ScreenUpdating = False
            ' With the default setManualCalc True, calculation becomes manual. If reading
            ' Calculation threw, the option is ignored and Dispose leaves it alone.
            If setManualCalc AndAlso _restoreCalculation Then app.Calculation = XlCalculation.xlCalculationManual
            If setDisplayAlertsFalse AndAlso _restoreDisplayAlerts Then app.DisplayAlerts = False
            If setEnableEventsFalse AndAlso _restoreEnableEvents Then app.EnableEvents = False
        End If
    End Sub

    ''' Tente de lire une valeur COM avec relais.
    Private Shared Function TryRead(Of T)(read As Func(Of T), ByRef value As T) As Boolean
        Try
            ' On any exception, value keeps the fallback the caller passed in and False is
            ' returned.
            value = read()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' Restaure l'état Excel initial de manière idempotente (try/catch).
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True

        If _app IsNot Nothing Then
            ' Settings are restored in the reverse order of the changes. Each write has its own
            ' Try, so one failing COM call does not stop the rest.
            If _restoreEnableEvents Then
                Try
                    _app.EnableEvents = _oldEnableEvents
                Catch ex As Exception
                End Try
            End If

            If _restoreDisplayAlerts Then
                Try
                    _app.DisplayAlerts = _oldDisplayAlerts
                Catch ex As Exception
                End Try
            End If

            If _restoreCalculation Then
                Try
                    _app.Calculation = _oldCalculation
                Catch ex As Exception
                End Try
            End If

            If _restoreScreenUpdating Then
                Try
                    _app.ScreenUpdating = _oldScreenUpdating
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub
End Structure
