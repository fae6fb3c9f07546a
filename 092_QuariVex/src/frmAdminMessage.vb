' Shows a message as rich text in a modal window that closes itself after 30 seconds.
' DisplayMessage sets the title and RTF body, then blocks on ShowDialog. Load records the start
' time and starts tmrElapsed, whose ticks count down in a label and close the form once the limit
' passes. Resize keeps that label in the bottom-right corner.
Option Explicit On 
Option Strict On

Imports ZenveLor
Public Class frmAdminMessage
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Seconds the window stays open. It is set in Load, not at construction.
    ''' </summary>
    Private mnTimeoutNumSec As Short
    ''' <summary>
    ''' DateAndTime.Timer reading, in seconds since midnight, taken when the form loaded.
    ''' </summary>
    Private mfTimer As Double

	Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub

    Public Sub DisplayMessage( _
                    ByVal sCaption As String, _
                    ByVal sMsg As String)
        Dim sNatErrInfo As String = String.Empty
        Try

            Me.Text = sCaption
            ' sMsg is read as RTF markup, not plain text.
            txtMessage.Rtf = sMsg

            Me.ShowDialog()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrInfo, False)
        End Try
    End Sub

    Private Sub frmAdminMessage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sNatErrInfo As String = String.Empty
        Try

            mnTimeoutNumSec = 30
            ' The start time is recorded before the timer is enabled, so the first tick measures
            ' from a valid base.
            mfTimer = DateAndTime.Timer
            tmrElapsed.Enabled = True

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrInfo, True)
        End Try
    End Sub

    Private Sub frmAdminMessage_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Dim sNatErrInfo As String = String.Empty
        Try

            Dim osize As System.Drawing.SizeF
            Using o As System.Drawing.Graphics = Me.CreateGraphics()
                ' The size of three zeros in the form font leaves room for a countdown of up to
                ' three digits.
                osize = o.MeasureString("000", Me.Font)
            End Using

            lblElapsed.Left = CInt(Me.ClientRectangle.Width - osize.Width)
            lblElapsed.Top = CInt(Me.ClientRectangle.Height - osize.Height)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrInfo, True)
        End Try
    End Sub

    Private Sub tmrElapsed_Tick(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles tmrElapsed.Tick
        Dim nElapsed As Double
        Dim sNatErrInfo As String = String.Empty
        Try

            nElapsed = System.Math.Abs(DateAndTime.Timer - mfTimer)

            ' For example, 12.7 s elapsed gives Fix 12, so the label shows 18. Past 30 s the form
            ' closes, and ShowDialog in DisplayMessage returns.
            If nElapsed > mnTimeoutNumSec Then
                Me.Close()
            Else
                lblElapsed.Text = CStr(mnTimeoutNumSec - Fix(nElapsed))
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatErrInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatErrInfo, True)
        End Try
    End Sub

End Class
