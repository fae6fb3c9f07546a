' Window that hosts a ctlAlerts control listing current alerts. It relays the control's user
' actions (add, edit, delete, and double-click to chart) to its owner as events of its own. The
' owner pushes alert changes in through AddAlert, UpdateAlert and RemoveAlert, which pass straight
' to the control. Initialize must run before the form loads, because it stores the parent handle
' that Load uses for reparenting and gives the control an INI object for its setup. A user close
' only hides the form. Shutdown saves the control's and the form's state, sets a flag, and then
' really closes it.
Imports ZenveLor
Imports VelnoMex
Friend Class frmAlertsViewer
    Inherits frmBase

    Private WithEvents ctlAlerts As New ctlAlerts
    ''' <summary>
    ''' Set only by Shutdown. While it is False, closing the window hides it instead of closing it.
    ''' </summary>
    Private mbShutdown As Boolean
    Private mbHookInstalled As Boolean
    ''' <summary>
    ''' Stored by Initialize and used in Load to attach this window to its parent. It stays zero
    ''' until Initialize runs.
    ''' </summary>
    Private mnParentHandle As Integer

    ''' <summary>
    ''' Raised when a valid double-click in the alert grid asks for a chart of that alert's symbol,
    ''' periodicity and compression.
    ''' </summary>
    Friend Event OnReplaceChart(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
    Friend Event OnAddAlert()
    Friend Event OnEditAlert(ByVal nAlertID As Integer)
    Friend Event OnDeleteAlert(ByVal nAlertID As Integer)

    Protected Overrides Sub TranslateForm()

        Me.Text = TL("Current Alerts")

    End Sub

    Protected Overrides Sub InitializeNSComponents()

        Call ctlAlerts.SetControlSize(lblctlAlerts)
    End Sub

    Private Sub frmAlertsViewer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sNativeException As String = String.Empty
        Try

            Dim oIni As VelnoMex.CIni
            'Set the dialog to the same position as last time

            oIni = New CIni(CDBUtils.BrokerageDBPath(), CDBUtils.INITableName)

            oIni.RestoreFormPosition(Me, Me.Location, Me.Size)
            oIni.Dispose()

            SyvaNo.CFormUtils.SetParentWindow(mnParentHandle, Me.Handle.ToInt32)
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, True)
        End Try
    End Sub

    Private Sub frmAlertsViewer_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim sNativeException As String = String.Empty
        Try

            ' Cancelling the close keeps the form and its control alive, so it can be shown again
            ' with its alert list intact. The close is allowed through only after Shutdown has set
            ' the flag.
            If Not mbShutdown Then
                Me.Hide()
                e.Cancel = True
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, True)
        End Try
    End Sub

    Private Sub ctlAlerts_OnGridDoubleClick(ByVal sender As Object, ByVal e As ctlAlerts.GridClickEventArgs) Handles ctlAlerts.OnGridDoubleClick

        Dim sNativeException As String = String.Empty
        Try


            ' Double-clicks that the control does not mark as valid are ignored, so no chart
            ' replacement is requested.
            If e.bValidClick Then
                'valid double click
                RaiseEvent OnReplaceChart(e.sSymbol, e.sCountry, e.sExchange, e.nSymbolType, e.nPeriodicity, e.nCompression)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, True)
        End Try
    End Sub


    Private Sub ctlAlerts_OnAddAlert() Handles ctlAlerts.OnAddAlert
        Dim sNativeException As String = String.Empty
        Try

            RaiseEvent OnAddAlert()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, True)
        End Try
    End Sub

    Private Sub ctlAlerts_OnEditAlert(ByVal nAlertID As Integer) Handles ctlAlerts.OnEditAlert
        Dim sNativeException As String = String.Empty
        Try


            RaiseEvent OnEditAlert(nAlertID)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, True)
        End Try
    End Sub

    Private Sub ctlAlerts_OnDeleteAlert(ByVal nAlertID As Integer) Handles ctlAlerts.OnDeleteAlert
        Dim sNativeException As String = String.Empty
        Try


            RaiseEvent OnDeleteAlert(nAlertID)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, True)
        End Try
    End Sub

    Friend Sub Initialize(ByVal nParentHandle As Integer)

        Dim oIni As CIni

        oIni = New CIni(CDBUtils.BrokerageDBPath(), CDBUtils.INITableName)
        mnParentHandle = nParentHandle

        ' The INI object is opened from the brokerage database only for the control's setup and is
        ' disposed straight after.
        Call ctlAlerts.Initialize(oIni)

        'clean up
        oIni.Dispose()

    End Sub
    Friend Sub AddAlert(ByVal oAlert As ZenveLor.IAlert)

        Call ctlAlerts.AddAlert(oAlert)

    End Sub

    Friend Sub UpdateAlert(ByVal oAlert As ZenveLor.IAlert)

        Call ctlAlerts.UpdateAlert(oAlert)

    End Sub

    Friend Sub RemoveAlert(ByVal nAlertID As Integer)

        Call ctlAlerts.RemoveAlert(nAlertID)

    End Sub
    Friend Sub Shutdown()

        Dim oIni As CIni

        oIni = New CIni(CDBUtils.BrokerageDBPath(), CDBUtils.INITableName)

        ' The control is terminated and the form position saved while the form still exists,
        ' before the flag is set and Close is called.
        Call ctlAlerts.Terminate(oIni)

        'end GUI persistence
        oIni.SaveFormPosition(Me)
        oIni.Dispose()

        ' Must be set before Close so that the Closing handler lets the close go ahead instead of
        ' hiding the form.
        mbShutdown = True

        Me.Close()

    End Sub

End Class
