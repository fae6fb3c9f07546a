' Sends the user to the brokerage agreement page, then polls a web service until both a brokerage
' key and a signed agreement are confirmed, and closes with DialogResult.OK. Sign Now swaps the
' buttons, opens the address, starts the stopwatch and enables the timer, and each tick then runs
' the checks. Two flags remember which checks have already passed. Polling stops after five
' minutes or on the first error.
Imports ZenveLor.modOTError

Public Class frmSignBrokerAgreement

    Private moStartCheck As New Stopwatch
    Friend Property BrokerageAgreementURL As String

    Private Sub btnSignNow_Click(sender As Object, e As EventArgs) Handles btnSignNow.Click
        btnClose.Visible = True
        btnSignLater.Visible = False

        NavigateWebURL(BrokerageAgreementURL)
        moStartCheck.Start()
        tmrCheckAgreement.Enabled = True
    End Sub

    ''' <summary>
    ''' Opens the agreement page in the user's browser; a missing address or browser is logged and
    ''' the dialog goes on checking.
    ''' </summary>
    Private Sub NavigateWebURL(ByVal sURL As String)
        If String.IsNullOrEmpty(sURL) Then Exit Sub
        Try
            Process.Start(New ProcessStartInfo(sURL) With {.UseShellExecute = True})
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private mbCheckedKey As Boolean
    Private mbCheckedAgreement As Boolean
    Private mbCheckingData As Boolean

    Private Sub tmrCheckAgreement_Tick(sender As Object, e As EventArgs) Handles tmrCheckAgreement.Tick
        Const cProcName As String = "tmrCheckAgreement_Tick"
        Dim sNativeErrorInfo As String = String.Empty

        Try

            ' Skips a tick while an earlier one is still running, so the web calls never overlap.
            If mbCheckingData = True Then Exit Sub

            mbCheckingData = True

            Try

                ' After the timeout only the polling stops; the dialog stays open with no result
                ' set.
                If moStartCheck.Elapsed.TotalMinutes > 5 Then
                    Me.tmrCheckAgreement.Enabled = False
                    Exit Sub
                End If

                Using oWebMember As New SyvaNo.COTWeb

                    If mbCheckedKey = False Then
                        ' Once a check returns True its flag stays set, so later ticks call only
                        ' the check still pending.
                        mbCheckedKey = oWebMember.GetBrokerageKey(VelnoMex.modUtilityMain.goGlobals.DalrizaId, VelnoMex.modUtilityMain.goGlobals.DalrizaPassword, Nothing)
                    End If

                    If mbCheckedAgreement = False Then
                        mbCheckedAgreement = oWebMember.HasBrokerageAgreement(VelnoMex.modUtilityMain.goGlobals.DalrizaId, VelnoMex.modUtilityMain.goGlobals.DalrizaPassword)
                    End If

                    If mbCheckedAgreement = True AndAlso mbCheckedKey Then
                        Me.DialogResult = DialogResult.OK
                        Me.Close()
                    End If

                End Using

            Catch ex As Exception
                LogException(ex, False)
                ' An error ends polling. A further Sign Now click re-enables it, though the
                ' stopwatch keeps its elapsed time rather than restarting.
                Me.tmrCheckAgreement.Enabled = False

            Finally

                ' This also runs on the timeout exit, so the guard is cleared whichever way the
                ' tick ends.
                mbCheckingData = False

            End Try


        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

End Class
