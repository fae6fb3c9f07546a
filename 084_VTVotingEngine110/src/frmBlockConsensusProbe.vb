Imports VelnoMex.modAITypes
Imports ZenveLor.modLocalize
Imports VTVotingEngineResource110
Imports VelnoMex.modAppUtils
Imports VTVBA110.modVBA
Imports VTVBA110
Imports VTStops110
Imports VTDataStoreAPI110
Imports System.IO
Imports ZenveLor.modOTError
Imports VTDataStoreAPI110.modDataStore
Imports VTConsensusMatrixSolver110.CMatrix

Partial Friend Class frmBlockConsensusProbe
	Inherits ZenveLor.frmBase

	'this form displays the information for a consensus matrix probe
	'that was taken by the AI engine during a backtest.

	Private moLongImage As Image
	''' <summary>
	''' Both icons are loaded once in SetupGridDrawing and reused for every cell drawn.
	''' </summary>
	Private moShortImage As Image

	Private moProbe As VelnoMex.CAIProbe
	Private moMatrix As VTConsensusMatrixSolver110.CMatrix
	Private msUniqueID As String

	Private mdtInputs As DataTable
	Private mdvInputs As DataView

	''' <summary>
	''' Kept so SetupInputs can build the grid rows after the grid is bound.
	''' </summary>
	Private mcolInputs As Collection

	Friend Sub New(ByVal nSignal As ZenveLor.enuSignals, ByVal nScore As Integer, ByVal colInputs As Collection, ByVal sNNInfo As String, ByVal nTargetType As VTConsensusMatrixSolver110.CMatrix.enuTargetType, ByVal oStopNBar As ZenveLor.CStopBase, ByVal oStopNPP As ZenveLor.CStopBase, ByVal oProbe As VelnoMex.CAIProbe, ByVal fPrediction As Single, ByVal fActualValue As Single, ByVal nActualScore As Integer, ByVal oMatrix As VTConsensusMatrixSolver110.CMatrix, ByVal sUniqueID As String)
		MyBase.New()
		
		'This call is required by the Windows Form Designer.
		'do not place any new Initialize() code between the
		'initializecomponent() call and the next line.
		InitializeComponent()
		
		'Add any initialization after the InitializeComponent() call
		
		'initialize the icon for the window
		Me.Icon = New System.Drawing.Icon(AppPath & "\Bitmaps\" & "VelmeVik.ico")
		
		
		'save the input colleciton (probe results...for display)
		mcolInputs = colInputs
		moProbe = oProbe
		'save the matrix (the overall results, avg long, avg short...)
		moMatrix = oMatrix
		
		
		msUniqueID = sUniqueID
		
		'initialize the datatable for the grid 'inputs'
		Call InitializeDataTable()
		'set color, and bitmaps for grid cells
		Call SetupGridDrawing()
		'bind the datatables to the grids
		Call BindDataTables()
		'setup the grid text
		Call SetupInputs()
		'setup the target
		Call SetupTarget(nTargetType, oStopNBar, oStopNPP)
		
		'set any captions and text in the grids and such
		Me.lblInformation.Text = sNNInfo
		
		'initialize the condition result bitmap
		Dim oResource As VotingEngineResource = New VotingEngineResource()
		Dim tStream As System.IO.Stream
		' Any signal other than long or short shows the X icon.
		Select Case nSignal
			Case ZenveLor.enuSignals.enuSignalsLong
				tStream = oResource.GetType().Assembly.GetManifestResourceStream("VTVotingEngineResource110.Long.ico")
			Case ZenveLor.enuSignals.enuSignalsShort
				tStream = oResource.GetType().Assembly.GetManifestResourceStream("VTVotingEngineResource110.Short.ico")
			Case Else
				tStream = oResource.GetType().Assembly.GetManifestResourceStream("VTVotingEngineResource110.X.ico")
		End Select
		
		lblCutOff.Text = TL("Score: " & nScore)
		lblPrediction.Text = TL("Predicted Value: " & System.Math.Round(fPrediction, 5))
		' A NaN actual value means there is no outcome for this probe, so all three outcome labels
		' read Not Available.
		If Single.IsNaN(fActualValue) Then
			lblActual.Text = TL("Actual Value: Not Available")
			lblError.Text = TL("Score Error: Not Available")
			lblActualScore.Text = TL("Actual Score: Not Available")
		Else
			lblActual.Text = TL("Actual Value: " & System.Math.Round(fActualValue, 5))
			' VB "/" divides as floating point here, so nScore 40 and nActualScore 50 give |10 /
			' 40 * 100| = 25 %.
			lblError.Text = TL("Score Error: " & System.Math.Round(System.Math.Abs((nActualScore - nScore) / nScore * 100), 2) & " %")
			lblActualScore.Text = TL("Actual Score: " & nActualScore)
		End If
		
		'get this image
		picFilterSignal.Image = Image.FromStream(tStream)
	End Sub
	
	
	Private Sub InitializeDataTable()
		'initialize the datatable, start by setting columns
		
		mdtInputs = New DataTable
		
		' Number is Int16, so an input number outside -32768..32767 cannot be stored in this
		' column.
		mdtInputs.Columns.Add("Number", Type.GetType("System.Int16"))
		mdtInputs.Columns.Add("Variable", Type.GetType("System.String"))
		mdtInputs.Columns.Add("Condition", Type.GetType("System.String"))
		mdtInputs.Columns.Add("Symbol", Type.GetType("System.String"))
		mdtInputs.Columns.Add("Timeframe", Type.GetType("System.String"))
		mdtInputs.Columns.Add("Dynamic", Type.GetType("System.Boolean"))
		mdtInputs.Columns.Add("Result", Type.GetType("System.String"))
		mdtInputs.Columns.Add("Bin Value", Type.GetType("System.String"))
		mdtInputs.Columns.Add("Low Value", Type.GetType("System.String"))
		mdtInputs.Columns.Add("High Value", Type.GetType("System.String"))
		mdtInputs.Columns.Add("Condition Result", Type.GetType("System.String"))
		
		mdtInputs.Columns.Add("Score", Type.GetType("System.Single"))
	End Sub
	
	Private Sub SetupGridDrawing()
		Dim tStream As System.IO.Stream
		Dim oResource As VotingEngineResource = New VotingEngineResource()
		Dim myAssembly As System.Reflection.Assembly
		
		
		'make sure these columns are set to allow drawing
		tdbInputs.Splits(0).DisplayColumns("Result").OwnerDraw = True
		' These columns can hold "Long" or "Short", for example when a system-based result is
		' copied into the bin columns. The owner-draw handler replaces those words with icons.
		tdbInputs.Splits(0).DisplayColumns("Bin Value").OwnerDraw = True
		tdbInputs.Splits(0).DisplayColumns("Low Value").OwnerDraw = True
		tdbInputs.Splits(0).DisplayColumns("High Value").OwnerDraw = True
		
		'initialize the images for the signal value cells
		myAssembly = oResource.GetType().Assembly
		tStream = myAssembly.GetManifestResourceStream("VTVotingEngineResource110.Long.ico")
		moLongImage = Image.FromStream(tStream)
		
		myAssembly = oResource.GetType().Assembly
		tStream = myAssembly.GetManifestResourceStream("VTVotingEngineResource110.Short.ico")
		moShortImage = Image.FromStream(tStream)
	End Sub
	
	Private Sub BindDataTables()
		'initialize the data view
		
		mdvInputs = New DataView(mdtInputs)
		' Grid rows follow the input number, not the order the rows are added.
		mdvInputs.Sort = "Number"
		
		' Rows are added through mdvInputs, so binding to the view keeps the grid in step with the
		' sort.
		tdbInputs.SetDataBinding(mdvInputs, "", True)
		
	End Sub
	
	Private Sub SetupInputs()
		Dim nInput As Integer
		Dim sResult As String
		Dim sTimeframe As String
		Dim nCount As Integer = 0
		Dim nCoeffValue As Single
		Dim fLow As Single
		Dim fHigh As Single
		Dim fValue As Single
		Dim nScore As Single
		Dim nInputIndex As Integer
		Dim oInput As modAIUtils.TypeInput
		Dim oInputRow As DataRowView
		For nInputIndex = 0 To mcolInputs.Count - 1
			' The Collection is 1-based while the loop runs from 0, hence the +1 when reading an
			' item.
			oInput = mcolInputs.Item(nInputIndex + 1)
			
			'skip inputs that belong to the opposite signal direction
			If (moProbe.LongSig And oInput.nSignal <> modAITypes.enuAISignalType.enuShort) Or (Not moProbe.LongSig And oInput.nSignal <> modAITypes.enuAISignalType.enuLong) Then
				
				'how we display this information depends on
				'the type of information it is...in this case
				'integer conditions, or enterprise values
				sResult = ""
				' nCount indexes AIResults and only advances for inputs kept by the direction
				' filter, so AIResults must hold one entry per kept input, in the same order as
				' mcolInputs.
				fValue = moProbe.AIResults(nCount).Value
				nInput = 0 'just initialize to avoid VB warning.
				If Not Single.IsNaN(fValue) Then
					' NaN, the infinities and values outside the Integer range leave nInput at 0.
					' CInt rounds half to even, so 1.5 gives 2 and 0.5 gives 0.
					If fValue > Integer.MinValue And fValue < Integer.MaxValue Then
						nInput = CInt(fValue)
					End If
				End If
				
				'setup conditional results
				If moProbe.AIResults(nCount).BoolOperator Then
					' Only 0 and 1 are labelled. Any other value leaves the result blank.
					If nInput = 0 Then
						sResult = "False"
					ElseIf nInput = 1 Then 
						sResult = "True"
					End If
					
					'setup option results
				ElseIf moProbe.AIResults(nCount).SystemBased Then 
					
					' Codes 1, 2 and 0 map to Long, Short and No Signal. Any other value leaves
					' the result blank.
					If nInput = 1 Then
						sResult = "Long"
					ElseIf nInput = 2 Then
						sResult = "Short"
					ElseIf nInput = 0 Then
						sResult = "No Signal"
					End If
				Else
					sResult = CStr(fValue)
				End If
				
				'set the datarow
				oInputRow = mdvInputs.AddNew
				
				oInputRow.Item("Number") = oInput.nNumber
				oInputRow.Item("Variable") = oInput.sFormula
				oInputRow.Item("Condition") = oInput.sCondition
				oInputRow.Item("Symbol") = oInput.sSymbol
				
				
				sTimeframe = "Current"
				' For example, a timeframe of 3 gives "Current + 3", -2 gives "Current - 2", and 0
				' gives "Current".
				If oInput.nTimeframe > 0 Then sTimeframe &= " + " & oInput.nTimeframe.ToString
				If oInput.nTimeframe < 0 Then sTimeframe &= " - " & System.Math.Abs(oInput.nTimeframe).ToString
				
				oInputRow.Item("Timeframe") = sTimeframe
				oInputRow.Item("Dynamic") = oInput.bDynamic
				
				oInputRow.Item("Result") = sResult
				
				oInputRow.Item("Condition Result") = CStr(IIf(moProbe.AIResults(nCount).ConditionResult, "True", "False"))
				
				' Matrix lookups use the same nCount index as AIResults. fLow and fHigh are shown
				' below only for category and predefined inputs.
				nCoeffValue = moMatrix.GetCoefficient(nCount, moProbe.AIResults(nCount).Value, fLow, fHigh, nInput)
				nScore = moMatrix.RescaleScore(nCoeffValue)
				
				' For other measurement types there is no bin, so the bin, low and high columns
				' repeat the result text.
				If Not (oInput.nType = modAITypes.enuAIMeasurementType.enuTrinary) And Not (oInput.nType = modAITypes.enuAIMeasurementType.enuContinuous) Then
					oInputRow.Item("Bin Value") = sResult
					oInputRow.Item("Low Value") = sResult
					oInputRow.Item("High Value") = sResult
				Else
					oInputRow.Item("Bin Value") = CStr(nInput)
					oInputRow.Item("Low Value") = CStr(fLow)
					oInputRow.Item("High Value") = CStr(fHigh)
				End If
				
				oInputRow.Item("Score") = CStr(nScore)
				
				oInputRow.EndEdit()
				
				' Advance the AIResults index only after a kept input has been added, matching the
				' indexing rule above.
				nCount = nCount + 1
			End If
		Next nInputIndex
		
	End Sub
	
	Private Sub SetupTarget(ByVal nTargetType As VTConsensusMatrixSolver110.CMatrix.enuTargetType, ByVal oStopNBar As ZenveLor.CStopBase, ByVal oStopNPP As ZenveLor.CStopBase)
		Select Case nTargetType
			Case VTConsensusMatrixSolver110.CMatrix.enuTargetType.enuProfit
				lblCalculation.Text = TL("Calculation: Profit per Trade")
			Case VTConsensusMatrixSolver110.CMatrix.enuTargetType.enuAPR
				lblCalculation.Text = TL("Calculation: APR")
			Case VTConsensusMatrixSolver110.CMatrix.enuTargetType.enuDirection
				lblCalculation.Text = TL("Calculation: Direction")
			Case VTConsensusMatrixSolver110.CMatrix.enuTargetType.enuSignalToNoise
				lblCalculation.Text = TL("Calculation: Signal To Noise Ratio")
			Case VTConsensusMatrixSolver110.CMatrix.enuTargetType.enuExcursion
				lblCalculation.Text = TL("Calculation: Excursion")
			Case VTConsensusMatrixSolver110.CMatrix.enuTargetType.enuWildersRisk
				lblCalculation.Text = TL("Calculation: Wilders Risk")
			Case VTConsensusMatrixSolver110.CMatrix.enuTargetType.enuOmniLanguageFormula
				lblCalculation.Text = TL("Calculation: OmniLanguage Formula")
		End Select
		
		' The N-bars target takes precedence over the pivot-point target. If neither is enabled,
		' the strategy's own exits are the target.
		If oStopNBar.Enabled Then
			lblTarget.Text = TL("Target: N-bars")
			lblTargetInfo.Text = TL("Number of bars: " & oStopNBar.ParameterValue(0).ToString)
		ElseIf oStopNPP.Enabled Then
			lblTarget.Text = TL("Target: Next Pivot Point")
			Select Case oStopNPP.Term
				Case ZenveLor.enuTerm.enuTermShort
					lblTargetInfo.Text = "Term: Short"
				Case ZenveLor.enuTerm.enuTermMedium
					lblTargetInfo.Text = "Term: Medium"
				Case ZenveLor.enuTerm.enuTermLong
					lblTargetInfo.Text = "Term: Long"
			End Select
		Else
			lblTarget.Text = TL("Target: Srategy's Exits")
			lblTargetInfo.Text = ""
		End If
	End Sub
	
	Protected Overrides Sub TranslateForm()
		'translate the main window captions
		Me.fraNNScore.Text = TL("Consensus Score")
		Me.fraInformation.Text = TL("Consensus Matrix Information")
		Me.cmdOK.Text = TL("&OK")
		
	End Sub
	
	
	Private Sub cmdOK_Click(ByVal Sender As Object, ByVal e As System.EventArgs) Handles cmdOK.Click
		'exit the form
		Const sFunName As String = "frmNeuralNetworkProbe.cmdOK_Click"
		Dim sNativeStack As String = String.Empty
		
		Try
			Me.Close()

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
			'an exception has occured, what type?
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
				"NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
			
		End Try
	End Sub
	
	Private Sub cmdReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReport.Click
		Const sFunName As String = "frmConsensusProbe.cmdReport_Click"
		Dim sNativeStack As String = String.Empty
		Dim nCount As Integer
		
		Try
			
			Dim fValues As Single()
			Dim bConditionResults As Boolean()
			
			
			' The report receives every AIResults entry, with its value and condition result,
			' together with the probe's direction.
			ReDim fValues(moProbe.AIResults.Count - 1)
			ReDim bConditionResults(moProbe.AIResults.Count - 1)
			For nCount = 0 To moProbe.AIResults.Count - 1
				fValues(nCount) = moProbe.AIResults(nCount).Value
				bConditionResults(nCount) = moProbe.AIResults(nCount).ConditionResult
			Next nCount
			
			moMatrix.DisplaySampleReport(msUniqueID, fValues, bConditionResults, moProbe.LongSig)
			
		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
			'an exception has occured, what type?
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
				"NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
			
		End Try
	End Sub
	
	''' <summary>
	''' The background is filled for every owner-drawn cell. Only "Long" and "Short" set Handled, so
	''' those cells show the icon instead of the text, inset 2 pixels from the cell corner.
	''' </summary>
	Private Sub tdbInputs_OwnerDrawCell(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.OwnerDrawCellEventArgs) Handles tdbInputs.OwnerDrawCell
		'this routine is required to draw the signal value cells
		Const sFunName As String = "frmNeuralNetworkProbe.tdbInputs_OwnerDrawCell"
		Dim sNativeStack As String = String.Empty '  holds the native stack trace
		
		Try
			Dim oBrush As System.Drawing.SolidBrush
			
			'create a brush
			oBrush = New System.Drawing.SolidBrush(e.Style.BackColor)
			'erase any existing bitmap...draw a filled color
			e.Graphics.FillRectangle(oBrush, e.CellRect.Left, e.CellRect.Top, e.CellRect.Width, e.CellRect.Height)
			
			
			If e.Text = "Long" Then
				e.Handled = True
				e.Graphics.DrawImage(moLongImage, e.CellRect.Left + 2, e.CellRect.Top + 2)
				
			ElseIf e.Text = "Short" Then
				e.Handled = True
				e.Graphics.DrawImage(moShortImage, e.CellRect.Left + 2, e.CellRect.Top + 2)
			End If
			
			'cleanup the brush
			oBrush.Dispose()
			
			
		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
			'an exception has occured, what type?
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
				"NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
			
		End Try
	End Sub
End Class
