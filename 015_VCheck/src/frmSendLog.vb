' Lets a user send the local client log file to a logging web server under a customer number. On
' load, the customer number field is filled from a stored key if one exists. Submit checks that
' the number is numeric and calls SubmitLogFiles. SubmitLogFiles reads the log through LoadLog,
' posts it as a url-encoded form field, and then the form closes whatever the outcome. Each
' handler logs an exception only when FilterNativeException accepts it, and adds the native stack
' text to the log.
Option Strict Off
Option Explicit On

Partial Friend Class frmSendLog
	Inherits System.Windows.Forms.Form
	
	Private Function SubmitLogFiles(ByVal sCustNum As String) As Boolean
		
		Dim iConn As CInet
		Dim sContent As String
		Dim sResult As String
		Dim SendString As String
		Dim sLogFile As String
		
		' Server side script to run
		Dim sASPFile As String
		Dim sPOSTParams As New Collections.Specialized.NameValueCollection
		Dim iPingTimeout As Integer
		
		Dim SubmitOK As Boolean = False
		
		' The INI value is a string and is converted to Integer implicitly under Option Strict
		' Off; "10" is used when the key is absent.
		iPingTimeout = CIni.LoadStringFromIni(gsAppPath & "\" & gsProductINI, "WEB", "PingTimeout", "10")
		iConn = New CInet(iPingTimeout, False)
		
		' Script to run on the web servers
		sASPFile = "/bin_Logging/vchecklog.asp"
		
		' Master web server location; the product INI's [WEB] LogServer names another one
		sContent = CIni.LoadStringFromIni(gsAppPath & "\" & gsProductINI, "WEB", "LogServer", "http://www.logserver.example")
		
		' Added NameValueCollection for POST params in cInetBase
		' Now sends the data as a url encoded name value pair, rather than a string
		If InStr(1, gsProductDir, "Not Found", CompareMethod.Text) > 0 Then
			' A product directory containing "Not Found" in any letter case stops the send before
			' anything is posted.
			MsgBox(TL("Cannot AutoSend log file. VelmeVik directory cannot be found."))
			Return False
		End If
		
		lblProgress.Text = "Connecting ..."
		If Not iConn.ConnectionError Then
			sLogFile = AppPath & "\vtclnlog.txt"
			lblProgress.Text = "Sending: " & sLogFile & " ..."
			SendString = LoadLog(sLogFile, sCustNum)
			If Len(SendString) > 0 Then
				' The whole log, header included, travels as the single POST field "LogFile".
				sPOSTParams.Add("LogFile", SendString)
				
				'Send the report to Technical Services
				
                sResult = iConn.PostData(sContent & sASPFile, sPOSTParams)
				' SubmitOK becomes True once PostData returns; the response text is not examined
				' here.
				SubmitOK = True
				
				lblProgress.Text = "Done"
				Me.Refresh()
			Else
				Log("No data to send.")
			End If
		Else
			Log("Unable to connect to web service log.")
		End If
		
		' Reached on both the connected and the failed-connection paths.
		iConn.Dispose()
		
		lblProgress.Text = "Done"
		
		Return SubmitOK
		
	End Function
	
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining Or System.Runtime.CompilerServices.MethodImplOptions.NoOptimization)>
    Private Function LoadLog(ByVal sPath As String, ByVal sCustNum As String) As String

        Dim sData As String
        Dim iLogFile As Integer
        Dim sLine As String

        ' FreeFile picks an unused file number so this handle cannot clash with another open file.
        iLogFile = FreeFile()

        ' The header line goes in first, so the returned text is never empty, even for an empty
        ' log file.
        sData = "[CustNum:" & sCustNum & "]" & vbNewLine
        FileOpen(iLogFile, sPath, OpenMode.Input, OpenAccess.Read)
        ' The length is checked before each read, so the text can pass 30000 by one line; for
        ' example, 29990 plus a 60-character line gives 30052 and the loop stops.
        While (Not EOF(iLogFile)) And (Len(sData) < 30000)
            sLine = LineInput(iLogFile)
            sData = sData & sLine & vbNewLine
        End While
        ' The marker depends only on the final length, not on whether EOF was reached.
        If Len(sData) >= 30000 Then
            sData = sData & "--- File Cutoff. Limiting size to about " & 29 & "kB ---"
        End If
        FileClose(iLogFile)

        Return sData

    End Function
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
		Dim nativeStack As String = String.Empty
		Try
			
			Me.Close()
			
		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, True)

		End Try
	End Sub
	
	Private Sub cmdSubmit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSubmit.Click
		Dim nativeStack As String = String.Empty
		Try
			
			Dim bSubmit As Boolean
			
			' Disabled so a second click cannot start another post while the first one runs.
			cmdSubmit.Enabled = False
			
			If IsNumeric(txtCustNum.Text) Then
				bSubmit = SubmitLogFiles(txtCustNum.Text)
				Me.Close()
			Else
				MsgBox(TL("Invalid customer number provided. Please confirm number with Technical Support"), MsgBoxStyle.OkOnly, "Invalid Customer Number")
				' Re-enabled only on this path, because a valid submit closes the form.
				cmdSubmit.Enabled = True
			End If
			
		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, True)

		End Try
	End Sub
	
	Private Sub frmSend_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Me.Load
		Dim nativeStack As String = String.Empty
		Try
			
			Dim sCust As String
			
			Me.ttSendLog.SetToolTip(cmdCancel, TL("Close the form."))
			Me.ttSendLog.SetToolTip(cmdSubmit, TL("Send the log file."))
			
			sCust = goSecurity.LoadLngKey(1)
			
			' An empty stored value leaves the box blank and shows instructions for getting a
			' number instead.
			If sCust = "" Then
				lblCustnum.Text = TL("Please ask Technical Support for the appropriate customer number to enter below.")
			Else
				txtCustNum.Text = sCust
			End If
		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeStack)

			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, True)

		End Try
	End Sub
	
End Class
