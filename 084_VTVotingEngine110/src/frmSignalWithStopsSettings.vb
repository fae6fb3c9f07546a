Imports System.Runtime.InteropServices

''' <summary>
''' Dialog that hosts the stops control for one signal. Edits reach the signal only through
''' SaveSettings, and Cancel writes back the snapshot taken in Initialize.
''' </summary>
Public Class frmSignalWithStopsSettings
    Inherits ZenveLor.frmBase

#Region "Class level variables"

    Private moSignal As ZenveLor.IOTGraph
    Private moPicture As ZenveLor.IOTPicture
    Private mdsData As DataSet
    ''' <summary>
    ''' Snapshot from GetSettings, taken in Initialize before any edit, so Cancel can restore it.
    ''' </summary>
    Private moOrigSettings() As Byte

    ''' <summary>
    ''' Set by SaveSettings and by Cancel; Apply reads it right after SaveSettings to decide whether
    ''' to redraw.
    ''' </summary>
    Private mbSettingsChanged As Boolean

#End Region

#Region "New code"

    'Stops control
    Private ctlStops As New ctlBlockStopsExits

#End Region

#Region "Initialization"

    Protected Overrides Sub InitializeNSComponents()
        'Set the size of Stops control within its label; also, make the latter
        'invisible
        ctlStops.SetControlSize(lblctlStops)
        lblctlStops.Visible = False
    End Sub

    Protected Overrides Sub TranslateForm()

        'Translate the buttons
        cmdOK.Text = ZenveLor.modLocalize.TL("&OK")
        cmdCancel.Text = ZenveLor.modLocalize.TL("&Cancel")
        cmdSetAsDefault.Text = ZenveLor.modLocalize.TL("Set as &Default")
        cmdApply.Text = ZenveLor.modLocalize.TL("&Apply")

    End Sub

    ''' <summary>
    ''' Must run before the form is shown, because the other handlers use the signal, picture and
    ''' snapshot stored here.
    ''' </summary>
    Friend Sub Initialize(ByVal oSignal As ZenveLor.IOTGraph, _
                            ByVal oPicture As ZenveLor.IOTPicture, _
                            ByVal nExitExecution As CBlockStops.enumExitExecution, _
                            ByVal nOptimizeExitsBy As ZenveLor.enuCalculationType, _
                            ByVal dtStops As DataTable, _
                            ByVal dtParameters As DataTable, _
                            ByVal dsData As DataSet)

        'Remember the signal
        moSignal = oSignal
        'Remember the picture
        moPicture = oPicture
        'Remember the settings
        moOrigSettings = oSignal.GetSettings()
        'Store the data we have received
        mdsData = dsData

        'Place the control on the form and anchor it
        ctlStops.Parent = Me
        ctlStops.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or _
            AnchorStyles.Left Or AnchorStyles.Right

        'Initialize it
        ctlStops.Initialize(nExitExecution, nOptimizeExitsBy, dtStops, _
            dtParameters, False, False, Nothing)

    End Sub

#End Region

#Region "GetValues"

    'Return current values
    Friend Sub GetValues(ByRef nExitExecution As CBlockStops.enumExitExecution, _
                            ByRef nOptimizeExitsBy As ZenveLor.enuCalculationType)


        ' Reads from the control, not from the signal, so edits that have not been applied are
        ' returned too.
        ctlStops.GetValues(nExitExecution, nOptimizeExitsBy)

    End Sub

#End Region

#Region "Save"

    'Save the changes
    Private Sub SaveSettings()

        'See if there are changes
        mbSettingsChanged = ctlStops.DataChanged

        ' Requires moSignal to be a CSignalWithStops, otherwise the CType throws.
        If mbSettingsChanged Then

            'Make Stops custom object take over the loaded data
            CType(moSignal, VTVotingEngine110.CSignalWithStops).SetStopsData(ctlStops.Stops, _
                ctlStops.Parameters, mdsData)

        End If

    End Sub

    Private Sub cmdCancel_Click(sender As Object, e As EventArgs) _
        Handles cmdCancel.Click

        'Detects changes and closes the form

        Dim sNativeError As String = String.Empty

        Try

            'See if there are changes
            mbSettingsChanged = ctlStops.DataChanged

            If mbSettingsChanged Then

                'Revert back to original data; first, we have to deal with possible
                'Stops
                moSignal.SetSettings(moOrigSettings)

                'Refresh the signal
                moPicture.GraphChange(moSignal)
                moPicture.Refresh()

            End If

            'Close the form
            Me.Close()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            ' The filter runs before the stack unwinds, so the native exception details are
            ' captured while still available. Exceptions it rejects are not caught here.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub cmdSetAsDefault_Click(sender As Object, e As EventArgs) _
        Handles cmdSetAsDefault.Click

        Dim sNativeError As String = String.Empty

        Try

            ' Save first so the default stores the edited settings. This also applies them to the
            ' signal, but does not redraw the chart.
            SaveSettings()

            'Set current settings as default
            moPicture.SetDefaultSettings(ZenveLor.enuGraphType.enuGraphTypeSignal, moSignal.GetSettings())

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub

    Private Sub cmdApply_Click(sender As Object, e As EventArgs) Handles cmdApply.Click

        Dim sNativeError As String = String.Empty

        Try

            SaveSettings()

            If mbSettingsChanged Then

                'Refresh the signal 
                moPicture.GraphChange(moSignal)
                moPicture.Refresh()
            End If

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try
    End Sub

#End Region

End Class
