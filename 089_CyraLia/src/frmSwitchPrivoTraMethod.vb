' Runs a modal dialog for choosing the current PrivoTra method. DisplayForm fills the combo from
' the keys of gcolAllPrivoTraMethods, leaving out "Throttle". It then selects the method stored in
' the profile under PrivoTra/CurrentMethod, which defaults to "Trade Equalizer", and shows the
' form. OK writes the selected item back to that same profile key and closes the form; Cancel
' closes it without saving.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports ZenveLor.modWinAPI
Imports VTVotingEngine110.modSDK
Imports VelnoMex.modCollectionUtils
Imports VelnoMex.modGeneralUtils
Imports VelnoMex.modOSUtils
Imports VelnoMex.modAppUtils
Imports ZenveLor.modVolatilePrefs
Imports VelnoMex.modWindowUtils
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modTimeUtils
Imports VelnoMex.modDBUtils

<ComClass("7A15F5E0-EED0-46FA-909F-E172B0FBDFD6", "99B6B2BB-3D36-40D2-A425-C54048CE02D8")> Public Class frmSwitchPrivoTraMethod
    Inherits ZenveLor.frmBase
	
    Private mbDataSettings As Boolean
	Private mbStrategies As Boolean
	Private mbProfiles As Boolean
	Private mbPortfolio As Boolean
	Private mbChartTemplates As Boolean
	Private mbTradePlans As Boolean
	Private mbVBAScripts As Boolean
	Private mbChartNotes As Boolean

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click

        Dim sExceptionInfo As String = String.Empty

        Try

            'unload the window
            Call Me.Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try

    End Sub


    ''' <summary>
    ''' The selected method's text is saved under the same section and key that DisplayForm reads,
    ''' so this choice is preselected the next time the dialog opens.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click

        Dim sExceptionInfo As String = String.Empty

        Try

            'save the selection
            goProfileIni.SaveData("PrivoTra", "CurrentMethod", cmbMethod.SelectedItem.ToString)

            'unload the window
            Call Me.Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, True)

        End Try
    End Sub


    Public Sub DisplayForm()

        Dim sExceptionInfo As String = String.Empty

        Try

            Dim iIterator As Integer
            Dim sCurrentMethod As String
            Dim bThrottle As Boolean

            'fill combo with list of methods
            Me.cmbMethod.Items.Clear()
            ' The loop walks the collection by index and uses each entry's key, not its value, as
            ' the method name shown in the list.
            For iIterator = 0 To gcolAllPrivoTraMethods.Count - 1
                sCurrentMethod = gcolAllPrivoTraMethods.GetKey(iIterator).ToString

                'make sure the throttle method is not available
                bThrottle = (String.Compare(sCurrentMethod, "Throttle", False) = 0)
                If bThrottle = False Then
                    Me.cmbMethod.Items.Add(sCurrentMethod)
                End If
            Next

            'which method is active?
            sCurrentMethod = goProfileIni.LoadData("PrivoTra", "CurrentMethod", "Trade Equalizer")

            ' If the stored method is not in the list, for example "Throttle", which is never
            ' added, the first listed method is selected instead.
            If Me.cmbMethod.Items.Contains(sCurrentMethod) Then
                Me.cmbMethod.SelectedItem = sCurrentMethod
            Else
                Me.cmbMethod.SelectedIndex = 0
            End If

            ' ShowDialog blocks until OK or Cancel closes the form, so DisplayForm returns only
            ' after the user has decided.
            Call Me.ShowDialog()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sExceptionInfo)

            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)

        End Try
    End Sub
    Protected Overrides Sub TranslateForm()

        'Translate the Form
        Text = TL("Switch PrivoTra Method")
        lblMethod.Text = TL("PrivoTra Method:")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")

        'Translate tooltips
        ToolTip1.SetToolTip(Me.cmdOK, TL("Switch the PrivoTra Method."))
        ToolTip1.SetToolTip(Me.cmdCancel, TL("Cancel."))
        ToolTip1.SetToolTip(Me.cmbMethod, TL("Select the PrivoTra Method."))
    End Sub
End Class
