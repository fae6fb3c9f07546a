Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modSDK
Imports VelnoMex
Imports VelnoMex.modSignals
Imports VelnoMex.modUtilityMain
Imports VTStops110
Imports VTStops110.modStopAPI
Imports VTIndicators110
Imports VTIndicators110.modMain
Imports VTIndicators110.modSDK
Imports VTVotingEngine110.modVoteAPI

Partial Public Class CBlockStops
	Inherits ZenveLor.CStrategyBlockBase

#Region " Public Methods "
	Public Overrides Sub SetTimeFrames(ByVal nNumPCs As Short, ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Short)
		Dim lPC As Integer

		Dim sProcName As String = String.Empty
		Try
			' Timeframes are ordered by the CPeriod comparer. Adding the same period twice makes
			' SortedList.Add throw.
			mcolTimeframes = New SortedList(New CPeriod, nNumPCs)
			For lPC = 0 To nNumPCs - 1
				Dim cPC As New CPeriod(CType(anPeriodicity.GetValue(lPC), enuPeriodicity), CType(anCompression.GetValue(lPC), Short))
				mcolTimeframes.Add(cPC, cPC)
			Next lPC
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
		End Try
	End Sub

	Public Overrides Sub GetParameterList(ByVal colList As SortedList)
		'PURPOSE: Load the names of the stops and their parameters into the list.
		Dim sProcName As String = String.Empty
		Try
			Dim lTemp As Integer
			Dim dRows() As DataRow
			Dim colTP0, colTP1 As SortedList
			Dim I As Integer
			Dim sStop As String

			For lTemp = 0 To mdtStops.Rows.Count - 1
				sStop = CStr(mdtStops.Rows(lTemp).Item("Stop"))
				' Stops missing from gcolAllStops are left out here, and SetParameters skips them
				' too.
				If gcolAllStops.Contains(sStop) Then 'only add stops object that exists
					colTP1 = New SortedList
					colTP1.Add("Enabled", enuFieldType.enuFieldTypeBoolean)
					colTP1.Add("Optimize", enuFieldType.enuFieldTypeBoolean)
					colTP1.Add("UseClosePrice", enuFieldType.enuFieldTypeBoolean)
					colTP1.Add("Unit", enuFieldType.enuFieldTypeLong)

					'Get all the parameters
					dRows = mdtStops.Rows(lTemp).GetChildRows("Parameters")

					For I = 0 To dRows.Length - 1
						colTP0 = New SortedList
						colTP0.Add("Default", enuFieldType.enuFieldTypeSingle)
						colTP0.Add("Min", enuFieldType.enuFieldTypeSingle)
						colTP0.Add("Max", enuFieldType.enuFieldTypeSingle)
						colTP0.Add("Increment", enuFieldType.enuFieldTypeSingle)
						colTP0.Add("Optimized", enuFieldType.enuFieldTypeBoolean)
						' A parameter name already in the list is skipped; this includes a
						' parameter named like the fixed keys "Enabled" or "Unit". The first
						' occurrence wins.
						If colTP1.Contains(CStr(dRows(I).Item("ParameterName"))) = False Then colTP1.Add(CStr(dRows(I).Item("ParameterName")), colTP0)
					Next I

					' SortedList.Add rejects a key that is already present, so each stop name must
					' appear only once in mdtStops.
					colList.Add(sStop, colTP1)
				End If
			Next lTemp
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
		End Try
	End Sub

	Public Overrides Sub SetParameters(ByVal colList As SortedList)
		'PURPOSE: Initialize the strategy's parameters based on defaults set
		'up for the strategy, if desired.

		Dim sProcName As String = String.Empty

		Dim dRows() As DataRow
		Dim colParams As SortedList
		Dim bEnabled As Boolean
		Dim colTP1 As SortedList
		Dim I As Integer
		Dim lTemp As Integer
		Dim tInfo As TypeStopInfo
		Dim oStop As CStopBase

		Try
			Dim sStop, sFormulaText As String

			For lTemp = 0 To mdtStops.Rows.Count - 1
				sStop = CStr(mdtStops.Rows(lTemp).Item("Stop"))
				If gcolAllStops.Contains(sStop) And colList.Contains(sStop) Then
					colParams = CType(colList.Item(sStop), SortedList)

					'did we change the enabled property of the indicator?
					If colParams.Contains("Enabled") = True Then
						bEnabled = CBool(colParams.Item("Enabled"))
						mdtStops.Rows(lTemp).Item("Enabled") = bEnabled
						' A disabled stop is removed from mcolStops but keeps its row in mdtStops
						' with Enabled set to False, so it can be added back later.
						If bEnabled And (mcolStops.Contains(sStop) = False) Then 'add the stop
							sFormulaText = CStr(gcolAllStops.Item(sStop))
							InitStop(mdtStops.Rows(lTemp), sFormulaText, oStop, tInfo)
							tInfo.bEnabled = True
							mcolStops.Add(sStop, tInfo)
						ElseIf (bEnabled = False) And (mcolStops.Contains(sStop) = True) Then 'remove the stop
							mcolStops.Remove(sStop)
						End If
					End If

					If mcolStops.Contains(sStop) = True Then
						tInfo = CType(mcolStops.Item(sStop), TypeStopInfo)
						oStop = tInfo.oStop
						dRows = mdtStops.Rows(lTemp).GetChildRows("Parameters")

						' Separator and ignore entries have no settings, so they are skipped, but
						' they still take up an index in the parameter arrays.
						For I = 0 To oStop.NumParameters - 1
							If (oStop.ParameterType(I) <> enuParamType.enuParamTypeString) And (oStop.ParameterType(I) <> enuParamType.enuParamTypePlot) Then
								If colParams.Contains(oStop.ParameterName(I)) = True Then
									colTP1 = CType(colParams.Item(oStop.ParameterName(I)), SortedList)
									' dRows is indexed by the stop's parameter number I, so the
									' "Parameters" child rows must be in the same order as the
									' stop's parameters and at least NumParameters long.
									If colTP1.Contains("Default") Then tInfo.afDefParam(I) = CType(colTP1.Item("Default"), Single) : dRows(I).Item("DefaultValue") = tInfo.afDefParam(I)
									If colTP1.Contains("Min") Then tInfo.afMinParam(I) = CType(colTP1.Item("Min"), Single) : dRows(I).Item("MinValue") = tInfo.afMinParam(I)
									If colTP1.Contains("Max") Then tInfo.afMaxParam(I) = CType(colTP1.Item("Max"), Single) : dRows(I).Item("MaxValue") = tInfo.afMaxParam(I)
									If colTP1.Contains("Increment") Then tInfo.afIncParam(I) = CType(colTP1.Item("Increment"), Single) : dRows(I).Item("Increment") = tInfo.afIncParam(I)
									If colTP1.Contains("Optimized") Then tInfo.abOptimize(I) = CBool(colTP1.Item("Optimized")) : dRows(I).Item("Optimize") = tInfo.abOptimize(I)
								End If
							End If
						Next I

						If colParams.Contains("Optimize") = True Then
							tInfo.bOptimize = CBool(colParams.Item("Optimize"))
							mdtStops.Rows(lTemp).Item("Optimize") = CBool(colParams.Item("Optimize"))

							'need to update the collection since this is not a reference type
							mcolStops.Remove(sStop)
							mcolStops.Add(sStop, tInfo)
						End If

						If colParams.Contains("UseClosePrice") Then tInfo.oStop.UseClosePrice = CBool(colParams.Item("UseClosePrice")) : mdtStops.Rows(lTemp).Item("ClosePrices") = CBool(colParams.Item("UseClosePrice"))
						If colParams.Contains("Unit") Then tInfo.oStop.Unit = CType(colParams.Item("Unit"), enuPriceUnit) : mdtStops.Rows(lTemp).Item("Unit") = CInt(colParams.Item("Unit"))

					End If
				End If
			Next

			' This runs after the loop, so even a call that changed nothing stamps the settings
			' time and resets the cached stops.
			mdSettingsDate = Now
			ResetCachedStops()
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
		End Try

	End Sub

	Public Overrides Sub SetBlocks(ByVal sBaseStrategy As String, ByVal asBaseUniqueID() As String, ByVal asStrategy() As String, ByVal asUniqueID() As String, ByVal nIndex As Integer, ByVal bSaveSettings As Boolean)
		Dim sProcName As String = String.Empty
		Try
			Dim oParent As CADOConnection
			Dim oIni As CIni
			Dim sStrategy As String
			Dim sUniqueID_Old As String
			Dim sStrategyPath As String
			Dim sUniqueID As String

			'added to support loading a block
			If asStrategy Is Nothing Then
				sStrategy = sBaseStrategy
				sUniqueID = asBaseUniqueID(nIndex)
			Else
				sStrategy = asStrategy(nIndex)
				sUniqueID = asUniqueID(nIndex)
			End If

			' For example, strategy "Trend" gives AppPath\Strategies\Trend.ots.
			sStrategyPath = modAppUtils.AppPath & "\Strategies\" & sStrategy & ".ots"
			oParent = New CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & sStrategyPath, "")

			' msUniqueID is swapped so that LoadStops and the CIni below read the other block's
			' section; it must be restored before SaveSettings, which writes under our own ID.
			sUniqueID_Old = msUniqueID 'reset at end
			msUniqueID = sUniqueID

			'load the stop from old strategy
			LoadStops(oParent)

			oParent.Close()
			oParent.Dispose()

			oIni = New CIni(sStrategyPath, msUniqueID, "", Nothing)
			ApplySettings(oIni)
			oIni.Dispose()

			msUniqueID = sUniqueID_Old 'reset the uniqueid to our original value

			If bSaveSettings Then
				sStrategyPath = modAppUtils.AppPath & "\Strategies\" & sBaseStrategy & ".ots"
				'save the settings of the strategy from the base strategy
				DeleteSettings(sStrategyPath)
				SaveSettings(sStrategyPath, True)
			End If
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
		End Try

	End Sub

	Public Overrides Sub Analyze(ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByVal bOptimize As Boolean, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByRef oSignals As CVotingSignalsBase, ByRef anScoreLong() As Short, ByRef anScoreShort() As Short)
		'PURPOSE: This is the brains of the operation.
		'lStartRec is the first record to begin voting
		'lNumRec  is the number of records to check for voting
		Dim sProcName As String = String.Empty
		Try
			Dim cPC As New CPeriod(nPeriodicity, nCompression)

			AnalyzePC(cPC, oDP, lStartRec, lNumRec, oSymbol, oResult, oDP.ProfitData, bOptimize, tSettings, oSignals)
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
		End Try

	End Sub

	Public Overrides Sub Plot(ByVal sUniqueID As String, ByVal sName As String, ByVal oDP As CNSDPBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal oSymbol As INSSymbol, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal oPlot As CSystemPlotExBase, ByVal oDisplaySettings As INSDisplaySettings, ByRef tSettings As ZenveLor.TypeAnalyzeSettings)
		'PURPOSE: This draws the plot of the strategy in the chart

		Dim sProcName As String = String.Empty

		Dim lVotedSignals As Integer
		Dim anRecord() As Short
		Dim alRecordNumber() As Integer
		Dim anVoteLine() As Integer
		Dim anSignalInfo() As Short
		Dim oSignalX As CSignalsExBase
		Dim aOrders() As COrderStrategy
		Dim lOrders As Integer
		Dim I As Integer
		Dim lNumOrders As Integer 'keep count of number of orders that have been successful
		Dim lVL As Integer
		Dim nSignal As Integer
		Dim eOrderSignal As enuSignals
		Dim lRecordNumber As Integer
		Dim oOrder As COrderStrategy
		Dim dCurEndDate As Date
		Dim colResults As SortedList
		Dim oStopInfo As TypeStopInfo

		Try
			' Stops are drawn only on price-based plots.
			If oPlot.PlotType <> enuPlotType.enuPlotTypeStops Then Exit Sub

			'get the voted signals
			lVotedSignals = oSignals.VotedSignals(nPeriodicity, nCompression, anVoteLine, alRecordNumber, anRecord, anSignalInfo)

			'No Signals?  Nothing to plot?
			If lVotedSignals = 0 Then Exit Sub

			oSignalX = New CSignals
			lOrders = oSignals.GetOrders(nPeriodicity, nCompression, aOrders)
			If lOrders = 0 Then Exit Sub 'no orders, nothing to plot

			Dim nStart As Integer
			Dim nEnd As Integer

			' The window covers records nStartRec to nStartRec + nNumRec - 1; for example, start
			' 100 with 50 records gives 100 to 149. A negative result means the record is outside
			' the key array, so the window is clamped to the first or last voted signal.
			nStart = BinarySearchShort(alRecordNumber, nStartRec, 0, alRecordNumber.Length - 1, False) 'search for the starting record
			If nStart < 0 Then nStart = 0 'this means the starting record does not exist in the array bounds of our key array
			nEnd = BinarySearchShort(alRecordNumber, nStartRec + nNumRec - 1, 0, alRecordNumber.Length - 1, False)
			If nEnd < 0 Then nEnd = lVotedSignals - 1 'this means the ending record does not exist in the array bounds of our key array

			For lVL = nStart To nEnd

				nSignal = CInt(anVoteLine.GetValue(lVL)) 'get the signal number for the current vote line

				lRecordNumber = CInt(alRecordNumber.GetValue(lVL)) ' recordnumber of the current vote line

				'add the appropriate signal
				If (nSignal And &H100000) = 0 Then
					eOrderSignal = OrderSignal(nSignal)
					'if we in fact had valid signals in our vote line
					If eOrderSignal <> enuSignals.enuSignalsNone Then
						'get the orders at this recrod
						oOrder = FindOrder(aOrders, lRecordNumber)
						' An entry is drawn only where an order is found at that record; the
						' order's entry value is used as the price.
						If Not oOrder Is Nothing Then 'we found an order at this signal
							oSignalX.AddSignal(eOrderSignal, oOrder.fEntryValue, lRecordNumber) 'note that we use the order that we get at this signal
							lNumOrders = lNumOrders + 1
						End If
					End If
				End If

				' This test is independent of the entry test above, so one vote line can add both
				' an entry signal and an exit marker at the same record.
				If (nSignal And &H1F0) <> 0 Then
					'add Stop signal, note that this comes between vote lines, but goes through the entire vote line array
					oSignalX.AddSignal(enuSignals.enuSignalsExit, lRecordNumber)
				End If
			Next lVL

			' This exit also guards ArrRecordNumbers(0), used below for the results date.
			If oSignalX.NumberOfSignals = 0 Then Exit Sub

			'we need to set the parameters based on the optimized stop record
			For Each oStopInfo In mcolStops.Values
				If oStopInfo.bEnabled And oStopInfo.bOptimize Then
					dCurEndDate = goProfile.CalculateBTEndDate(oDP.TradePeriod(goProfile.MinPeriodicity, goProfile.MinCompression), oDP.Date(oSignalX.ArrRecordNumbers(0)), tSettings.nUpdatePeriodicity, tSettings.nUpdateCompression, 0)
					CStrategyBlockUtils.LoadResults(oResult, oDP.Periodicity, oDP.Compression, dCurEndDate, "Stops", tSettings, colResults)
					Exit For
				End If
			Next oStopInfo

			For Each oStopInfo In mcolStops.Values
				If Not oStopInfo.bEnabled Then Continue For

				Dim afParam() As Single

				If oStopInfo.oStop.NumParameters > 0 Then
					afParam = oStopInfo.afDefParam

					'override if optimize
					If oStopInfo.bOptimize Then
						If colResults.Contains(oStopInfo.oStop.Name) Then
							afParam = CType(colResults.Item(oStopInfo.oStop.Name), Single())
						End If
					End If

					SetStopParams(oStopInfo.oStop, afParam)
				End If

				For I = 0 To oStopInfo.oStop.NumLines - 1
					oStopInfo.oStop.LineColor(I) = ColorTranslator.FromWin32(oDisplaySettings.LineColor("Stop_" & oStopInfo.oStop.Name & "_0", "LineColor_" & CStr(I), ColorTranslator.ToWin32(oStopInfo.oStop.LineColorDefault(I))))
					oStopInfo.oStop.LineStyle(I) = oDisplaySettings.LineStyle("Stop_" & oStopInfo.oStop.Name & "_0", "LineStyle_" & CStr(I), oStopInfo.oStop.LineStyleDefault(I))
					oStopInfo.oStop.LineWidth(I) = oDisplaySettings.LineWidth("Stop_" & oStopInfo.oStop.Name & "_0", "LineWidth_" & CStr(I), 1)
				Next I

				'load the stops
				oPlot.Name = oStopInfo.oStop.Name & "(" & Parameters2String(oStopInfo.oStop) & ")"
				oStopInfo.oStop.Plot(oDP, oSignalX, goIndiLib, oPlot, anRecord, anSignalInfo)

			Next oStopInfo
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
		End Try
	End Sub

	Public Overrides Sub GetCurrentStops(ByVal sUniqueId As String, ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal oResult As CVotingResultBase, ByRef tSettings As ZenveLor.TypeAnalyzeSettings, ByVal oStopInfo As CStopInfoBase)
		Dim aOrders() As COrderStrategy
		Dim nOrders As Integer
		Dim oOrder As COrderStrategy
		Dim colResults As SortedList
		Dim stopInfo As TypeStopInfo

		Dim sProcName As String = String.Empty

		'THIS FUNCTION SHOULD TELL US THE CURRNET STOPS WE HAVE ON THE LAST BAR PER CHART TIME FRAME
		Try
			Dim oStrategySignals As CVotingSignalsBase = oSignals.GetSignals(sUniqueId)
			If oStrategySignals Is Nothing Then Exit Sub

			nOrders = oStrategySignals.GetOrders(oDP.Periodicity, oDP.Compression, aOrders)
			If nOrders <= 0 Then Exit Sub

			oOrder = aOrders(aOrders.Length - 1) 'gets last order
			' Stops are reported only when the last order's exit record is the last bar, which
			' means the position is still open on that bar. This uses tSettings.dBTEndDate rather
			' than a date computed from a signal.
			If oOrder.nExitRec <> oDP.NumRec - 1 Then Exit Sub 'this order was not open last bar, remember that oDP paramter is purely for static period info

			For Each stopInfo In mcolStops.Values
				If stopInfo.bEnabled And stopInfo.bOptimize Then
					CStrategyBlockUtils.LoadResults(oResult, oDP.Periodicity, oDP.Compression, tSettings.dBTEndDate, "Stops", tSettings, colResults)
					Exit For
				End If
			Next stopInfo

			For Each stopInfo In mcolStops.Values
				If Not stopInfo.bEnabled Then Continue For

				Dim afParam() As Single 'the parameters to set

				If stopInfo.oStop.NumParameters > 0 Then
					afParam = stopInfo.afDefParam

					'override if optimize
					If stopInfo.bOptimize Then
						If colResults.Contains(stopInfo.oStop.Name) Then
							afParam = CType(colResults.Item(stopInfo.oStop.Name), Single())
						End If
					End If

					SetStopParams(stopInfo.oStop, afParam)
				End If

				oStopInfo.AddStop(stopInfo.oStop)
			Next stopInfo

		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
		End Try

	End Sub

	Public Overrides Sub ClickTrack(ByVal nButton As Short, ByVal nShift As Short, ByVal sUniqueID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef tSettings As ZenveLor.TypeAnalyzeSettings, ByVal sName As String, ByVal nType As enuTrackType)
		Dim sProcName As String = String.Empty
		Try
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
		End Try
	End Sub

	Public Overrides Sub ClickVote(ByVal nButton As Short, ByVal nShift As Short, ByVal sStrategyID As String, ByVal sBlockID As String, ByVal oDP As CNSDPBase, ByVal oResult As CVotingResultBase, ByVal oSignals As CVotingSignalsBase, ByRef tSettings As TypeAnalyzeSettings, ByVal oSymbol As INSSymbol, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal lRec As Integer, ByVal sStrategyPath As String)
		'PURPOSE: Handles clicking right and left mouse buttons on the chart

		'thiss should popup the assistant dialog
		Dim sProcName As String = String.Empty
		Try
			' Left click with no modifier opens the assistant, and shift+left opens the vote
			' probe. All other button and shift combinations do nothing.
			If nButton = 1 And nShift = 0 Then
				DoAssistant(oDP, oResult, tSettings)
			ElseIf nButton = 1 And nShift = 1 Then
				DoVoteProbe(oDP, oSignals, lRec)
			End If
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
		End Try
	End Sub

	Public Overrides Function MechanicalExits() As Boolean
		'this checks that none of the enabled stops is a next pivot point stop

		Dim sProcName As String = String.Empty
		Try
			'if there are no stops, get out
			If mdtStops Is Nothing Then Return False

			'if the block execution is not stops, get out
			If mtExitExecution.mnExecution = enumExitExecution.enuMarketReversal Then Return False

			Dim dRow As DataRow
			Dim sStop As String
			Dim oStop As CStopBase

			For Each dRow In mdtStops.Rows
				' Reading fields of a deleted DataRow throws in ADO.NET, so deleted rows are
				' skipped.
				If dRow.RowState <> DataRowState.Deleted Then
					If CBool(dRow.Item("Enabled")) Then
						sStop = CStr(dRow.Item("Stop"))

						oStop = CType(gcolAllStopObjects.Item(sStop), CStopBase)

						If TypeOf (oStop) Is VTStops110.CStops_NextPivotPoint Then Return False
					End If
				End If
			Next dRow

			' An empty stops table also gets here and counts as mechanical.
			Return True
		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sProcName)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, False)
		End Try
	End Function

#End Region

End Class
