' Loads the long and short consensus matrices for a set of input variables and shows, for the
' chosen side, one of three plots: each variable's matrix score range, predicted against actual
' scores, or predicted against actual targets for the selected variable. Initialize must run
' first. It stores the caller's collection and matrices, restores the long/short choice from the
' INI file, loads matrices and ranges through InitStats, and fills the editor and plot list. Only
' then is mbInitialized set, so the event handlers start redrawing. Removing a variable edits the
' database tables for the shown side, then rebuilds the stats and the plot. GetValues hands back
' the edited collection and matrix objects.
Imports VB = Microsoft.VisualBasic

Friend Class frmBlockConsensusAnalysis
	Inherits ZenveLor.frmBase

	''' <summary>
	''' INI section that Initialize reads and the Close button writes, both under the key
	''' "ShowLong".
	''' </summary>
	Private Const SECTION As String = "Analysis"

    Private msUniqueID As String
    Private msPath As String

    Private mcolVariables As VB.Collection

    ''' <summary>
    ''' A 1-based copy of mcolVariables; InitStats sizes it to Count, so index 0 is never filled.
    ''' </summary>
    Private matVariables() As modAIUtils.TypeInput

    ''' <summary>
    ''' These four score-range arrays are indexed by variable position 1..Count. Index 0, and any
    ''' variable that does not belong to a side, stays 0 because InitStats re-dimensions them on
    ''' every call.
    ''' </summary>
    Private mafLongMinScore() As Single
    Private mafLongMaxScore() As Single
    Private mafShortMinScore() As Single
    Private mafShortMaxScore() As Single

    Private mabConditionLong(,) As Boolean
    Private mabConditionShort(,) As Boolean

    Private mafTargetLong() As Single
    Private mafTargetShort() As Single

    ''' <summary>
    ''' These flags say whether a long or short side exists. The remove handler clears one when the
    ''' last input of that side is deleted.
    ''' </summary>
    Private mbLong As Boolean
    Private mbShort As Boolean

    Private moLongMatrix As VTConsensusMatrixSolver110.CMatrix
    Private moShortMatrix As VTConsensusMatrixSolver110.CMatrix
    ''' <summary>
    ''' These hold the results of LoadMatrix. When one is False, the range plot for that side shows
    ''' the centred "No Trained Matrix" label.
    ''' </summary>
    Private mbLongMatrix As Boolean
    Private mbShortMatrix As Boolean

    ''' <summary>
    ''' The side the editor and plots currently show. It is persisted through the INI file.
    ''' </summary>
    Private mbShowLong As Boolean

    Private mbResearch As Boolean

    ''' <summary>
    ''' Stays False until Initialize finishes, so handlers fired while controls are being set up do
    ''' nothing.
    ''' </summary>
    Private mbInitialized As Boolean

    Private msVBABaseName As String
	
	Private ctlHistoPlot As New VelnoMex.ctlHistogramPlot
	
	Private WithEvents ctlAIEditor1 As New ctlAIEditor
	
	Private WithEvents ctlAIStats1 As New ctlAIStats

	Private msSymbol As String
	
	Public Sub New()
		
		' This call is required by the Windows Form Designer.
		InitializeComponent()
		
		Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")
		
	End Sub

	''' <summary>
	''' The steps run in order: store arguments, read the saved side, load the matrices, set the
	''' option buttons, fill the editor, fill the plot list, then draw.
	''' </summary>
	Public Sub Initialize(ByVal colVariables As VB.Collection, ByVal sPath As String, ByVal sUniqueID As String, ByVal sVBABaseName As String, ByVal oLongMatrix As VTConsensusMatrixSolver110.CMatrix, ByVal oShortMatrix As VTConsensusMatrixSolver110.CMatrix, ByVal bLong As Boolean, ByVal bShort As Boolean, ByVal bShowLong As Boolean, ByVal sSymbol As String, ByVal bResearch As Boolean)
		
        Dim oIni As VelnoMex.CIni
		
        msPath = sPath
        msUniqueID = sUniqueID
        msVBABaseName = sVBABaseName

        mbShowLong = bShowLong
        mbLong = bLong
        mbShort = bShort

        mcolVariables = colVariables

        msSymbol = sSymbol

        moLongMatrix = oLongMatrix
        moShortMatrix = oShortMatrix

        mbResearch = bResearch

        oIni = New VelnoMex.CIni(msPath, msUniqueID)

        ' The saved value wins; the bShowLong argument is only the default used when the key is
        ' missing.
        mbShowLong = oIni.LoadData(SECTION, "ShowLong", bShowLong)

        oIni.Dispose()

        InitStats()

        optLongs.Enabled = mbLong
        optShorts.Enabled = mbShort
        ' This resolves the side to show. For example, with mbLong False and mbShort True, shorts
        ' get checked and mbShowLong stays False. With both flags False, the Else branch still
        ' checks longs and sets mbShowLong True. Handlers fired by these assignments exit early
        ' because mbInitialized is still False.
        If Not mbLong Then
            mbShowLong = False
        End If
        optLongs.Checked = mbShowLong
        If Not optLongs.Checked And mbShort Then
            optShorts.Checked = True
        Else
            optLongs.Checked = True
            mbShowLong = True
        End If


        ' The editor is given the file name of the database path as its name and the base name
        ' plus "Input". It opens on the side just chosen.
        ctlAIEditor1.Initialize(colVariables, System.IO.Path.GetFileNameWithoutExtension(msPath), msVBABaseName & "Input", False, VelnoMex.modAITypes.enuAIType.enuFuzzyLogic, False, True, mbShowLong, False, Nothing)
        ctlAIEditor1.EnableCopyPaste = False

        InitPlotList()

        ctlAIStats1.Initialize()

        ' A matrix that is not global gets the symbol appended to the window caption.
        If Not oLongMatrix.Global Then
            Me.Text = Me.Text & " - Symbol: " & sSymbol
        End If

		' Drawn once here, before mbInitialized is set, because the selection handlers above were
		' ignored.
		ShowPlot()
		
		mbInitialized = True
		
    End Sub


    ''' <summary>
    ''' Rebuilds the variable copy and the range arrays from mcolVariables, then loads each enabled
    ''' matrix. The remove handler calls it again after editing the tables, so the ranges reflect
    ''' the reduced input list.
    ''' </summary>
    Private Sub InitStats()

        Dim nSignal As Integer
        Dim nCol As Integer
        Dim i As Integer

        ReDim matVariables(mcolVariables.Count)
        For i = 1 To mcolVariables.Count
            matVariables(i) = CType(mcolVariables.Item(i), modAIUtils.TypeInput)
        Next i

        ReDim mafLongMinScore(mcolVariables.Count)
        ReDim mafLongMaxScore(mcolVariables.Count)
        ReDim mafShortMinScore(mcolVariables.Count)
        ReDim mafShortMaxScore(mcolVariables.Count)

        ' The path and input count are set, then the matrix, its bin types and its statistics are
        ' loaded for this unique ID and symbol. The True flag is passed consistently to the
        ' helpers and loaders for the long side.
        If mbLong Then
            moLongMatrix.Path = msPath
            moLongMatrix.Inputs = modAIUtils.CountInputs(mcolVariables, True)

            mbLongMatrix = moLongMatrix.LoadMatrix(True, msUniqueID, msSymbol)

            moLongMatrix.SetBinArray(modAIUtils.GetInputTypes(mcolVariables, True))

            moLongMatrix.LoadMatrixStatistics(True, msUniqueID, msSymbol)

            ' Matrix columns count only the variables that take part in this side. For example,
            ' with variable 1 long, 2 short and 3 neither, long column 1 maps to variable 1 and
            ' column 2 to variable 3, while variable 2's long range stays 0.
            nCol = 1
            For nSignal = 1 To mafLongMinScore.Length - 1
                If Not matVariables(nSignal).nSignal = VelnoMex.modAITypes.enuAISignalType.enuShort Then
                    moLongMatrix.GetMatrixRange(nCol, mafLongMinScore(nSignal), mafLongMaxScore(nSignal))
                    nCol += 1
                End If
            Next nSignal
        End If

        If mbShort Then
            moShortMatrix.Path = msPath
            moShortMatrix.Inputs = modAIUtils.CountInputs(mcolVariables, False)

            mbShortMatrix = moShortMatrix.LoadMatrix(False, msUniqueID, msSymbol)

            moShortMatrix.SetBinArray(modAIUtils.GetInputTypes(mcolVariables, False))

            moShortMatrix.LoadMatrixStatistics(False, msUniqueID, msSymbol)

            ' The short side mirrors the long loop, skipping variables whose signal is long.
            nCol = 1
            For nSignal = 1 To mafShortMinScore.Length - 1
                If Not matVariables(nSignal).nSignal = VelnoMex.modAITypes.enuAISignalType.enuLong Then
                    moShortMatrix.GetMatrixRange(nCol, mafShortMinScore(nSignal), mafShortMaxScore(nSignal))
                    nCol += 1
                End If
            Next nSignal
        End If
    End Sub

    ''' <summary>
    ''' The item order must match the Case 0, 1 and 2 branches in ShowPlot. Setting SelectedIndex
    ''' raises the change event, which is ignored during Initialize.
    ''' </summary>
    Private Sub InitPlotList()
        cmbPlot.Items.Clear()
        cmbPlot.Items.Add(ZenveLor.modLocalize.TL("Matrix Range"))
        cmbPlot.Items.Add(ZenveLor.modLocalize.TL("Score Sensitivity"))
        cmbPlot.Items.Add(ZenveLor.modLocalize.TL("Target Sensitivity"))
        cmbPlot.SelectedIndex = 0
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = ZenveLor.modLocalize.TL("Data Mining and Matrix Analysis")
        cmdClose.Text = ZenveLor.modLocalize.TL("&Close")
        ToolTip1.SetToolTip(cmdClose, ZenveLor.modLocalize.TL("Close the Post-Training Analyzer."))
        ToolTip1.SetToolTip(cmbPlot, ZenveLor.modLocalize.TL("Choose which plot to display."))
    End Sub

    ''' <summary>
    ''' Sizes the code-created plot, editor and stats controls to their placeholder labels.
    ''' </summary>
    Protected Overrides Sub InitializeNSComponents()
        ctlHistoPlot.SetControlSize(lblctlHistoPlot)
		ctlAIEditor1.SetControlSize(lblctlAIEditor)
        ctlAIStats1.SetControlSize(lblctlAIStats)

    End Sub

    ''' <summary>
    ''' Saves the current side under the same key Initialize reads, then closes.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Dim sProcName As String = "cmdOK_Click"
        Dim oIni As VelnoMex.CIni
        Dim sVBError As String = ""

        Try

            oIni = New VelnoMex.CIni(msPath, msUniqueID)

            oIni.SaveData(SECTION, "ShowLong", mbShowLong)

            oIni.Dispose()

            Me.Close()
        Catch exp As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sVBError)
            ZenveLor.modOTError.LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sVBError, True)
        End Try

    End Sub

    ''' <summary>
    ''' Both radio buttons share this handler, so switching sides runs it twice. Each run reads
    ''' optLongs.Checked, so both runs reach the same state.
    ''' </summary>
    Private Sub optShowLongs_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optLongs.CheckedChanged, optShorts.CheckedChanged
        Dim sProcName As String = "optShowLongs_CheckedChanged"
        Dim sVBError As String = ""

        Try

            If Not mbInitialized Then Exit Sub

            mbShowLong = optLongs.Checked

            ' Reloads the editor rows for the newly shown side before redrawing.
            ctlAIEditor1.InitData(mbShowLong)

            ShowPlot()
        Catch exp As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sVBError)
            ZenveLor.modOTError.LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sVBError, True)
        End Try

    End Sub

    Private Sub cmbPlot_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPlot.SelectedIndexChanged
        Dim sProcName As String = "cmbPlot_SelectedIndexChanged"
        Dim sVBError As String = ""

        Try

            If Not mbInitialized Then Exit Sub

            ShowPlot()
        Catch exp As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sVBError)
            ZenveLor.modOTError.LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sVBError, True)
        End Try

    End Sub

    ''' <summary>
    ''' A new selection in the editor changes the stats panel and the per-variable plots.
    ''' </summary>
    Private Sub ctlAIEditor1_SelectedInputChanged() Handles ctlAIEditor1.SelectedInputChanged
        Dim sProcName As String = "ctlAIEditor1_SelectedInputChanged"
        Dim sVBError As String = ""

        Try

            If Not mbInitialized Then Exit Sub

            ShowPlot()
        Catch exp As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sVBError)
            ZenveLor.modOTError.LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sVBError, True)
        End Try

    End Sub


    ''' <summary>
    ''' Deletes one variable from the shown side. It updates the editor, the matrix, grid and data
    ''' tables, and the per-input stats tables in the database at msPath, then reloads.
    ''' </summary>
    Private Sub ctlAIEditor1_RemoveListOfInputs() Handles ctlAIEditor1.RemoveListOfInputs
        Dim sProcName As String = "ctlAIEditor1_RemoveListOfInputs"
        Dim nInputList() As Integer
        Dim bExists As Boolean
        Dim bExistsMat As Boolean
        Dim nNextInput As Integer
        Dim nInputCount As Integer
        Dim nInput As Integer
        Dim nDeletedInput As Integer
        Dim sSql As String
        Dim oVariable As modAIUtils.TypeInput
        Dim nddInputID As Integer
        Dim iRes As MsgBoxResult
        Dim sMsg As String
        Dim oConn As VelnoMex.CADOConnection = Nothing
        Dim sMatName As String
        Dim sGridName As String
        Dim sCertaintyTable As String
        Dim sOutputGrid As String
        Dim sDataTable As String
        Dim sInputTable As String
        Dim sVBError As String = ""
        Dim sSuffix As String

        Try

            nInputList = ctlAIEditor1.GetSelection

            ' A missing selection or more than one selected variable is rejected with a message.
            If nInputList Is Nothing OrElse nInputList.Length > 1 Then
                MsgBox(ZenveLor.modLocalize.TL("Select one variable to delete!"), MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, ZenveLor.modLocalize.TL("Post-Training Analysis"))
                Exit Sub
            End If

            ' Table names are the unique ID plus a side suffix. The per-input stats tables are
            ' named "<ID>_Stats" followed by the input number and "-L" or "-S".
            sMatName = msUniqueID & CStr(IIf(mbShowLong, "_Matrix-L", "_Matrix-S"))
            sGridName = msUniqueID & CStr(IIf(mbShowLong, "_Grid-L", "_Grid-S"))
            sCertaintyTable = msUniqueID & CStr(IIf(mbShowLong, "_Certainty-L", "_Certainty-S"))
            sOutputGrid = msUniqueID & CStr(IIf(mbShowLong, "_OutputGrid-L", "_OutputGrid-S"))
            sDataTable = msUniqueID & CStr(IIf(mbShowLong, "_Data-L", "_Data-S"))
            sInputTable = msUniqueID & "_Stats"
            sSuffix = CStr(IIf(mbShowLong, "-L", "-S"))

            oConn = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & msPath)
            oConn.Open()

            bExistsMat = oConn.TableExists(sMatName)
            ' Without a matrix table for this side, only the editor entry is removed. No
            ' confirmation is shown, nothing is deleted from the database and InitStats is not
            ' rerun.
            If Not bExistsMat Then
                RemoveInputList(nInputList)
                Exit Sub
            End If

            ' Used below as the number of the last Input/Condition column and stats table for this
            ' side. A value of 1 or less means the selected variable is the side's only input.
            nNextInput = modAIUtils.GetInputIndex(matVariables, matVariables.Length - 1, mbShowLong)
            ' Despite the name, this holds the selected variable's position, which is shown in the
            ' prompt.
            nInputCount = nInputList(0)

            sMsg = "You are about to remove the variable " & CStr(nInputCount) & " and edit the %1 Matrix." & vbNewLine & "Do you want to proceed?"
            sMsg = ZenveLor.modLocalize.TL(sMsg, CStr(IIf(mbShowLong, "Long", "Short")))

            iRes = MsgBox(sMsg, MsgBoxStyle.YesNo + MsgBoxStyle.Exclamation, ZenveLor.modLocalize.TL("Post-Training Analysis"))

            If iRes = MsgBoxResult.Yes Then
                bExists = oConn.TableExists(sDataTable)

                bExistsMat = oConn.TableExists(sMatName)
                If nNextInput <= 1 Then
                    'If no inputs remain (for this Matrix), remove entire matrix and don't save it.
                    If bExistsMat Then
                        sSql = "DROP TABLE [" & sMatName & "]"
                        oConn.ExecuteNonQuery(sSql)

                        sSql = "DROP TABLE [" & sGridName & "]"
                        oConn.ExecuteNonQuery(sSql)

                        sSql = "DROP TABLE [" & sCertaintyTable & "]"
                        oConn.ExecuteNonQuery(sSql)

                        sSql = "DROP TABLE [" & sOutputGrid & "]"
                        oConn.ExecuteNonQuery(sSql)
                    End If

                    If mbShowLong Then
                        mbLong = False
                    Else
                        mbShort = False
                    End If
                Else
                    If bExistsMat Then
                        ' The zero-based row ID in the matrix and grid tables. For example, if the
                        ' selected variable is this side's third input, ID 2 is deleted.
                        nDeletedInput = modAIUtils.GetInputIndex(matVariables, nInputCount, mbShowLong) - 1
                        sSql = "DELETE FROM [" & sMatName & "] WHERE ID = " & nDeletedInput
                        oConn.ExecuteNonQuery(sSql)

                        sSql = "DELETE FROM [" & sGridName & "] WHERE ID = " & nDeletedInput
                        oConn.ExecuteNonQuery(sSql)
                    End If

                    If bExists Then
                        ' Shifts data columns left over the deleted one. For example, with last
                        ' input 4 and deleted ID 1, Input2 takes Input3, Input3 takes Input4, and
                        ' Input4 is then dropped; Condition columns follow the same pattern.
                        For nInput = nDeletedInput + 1 To nNextInput - 1
                            sSql = "UPDATE [" & sDataTable & "] SET [Input" & CStr(nInput) & "] = [Input" & CStr(nInput + 1) & "]"
                            oConn.ExecuteNonQuery(sSql)

                            sSql = "UPDATE [" & sDataTable & "] SET [Condition" & CStr(nInput) & "] = [Condition" & CStr(nInput + 1) & "]"
                            oConn.ExecuteNonQuery(sSql)
                        Next nInput

                        sSql = "ALTER TABLE [" & sDataTable & "] DROP [Input" & CStr(nNextInput) & "]"
                        oConn.ExecuteNonQuery(sSql)

                        sSql = "ALTER TABLE [" & sDataTable & "] DROP [Condition" & CStr(nNextInput) & "]"
                        oConn.ExecuteNonQuery(sSql)
                    End If

                    ' Drops the deleted input's stats table, then renames each later one down by
                    ' copy and drop. With the same example, 2 is dropped, 3 is copied to 2 and
                    ' dropped, then 4 is copied to 3 and dropped. The ascending order frees each
                    ' target name before it is reused.
                    sSql = "DROP TABLE [" & sInputTable & nDeletedInput + 1 & sSuffix & "]"
                    oConn.ExecuteNonQuery(sSql)

                    For nInput = nDeletedInput + 2 To nNextInput
                        oConn.CopyTable(msPath, sInputTable & nInput & sSuffix, sInputTable & CStr(nInput - 1) & sSuffix)
                        sSql = "DROP TABLE [" & sInputTable & CStr(nInput) & sSuffix & "]"
                        oConn.ExecuteNonQuery(sSql)
                    Next nInput

                    ' The in-memory input count of the shown matrix is lowered by one to match the
                    ' removed column.
                    If mbShowLong Then
                        moLongMatrix.Inputs = moLongMatrix.Inputs - 1
                    Else
                        moShortMatrix.Inputs = moShortMatrix.Inputs - 1
                    End If
                End If

                ' The connection is closed before ReorderTable, which is given the file path
                ' rather than this connection. Setting it to Nothing stops the Finally block from
                ' closing it again.
                oConn.Close()
                oConn.Dispose()
                oConn = Nothing

                ' Only runs when rows were deleted, that is, when other inputs remain and the
                ' matrix table existed.
                If nNextInput > 1 And bExistsMat Then
                    modAIUtils.ReorderTable(sMatName, 0, 5000, msPath, True)
                    modAIUtils.ReorderTable(sGridName, 0, 5000, msPath, True)
                End If

                ' The editor is updated first, so that InitStats rebuilds the ranges and reloads
                ' the matrices from the edited collection and tables before redrawing.
                RemoveInputList(nInputList)

                InitStats()
                ShowPlot()
            End If
        Catch exp As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sVBError)
            ZenveLor.modOTError.LogError(exp, Err.Number, Err.Description, exp.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sVBError, True)
        Finally
            ' Also runs on the early Exit Sub at the missing-matrix check, so the connection
            ' opened there is closed.
            If Not oConn Is Nothing Then
                oConn.Close()
                oConn.Dispose()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Draws the plot chosen in cmbPlot for the shown side. When one variable is selected, it also
    ''' refreshes the stats panel from that variable's matrix statistics.
    ''' </summary>
    Private Sub ShowPlot()
        Dim nInput As Integer
        Dim anInputList() As Integer
        Dim afActualScores() As Single
        Dim afPredictedScores() As Single
        Dim sTitle As String
        Dim afPredictedTargets() As Single
        Dim afActualTargets() As Single
        Dim fAvgTarget As Single
        Dim fSensitivity As Single
        Dim fSensitivityMid As Single
        Dim oMatrix As VTConsensusMatrixSolver110.CMatrix
        Dim nRow As Integer
        Dim tInputStats As VelnoMex.modMiningUtils.tVariableStatistics
        Dim nSignal As Integer
        Dim oVariable As modAIUtils.TypeInput

        oMatrix = IIf(mbShowLong, moLongMatrix, moShortMatrix)

        ' -1 means nothing is selected. Only the first selected item is used.
        nInput = -1
        anInputList = ctlAIEditor1.GetSelection
        If Not anInputList Is Nothing Then
            nInput = anInputList(0)
        End If

        If nInput > 0 Then
            ' The plot's signal argument comes from the variable's nType. The statistics row is
            ' the editor grid's first selected row, not the variable's position.
            nSignal = CType(mcolVariables.Item(nInput), modAIUtils.TypeInput).nType
            nRow = ctlAIEditor1.tdbAIEditor.SelectedRows(0)

            tInputStats = oMatrix.matVariableStats(nRow)

            ctlAIStats1.DisplayGridStats(oMatrix.matVariableStats(nRow), nSignal)

        End If

        ' Reset on every draw so a previous "Select a Variable" clear does not carry over.
        ctlHistoPlot.Clear = False
        Select Case cmbPlot.SelectedIndex
            Case 0
                sTitle = "Score Range"
                ctlHistoPlot.LabelMessage = "No Trained Matrix"
                If mbShowLong Then
                    ctlHistoPlot.CenterLabel = Not mbLongMatrix
                    ' The range plot draws each variable's min and max from InitStats; the long
                    ' call passes True where the short call passes False.
                    ctlHistoPlot.Initialize(sTitle, "", ZenveLor.modLocalize.TL("Variables"), mafLongMinScore, mafLongMaxScore, True, False, 0, False, False, 100, 100, 0, 0, True, False)
                Else
                    ctlHistoPlot.CenterLabel = Not mbShortMatrix
                    ctlHistoPlot.Initialize(sTitle, "", ZenveLor.modLocalize.TL("Variables"), mafShortMinScore, mafShortMaxScore, False, False, 0, False, False, 100, 100, 0, 0, True, False)
                End If
                ctlHistoPlot.Refresh()
            Case 1
                If nInput > 0 Then
                    sTitle = "Score"
                    ctlHistoPlot.CenterLabel = False

                    ' If GetScores returns False, nothing new is passed to the plot before
                    ' Refresh.
                    If oMatrix.GetScores(nRow, afPredictedScores, afActualScores) Then
                        ctlHistoPlot.CenterLabel = False

                        ctlHistoPlot.Initialize("Predicted " & sTitle, "Actual " & sTitle, ZenveLor.modLocalize.TL("Variable " & CStr(nInput)), afPredictedScores, afActualScores, mbShowLong, False, nSignal, False, False, 100, 100, 0, 0, False, False)

                    End If
                Else
                    ctlHistoPlot.CenterLabel = True
                    ctlHistoPlot.LabelMessage = "Select a Variable"
                    ctlHistoPlot.Clear = True
                End If

                ctlHistoPlot.Refresh()
            Case 2
                If nInput > 0 Then
                    sTitle = "Target"
                    ctlHistoPlot.CenterLabel = False

                    ' The prediction is taken at the selected input's average value. The returned
                    ' sensitivity values set the two plot ranges.
                    If oMatrix.GetMatrixPrediction(nRow, tInputStats.afAvg, afPredictedTargets, afActualTargets, fSensitivity, fSensitivityMid) Then
                        ctlHistoPlot.CenterLabel = False
                        ' Keeps the midpoint handed to the plot nonzero; a 0 midpoint is passed as
                        ' 0.0001.
                        If fSensitivityMid = 0 Then
                            fSensitivityMid = 0.0001!
                        End If
                        ' Unlike the score plot, the actual targets are passed before the
                        ' predicted ones.
                        ctlHistoPlot.Initialize("Predicted " & sTitle, "Actual " & sTitle, ZenveLor.modLocalize.TL("Variable " & CStr(nInput)), afActualTargets, afPredictedTargets, mbShowLong, False, nSignal, True, True, fSensitivityMid, fSensitivityMid, fSensitivity, fSensitivity, False, False)
                    End If
                Else
                    ctlHistoPlot.CenterLabel = True
                    ctlHistoPlot.LabelMessage = "Select a Variable"
                    ctlHistoPlot.Clear = True
                End If
                ctlHistoPlot.Refresh()
        End Select
	End Sub

    ''' <summary>
    ''' Removes the inputs from the editor, reads the editor back into mcolVariables, then reloads
    ''' the editor from that collection. Reading back must come after the removal so the collection
    ''' loses the variable.
    ''' </summary>
    Private Sub RemoveInputList(ByVal anInputList() As Integer)
        ctlAIEditor1.RemoveInputs(anInputList, mbShowLong)
        ctlAIEditor1.GetValues(mcolVariables)
        ctlAIEditor1.InitData(mcolVariables, mbShowLong)
    End Sub
	
    ''' <summary>
    ''' Returns the edited variable list through colInputs and the matrix objects this form holds.
    ''' Their input counts may have been lowered by deletions.
    ''' </summary>
    Public Sub GetValues(ByRef colInputs As VB.Collection, ByRef oLongMatrix As VTConsensusMatrixSolver110.CMatrix, ByRef oShortMatrix As VTConsensusMatrixSolver110.CMatrix)

        ctlAIEditor1.GetValues(colInputs)

        oLongMatrix = moLongMatrix
        oShortMatrix = moShortMatrix

    End Sub
End Class
