Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports VTGraphs110.modColor
Imports VelnoMex.modLockYES

''' <summary>
''' Project:	    VT
''' 
''' Class:		    frmBlockConfirmation
''' 
''' Description:    UI Form that is used to display set variables for a BlockConfirmation, as well as initializing a
'''                 ctlBlockConfirmation object.
'''                 The control is sized to the placeholder label before it is used.
''' Input Parameters:   None
''' 
''' Output Parameters: None
''' 
''' Dependencies:   References the ctlBlockConfirmation Control
''' 
''' </summary>

Friend Class frmBlockConfirmation
	Inherits ZenveLor.frmBase
	Friend ctlBlockConfirmation1 As New VTVotingEngine110.ctlBlockConfirmation
	
	''' <summary>
	''' 
	''' Add Customization for your form, default code ok.
	''' 
	''' </summary>
	Public Sub New()
		
		' This call is required by the Windows Form Designer.
		InitializeComponent()
		
		' Add any initialization after the InitializeComponent() call.
		Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")
	End Sub
	
	Protected Overrides Sub InitializeNSComponents()
		
		' The hidden designer label marks the area the control takes on this form.
		ctlBlockConfirmation1.SetControlSize(lblctlBlockConfirmation1)
		
	End Sub
	
	''' <summary>
	''' Translate the UI String
	''' </summary>
	''' <remarks>This function is necessary for all forms.</remarks>
	Protected Overrides Sub TranslateForm()
		Me.Text = TL("Confirm")
		Me.cmdOK.Text = TL("&OK")
		Me.cmdCancel.Text = TL("&Cancel")
		Me.ToolTip1.SetToolTip(Me.cmdOK, TL("Accept the changes."))
		Me.ToolTip1.SetToolTip(Me.cmdCancel, TL("Cancel any changes made."))
	End Sub
	
	''' <summary>
	''' 
	''' For a read-only block the OK button only closes the form.
	''' 
	''' </summary>
	Private Sub frmBlockClassicConfirmation_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		
        Dim myStackFrame As String = String.Empty

        ' The When filter runs before the stack unwinds, while the native exception pointers are
        ' still current; exceptions it rejects are not caught here.
        Try

            If mbBlockReadOnly Then
                ' With Cancel hidden, the OK button is the only visible way out and is labelled to
                ' match.
                cmdOK.Text = TL("Cancel")
                cmdCancel.Visible = False
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, myStackFrame)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & myStackFrame, True)
        End Try

	End Sub
	
	
	
	''' <summary>
	''' 
	''' Validate the input and accept it.
	''' 
	''' </summary>
	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
		
		Dim myStackFrame As String = String.Empty

        Try
            ' On a modal form, any DialogResult other than None closes the dialog once this
            ' handler returns.
            If mbBlockReadOnly Then Me.DialogResult = System.Windows.Forms.DialogResult.Cancel : Exit Sub

            ' cmdOK has no DialogResult of its own, so failed validation leaves the dialog open
            ' for correction.
            If ctlBlockConfirmation1.ValidateInput Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, myStackFrame)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & myStackFrame, True)
        End Try
	End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Dim myStackFrame As String = String.Empty

        Try

            ' cmdCancel carries DialogResult Cancel from the designer, so the caller sees Cancel.
            Me.Close()

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, myStackFrame)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & myStackFrame, True)
        End Try
	End Sub
	
End Class
