' Dialog for picking an alert sound. It lists the .wav files in the application's WAV folder and
' plays each one as it is selected. The owner calls Initialize to fill the list, shows the form,
' then reads the choice back with GetValue. On load the form restores its saved position from the
' brokerage INI table and attaches itself to a parent window.
Imports System.IO
Imports ZenveLor
Imports VelnoMex
Friend Class frmAlertSounds
    Inherits frmBase

    Private mnParentHandle As Integer

    Protected Overrides Sub TranslateForm()

        Me.Text = TL("Alert Sounds")

    End Sub

    Protected Overrides Sub InitializeNSComponents()

    End Sub
    ''' <summary>
    ''' A failure while restoring the position or reparenting is logged, and the form still opens.
    ''' </summary>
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

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, True)
        End Try
    End Sub
    Friend Sub Initialize()

        Dim dirs As DirectoryInfo = New DirectoryInfo((AppPath + "\WAV\").Trim)
        ' Only files matching *.wav are listed. The last four characters are cut to drop the
        ' extension, so "chime.wav" shows as "chime".
        For Each file As FileInfo In dirs.GetFiles("*.wav")
            lstSounds.Items.Add(file.Name.Substring(0, file.Name.Length - 4))
        Next


    End Sub

    ''' <summary>
    ''' Leaves sSound unchanged when nothing is selected, so the caller's default value is kept.
    ''' </summary>
    Friend Sub GetValue(ByRef sSound As String)
        If lstSounds.SelectedIndex >= 0 Then
            sSound = lstSounds.SelectedItem.ToString
        End If
    End Sub

    Private Sub lstSounds_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstSounds.SelectedIndexChanged
        Dim sNativeException As String = String.Empty
        Try

            ' Rebuilds the full path from the displayed name. For example, "chime" becomes AppPath
            ' + "\WAV\chime.wav", which reverses the trimming done in Initialize.
            Call CUtility.PlaySound(AppPath + "\WAV\" + lstSounds.Text + ".wav")
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, True)
        End Try
    End Sub
End Class
