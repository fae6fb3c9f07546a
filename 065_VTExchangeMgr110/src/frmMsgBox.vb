' Shows a modal message box sized to fit its text, with a countdown label that closes the box once
' a timeout passes. Activate hands the caption to Activate_Form. Activate_Form measures the text
' with the form's Graphics to count wrapped lines, then sizes the label, the form and the OK
' button. It stores the timeout and start time before starting the tick timer and calling
' ShowDialog. The tick handler reads those two fields to update the countdown or close the form,
' and errors go to LogError.
Option Strict Off
Option Explicit On

Imports ZenveLor.modOTError

Partial Friend Class frmMsgBox
	Inherits System.Windows.Forms.Form
	
	'Optional timeout feature, so the form closes
	'after the specified number of seconds
	Dim mnTimeoutNumSec As Short
	
	''' <summary>
	''' Seconds since midnight, taken from DateAndTime.Timer when the box is shown. The tick handler
	''' subtracts it to get the elapsed time.
	''' </summary>
	Dim mfTimer As Double
	
	''' <summary>
	''' The error box of modOTError.Report. It has only its OK button, whichever button set is asked
	''' for, and waits for the user.
	''' </summary>
	Public Overloads Sub Activate(ByVal sTitle As String, ByVal sCaption As String, ByVal nButton As MsgBoxButton)
		' Short.MaxValue gives a 32767-second timeout, so in practice the box stays open until OK
		' is pressed.
		Activate_Form(sTitle, sCaption, Short.MaxValue)
	End Sub

	Sub Activate_Form(ByVal sTitle As String, ByVal sCaption As String, ByVal nTimeout As Short)
		
		Dim oGr As System.Drawing.Graphics = Nothing
		
		Try
			oGr = Me.CreateGraphics
			Me.Text = sTitle
			Dim oSize As System.Drawing.SizeF
			Dim fLineHeight As Single
			Dim fCaptionHeight As Single
			
			oSize = oGr.MeasureString(sCaption, Me.Font)
			
			fLineHeight = oGr.MeasureString("A", Me.Font).Height
			fCaptionHeight = System.Windows.Forms.SystemInformation.CaptionHeight
			
			'Resize label
			Dim i As Integer
			Dim nLines As Integer
			Dim nLastCR As Integer
			
			' The line count starts at 2, and the loop below adds one for each break it finds.
			nLines = 2
			nLastCR = 0
			
			' A new line is counted at each carriage return, and wherever the text since the last
			' break grows wider than the label.
			For i = 1 To Len(sCaption)
				If Asc(Mid(sCaption, i, 1)) = 13 Then
					nLines = nLines + 1
					nLastCR = i
				ElseIf oGr.MeasureString(Mid(sCaption, nLastCR + 1, i - nLastCR), Me.Font).Width > Me.lblMessage.Width Then 
					nLines = nLines + 1
					nLastCR = i
				End If
			Next 
			
			If nLastCR > 0 Then
				' Add 1 to the number of lines to get rid
				' of the last line of jibberish
				nLines = nLines + 1

			End If

			Me.lblMessage.Text = sCaption
			' Each line is given the measured height of a single "A".
			Me.lblMessage.Height = nLines * fLineHeight
			
			
			' A short caption narrows the label, but never below twice the OK button's width. For
			' example, with a 75-wide button and a 100-wide caption, the label becomes 150 wide.
			If oSize.Width < Me.lblMessage.Width Then
				If oSize.Width < cmdOK.Width * 2 Then
					Me.lblMessage.Width = cmdOK.Width * 2
				Else
					Me.lblMessage.Width = CInt(oSize.Width)
				End If
			End If
			
			' Resize the form.
			Me.Width = Me.lblMessage.Left + Me.lblMessage.Width
			
			'Reposition ok button
			cmdOK.Left = (Me.ClientRectangle.Width - cmdOK.Width) / 2
			cmdOK.Top = lblMessage.Top + lblMessage.Height + cmdOK.Height

			' The form height adds the title bar to the button's bottom edge, plus 20 percent.
			Height = (fCaptionHeight + cmdOK.Top + cmdOK.Height) * 1.2

			oSize = oGr.MeasureString("000", Me.Font)
			' This places the countdown in the bottom-right corner, with room for three digits.
			lblElapsed.Left = Me.ClientRectangle.Width - oSize.Width
			lblElapsed.Top = Me.ClientRectangle.Height - oSize.Height

			mnTimeoutNumSec = nTimeout
			mfTimer = DateAndTime.Timer
			
			' The timer is enabled only after mnTimeoutNumSec and mfTimer are set, because Tick
			' reads both.
			Me.tmrElapsed.Enabled = True
			
			Me.TopMost = True
			' ShowDialog blocks until the form closes, and only then does Finally dispose the
			' Graphics.
			ShowDialog()
			
		Catch ex As Exception
			LogError(ex, Err.Number, Err.Description, True)
			
			Exit Sub
		Finally
			If oGr IsNot Nothing Then oGr.Dispose()
		End Try
	End Sub
	
	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim sEx As String = String.Empty

        ' The outer handler catches only exceptions that FilterNativeException accepts, and logs
        ' the native details it writes into sEx.
        Try

            '************************************************

            Try
                Me.Close()
            Catch ex As Exception
                Call LogError(ex, Err.Number, Err.Description, True)
                Exit Sub
            End Try


            '************************************************

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEx)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sEx, True)

        End Try
    End Sub
	
	
    Private Sub tmrElapsed_Tick(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles tmrElapsed.Tick
        Dim sEx As String = String.Empty

        Try

            '************************************************

            Dim fElapsed As Double

            Try
                fElapsed = DateAndTime.Timer - mfTimer
                ' DateAndTime.Timer restarts at midnight. For example, a start at 86399 read at 1
                ' gives -86398, and adding 86400 turns that into 2.
                If fElapsed < 0 Then fElapsed = fElapsed + 86400

                If fElapsed > mnTimeoutNumSec Then
                    Me.Close()
                Else
                    ' This shows the whole seconds left: a timeout of 10 with 3.7 seconds elapsed
                    ' shows 7.
                    Me.lblElapsed.Text = mnTimeoutNumSec - Fix(fElapsed)

                End If
            Catch ex As Exception
                Call LogError(ex, Err.Number, Err.Description, True)
                Exit Sub
            End Try


            '************************************************

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEx)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sEx, True)

        End Try
    End Sub
	
	
	Public Sub New() 
		MyBase.New()
		Try
			'This call is required by the Windows Form Designer.
			InitializeComponent()
			' The icon is loaded from under AppPath. If loading fails, the error is logged and the
			' form is still built.
			Me.Icon = New System.Drawing.Icon(AppPath & "\Bitmaps\VelmeVik.ico")
		Catch ex As Exception
			LogError(ex, Err.Number, Err.Description, True)
		End Try
	End Sub
End Class

''' <summary>
''' The button set modOTError.Report asks frmMsgBox for.
''' </summary>
Public Enum MsgBoxButton
    ''' <summary>
    ''' Activate accepts either value but never reads it.
    ''' </summary>
    [Default]
    Ok
End Enum

