' A confirmation dialog for choosing which stored data to delete: trained matrices, data mining
' statistics, or data samples. The caller first calls Initialize with flags saying which of the
' three exist, which relabels and disables the checkbox for each one that is absent. Checking the
' mining box forces the matrices box on and locks it. OK asks the user to confirm the chosen items
' and, on Yes, closes with DialogResult OK. The caller then reads the choices through GetValues.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class frmMatrixReset
	
	''' <summary>
	''' Set by Initialize and read only by chkResetMining_CheckedChanged, so that handler does
	''' nothing until Initialize has run with bMatrix True.
	''' </summary>
	Private mbMatrix As Boolean
	Private mbMining As Boolean
	Private mbSamples As Boolean
	
	Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click

Const PROC_NAME As String = "cmdCancel_Click"

        Dim sNativeError As String = String.Empty

        Try

            'unload this form
            Me.Close()

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)

        End Try

    End Sub
	
	Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click

Const PROC_NAME As String = "cmdOK_Click"
	
		Dim sNativeError As String = String.Empty
		Dim bResetMatrix As Boolean
		Dim bResetStats As Boolean
		Dim bResetSamples As Boolean
		Dim sMessage As String
        Dim sMessage2 As String

		Try
			
			bResetMatrix = Me.chkResetMatrices.Checked
			bResetStats = Me.chkResetMining.Checked
			bResetSamples = Me.chkResetSamples.Checked

			' If nothing is checked, the form closes without setting DialogResult to OK, so the
			' caller does not treat it as a confirmed reset.
			If Not bResetMatrix And Not bResetStats And Not bResetSamples Then
				Me.Close()
				Exit Sub
			End If

            ' Builds a natural-language list of the selected items. For example, all three
            ' selected gives "trained matrices, data mining statistics and data samples", while
            ' matrices plus samples gives "trained matrices and data samples".
            If bResetMatrix Then

                sMessage2 = TL("trained matrices")
                If bResetStats And bResetSamples Then
                    sMessage2 = sMessage2 & TL(", ")
                ElseIf bResetStats Or bResetSamples Then
                    sMessage2 = sMessage2 & TL(" and ")
                End If

            End If

			If bResetStats Then

                sMessage2 = sMessage2 & TL("data mining statistics")
                If bResetSamples Then sMessage2 = sMessage2 & TL(" and ")

            End If

            If bResetSamples Then
                sMessage2 = sMessage2 & TL("data samples")
            End If

            sMessage = TL("You are about to delete the ") & sMessage2 & TL(". Are you sure?")

            ' Answering No leaves the dialog open, so the user can change the selection and press
            ' OK again.
            If MsgBox(sMessage, MsgBoxStyle.YesNo, TL("Reset")) = MsgBoxResult.Yes Then

				Me.DialogResult = System.Windows.Forms.DialogResult.OK
				Me.Close()

			End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)

        End Try

    End Sub
	
	Private Sub chkResetMining_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles chkResetMining.CheckedChanged

Const PROC_NAME As String = "chkResetMining_CheckedChanged"

        Dim sNativeError As String = String.Empty

        Try

            ' When no matrices exist, the matrices box stays disabled, so it is neither forced on
            ' nor re-enabled here.
            If Not mbMatrix Then Exit Sub

            ' Checking mining also selects matrices and locks that box. Unchecking mining only
            ' unlocks it and leaves it checked.
            If Me.chkResetMining.Checked = True Then Me.chkResetMatrices.Checked = True
            Me.chkResetMatrices.Enabled = Not Me.chkResetMining.Checked

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)

        End Try

    End Sub

    Public Sub Initialize(ByVal bMatrix As Boolean, ByVal bStats As Boolean, ByVal bSamples As Boolean)

Const PROC_NAME As String = "Initialize"

        Dim sNativeError As String = String.Empty

        Try

            mbMatrix = bMatrix
            mbMining = bStats
            mbSamples = bSamples

            ' Each absent data set gets a "No ..." label and a disabled box. The Checked state is
            ' not changed here.
            If bMatrix = False Then
                Me.chkResetMatrices.Text = TL("No trained matrices")
                Me.chkResetMatrices.Enabled = False
            End If
            If bStats = False Then
                Me.chkResetMining.Text = TL("No data mining statistics")
                Me.chkResetMining.Enabled = False
            End If
            If bSamples = False Then
                Me.chkResetSamples.Text = TL("No data samples")
                Me.chkResetSamples.Enabled = False
            End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)

        End Try

    End Sub

    Public Sub GetValues(ByRef bDeleteMatrix As Boolean, ByRef bDeleteMining As Boolean, ByRef bDeleteSamples As Boolean)
	
Const PROC_NAME As String = "GetValues"

        Dim sNativeError As String = String.Empty

        Try

            ' Reads the checkboxes as they are when called. These values only mean a confirmed
            ' choice when the dialog closed with DialogResult OK.
            bDeleteMatrix = Me.chkResetMatrices.Checked
            bDeleteMining = Me.chkResetMining.Checked
            bDeleteSamples = Me.chkResetSamples.Checked

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)

        End Try

    End Sub
	

End Class
