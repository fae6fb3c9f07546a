' Launches the introduction tutorial program beneath the application path and asks the user
' whether to view it. The answer is remembered under General/DisplayQuickStart in the global INI,
' so ticking "don't ask again" stops later prompts.
Option Explicit On
Option Strict On

Public Class CQuickStart
	Private Const QUICKSTARTEXE As String = "\Tutorials\Intro.exe"
	Private Const QUICKSTARTINIITEM As String = "DisplayQuickStart"

	Public Shared Sub DisplayQuickStart()
		Dim sNativeInfo As String = String.Empty
		Dim sProgID As String

		Try
			' Any failure while building the path or launching the program is logged by message
			' only and not rethrown; the outer filtered handler sees only exceptions raised while
			' logging that failure.
			Try
				sProgID = VelnoMex.modAppUtils.AppPath & QUICKSTARTEXE

				' A missing tutorial file is skipped silently, without an error or log entry.
				If VelnoMex.modAppUtils.FileExists(sProgID) = True Then
					Shell(sProgID, AppWinStyle.NormalFocus)
				End If
			Catch ex As Exception
				ZenveLor.modOTError.Log("DisplayQuickStart: " & ex.Message)
			End Try
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Shared Function GetDisplayQuickStart() As Boolean
		Const sCategory As String = "General"

		Dim sNativeInfo As String = String.Empty
		Dim oDlg As frmMsgBoxDontShowAgain = Nothing
		Dim eDlgRet As frmMsgBoxDontShowAgain.enumQuestionResult
		Dim bDontAsk As Boolean
		Dim bRet As Boolean

		Try
			oDlg = New frmMsgBoxDontShowAgain

			' The INI default is True, so the question is asked until an answer has been saved.
			If VelnoMex.modUtilityMain.goGlobals.goIni.LoadData(sCategory, QUICKSTARTINIITEM, True) = True Then
				oDlg.Initialize(ZenveLor.modLocalize.TL("View Introduction?"), ZenveLor.modLocalize.TL("Would you like to view an Introduction to OmniTrader?"), ZenveLor.modLocalize.TL("Don't ask me again"), False, frmMsgBoxDontShowAgain.enumQuestionStyle.enuYesNoCancel)

				eDlgRet = oDlg.ShowMessage(bDontAsk)

				' Cancel saves nothing, so the question returns next time. Yes or No stores the
				' inverse of the checkbox, so ticking "don't ask again" writes False.
				If eDlgRet <> frmMsgBoxDontShowAgain.enumQuestionResult.enuCancel Then
					VelnoMex.modUtilityMain.goGlobals.goIni.SaveData(sCategory, QUICKSTARTINIITEM, Not bDontAsk)
				End If

				' Only Yes gives True. If the prompt is suppressed or an exception is caught, bRet
				' keeps its initial False.
				bRet = (eDlgRet = frmMsgBoxDontShowAgain.enumQuestionResult.enuYes)
			End If
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		Finally
			' The dialog is disposed on every path, including when an exception propagates past
			' the filter.
			If oDlg IsNot Nothing Then
				oDlg.Dispose()
			End If
		End Try

		GetDisplayQuickStart = bRet
	End Function
End Class
