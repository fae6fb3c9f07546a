' Backs an options dialog whose handlers keep controls and form fields in step with the user's
' choices. Consensus and multi-timeframe options enable or disable their dependent inputs. The
' voting radio buttons set mnVotingMethod. Key filters limit the numeric boxes to digits. The OK
' button runs ValidateData, then SaveOptions, and only then sets DialogResult.OK, so the dialog
' closes only on input that passed every check. Each event handler and ShowVB6 wraps its work in
' the same Try whose When clause calls FilterNativeException before LogError records the managed
' and native stack text.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modCollision
Imports ZenveLor.modErrDescriptions
Imports ZenveLor.modLocalize
Imports ZenveLor.modONELINETHREADsafe
Imports ZenveLor.modOTError
Imports ZenveLor.modTraceErrMessageConstants
Imports ZenveLor.modTraceErrMessageIndexes
Imports ZenveLor.modUtility
Imports ZenveLor.modUtility.ModuleID
Imports ZenveLor.modUtility.ModuleLayer
Imports ZenveLor.modUtility.ModuleType
Imports ZenveLor.modAppGlobals
Imports ZenveLor.modTrace
Imports ZenveLor.modFunctionTraceMessages
Imports VTPatternEngine110.modPatternGlobals
Imports VTPatternEngine110.modSpecClassesGlobals

Imports VTVBA110.modVBAGlobals
Imports VTVBA110.VBAFileHandler

Partial Public Class frmOptions
    Inherits ZenveLor.frmBase

    '
    '
    '
    '
    Private Sub optConsensus_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optConsensus.CheckedChanged

        ' Starts empty and is handed to FilterNativeException in the When clause, then appended to
        ' the logged stack text; the filter runs before the stack unwinds, so
        ' Marshal.GetExceptionPointers still refers to the current exception.
        Dim NativeInfoStack As String = String.Empty

        Try
            ' Runs on both checking and unchecking, passing the current state, so the consensus
            ' inputs are turned off again when the option is cleared.
            Call EnableSingalConsensusControls(optConsensus.Checked)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NativeInfoStack)
            ' Reached only when the filter returns True; otherwise the exception leaves this
            ' handler unhandled here.
            LogError(ex, _
                 Err.Number, _
                 Err.Description, _
                 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeInfoStack, _
                True)
        End Try

    End Sub
    '
    Private Sub VotingMethod(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optVoteMajority.CheckedChanged, optVoteAtLeast.CheckedChanged, optVoteAll.CheckedChanged

        Dim NativeInfoStack As String = String.Empty

        Try
            ' The result depends only on the current Checked states, not on which of the three
            ' buttons raised the event. The several events fired by one radio switch therefore all
            ' settle on the same value. All is tested first, then AtLeast, and anything else falls
            ' back to majority.
            If optVoteAll.Checked Then
                mnVotingMethod = ZenveLor.enuGroupVotingMethod.enuAll
            ElseIf optVoteAtLeast.Checked Then
                mnVotingMethod = ZenveLor.enuGroupVotingMethod.enuPercentage
            Else
                mnVotingMethod = ZenveLor.enuGroupVotingMethod.enuMajority
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NativeInfoStack)
            LogError(ex, _
                 Err.Number, _
                 Err.Description, _
                 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeInfoStack, _
                True)
        End Try

    End Sub
    '
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click

        Dim NativeInfoStack As String = String.Empty

        Try
            ' On failure ValidateData has already shown its message; leaving here without setting
            ' DialogResult keeps the dialog open for correction.
            If Not ValidateData() Then
                Exit Sub
            End If

            ' If SaveOptions throws, the next line is skipped, so DialogResult stays unset and the
            ' form does not close as OK.
            Call SaveOptions()

            '   set return value
            Me.DialogResult = DialogResult.OK
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NativeInfoStack)
            LogError(ex, _
                 Err.Number, _
                 Err.Description, _
                 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeInfoStack, _
                True)
        End Try

    End Sub
    '
    Private Sub txtSigTolerance_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtSigTolerance.KeyPress

        Dim NativeInfoStack As String = String.Empty

        Try
            ' Digits and control characters such as Backspace pass through; any other key is
            ' swallowed by setting Handled. The minus sign and decimal point are blocked too. Text
            ' can still arrive by paste, which is why ValidateData rechecks with IsNumeric.
            If Not Char.IsDigit(e.KeyChar) AndAlso _
                Not Char.IsControl(e.KeyChar) Then

                e.Handled = True

            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NativeInfoStack)
            LogError(ex, _
                 Err.Number, _
                 Err.Description, _
                 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeInfoStack, _
                True)
        End Try

    End Sub
    '
    Private Sub txtConnectTime_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtConnectTime.KeyPress

        Dim NativeInfoStack As String = String.Empty

        Try
            ' Same digit-only filter as the tolerance box, applied to the timeout field.
            If Not Char.IsDigit(e.KeyChar) AndAlso _
                Not Char.IsControl(e.KeyChar) Then

                e.Handled = True

            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NativeInfoStack)
            LogError(ex, _
                 Err.Number, _
                 Err.Description, _
                 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeInfoStack, _
                True)
        End Try

    End Sub
    '
    Private Sub txtZoom_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtZoom.KeyPress

        Dim NativeInfoStack As String = String.Empty

        Try
            ' Same digit-only filter, applied to the zoom field whose value must later be above
            ' zero.
            If Not Char.IsDigit(e.KeyChar) AndAlso _
                Not Char.IsControl(e.KeyChar) Then

                e.Handled = True

            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NativeInfoStack)
            LogError(ex, _
                 Err.Number, _
                 Err.Description, _
                 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeInfoStack, _
                True)
        End Try

    End Sub
    '
    Private Sub optMultiTimeframeCandles_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optMultiTimeframeCandles.CheckedChanged

        Dim NativeInfoStack As String = String.Empty

        Try
            ' Reads the zoom option's state rather than the sender's, so whichever of the two
            ' options fires, the panel is enabled exactly when the zoom option is checked.
            pnlMTCZoom.Enabled = optMultiTimeframeZoom.Checked
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NativeInfoStack)
            LogError(ex, _
                 Err.Number, _
                 Err.Description, _
                 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeInfoStack, _
                True)
        End Try

    End Sub
    '
    Private Sub optMultiTimeframeZoom_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optMultiTimeframeZoom.CheckedChanged

        Dim NativeInfoStack As String = String.Empty

        Try
            pnlMTCZoom.Enabled = optMultiTimeframeZoom.Checked
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NativeInfoStack)
            LogError(ex, _
                 Err.Number, _
                 Err.Description, _
                 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeInfoStack, _
                True)
        End Try

    End Sub
    '
    Private Sub chkMTCEnabled_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkMTCEnabled.CheckedChanged

        Dim NativeInfoStack As String = String.Empty

        Try
            ' The minimum width box is only editable while multi-timeframe candles are enabled,
            ' yet ValidateData still checks its text when it is disabled.
            txtMinMTCPixelsPerBar.Enabled = chkMTCEnabled.Checked
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NativeInfoStack)
            LogError(ex, _
                 Err.Number, _
                 Err.Description, _
                 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeInfoStack, _
                True)
        End Try
    End Sub
    '
    ' VB6 helper methods
    <Obsolete("To be used only from VB6!")> _
    Public Sub ShowVB6()

        Dim NativeInfoStack As String = String.Empty

        Try
            ' Blocks until the dialog closes; the DialogResult returned is discarded here. The
            ' last LogError argument is False, unlike the event handlers, which pass True.
            Me.ShowDialog()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NativeInfoStack)
            LogError(ex, _
                 Err.Number, _
                 Err.Description, _
                 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeInfoStack, _
                False)
        End Try

    End Sub
#Region "Private Methods"
    ''' <summary>
    ''' Tests fields in a fixed order and stops at the first failure, showing a localized message
    ''' and returning False; True comes back only when every check passes. For example, zoom text
    ''' "0" passes IsNumeric but fails the greater-than-zero test.
    ''' </summary>
    Private Function ValidateData() As Boolean

        If Not IsNumeric(txtConnectTime.Text) Then
            MsgBox(TL("Please enter a valid timeout value"), MsgBoxStyle.Exclamation, TL("Invalid value"))
            Return False
        End If
        If Not IsNumeric(txtSigTolerance.Text) Then
            MsgBox(TL("Please enter a valid lookback period"), MsgBoxStyle.Exclamation, TL("Invalid value"))
            Return False
        End If
        If Not IsNumeric(txtZoom.Text) Then
            MsgBox(TL("Please enter a valid Device Zoom value"), MsgBoxStyle.Exclamation, TL("Invalid value"))
            Return False
        End If
        ' CInt rounds before comparing: "0.4" becomes 0 and is rejected, "2.5" becomes 2. A number
        ' too large for Integer throws here, and with no Try in this function it goes to the Try
        ' in cmdOK_Click.
        If CInt(txtZoom.Text) <= 0 Then
            MsgBox(TL("Please enter a valid Device Zoom value (>0)"), MsgBoxStyle.Exclamation, TL("Invalid value"))
            Return False
        End If

        ' The bars and percent fields are only checked in consensus mode; otherwise any text in
        ' them is accepted.
        If optConsensus.Checked Then

            If Not IsNumeric(txtBars.Text) Then
                MsgBox(TL("Please enter a valid lookback bars value"), MsgBoxStyle.Exclamation, TL("Invalid value"))
                Return False
            End If
            ' Zero bars is allowed (-1 is rejected), whereas percent must be at least 1 after
            ' rounding.
            If CInt(txtBars.Text) < 0 Then
                MsgBox(TL("Please enter a valid lookback bars value (>=0)"), MsgBoxStyle.Exclamation, TL("Invalid value"))
                Return False
            End If

            If Not IsNumeric(txtPercent.Text) Then
                MsgBox(TL("Please enter a valid percent value"), MsgBoxStyle.Exclamation, TL("Invalid value"))
                Return False
            End If
            If CInt(txtPercent.Text) <= 0 Then
                MsgBox(TL("Please enter a valid percent value (>0)"), MsgBoxStyle.Exclamation, TL("Invalid value"))
                Return False
            End If

        End If

        If Not IsNumeric(txtMTCNumRecIncrement.Text) Then
            MsgBox(TL(""), MsgBoxStyle.Exclamation, TL("Invalid value"))
            Return False
        End If
        ' CSng keeps fractions and both bounds are inclusive: 0 and 100 pass, 100.5 and -0.1 fail.
        ' Or evaluates both comparisons, converting the text twice.
        If (CSng(txtMTCNumRecIncrement.Text) < 0) Or (CSng(txtMTCNumRecIncrement.Text) > 100) Then
            MsgBox(TL("Change number of bars value needs to be between 0% and 100%."), MsgBoxStyle.Exclamation, TL("Invalid value"))
            Return False
        End If
        If Not IsNumeric(txtMTCPixelsToSwitch.Text) Then
            MsgBox(TL("Please enter a valid bar width to switch timeframes."), MsgBoxStyle.Exclamation, TL("Invalid value"))
            Return False
        End If
        ' Only negatives are rejected here; 0 passes, -1 fails.
        If CInt(txtMTCPixelsToSwitch.Text) < 0 Then
            MsgBox(TL("Please enter a positive value for bar width to switch timeframes."), MsgBoxStyle.Exclamation, TL("Invalid value"))
            Return False
        End If

        If Not IsNumeric(txtMinMTCPixelsPerBar.Text) Then
            MsgBox(TL("Please enter a valid minimum width of Multi Timeframe Candles."), MsgBoxStyle.Exclamation, TL("Invalid value"))
            Return False
        End If
        ' As with the switch width, 0 is accepted and only negative widths stop the save.
        If CInt(txtMinMTCPixelsPerBar.Text) < 0 Then
            MsgBox(TL("Negative values are not allowed for minimum width of Multi Timeframe Candles."), MsgBoxStyle.Exclamation, TL("Invalid value"))
            Return False
        End If

        Return True
    End Function
#End Region

    ''' <summary>
    ''' Write-only; the setter just stores the flag in mbStartWithPlayback and touches no control.
    ''' </summary>
    Public WriteOnly Property StartWithPlayback() As Boolean
        Set(ByVal vbStartWithPlayback As Boolean)

            Dim NativeInfoStack As String = String.Empty

            Try
                mbStartWithPlayback = vbStartWithPlayback
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), NativeInfoStack)
                LogError(ex, _
                     Err.Number, _
                     Err.Description, _
                     ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeInfoStack, _
                    False)
            End Try

        End Set
    End Property
End Class
