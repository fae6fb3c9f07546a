' Edits one session of a CExchange, or adds a new one, through a form with a name box, start and
' end weekday combos and start and end time boxes. Initialize loads the session's values, or
' defaults for a new session, into the fields and fills the controls. The change handlers copy
' each edit back into the fields and set the dirty flag. cmdSave writes the fields to the exchange
' only if something changed or a session is being added. Initialize has to run before saving,
' since it sets the exchange reference and the flag that lets the handlers record edits.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports ZenveLor
Friend Class frmSessionEdit
	Inherits System.Windows.Forms.Form
	''' <summary>
	''' These two times are Shared, so they keep their values across form instances. In add mode
	''' Initialize does not set them, so a new session starts with whatever times an earlier
	''' instance left, or the Date default.
	''' </summary>
	Private Shared mdStartTime As Date
	
	Private Shared mdEndTime As Date
	Private moExchange As CExchange
	Private mnSession As Integer
	Private msName As String
	Private mnStartWDay As Integer
	Private mnEndWDay As Integer
	''' <summary>
	''' Set by every change handler once initialization is done, and cleared by SaveData and
	''' Initialize.
	''' </summary>
	Private mbDirty As Boolean
	
	

    Private mbAdding As Boolean
	''' <summary>
	''' Setting Text and SelectedIndex inside Initialize raises the change events. Without this
	''' guard those handlers would overwrite the fields mid-load and mark the form dirty.
	''' </summary>
	Private mbInitialized As Boolean
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Dim sNativeStack As String = String.Empty
        ' The When filter runs FilterNativeException before the stack unwinds, which fills
        ' sNativeStack. Only exceptions it accepts reach the logging handler.
        Try
            Me.Close()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub
	
	Private Sub cmdSave_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSave.Click
        Dim sNativeStack As String = String.Empty
        Try
            ' In edit mode with no changes nothing is written. In add mode the session is always
            ' created, even if the user changed nothing.
            If (mbDirty = True Or mbAdding = True) Then SaveData()
            Me.Close()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub
	
	Public Function Initialize(ByRef oExchange As CExchange, ByVal nSession As Integer, ByVal bAdd As Boolean) As Boolean
		
		mbInitialized = False
		If (bAdd = True) Then
			mbAdding = True
			msName = ""
			' With no existing sessions, both weekdays default to 2.
			If (oExchange.SessionCount <= 0) Then
				mnStartWDay = 2
				mnEndWDay = 2
			Else
				' Otherwise each weekday is one past the last session's, wrapping after 7. For
				' example, a last start day of 7 gives 8, which becomes 1.
				mnStartWDay = oExchange.GetSessionStartWDay(oExchange.SessionCount - 1) + 1
				If (mnStartWDay > 7) Then mnStartWDay = 1
				mnEndWDay = oExchange.GetSessionEndWDay(oExchange.SessionCount - 1) + 1
				If (mnEndWDay > 7) Then mnEndWDay = 1
			End If
		Else
			If (nSession < 0 Or nSession >= oExchange.SessionCount) Then Me.Close()
			With oExchange
				msName = .GetSessionName(nSession)
				mnStartWDay = .GetSessionStartWDay(nSession)
				mnEndWDay = .GetSessionEndWDay(nSession)
				mdStartTime = .GetSessionStartTime(nSession)
				mdEndTime = .GetSessionEndTime(nSession)
			End With
			mnSession = nSession
		End If
		moExchange = oExchange
		txtSessionName.Text = msName
		' Weekdays run 1 to 7 and combo indexes 0 to 6, so day 2 selects index 1.
		cboStartDay.SelectedIndex = mnStartWDay - 1
		' Option Strict Off lets the Date be assigned to Text through an implicit conversion to
		' string.
		txtStartTime.Text = mdStartTime
		cboEndDay.SelectedIndex = mnEndWDay - 1
		txtEndTime.Text = mdEndTime
		
		mbDirty = False
		mbInitialized = True
		
		
	End Function
	
	Private Sub SaveData()
        
        If (mbAdding = False) Then
            With moExchange
                ' All five values are written back, whichever of them actually changed.
                moExchange.SetSessionName(mnSession, msName)
                moExchange.SetSessionStartWDay(mnSession, mnStartWDay)
                moExchange.SetSessionStartTime(mnSession, mdStartTime)
                moExchange.SetSessionEndWDay(mnSession, mnEndWDay)
                moExchange.SetSessionEndTime(mnSession, mdEndTime)
            mbDirty = False
            End With
        Else
            With moExchange
                ' AddSession takes only hour and minute, so any seconds in the times are dropped.
                .AddSession(mnStartWDay, Hour(mdStartTime), Minute(mdStartTime), mnEndWDay, Hour(mdEndTime), Minute(mdEndTime))
                ' The name is applied at index SessionCount - 1, which the code treats as the
                ' session just added.
                .SetSessionName(.SessionCount - 1, msName)
                mbDirty = False
            End With
        End If
		
	End Sub
	
	Private Sub txtEndTime_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtEndTime.TextChanged
        Dim sNativeStack As String = String.Empty
        Try
            If (mbInitialized = False) Then Exit Sub
            ' Text that is not a valid date leaves the previous time in place and does not mark
            ' the form dirty, so saving keeps the last valid value.
            If IsDate(txtEndTime.Text) = True Then
                mdEndTime = txtEndTime.Text
                mbDirty = True
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
	End Sub
	
	Private Sub txtSessionName_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtSessionName.TextChanged
        Dim sNativeStack As String = String.Empty
        Try
            If (mbInitialized = False) Then Exit Sub
            ' Every keystroke updates the name, so an emptied box saves an empty name.
            msName = txtSessionName.Text
            mbDirty = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub
	
	Private Sub txtStartTime_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtStartTime.TextChanged
        Dim sNativeStack As String = String.Empty
        Try
            If (mbInitialized = False) Then Exit Sub
            If IsDate(txtStartTime.Text) = True Then
                mdStartTime = txtStartTime.Text
                mbDirty = True
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
    End Sub
	
	Private Sub cboEndDay_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboEndDay.SelectedIndexChanged
        Dim sNativeStack As String = String.Empty
        Try
            If (mbInitialized = False) Then Exit Sub
            ' Converts the combo index back to a weekday, so index 0 gives day 1.
            mnEndWDay = cboEndDay.SelectedIndex + 1
            mbDirty = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
	
	End Sub
  
	Private Sub cboStartDay_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cboStartDay.SelectedIndexChanged
        Dim sNativeStack As String = String.Empty
        Try
            If (mbInitialized = False) Then Exit Sub
            mnStartWDay = cboStartDay.SelectedIndex + 1
            mbDirty = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try
	End Sub
End Class
