' A dialog that hosts a voting control and an ARM2R3 control, sizes each one against its matching
' label, and shows localized captions and tooltips. OK closes the dialog with an OK result only
' when both controls accept their input. In read-only mode, the Load handler turns OK into a
' Cancel button and hides the real Cancel button. Each event handler passes exceptions that its
' filter accepts to LogError, together with native stack text.
Option Strict Off
Option Explicit On

Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports ZenveLor.frmBase

Friend Class frmBlockClassicARM2R3Voting
    Inherits ZenveLor.frmBase

	''' <summary>
	''' Created along with the form. InitializeNSComponents sizes it against its label, and
	''' ValidateInput checks it first.
	''' </summary>
	Friend ctlBlockVoting1 As ctlBlockVoting = New ctlBlockVoting
	Friend ctlBlockARM2R31 As ctlBlockARM2R3 = New ctlBlockARM2R3
	
	Public Sub New()
		MyBase.New()
		
		'This call is required by the Windows Form Designer.
		InitializeComponent()

        Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath() & "\Bitmaps\VelmeVik.ico")
	End Sub

	Protected Overloads Overrides Sub InitializeNSComponents()
		
		ctlBlockVoting1.SetControlSize(lblctlBlockVoting1)
		ctlBlockARM2R31.SetControlSize(lblctlBlockARM2R31)
		
	End Sub
	
	Protected Overloads Overrides Sub TranslateForm()
		
		Text = TL("ARM2 Release 3")
		cmdOK.Text = TL("&OK")
		cmdCancel.Text = TL("&Cancel")
		Call ToolTip1.SetToolTip(cmdOK, TL("Accept the changes."))
		Call ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes made."))
		
	End Sub
	
	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
		Dim sNStackTrace As String = String.Empty
		Try 
		' Read-only mode skips validation and returns Cancel. On a modal dialog, setting
		' DialogResult on its own is enough to close it.
		If mbBlockReadOnly Then
			DialogResult = System.Windows.Forms.DialogResult.Cancel
		ElseIf (ValidateInput()) Then 
			DialogResult = System.Windows.Forms.DialogResult.OK
			Close()
		End If
		Catch excep As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNStackTrace) 
			Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
				"NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNStackTrace, True)
		End Try
		
	End Sub
	
	Private Sub frmBlockClassicARM2R3Voting_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Dim sNStackTrace As String = String.Empty
		Try 
		If mbBlockReadOnly Then
				cmdOK.Text = TL("Cancel")
				cmdCancel.Visible = False
			End If
		Catch excep As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNStackTrace) 
			Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
				"NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNStackTrace, True)
		End Try
	End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		Dim sNStackTrace As String = String.Empty
		Try 
		Me.Close()
		Catch excep As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNStackTrace) 
			Call LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbNewLine & vbNewLine & _
				"NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNStackTrace, True)
		End Try
	End Sub
	
	Private Function ValidateInput() As Boolean

		' Checking stops at the first failure, so the ARM2R3 control is not validated while the
		' voting control is invalid.
		If (ctlBlockVoting1.ValidateInput = False) Then Return False
		If (ctlBlockARM2R31.ValidateInput = False) Then Return False
		
		Return True
		
	End Function
End Class
