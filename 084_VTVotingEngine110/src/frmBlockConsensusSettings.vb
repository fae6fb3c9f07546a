' Settings dialog for a consensus matrix block. Initialize hands the inputs, target and matrix
' settings to three child controls, then records whether trained matrices, mining statistics and
' data samples already exist in the database at msPath for msUniqueID. Edits raise dirty flags,
' and OK turns those flags into a confirmation prompt, deletes the affected stored data and
' compacts the database. Initialize must run before the buttons are used, since they rely on the
' path, ID and matrix objects it stores. Results are read back through GetValues and MatrixReset
' after the form closes.
Option Explicit On

Imports ZenveLor.modLocalize
Imports VTVBA110.modVBAHost
Imports VTVBA110.modMacroSec
Imports ZenveLor.modOptimizationParams
Imports VTGeneticAlgorithmSolver110.modGlobalFunctions
Imports VTGeneticAlgorithmSolver110.CGASolverMain
Imports ZenveLor.CStrategy.enuResearchTypes
Imports VTConsensusMatrixSolver110.CMatrix
Imports ZenveLor.modExternalAppTypes
Imports VelnoMex.CStrategy
Imports VelnoMex.modStringArray
Imports VelnoMex.modErrorHandler
Imports VelnoMex.modAppUtils
Imports VelnoMex.modAITypes
Imports ZenveLor.CStrategy.enuTestTypes
Imports VelnoMex.CIni
Imports VelnoMex.CADOConnection
Imports VelnoMex.modDBUtils

Partial Friend Class frmBlockConsensusSettings
	Inherits ZenveLor.frmBase
	
	Private msPath As String
	Private msUniqueID As String
	Private msVBABaseName As String
	Private mbDirty As Boolean
	''' <summary>
	''' The matrix objects come from the caller in Initialize. The long one is also handed to
	''' ctlMatrixSettings1, and Reset clears both in memory.
	''' </summary>
	Private moLongMatrix As VTConsensusMatrixSolver110.CMatrix
	Private moShortMatrix As VTConsensusMatrixSolver110.CMatrix
	Private mbResearch As Boolean
	''' <summary>
	''' These existence flags are filled by CheckExistance. They decide which parts of the OK prompt
	''' appear and what the Reset dialog offers.
	''' </summary>
	Private mbMatrixExist As Boolean
	Private mbStatsExist As Boolean
	Private mbSamplesExist As Boolean
	''' <summary>
	''' Set when stored data was deleted, either by OK or by Reset. The caller reads it through
	''' MatrixReset.
	''' </summary>
	Private mbMatrixReset As Boolean
    ''' <summary>
    ''' Accumulates across edits and is only ever set to True here. Once an input is added, OK
    ''' always wants the samples deleted.
    ''' </summary>
    Private mbNeedNewSamples As Boolean
    Private mbShowLong As Boolean
    Private mbInitialized As Boolean
    Private mdelAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter
	
	Private Const BLOCK_NAME As String = "Consensus Block"
	
	Public Sub New()
		MyBase.New()
		
        'This call is required by the Windows Form Designer.
		InitializeComponent()
		
		'Set the correct icon
        Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")
		
	End Sub
	
	Protected Overloads Overrides Sub TranslateForm()
		
		Me.Text = TL("Consensus Settings")
		' A non-null strategy-finder delegate turns OK into a Close button and hides Cancel.
		' Initialize also disables Reset in that case.
		If mdelAddParam Is Nothing Then
			Me.cmdOK.Text = TL("&OK")
			Me.cmdCancel.Text = TL("&Cancel")
		Else
			Me.cmdOK.Text = TL("&Close")
			Me.cmdCancel.Visible = False
		End If
		Me.cmdReset.Text = TL("Reset")
		Me.chkRetrain.Text = TL("Train")
		
		ToolTip1.SetToolTip(Me.cmdOK, TL("Accept the changes."))
		ToolTip1.SetToolTip(Me.cmdCancel, TL("Cancel any changes made."))
		ToolTip1.SetToolTip(Me.cmdReset, TL("Delete the trained matrices."))
		ToolTip1.SetToolTip(Me.chkRetrain, TL("Enable this network for training."))
		
    End Sub

    Protected Overloads Overrides Sub InitializeNSComponents()

        'QC control setup
        ctlAITarget1.SetControlSize(lblctlAITarget)
        ' Each child control takes its size and placement from a designer placeholder label. The
        ' editor copies its parent, size, location, anchor and dock individually.
        ctlMatrixSettings1.SetControlSize(lblctlMatrixSettings)
        ctlAIEditor1.Parent = lblctlAIEditor.Parent
        ctlAIEditor1.Width = lblctlAIEditor.Width
        ctlAIEditor1.Height = lblctlAIEditor.Height
        ctlAIEditor1.Location = lblctlAIEditor.Location
        ctlAIEditor1.Anchor = lblctlAIEditor.Anchor
        ctlAIEditor1.Dock = lblctlAIEditor.Dock

    End Sub
	
	Private Sub frmBlockConsensusSettings_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
		
		Dim sNativeInfo As String = ""
		
		Try
			Dim oIni As VelnoMex.CIni
			
			'Make sure there is no dangling DB name
			If Len(msPath) > 0 And Len(msUniqueID) > 0 Then
				oIni = New VelnoMex.CIni(msPath, msUniqueID)
				oIni.Dispose()
			End If
			
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
		
	End Sub
	
	Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
		
		Dim sNativeInfo As String = ""
		Dim sMsg As String
		Dim bDirtyStats As Boolean
		Dim bDeleteMatrix As Boolean
		Dim colInputs As Collection
		Dim nInputs As Integer
		
		Try
			' A read-only block closes as Cancel without validating or deleting anything.
			If mbBlockReadOnly Then
				Me.DialogResult = Windows.Forms.DialogResult.Cancel
				Exit Sub
			End If
			
			ctlAIEditor1.GetValues(colInputs)
			nInputs = colInputs.Count
			' An empty input list keeps the dialog open after the warning.
			If nInputs = 0 Then
				MsgBox(TL("No variables were specified!"), MsgBoxStyle.Exclamation, TL(Me.BLOCK_NAME))
				Exit Sub
			End If
			
			If Me.ValidateInput Then
				
				'Test whether there is something to delete
				mbNeedNewSamples = mbNeedNewSamples Or ctlAITarget1.Dirty Or ctlMatrixSettings1.NeedSamples
				bDirtyStats = mbNeedNewSamples Or ctlMatrixSettings1.NeedMining
				mbDirty = mbDirty Or mbNeedNewSamples Or ctlAITarget1.Dirty Or ctlMatrixSettings1.Dirty
				
				'Figure out what needs to be deleted and give user an option to cancel
				sMsg = TL("The changes you have made require that you delete the")
				If mbMatrixExist And mbDirty Then
					sMsg = sMsg & TL(" trained matrices,")
				End If
				If mbStatsExist And bDirtyStats Then
					' The " and" is placed so the list reads naturally. With matrices and
					' statistics but no samples, the prompt reads "delete the trained matrices,
					' and data mining statistics." With all three, " and" appears only before the
					' samples: "trained matrices, data mining statistics, and data samples."
					If Not (mbSamplesExist And mbNeedNewSamples) And (mbMatrixExist And mbDirty) Then sMsg = sMsg & " and"
					sMsg = sMsg & TL(" data mining statistics,")
				End If
				If mbSamplesExist And mbNeedNewSamples Then
					If (mbMatrixExist And mbDirty) Or (mbStatsExist And bDirtyStats) Then
						sMsg = sMsg & " and"
					End If
					sMsg = sMsg & TL(" data samples,")
				End If
				' Drops the trailing comma left by the last appended phrase. When nothing was
				' appended the message is never shown, because of the test below.
				sMsg = sMsg.Substring(0, sMsg.Length - 1)
				sMsg = sMsg & TL(".  Are you sure?")
				' The prompt appears only when something that actually exists would be deleted.
				' Otherwise the changes are accepted silently.
				If (mbMatrixExist And mbDirty) Or (mbStatsExist And bDirtyStats) Or (mbSamplesExist And mbNeedNewSamples) Then
					bDeleteMatrix = (MsgBox(sMsg, MsgBoxStyle.OkCancel, TL(Me.BLOCK_NAME)) = MsgBoxResult.Ok)
				Else
					bDeleteMatrix = True
				End If
				
				' If the user cancels the prompt, nothing is deleted and the form stays open.
				If bDeleteMatrix Then
					If mbDirty Then
						' Each delete runs with both True and False, so both stored variants are
						' removed.
						DeleteMatrix(msPath, msUniqueID, True)
	                    DeleteMatrix(msPath, msUniqueID, False)
					End If
					If bDirtyStats Then
	                    DeleteStats(msPath, msUniqueID, True)
	                    DeleteStats(msPath, msUniqueID, False)
					End If
					If mbNeedNewSamples Then
	                    DeleteSamples(msPath, msUniqueID, True)
	                    DeleteSamples(msPath, msUniqueID, False)
					End If
					If mbDirty Or bDirtyStats Or mbNeedNewSamples Then
						' The database is compacted once after all deletions.
						DBCompact(msPath)
						mbMatrixReset = True
						' Training is switched back on only if there was a trained matrix to lose.
						If mbMatrixExist Then chkRetrain.Checked = True
					End If
					Me.DialogResult = Windows.Forms.DialogResult.OK
					Me.Close()
				End If
			End If
			
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
		
	End Sub
	
	Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
		
		Dim sNativeInfo As String = ""
		
		Try
			Me.Close()
			
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
		
	End Sub
	
	Private Sub cmdReset_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdReset.Click
		
		Dim sNativeInfo As String = ""
		Dim bMatrix As Boolean
        Dim bData As Boolean
        Dim bMining As Boolean
		
		Try
	        Dim oMatrixReset As VTConsensusMatrixSolver110.frmMatrixReset
	        Dim oMatrix As New VTConsensusMatrixSolver110.CMatrix

	        oMatrixReset = New VTConsensusMatrixSolver110.frmMatrixReset
			' The reset dialog receives the three existence flags and returns which of the three
			' stores to delete.
			oMatrixReset.Initialize(mbMatrixExist, mbStatsExist, mbSamplesExist)
			If oMatrixReset.ShowDialog = Windows.Forms.DialogResult.OK Then
				oMatrixReset.GetValues(bMatrix, bMining, bData)
				If bMatrix Then
	                DeleteMatrix(msPath, msUniqueID, True)
	                DeleteMatrix(msPath, msUniqueID, False)
	                ' Only the matrix choice also clears the in-memory matrices, not just the
	                ' stored tables.
	                moLongMatrix.ResetMatrix()
	                moShortMatrix.ResetMatrix()
				End If
				If bMining Then
	                DeleteStats(msPath, msUniqueID, True)
	                DeleteStats(msPath, msUniqueID, False)
				End If
				If bData Then
	                DeleteSamples(msPath, msUniqueID, True)
	                DeleteSamples(msPath, msUniqueID, False)
				End If
				' The existence flags are refreshed, which also hides Reset once nothing remains.
				' Retrain is ticked only if something was chosen for deletion.
				Me.CheckExistance()
				mbMatrixReset = True
				chkRetrain.Checked = (bMatrix Or bMining Or bData)
			End If
			oMatrixReset.Dispose()
			oMatrix = Nothing
			
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
		
	End Sub
	
	Private Sub tdbAIEditor_AddNewInput() Handles ctlAIEditor1.AddNewInput
		'This event is responsible for changing input to NN inputs that for some
		'reason don't allow multiple types of operations to occur
		
		Dim sNativeInfo As String = ""
		Dim colInputs As Collection
		
		Try
			ctlAIEditor1.GetValues(colInputs)
			' The new input count is written into the same long matrix object that
			' ctlMatrixSettings1 received in Initialize, before SetAutomaticSettings runs. Marking
			' samples and the matrix dirty makes OK offer their deletion.
			moLongMatrix.Inputs = CountInputs(colInputs, True)
			ctlMatrixSettings1.SetAutomaticSettings()
			mbNeedNewSamples = True
			mbDirty = True
			
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
		
	End Sub
	
	Public Sub Initialize(ByVal sPath As String, ByVal sUniqueID As String, ByVal colInputs As Collection, ByVal oStopNBar As ZenveLor.CStopBase, ByVal oStopNPP As ZenveLor.CStopBase, ByVal nTargetType As VTConsensusMatrixSolver110.CMatrix.enuTargetType, ByVal bRetrain As Boolean, ByVal oLongMatrix As VTConsensusMatrixSolver110.CMatrix, ByVal oShortMatrix As VTConsensusMatrixSolver110.CMatrix, ByVal sVBABaseName As String, ByVal fParameter As Single, ByVal sVBATargetLong As String, ByVal sVBATargetShort As String, ByVal bResearch As Boolean, ByVal bCollect As Boolean, ByVal delAddParam As ZenveLor.CStrategyBlockBase.DelegateAddStrategyFinderParameter)
		
		mdelAddParam = delAddParam 'Needs to go first since it is used in the initialization
		msPath = sPath
		msUniqueID = sUniqueID
		mbMatrixReset = False
		msVBABaseName = sVBABaseName
		moLongMatrix = oLongMatrix
		moShortMatrix = oShortMatrix
		mbResearch = bResearch
		
		' All three child controls share the path's file name without extension and names built
		' from msVBABaseName, plus the same delegate.
		ctlAIEditor1.Initialize(colInputs, System.IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Input", False, modAITypes.enuAIType.enuFuzzyLogic, False, False, True, False, mdelAddParam)
		ctlAITarget1.Initialize(System.IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Target", oStopNBar, oStopNPP, nTargetType, False, True, fParameter, sVBATargetLong, sVBATargetShort, mdelAddParam)
		ctlMatrixSettings1.Initialize(oLongMatrix, True, mbResearch, mdelAddParam)
		' This needs msPath and msUniqueID set above. It opens the database directly and has no
		' error handling of its own.
		Me.CheckExistance()
		chkRetrain.Checked = bRetrain
		If bResearch Then
			chkCollect.Checked = bCollect
		End If
		' The Collect option is shown only in research mode, and its saved value is applied only
		' then.
		chkCollect.Visible = bResearch
		If Not mdelAddParam Is Nothing Then
			cmdReset.Enabled = False
			chkRetrain.Checked = True
			chkRetrain.Enabled = False
		End If
		' Cleared last, so only edits made after setup count as dirty.
		mbDirty = False
		mbInitialized = True
		
	End Sub
	
	Private Sub CheckExistance()
		
		'Use the CheckExistance of the CMatrix object
		Dim oConn As VelnoMex.CADOConnection
		Dim oMatrix As VTConsensusMatrixSolver110.CMatrix
		
		oMatrix = New VTConsensusMatrixSolver110.CMatrix
		
		' An OLE DB connection through the Jet 4.0 provider to the database file at msPath, opened
		' in share-deny-none mode.
		oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
		oConn.Open()
		' Each check looks up data for msUniqueID only. The connection is closed and disposed
		' before returning.
		mbMatrixExist = oMatrix.CheckMatrixExistance(oConn, msUniqueID, Nothing, Nothing)
		mbStatsExist = oMatrix.CheckStatsExistance(oConn, msUniqueID, Nothing, Nothing)
		mbSamplesExist = oMatrix.CheckDataExistance(oConn, msUniqueID, Nothing, Nothing)
		oConn.Close()
		oConn.Dispose()
		
		' Reset is offered only when at least one of the three stores has data.
		Me.cmdReset.Visible = mbMatrixExist Or mbStatsExist Or mbSamplesExist
		
		oMatrix = Nothing
		
	End Sub
	
	Private Sub CopyTable(ByVal oConn As VelnoMex.CADOConnection, ByVal sTableLong As String, ByVal sTableShort As String)
		'Checks to see if the Long table exists and if the short does not exist then copies it
		
		If oConn.TableExists(sTableLong) And (Not oConn.TableExists(sTableShort)) Then
			oConn.CopyTable(msPath, sTableLong, sTableShort)
		End If
		
	End Sub
	
	Public Sub GetValues(ByRef colInputs As Collection, ByRef oStopNBar As ZenveLor.CStopBase, ByRef oStopNPP As ZenveLor.CStopBase, ByRef nTargetType As VTConsensusMatrixSolver110.CMatrix.enuTargetType, ByRef bRetrain As Boolean, ByRef oLongMatrix As VTConsensusMatrixSolver110.CMatrix, ByRef oShortMatrix As VTConsensusMatrixSolver110.CMatrix, ByRef fParameter As Single, ByRef sVBATargetLong As String, ByRef sVBATargetShort As String, ByRef bCollect As Boolean)
		
		ctlAIEditor1.GetValues(colInputs)
		Dim nTemp As Integer
		ctlAITarget1.GetValues(oStopNBar, oStopNPP, nTemp, fParameter, sVBATargetLong, sVBATargetShort)
		' Both matrices are filled from the same settings control. They differ only in the input
		' count that CountInputs derives for each flag value.
		ctlMatrixSettings1.GetValues(oLongMatrix)
		ctlMatrixSettings1.GetValues(oShortMatrix)
		oLongMatrix.Inputs = CountInputs(colInputs, True)
		oShortMatrix.Inputs = CountInputs(colInputs, False)
		
		' The target type comes back as an Integer from the target control and is converted to the
		' enum here.
		nTargetType = nTemp
		bRetrain = chkRetrain.Checked
		bCollect = chkCollect.Checked
		
	End Sub
	
	''' <summary>
	''' Target settings are checked before matrix settings, and the first failure stops the check.
	''' OK then keeps the dialog open.
	''' </summary>
	Private Function ValidateInput() As Boolean
		
		'1. Check to see that target settings may be validated
		If Not ctlAITarget1.ValidateInput Then
			Return False
		End If
		
		'2. Check to see that matrix solver settings may be validated
		If Not ctlMatrixSettings1.ValidateInput(True) Then
			Return False
		End If
		
		Return True
		
	End Function
	
	Friend ReadOnly Property MatrixReset() As Boolean
		Get
			' False after Initialize. It becomes True once OK or Reset deleted stored data.
			MatrixReset = mbMatrixReset
		End Get
	End Property
	
End Class
