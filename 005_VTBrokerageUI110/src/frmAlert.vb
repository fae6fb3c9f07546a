' Shows a localized pop-up in one of three layouts (signal, message or price alert), chosen by the
' mode flags. ShowAlert and ShowMessage set the title, text and flags before calling Show. The
' Load handler then reads those flags once to size the form, so the flags must be set before the
' first Show. ShowAlert can also start a countdown: it stores a start time and a limit that
' tmrElapsed_Tick uses to update the label and close the form. tmrFlash_Tick toggles the window
' flash through FlashWindow.
Option Strict Off
Option Explicit On

Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError

Public Class frmAlert
    Inherits ZenveLor.frmBase

#Region "Declarations"
    ''' <summary>
    ''' Width given to txtMessage in the message and price-alert layouts; the signal layout leaves
    ''' it unchanged.
    ''' </summary>
    Const MESSAGE_WIDTH As Short = 264

    ' sizes for the dialog
    Const SIGNAL_ALERT_FORM_HEIGHT As Short = 128
    Const SIGNAL_ALERT_FORM_WIDTH As Short = 292
    Const PRICE_ALERT_FORM_HEIGHT As Short = 146
    Const PRICE_ALERT_FORM_WIDTH As Short = 292
    Const MESSAGE_FORM_HEIGHT As Short = 250
    Const MESSAGE_FORM_WIDTH As Short = 340

    ''' <summary>
    ''' Layout flags, read only by the Load handler: signal is tested first, then message, and
    ''' otherwise the price-alert size applies.
    ''' </summary>
    Dim mbMessage As Boolean
    Dim mbSignal As Boolean

    Dim mbLong As Boolean
    ''' <summary>
    ''' A nonzero bInvert flashes the window and zero restores it. With Option Strict Off, a Boolean
    ''' passed here becomes -1 or 0.
    ''' </summary>
    Private Declare Function FlashWindow Lib "user32" (ByVal hWnd As Integer, ByVal bInvert As Integer) As Integer

    ''' <summary>
    ''' Flipped on each flash tick, so the window alternates between its flashed and normal states.
    ''' </summary>
    Dim bInverted As Boolean
    ''' <summary>
    ''' Start time in seconds from DateAndTime.Timer, set by ShowAlert when it starts a countdown.
    ''' </summary>
    Dim mfTimer As Single
    Dim mnTimeoutNumSec As Integer

#End Region
#Region "form methods"
    Protected Overrides Sub TranslateForm()
        cmdClose.Text = TL("&Close")
        ttMain.SetToolTip(txtMessage, TL("Message Details"))
        ttMain.SetToolTip(cmdClose, TL("Close Alert"))

    End Sub
    Private Sub frmAlert_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Const sProcName As String = "frmAlert_Load"
        Dim sCurrentStack As String = String.Empty

        Try

            ' In the signal layout exactly one of picLong and picShort is visible, chosen by
            ' mbLong.
            If mbSignal Then
                picLong.Visible = mbLong
                picShort.Visible = Not mbLong
                Size = New System.Drawing.Size(SIGNAL_ALERT_FORM_WIDTH, SIGNAL_ALERT_FORM_HEIGHT)


            ElseIf mbMessage Then
                txtMessage.Width = MESSAGE_WIDTH
                Size = New System.Drawing.Size(MESSAGE_FORM_WIDTH, MESSAGE_FORM_HEIGHT)

            Else
                txtMessage.Width = MESSAGE_WIDTH
                Size = New System.Drawing.Size(PRICE_ALERT_FORM_WIDTH, PRICE_ALERT_FORM_HEIGHT)

            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCurrentStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCurrentStack, True)
            Err.Clear()

        End Try

    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Const sProcName As String = "cmdClose_Click"
        Dim sCurrentStack As String = String.Empty

        Try

            Close() 'Close the message window

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCurrentStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCurrentStack, True)
            Err.Clear()

        End Try

    End Sub

    Private Sub tmrElapsed_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrElapsed.Tick
        Const sProcName As String = "tmrElapsed_Tick"
        Dim sCurrentStack As String = String.Empty

        Dim fDelta As Double

        Try
            ' Example: start 100.0, tick at 107.4 with a 10-second limit gives fDelta 7.4, and the
            ' label shows 10 - 7 = 3.
            fDelta = System.Math.Abs(DateAndTime.Timer - mfTimer)
            ' The test is strictly greater, so the label can show 0 for up to a second before the
            ' form closes.
            If fDelta > mnTimeoutNumSec Then
                Close()
            Else
                lblElapsed.Text = CStr(mnTimeoutNumSec - Fix(fDelta))
            End If


        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCurrentStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCurrentStack, True)
            Err.Clear()

        End Try

    End Sub

    Private Sub tmrFlash_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrFlash.Tick
        Const sProcName As String = "tmrFlash_Tick"
        Dim sCurrentStack As String = String.Empty

        Try
            bInverted = Not bInverted
            FlashWindow(Me.Handle.ToInt32, bInverted)


        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCurrentStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCurrentStack, True)
            Err.Clear()

        End Try

    End Sub

#End Region

#Region "public methods"

    Public Sub ShowAlert(ByVal sFormTitle As String, ByVal sMessage As String, ByVal nTimeout As Integer)
        Const sProcName As String = "ShowAlert"
        Dim sCurrentStack As String = String.Empty

        Try
            Text = TL(sFormTitle)
            txtMessage.Text = TL(sMessage)
            fraAlertMessage.Text = TL("Alert Details")

            ' The flags are cleared before Show so that Load picks the price-alert size when this
            ' call first loads the form.
            mbMessage = False
            mbSignal = False
            mbLong = False
            Show()
            BringToFront()

            ' A zero or negative timeout starts no countdown and leaves the label and timer as
            ' they were.
            If nTimeout > 0 Then
                mnTimeoutNumSec = nTimeout
                mfTimer = DateAndTime.Timer
                lblElapsed.Text = mnTimeoutNumSec.ToString
                lblElapsed.Visible = True
                tmrElapsed.Enabled = True
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCurrentStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCurrentStack, False)
            Err.Clear()

        End Try

    End Sub
    Public Sub ShowMessage(ByVal sFormTitle As String, ByVal sMessage As String)
        Const sProcName As String = "ShowMessage"
        Dim sCurrentStack As String = String.Empty

        Try

            Text = TL(sFormTitle)
            txtMessage.Text = TL(sMessage)
            fraAlertMessage.Text = TL("Message")
            ' Stops any countdown or flashing left from an earlier ShowAlert, so a message stays
            ' open until the user closes it.
            tmrElapsed.Enabled = False
            tmrFlash.Enabled = False
            mbMessage = True
            mbSignal = False
            mbLong = False
            Show()
            BringToFront()

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sCurrentStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCurrentStack, False)
            Err.Clear()

        End Try

    End Sub
#End Region

End Class
