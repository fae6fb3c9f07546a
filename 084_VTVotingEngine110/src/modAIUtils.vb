''' <summary>
''' Moves AI component inputs between their data tables, generated VBA scripts and the numeric
''' arrays used for training, and also holds trade-quality measures, stop setup and table schema
''' upgrades. InitInputs reads the input rows into a Collection of TypeInput keyed by input number,
''' and UpdateAIDataTables writes that Collection back. SaveInputScripts saves one script per row,
''' named from a base name plus the 1-based row position. UploadData later rebuilds those names from
''' each input's 1-based Collection position to run the scripts, or a system through LoadSystem, and
''' fills afData and abData, so scripts must be saved under the same base name and in the same order
''' first. Public members catch exceptions through the shared native-exception filter and log them;
''' a function left that way returns its type's default.
''' </summary>
Public Module modAIUtils
	Public Partial Structure TypeInput
		''' <summary>
		''' Input number from the Number column. InitInputs uses it as the Collection key (converted
		''' to text), so two rows with the same number make Collection.Add fail. It is also the
		''' filter that picks the input's rows in the system parameter table.
		''' </summary>
		Public nNumber As Integer
		Public sFormula As String 'name that will appear in the AI Component's UI
		''' <summary>
		''' Set only by the system-measurement constructor. It stays Nothing for formula inputs and
		''' when the named system has no ProgID; UpdateAIDataTables and LoadSystem then skip
		''' parameter handling.
		''' </summary>
		Public oSystem As ZenveLor.CSystemBase
		''' <summary>
		''' -1 asks LoadSystem for the system's raw long/short signal codes. Any other value is
		''' passed to CalculateSystemMeasurements to pick one of its measurement series.
		''' </summary>
		Public nIndexSystemMeas As Integer
		''' <summary>
		''' Used for neural network inputs only. A non-empty condition gets its own boolean script
		''' and fills the input's row of abData; an empty one marks every record True in UploadData.
		''' </summary>
		Public sCondition As String
		Public sSymbol As String 'signal symbol
		''' <summary>
		''' Step along colTimeFrames from the index of the data's own period. 0 keeps that period; a
		''' negative step also makes UploadInputData look up each record by the next base record's
		''' date and then step back one record.
		''' </summary>
		Public nTimeframe As Integer
		''' <summary>
		''' Matters only with a positive nTimeframe. True makes UploadInputData build an aligned
		''' data set for each record; False evaluates once on the other timeframe and reads one
		''' record before the matched one.
		''' </summary>
		Public bDynamic As Boolean
		''' <summary>
		''' -1 sends an input down the formula path in InitInputs and UpdateAIDataTables. For a
		''' system input, a positive value makes LoadSystem carry each signal's value forward over
		''' up to that many following bars.
		''' </summary>
		Public nTolerance As Integer
		''' <summary>
		''' Side the input takes part in. CountInputs, GetInputTypes, GetInputIndex,
		''' DisabledGenesStatement and the probe updates in UploadData leave short-only inputs out
		''' of the long side and long-only inputs out of the short side.
		''' </summary>
		Public nSignal As VelnoMex.modAITypes.enuAISignalType
		''' <summary>
		''' Chooses the script type in SaveInputScripts and the evaluation branch in
		''' CalculateInputForRecord. Binary values become 1/0, continuous values come from a float
		''' script, and trinary values come from a system.
		''' </summary>
		Public nType As VelnoMex.modAITypes.enuAIMeasurementType
		''' <summary>
		''' Genetic algorithm fields. InitInputs and UpdateAIDataTables move the disable flags and
		''' iteration counts only outside data-filter mode, and DisabledGenesStatement turns the
		''' disable flags into Gene clauses.
		''' </summary>
		Public bRequired As Boolean
		Public bDisabledLong As Boolean
		Public bDisabledShort As Boolean
		Public nIterationsLong As Integer
		Public nIterationsShort As Integer
		''' <summary>
		''' Copied through unchanged. UpdateAIDataTables writes its parts to the binning columns
		''' only for neural networks.
		''' </summary>
		Public tBinSettings As VelnoMex.modAITypes.TypeBinSettings
		''' <summary>An input that is a system's measurement nIndexSystemMeas.</summary>
		Public Sub New(ByVal nNumber As Integer, ByVal sFormula As String, ByVal sCondition As String, ByVal oSystem As ZenveLor.CSystemBase, ByVal nIndexSystemMeas As Integer, ByVal sSymbol As String, ByVal nTimeframe As Integer, ByVal bDynamic As Boolean, ByVal nTolerance As Integer, ByVal nSignal As VelnoMex.modAITypes.enuAISignalType, ByVal bRequired As Boolean, ByVal bDisabledLong As Boolean, ByVal bDisabledShort As Boolean, ByVal nIterationsLong As Integer, ByVal nIterationsShort As Integer, ByVal tBinSettings As VelnoMex.modAITypes.TypeBinSettings)
			' Chains to the formula constructor with the type fixed to enuSystemMeas, then sets
			' the three system-only fields that the other constructor leaves at their zero
			' defaults.
			Me.New(nNumber, sFormula, sCondition, sSymbol, nTimeframe, bDynamic, nSignal, VelnoMex.modAITypes.enuAIMeasurementType.enuSystemMeas, bRequired, bDisabledLong, bDisabledShort, nIterationsLong, nIterationsShort, tBinSettings)
			Me.oSystem = oSystem
			Me.nIndexSystemMeas = nIndexSystemMeas
			Me.nTolerance = nTolerance
		End Sub

		''' <summary>An input that is a formula (a measurement) of type nType.</summary>
		Public Sub New(ByVal nNumber As Integer, ByVal sFormula As String, ByVal sCondition As String, ByVal sSymbol As String, ByVal nTimeframe As Integer, ByVal bDynamic As Boolean, ByVal nSignal As VelnoMex.modAITypes.enuAISignalType, ByVal nType As VelnoMex.modAITypes.enuAIMeasurementType, ByVal bRequired As Boolean, ByVal bDisabledLong As Boolean, ByVal bDisabledShort As Boolean, ByVal nIterationsLong As Integer, ByVal nIterationsShort As Integer, ByVal tBinSettings As VelnoMex.modAITypes.TypeBinSettings)
			Me.nNumber = nNumber
			Me.sFormula = sFormula
			Me.sCondition = sCondition
			Me.sSymbol = sSymbol
			Me.nTimeframe = nTimeframe
			Me.bDynamic = bDynamic
			Me.nSignal = nSignal
			Me.nType = nType
			Me.bRequired = bRequired
			Me.bDisabledLong = bDisabledLong
			Me.bDisabledShort = bDisabledShort
			Me.nIterationsLong = nIterationsLong
			Me.nIterationsShort = nIterationsShort
			Me.tBinSettings = tBinSettings
		End Sub

	End Structure

	''' <summary>
	''' Serializable form of an input. The system is held as a ProgID plus a parameter array instead
	''' of as a live object reference.
	''' </summary>
	<System.Serializable()> _
	Public Structure TypeInputCopy
		Public sFormula As String 'name that will appear in the AI Component's UI
		Public sCondition As String
		Public sProgID As String
		Public afParameters() As Single
		Public nIndexSystemMeas As Integer
		Public sSymbol As String 'signal symbol
		Public nTimeframe As Integer
		Public bDynamic As Boolean
		Public nTolerance As Integer
		Public nSignal As VelnoMex.modAITypes.enuAISignalType
		Public bRequired As Boolean
		Public nType As VelnoMex.modAITypes.enuAIMeasurementType
	End Structure

	''' <summary>
	''' Rebuilds colInputs from the input table. For system inputs it also creates the system object
	''' and loads its parameter values from dtSystemParams. The locals are declared once outside the
	''' row loop, so a column that is not read for the current AI type or mode keeps the previous
	''' row's value, or the default on the first row, and that value goes into the TypeInput.
	''' </summary>
	Public Sub InitInputs(ByVal dtInputs As DataTable, ByVal dtSystemParams As DataTable, ByVal nAIType As VelnoMex.modAITypes.enuAIType, ByVal bDataFilters As Boolean, ByRef colInputs As Collection)
		Dim sNativeException As String = String.Empty

		Dim n As Integer, r As Integer
		Dim bDisabledLong As Boolean, bDisabledShort As Boolean
		Dim bRequired As Boolean
		Dim nNumber As Integer, nSystemMeas As Integer, nIterationsLong As Integer, nIterationsShort As Integer
		Dim nTimeframe As Integer, nSignal As VelnoMex.modAITypes.enuAISignalType
		Dim nTolerance As Integer, nType As VelnoMex.modAITypes.enuAIMeasurementType
		Dim sSymbol As String
		Dim sCondition As String
		Dim sCompare As String, sMeasurementLeft As String, sMeasurementRight As String
		Dim dvInputs As DataView
		Dim oSystem As ZenveLor.CSystemBase
		Dim bDynamic As Boolean
		Dim tBinSettings As VelnoMex.modAITypes.TypeBinSettings
		Dim sProgID As String
		Dim tInput As TypeInput

		Try
			' colInputs is replaced before the loop, so when the Catch ends the load the caller
			' gets only the inputs added so far.
			colInputs = New Collection
			' Cells are converted implicitly to the local types, so a DBNull in any column read
			' here raises an error that ends the whole load through the Catch.
			For n = 0 To dtInputs.Rows.Count - 1
				nNumber = dtInputs.Rows(n)("Number")
				sSymbol = dtInputs.Rows(n)("Symbol")
				nTimeframe = dtInputs.Rows(n)("Timeframe")
				bDynamic = dtInputs.Rows(n)("Dynamic")
				nTolerance = dtInputs.Rows(n)("Tolerance")
				nSignal = dtInputs.Rows(n)("Signal")
				nType = dtInputs.Rows(n)("Type")
				sCompare = dtInputs.Rows(n)("Measurement")
				' Neural networks read Condition. Genetic algorithms read Req and, outside
				' data-filter mode, the disable flags and iteration counts.
				If nAIType = VelnoMex.modAITypes.enuAIType.enuNeuralNetwork Then
					sCondition = dtInputs.Rows(n)("Condition")
				ElseIf nAIType = VelnoMex.modAITypes.enuAIType.enuGeneticAlgorithm Then
					bRequired = dtInputs.Rows(n)("Req")
					If Not bDataFilters Then
						bDisabledLong = dtInputs.Rows(n)("DisabledLong")
						bDisabledShort = dtInputs.Rows(n)("DisabledShort")
						nIterationsLong = dtInputs.Rows(n)("IterationsLong")
						nIterationsShort = dtInputs.Rows(n)("IterationsShort")
					End If
				ElseIf nAIType = VelnoMex.modAITypes.enuAIType.enuNeuralNetwork Then
					tBinSettings.nBinningMethod = dtInputs.Rows(n)("Method")
					tBinSettings.nNumBinsSamples = dtInputs.Rows(n)("BinsSamples")
					tBinSettings.fMinBin = dtInputs.Rows(n)("Min")
					tBinSettings.fMaxBin = dtInputs.Rows(n)("Max")
					tBinSettings.nNumBinsSize = dtInputs.Rows(n)("BinsSize")
					tBinSettings.sCustomBoundaries = dtInputs.Rows(n)("Custom")
				End If

				' Cleared for every row because IsMeasurement assigns the two parts only when the
				' name has a dot after its first character.
				sMeasurementLeft = "" : sMeasurementRight = ""
				' A tolerance of -1 marks a formula input. It skips every system lookup and goes
				' to the formula constructor in the Else branch.
				If nTolerance <> -1 Then
					' Both arguments are the same name, so the comparison holds whenever the call
					' completes. The call's job here is to split "System.Measurement" into its
					' left and right parts.
					If IsMeasurement(sCompare, sCompare, sMeasurementLeft, sMeasurementRight) Then
						' No measurement part means the whole name is a system, and nSystemMeas -1
						' makes LoadSystem use its signals. For example "Sys" uses the signals of
						' system "Sys", while "Sys.Gain" looks up system "Sys" and the index of
						' its measurement "Gain".
						If sMeasurementRight = "" Then
							' Collection.Item with a key that is not present raises an error, so
							' an unknown system name ends the load through the Catch instead of
							' reaching the Nothing test.
							sProgID = gcolAllSystems.Item(sCompare)
							If sProgID Is Nothing OrElse sProgID.Length = 0 Then
								oSystem = Nothing
							Else
								oSystem = CVotingEngineLib.CreateSystemObject(sProgID)
							End If
							nSystemMeas = -1
						Else
							sProgID = gcolAllSystems.Item(sMeasurementLeft)
							If sProgID Is Nothing OrElse sProgID.Length = 0 Then
								oSystem = Nothing
							Else
								oSystem = CVotingEngineLib.CreateSystemObject(sProgID)
								' The measurement is found by name on the newly created system
								' object, and whatever index GetMeasurementIndex returns is stored
								' unchanged.
								nSystemMeas = oSystem.GetMeasurementIndex(sMeasurementRight)
							End If
						End If

						' The view is filtered but not sorted, so dvInputs(r) is the r-th matching
						' row in table order. Parameter rows must therefore appear in parameter
						' order, with one row for every parameter position.
						dvInputs = New DataView(dtSystemParams)
						dvInputs.RowFilter = "Number=" & nNumber
						If Not oSystem Is Nothing Then
							For r = 0 To oSystem.NumParameters - 1
								' Plot and string parameters keep the system's own values, but
								' their rows still take up positions in the view. That is why r
								' indexes both the system's parameters and the filtered rows.
								If Not oSystem.ParameterType(r) = ZenveLor.enuParamType.enuParamTypePlot And Not oSystem.ParameterType(r) = ZenveLor.enuParamType.enuParamTypeString Then
									oSystem.ParameterValue(r) = dvInputs(r)("Value")
								End If
							Next
						End If
						dvInputs.Dispose()

						tInput = New TypeInput(nNumber, sCompare, sCondition, oSystem, nSystemMeas, _
						sSymbol, nTimeframe, bDynamic, nTolerance, nSignal, bRequired, bDisabledLong, _
						bDisabledShort, nIterationsLong, nIterationsShort, tBinSettings)
					Else
						Continue For
					End If
					' The key is the input number as text. A repeated number raises an error in
					' Add, which the Catch logs, and the rows after it are not loaded.
					colInputs.Add(tInput, tInput.nNumber)
				Else
					tInput = New TypeInput(nNumber, sCompare, sCondition, sSymbol, nTimeframe, bDynamic, nSignal, nType, bRequired, bDisabledLong, bDisabledShort, _
					nIterationsLong, nIterationsShort, tBinSettings)
					colInputs.Add(tInput, tInput.nNumber)
				End If
			Next
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Sub

	''' <summary>
	''' Saves one measurement script per input row, a condition script for each neural network row
	''' that has a condition, and the optional long and short target scripts, then compiles if
	''' asked. It returns True when the compile left no error text, which includes every call with
	''' bCompile False. It returns False when an exception is caught.
	''' </summary>
	Public Function SaveInputScripts(ByVal dtInputs As DataTable, ByVal sVBATargetLong As String, ByVal sVBATargetShort As String, ByVal sVBARootName As String, _
	ByVal sBaseName As String, ByVal sProject As String, ByVal nType As VelnoMex.modAITypes.enuAIType, ByVal bStrategy As Boolean, ByVal bCompile As Boolean) As Boolean
		Dim sNativeException As String = String.Empty
		Dim nNumber As Integer
		Dim sCompare As String, sScriptBody As String, sScriptName As String
		Dim sError As String

		Try
			For nNumber = 0 To dtInputs.Rows.Count - 1

				'save the actual measurement function
				sCompare = dtInputs.Rows(nNumber)("Measurement")
				' The script name uses the row position, not the Number column. UploadData
				' rebuilds names from Collection positions, so this table's row order must match
				' the Collection order. Example: the third row with base "NetXMeas" is saved as
				' "NetXMeas3".
				sScriptName = sBaseName & CStr(nNumber + 1)
				Select Case CInt(dtInputs.Rows(nNumber)("Type"))
					Case VelnoMex.modAITypes.enuAIMeasurementType.enuBinary
						' A binary input becomes a measurement script only for a neural network
						' that is not a strategy; otherwise it becomes a boolean function. A
						' continuous input is saved as a float function in every case.
						sScriptBody = VTVBA110.CIDE.SaveScript(IIf(nType = VelnoMex.modAITypes.enuAIType.enuNeuralNetwork And bStrategy = False, ZenveLor.enumVBAScriptType.enuMeasurement, ZenveLor.enumVBAScriptType.enuBoolFunc), sProject, sScriptName, "Return " & sCompare, True)
					Case VelnoMex.modAITypes.enuAIMeasurementType.enuContinuous
						sScriptBody = VTVBA110.CIDE.SaveScript(IIf(nType = VelnoMex.modAITypes.enuAIType.enuNeuralNetwork And bStrategy = False, ZenveLor.enumVBAScriptType.enuFloatFunc, ZenveLor.enumVBAScriptType.enuFloatFunc), sProject, sScriptName, "Return " & sCompare, True)
					' Trinary inputs get no measurement script, because CalculateInputForRecord
					' takes their values from LoadSystem.
					Case VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary
						'continue below
				End Select

				If nType = VelnoMex.modAITypes.enuAIType.enuNeuralNetwork Then
					sCompare = dtInputs.Rows(nNumber)("Condition")
					If sCompare <> "" Then
						' The condition name drops the last four characters of the base name and
						' adds "Condition" plus the row position. For example, base "NetXMeas"
						' gives "NetXCondition3" for the third row. CalculateInputForRecord builds
						' the same name, and a base shorter than four characters makes Remove
						' raise an error.
						sScriptName = sBaseName.Remove(sBaseName.Length - 4) & "Condition" & CStr(nNumber + 1)
						sScriptBody = VTVBA110.CIDE.SaveScript(ZenveLor.enumVBAScriptType.enuBoolFunc, sProject, sScriptName, "Return " & sCompare, True)
					End If
				End If
			Next

			' Each target script is saved only when its expression is non-empty, under the root
			' name plus TargetLong or TargetShort. VBATarget later loads it by that same suffix.
			If Not sVBATargetLong Is Nothing AndAlso sVBATargetLong.Length <> 0 Then
				sScriptBody = VTVBA110.CIDE.SaveScript(ZenveLor.enumVBAScriptType.enuFloatFunc, sProject, sVBARootName & "TargetLong", "Return " & sVBATargetLong, True)
			End If
			If Not sVBATargetShort Is Nothing AndAlso sVBATargetShort.Length <> 0 Then
				sScriptBody = VTVBA110.CIDE.SaveScript(ZenveLor.enumVBAScriptType.enuFloatFunc, sProject, sVBARootName & "TargetShort", "Return " & sVBATargetShort, True)
			End If

			' Strategy inputs compile the strategies project and all others compile the
			' user-defined project. Any compiler message comes back in sError and decides the
			' return value below.
			If bCompile Then
				If bStrategy = True Then
					VTVBA110.CIDE.GetInstance.Compile(ZenveLor.enuVBACompileProject.enuCompileStrategies, sProject, False, False, False, False, Date.MinValue, sError)
				Else
					VTVBA110.CIDE.GetInstance.Compile(ZenveLor.enuVBACompileProject.enuCompileUserDefined, sProject, False, False, False, False, Date.MinValue, sError)
				End If
			End If
			If sError Is Nothing OrElse sError.Length = 0 Then
				SaveInputScripts = True
			Else
				SaveInputScripts = False
			End If
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Inverse of InitInputs. It empties both tables, writes one input row per Collection item, and
	''' writes one parameter row per system parameter for system inputs. Afterwards the tables hold
	''' only what the Collection held; columns not used by the AI type or mode are left at their
	''' defaults.
	''' </summary>
	Public Sub UpdateAIDataTables(ByVal colInputs As Collection, ByVal nType As VelnoMex.modAITypes.enuAIType, ByVal bDataFilters As Boolean, ByRef dtInputs As DataTable, ByRef dtSystemParams As DataTable)
		Dim sNativeException As String = String.Empty

		Dim n As Integer, p As Integer
		Dim dvInputs As DataView, dvSystemParams As DataView
		Dim drv As DataRowView
		Dim tInput As TypeInput

		Try
			' Both tables are cleared before any row is added, so an error partway through leaves
			' them holding only the rows written so far.
			dtSystemParams.Clear()
			dvSystemParams = New DataView(dtSystemParams)
			dtInputs.Clear()
			dvInputs = New DataView(dtInputs)

			For n = 1 To colInputs.Count
				tInput = colInputs.Item(n)
				drv = dvInputs.AddNew
				drv("Number") = tInput.nNumber
				drv("Measurement") = tInput.sFormula
				If nType = VelnoMex.modAITypes.enuAIType.enuNeuralNetwork Then
					drv("Condition") = tInput.sCondition
				End If
				drv("Symbol") = tInput.sSymbol
				drv("Timeframe") = tInput.nTimeframe
				drv("Dynamic") = tInput.bDynamic
				drv("Tolerance") = tInput.nTolerance
				drv("Signal") = tInput.nSignal
				drv("Type") = tInput.nType
				If nType = VelnoMex.modAITypes.enuAIType.enuGeneticAlgorithm Then
					drv("Req") = tInput.bRequired
					If Not bDataFilters Then
						drv("DisabledLong") = tInput.bDisabledLong
						drv("DisabledShort") = tInput.bDisabledShort
						drv("IterationsLong") = tInput.nIterationsLong
						drv("IterationsShort") = tInput.nIterationsShort
					End If
				End If
				If nType = VelnoMex.modAITypes.enuAIType.enuNeuralNetwork Then
					drv("Method") = tInput.tBinSettings.nBinningMethod
					drv("BinsSamples") = tInput.tBinSettings.nNumBinsSamples
					drv("Min") = tInput.tBinSettings.fMinBin
					drv("Max") = tInput.tBinSettings.fMaxBin
					drv("BinsSize") = tInput.tBinSettings.nNumBinsSize
					drv("Custom") = tInput.tBinSettings.sCustomBoundaries
				End If
				' EndEdit commits the new row to the table before the parameter rows for the same
				' number are added.
				drv.EndEdit()

				' Every parameter is written, plot and string ones included, with its position in
				' the Parameter column. InitInputs can then read the values back by position.
				If tInput.nTolerance <> -1 And Not tInput.oSystem Is Nothing Then
					For p = 0 To tInput.oSystem.NumParameters - 1
						drv = dvSystemParams.AddNew
						drv("Number") = tInput.nNumber
						drv("Parameter") = p
						drv("ParameterName") = tInput.oSystem.ParameterName(p)
						drv("Value") = tInput.oSystem.ParameterValue(p)
						drv.EndEdit()
					Next
				End If
			Next

			dvInputs.Dispose()
			dvSystemParams.Dispose()
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Sub

	''' <summary>
	''' Returns the Measurement column of the first row whose Name matches sMeasurement, either the
	''' whole text or the part before its last dot, and sets nIndex to that row. With no match it
	''' returns Nothing and leaves nIndex unchanged. Example: Name "RSI1" matches both "RSI1" and
	''' "RSI1.Value".
	''' </summary>
	Public Function FindMeasurementType(ByVal dtMeasurements As DataTable, ByVal sMeasurement As String, ByRef nIndex As Integer) As String
		Dim sNativeException As String = String.Empty

		Dim n As Integer
		Dim sCompare As String
		Dim sMeasurementLeft As String, sMeasurementRight As String

		Try
			For n = 0 To dtMeasurements.Rows.Count - 1
				If IsMeasurement(dtMeasurements.Rows(n)("Name"), sMeasurement, sMeasurementLeft, sMeasurementRight) Then
					nIndex = n
					sCompare = dtMeasurements.Rows(n)("Measurement")
					FindMeasurementType = sCompare
					Exit Function
				End If
			Next
			FindMeasurementType = Nothing
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Splits sMeasurement at its last dot and reports whether sCompare equals the left part or the
	''' whole text. When there is no dot, or the only dot is the first character, both ByRef parts
	''' are left untouched and only the whole text is compared.
	''' </summary>
	Public Function IsMeasurement(ByVal sCompare As String, ByVal sMeasurement As String, ByRef sMeasurementLeft As String, ByRef sMeasurementRight As String) As Boolean
		Dim sNativeException As String = String.Empty

		Dim nPos As Integer

		Try
			' InStrRev is 1-based, so subtracting 1 gives the number of characters before the last
			' dot.
			nPos = InStrRev(sMeasurement, ".") - 1
			If nPos > 0 Then
				sMeasurementLeft = Left(sMeasurement, nPos)
				' Takes the characters after the dot. For "Sys.Gain", the length is 8 and nPos is
				' 3, so 8 - 3 - 1 = 4 characters give "Gain", and Left gives "Sys".
				sMeasurementRight = Right(sMeasurement, sMeasurement.Length - nPos - 1)
				' Either equality is enough: the left part matches a system name, or the whole
				' text matches a plain name.
				IsMeasurement = (sMeasurementLeft = sCompare) Or sMeasurement = sCompare
			Else
				IsMeasurement = (sMeasurement = sCompare)
			End If
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Fills afData, and abData for neural networks, for every input over nStartRec..nEndRec, then
	''' fills the neural network condition flags in a second pass. Input indexes are the 1-based
	''' Collection positions used in script names. When probes are given, each reported input's
	''' value at the probe record is added to the probe's results, and the second pass updates those
	''' results at position nInput - 1. Returns True unless an exception is caught.
	''' </summary>
	Public Function UploadData(ByVal colInputs As Collection, ByVal oDP As ZenveLor.CNSDPBase, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal sBaseName As String, ByRef afData As Single(,), ByRef abData As Boolean(,), ByVal nType As VelnoMex.modAITypes.enuAIType, ByVal bDataFilters As Boolean, _
	ByVal colTimeFrames As SortedList, ByRef oProbe As VelnoMex.CAIProbe, ByRef oProbeShort As VelnoMex.CAIProbe) As Boolean
		'Page 3: Row with info about record index in prep.
		'Page 4: Main data table with values.  Each row represents a record, and each column represents an input.
		'Page 5: Condition information
		'Page 6: input values for each condition: useful for missing data arrays.  We need some kind of
		'	ID or some way to distinguish separate conditions so that the missing data arrays can be
		'	read into the input values appropriately.  We account for the fact that...this table contains
		'	records in the dataprep that do not line up with the data prep records - we only add to this
		'	table when there are missing data flags	in our conditions.

		Dim sNativeException As String = String.Empty

		Dim n As Integer, nInput As Integer, nNumInputs As Integer
		Dim oDPInput As ZenveLor.CNSDPBase
		Dim tInput As TypeInput

		Dim nEndRec As Integer

		Try
			' The end record is inclusive: 100 records starting at 50 give nEndRec 149.
			nEndRec = nStartRec + nNumRec - 1
			nNumInputs = colInputs.Count

			If nType = VelnoMex.modAITypes.enuAIType.enuNeuralNetwork Then
				' ReDim creates fresh zeroed arrays with inclusive bounds: nNumInputs + 1 rows, of
				' which row 0 is unused, and nEndRec + 1 columns, of which those before nStartRec
				' are unused.
				ReDim abData(nNumInputs, nEndRec)
			End If
			ReDim afData(nNumInputs, nEndRec)

			For nInput = 1 To nNumInputs
				tInput = colInputs.Item(nInput)
				' In data-filter mode only required inputs are evaluated; the other rows stay zero
				' and are not reported to the probes.
				If bDataFilters = False OrElse (bDataFilters = True AndAlso tInput.bRequired = True) Then
					' Changes to the input's own symbol or fixed timeframe when it has one. A
					' Nothing result (step outside the list) or a failed upload leaves the row at
					' zero, and the probe step below still runs.
					oDPInput = GetDPsSymbolAndTimeframe(oDP, tInput, colTimeFrames, nStartRec, nEndRec)
					If Not oDPInput Is Nothing Then
						UploadInputData(oDPInput, oDP.ArrDate, tInput, colTimeFrames, nStartRec, nEndRec, nInput, sBaseName, False, abData, afData)
					End If

					' The probe reads afData at its record, so that record must lie within
					' 0..nEndRec. A short-only input is not reported to the long probe, and a
					' long-only input is not reported to the short probe.
					If Not oProbe Is Nothing And tInput.nSignal <> VelnoMex.modAITypes.enuAISignalType.enuShort Then
						oProbe.AIResults.Add(tInput.nType = VelnoMex.modAITypes.enuAIMeasurementType.enuContinuous, afData(nInput, oProbe.Rec), True)
					End If
					If Not oProbeShort Is Nothing And tInput.nSignal <> VelnoMex.modAITypes.enuAISignalType.enuLong Then
						oProbeShort.AIResults.Add(tInput.nType = VelnoMex.modAITypes.enuAIMeasurementType.enuContinuous, afData(nInput, oProbeShort.Rec), True)
					End If
				End If
			Next

			If nType = VelnoMex.modAITypes.enuAIType.enuNeuralNetwork Then
				For nInput = 1 To nNumInputs
					tInput = colInputs.Item(nInput)
					' An input without a condition is always allowed: every record in the range is
					' flagged True.
					If tInput.sCondition = "" Then
						For n = nStartRec To nEndRec
							abData(nInput, n) = True
						Next
					Else
						oDPInput = GetDPsSymbolAndTimeframe(oDP, tInput, colTimeFrames, nStartRec, nEndRec)
						If oDPInput Is Nothing Then
							Continue For
						Else
							' bCondition True makes UploadInputData run the condition script and
							' write abData instead of afData.
							UploadInputData(oDPInput, oDP.ArrDate, tInput, colTimeFrames, nStartRec, nEndRec, nInput, sBaseName, True, abData, afData)

							If Not oProbe Is Nothing And tInput.nSignal <> VelnoMex.modAITypes.enuAISignalType.enuShort Then
								oProbe.AIResults.Item(nInput - 1).ConditionResult = abData(nInput, oProbe.Rec)
							End If
							If Not oProbeShort Is Nothing And tInput.nSignal <> VelnoMex.modAITypes.enuAISignalType.enuLong Then
								oProbeShort.AIResults.Item(nInput - 1).ConditionResult = abData(nInput, oProbeShort.Rec)
							End If
						End If
					End If
				Next
			End If

			Return True
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Builds two filter clauses such as "Gene1 = -1 AND Gene3 = -1" naming the disabled genes,
	''' numbered separately for the long and short gene lists. A gene number counts only inputs that
	''' take part on that side. Example: inputs (both sides, short-only, long-only with long
	''' disabled) give long "Gene2 = -1" and an empty short clause, because the short-only input
	''' does not advance the long count.
	''' </summary>
	Public Sub DisabledGenesStatement(ByVal colGenes As Collection, ByRef sDisabledLong As String, ByRef sDisabledShort As String)
		Dim sNativeException As String = String.Empty

		Dim nInput As Integer, nCountLong As Integer, nCountShort As Integer
		Dim tInput As TypeInput

		Try
			sDisabledLong = ""
			sDisabledShort = ""
			For nInput = 0 To colGenes.Count - 1
				tInput = colGenes.Item(nInput + 1)
				If tInput.nSignal <> VelnoMex.modAITypes.enuAISignalType.enuShort Then 'do not filter on inputs used only for shorts
					If tInput.bDisabledLong Then
						sDisabledLong = sDisabledLong & "Gene" & CStr(nCountLong + 1) & " = -1 AND "
					End If
					nCountLong += 1
				End If
				If tInput.nSignal <> VelnoMex.modAITypes.enuAISignalType.enuLong Then 'do not filter on inputs used only for longs
					If tInput.bDisabledShort Then
						sDisabledShort = sDisabledShort & "Gene" & CStr(nCountShort + 1) & " = -1 AND "
					End If
					nCountShort += 1
				End If
			Next

			' Removes the trailing five-character " AND "; a side with no disabled genes stays an
			' empty string.
			If sDisabledLong.EndsWith(" AND ") Then
				sDisabledLong = sDisabledLong.Substring(0, sDisabledLong.Length - 5)
			End If
			If sDisabledShort.EndsWith(" AND ") Then
				sDisabledShort = sDisabledShort.Substring(0, sDisabledShort.Length - 5)
			End If
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Sub

	''' <summary>
	''' Fills one input's row of afData, or of abData when bCondition is set, for
	''' nStartRec..nEndRec. Each base record's date is matched to a record of oDP. Without the
	''' dynamic multi-timeframe mode it evaluates the whole series once and indexes into it; with
	''' that mode it builds an aligned data set per record and evaluates only that record. Returns
	''' False for an empty series or a timeframe step outside colTimeFrames.
	''' </summary>
	Private Function UploadInputData(ByVal oDP As ZenveLor.CNSDPBase, ByVal adBaseDates() As Date, ByVal tInput As TypeInput, _
	ByVal colTimeFrames As SortedList, ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
	ByVal nInput As Integer, ByVal sBaseName As String, ByVal bCondition As Boolean, ByRef abData(,) As Boolean, ByRef afData(,) As Single) As Boolean
		Dim abInputData() As Boolean, afInputData() As Single, bCondValue As Boolean
		Dim dDate As Date
		Dim fData As Single
		Dim nRec As Integer, nNextTradeRec As Integer, nExitAge As Integer, nIndex As Integer
		Dim oTargetPeriod As VelnoMex.CPeriod, oFilterPeriod As VelnoMex.CPeriod
		Dim oDPAligned As CDP
		Dim bMultiTF As Boolean

		' Only a positive step with bDynamic takes the per-record path. Negative steps and static
		' positive steps use the single series that GetDPsSymbolAndTimeframe already switched to.
		bMultiTF = tInput.nTimeframe > 0 And tInput.bDynamic

		If Not bMultiTF Then
			oDPAligned = oDP
			' bReturnArray True returns the full series over oDP in abInputData or afInputData,
			' indexed by oDP record. On that path the date and end record arguments are not
			' consulted.
			CalculateInputForRecord(oDP, nEndRec, #1/1/1970#, nInput, sBaseName, tInput, True, bCondition, bCondValue, abInputData, afInputData)
			If bCondition Then
				If abInputData Is Nothing OrElse abInputData.Length = 0 Then Return False
			ElseIf afInputData Is Nothing OrElse afInputData.Length = 0 Then
				Return False
			End If
		End If

		For nRec = nStartRec To nEndRec
			' A negative step uses the next base record's date, except on the last base record,
			' which has no next record.
			If tInput.nTimeframe < 0 AndAlso nRec < nEndRec Then
				dDate = adBaseDates(nRec + 1)
			Else
				dDate = adBaseDates(nRec)
			End If

			If bMultiTF Then
				oTargetPeriod = New VelnoMex.CPeriod(oDP.Periodicity, oDP.Compression)
				' The target index is the position of oDP's own period in colTimeFrames plus the
				' step. For example, own period at index 1 with step +2 selects index 3, and an
				' index outside 0..Count-1 ends the whole upload with False.
				nIndex = colTimeFrames.IndexOfKey(oTargetPeriod) + tInput.nTimeframe
				If nIndex < 0 Or nIndex >= colTimeFrames.Count Then Return False
				oFilterPeriod = colTimeFrames.GetByIndex(nIndex)

				' The offset for dDate on the filter period is passed to CreateAlignedDP. When
				' alignment returns False, the cell keeps its current value, which is zero on the
				' fresh arrays from UploadData.
				nNextTradeRec = CDP.CalcDPOffset(oDP, dDate, oFilterPeriod, True)
				If CStrategyMain.CreateAlignedDP(oDP, nNextTradeRec, oFilterPeriod, True, False, oDPAligned) Then
					fData = CalculateInputForRecord(oDPAligned, nEndRec, dDate, nInput, sBaseName, tInput, False, bCondition, bCondValue, Nothing, Nothing)
					If bCondition Then
						abData(nInput, nRec) = bCondValue
					Else
						afData(nInput, nRec) = fData
					End If
				End If
			Else
				' A match below 0 or past the end of the series is handled by the range checks
				' below and is never used as an index.
				nExitAge = oDP.FindRecordByDate(dDate)
				' A negative step reads one record before the match for the next base date, and on
				' the last base record reads oDP's last record. A static positive step also reads
				' one record before the matched record.
				If tInput.nTimeframe < 0 Then
					If nRec = nEndRec Then
						nExitAge = oDP.NumRec - 1
					Else
						nExitAge -= 1
					End If
				ElseIf tInput.nTimeframe > 0 And Not tInput.bDynamic Then
					nExitAge -= 1
				End If
				If bCondition Then
					' Positions outside the series give False for conditions and Single.MinValue
					' for values, the missing-data value this module uses throughout.
					If nExitAge < 0 Or nExitAge > abInputData.Length - 1 Then
						abData(nInput, nRec) = False
					Else
						abData(nInput, nRec) = abInputData(nExitAge)
					End If
				Else
					If nExitAge < 0 Or nExitAge > afInputData.Length - 1 Then
						afData(nInput, nRec) = Single.MinValue
					Else
						afData(nInput, nRec) = afInputData(nExitAge)
					End If
				End If
			End If
		Next

		Return True
	End Function

	''' <summary>
	''' Runs one input's script, or its system through LoadSystem, over all of oDP. With
	''' bReturnArray it hands back the full series in the ByRef arrays; otherwise it returns the
	''' single value at the record matching dDate. Binary results become 1 or 0. A missing record, a
	''' record past nEndRec, or a failed script gives Single.MinValue. bConditionValue is set only
	''' on the single-value path for conditions.
	''' </summary>
	Private Function CalculateInputForRecord(ByVal oDP As ZenveLor.CNSDPBase, ByVal nEndRec As Integer, ByVal dDate As Date, ByVal nInput As Integer, ByVal sBaseName As String, ByVal tInput As TypeInput, _
	ByVal bReturnArray As Boolean, ByVal bCondition As Boolean, ByRef bConditionValue As Boolean, ByRef abCondition() As Boolean, ByRef afData() As Single) As Single
		Dim bOK As Boolean
		Dim abCond() As Boolean, afCond() As Single, nExitAge As Integer, nRec As Integer
		Dim oIndicators As New VTIndi110.CIndicatorLib
		Dim oFuncBool As VTVBA110.CVBAFuncBool, oFuncFloat As VTVBA110.CVBAFuncFloat

		' Conditions always take the boolean path, whatever the input's own measurement type.
		If tInput.nType = VelnoMex.modAITypes.enuAIMeasurementType.enuBinary Or bCondition Then
			If bCondition Then
				' Same naming rule as SaveInputScripts: the last four characters of the base are
				' dropped, then "Condition" and the 1-based input position are added.
				oFuncBool = New VTVBA110.CVBAFuncBool(sBaseName.Remove(sBaseName.Length - 4) & "Condition" & nInput)
			Else
				oFuncBool = New VTVBA110.CVBAFuncBool(sBaseName & nInput)
			End If
			' Evaluates every record of oDP, 0..NumRec-1, so array positions are oDP record
			' indexes, which is what UploadInputData assumes.
			bOK = oFuncBool.GetBooleanData(oDP, 0, oDP.NumRec - 1, oIndicators, Nothing, Nothing, abCond)
			oFuncBool.Dispose()
			If bOK Then
				If bReturnArray Then
					If bCondition Then
						abCondition = abCond
					Else
						' A binary input used as a value is turned into a 1/0 float series of the
						' same length.
						ReDim afData(0 To oDP.NumRec - 1)
						For nRec = 0 To oDP.NumRec - 1
							afData(nRec) = IIf(abCond(nRec), 1, 0)
						Next
					End If
				Else
					nExitAge = oDP.FindRecordByDate(dDate)
					' Records past nEndRec are refused, so no value is taken from beyond the
					' requested window.
					If nExitAge = -1 Or nExitAge > nEndRec Then
						If bCondition Then bConditionValue = False
						Return Single.MinValue
					End If
					If bCondition Then
						bConditionValue = abCond(nExitAge)
					End If
					Return IIf(abCond(nExitAge), 1, 0)
				End If
			End If
		ElseIf tInput.nType = VelnoMex.modAITypes.enuAIMeasurementType.enuContinuous Then
			oFuncFloat = New VTVBA110.CVBAFuncFloat(sBaseName & nInput)
			bOK = oFuncFloat.GetFloatData(oDP, oIndicators, afCond)
			oFuncFloat.Dispose()
			If bOK Then
				If bReturnArray Then
					' The clone gives the caller its own array, separate from the one the script
					' returned.
					afData = CType(afCond.Clone, Single())
				Else
					nExitAge = oDP.FindRecordByDate(dDate)
					If nExitAge < 0 Or nExitAge > nEndRec Then Return Single.MinValue
					Return afCond(nExitAge)
				End If
			End If
		ElseIf tInput.nType = VelnoMex.modAITypes.enuAIMeasurementType.enuContinuous Or tInput.nType = VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary Then
			' Start 0 and count NumRec cover the whole series. LoadSystem writes afData directly,
			' so on the array path the caller receives the values with no further copy.
			LoadSystem(tInput.oSystem, oDP, 0, oDP.NumRec, tInput.nIndexSystemMeas, tInput.nTolerance, oIndicators, afData)
			If Not bReturnArray Then
				nExitAge = oDP.FindRecordByDate(dDate)
				If nExitAge < 0 Or nExitAge > nEndRec Then Return Single.MinValue
				Return afData(nExitAge)
			End If
		End If

		' Reached on the array path and when a script fails. UploadInputData ignores this return
		' value on the array path and checks the arrays instead.
		Return Single.MinValue
	End Function

	''' <summary>
	''' Returns oDP unchanged when the input has no symbol and a zero step. Otherwise it asks for
	''' data on the input's symbol, or oDP's symbol, at either the stepped period or oDP's own
	''' period. Dynamic positive steps stay at oDP's period here because UploadInputData aligns them
	''' record by record. Returns Nothing when the step leaves colTimeFrames.
	''' </summary>
	Private Function GetDPsSymbolAndTimeframe(ByVal oDP As ZenveLor.CNSDPBase, ByVal tInput As TypeInput, ByVal colTimeFrames As SortedList, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As ZenveLor.CNSDPBase
		Dim nTimeframe As Short
		Dim ePeriodicity As ZenveLor.enuPeriodicity
		Dim bChangeTimeframes As Boolean
		Dim sSymbol As String
		Dim nTargetIndex As Integer
		Dim oTargetPeriod As VelnoMex.CPeriod, oFilterPeriod As VelnoMex.CPeriod

		If tInput.sSymbol <> "" OrElse tInput.nTimeframe <> 0 Then
			sSymbol = IIf(tInput.sSymbol.Length > 0, tInput.sSymbol, oDP.Symbol)
			bChangeTimeframes = tInput.nTimeframe <> 0
			If bChangeTimeframes And Not (tInput.nTimeframe > 0 AndAlso tInput.bDynamic) Then
				oTargetPeriod = New VelnoMex.CPeriod(oDP.Periodicity, oDP.Compression)
				' Same index rule as the dynamic path in UploadInputData: own-period index plus
				' the step, rejected outside 0..Count-1.
				nTargetIndex = colTimeFrames.IndexOfKey(oTargetPeriod) + tInput.nTimeframe
				If nTargetIndex < 0 Or nTargetIndex >= colTimeFrames.Count Then
					Return Nothing
				End If
				oFilterPeriod = colTimeFrames.GetByIndex(nTargetIndex)
				ePeriodicity = oFilterPeriod.Periodicity
				nTimeframe = oFilterPeriod.Compression
			Else
				ePeriodicity = oDP.Periodicity
				nTimeframe = oDP.Compression
			End If
			oDP = oDP.GetDPExEx(sSymbol, Nothing, Nothing, CType(-1, ZenveLor.enuSymbolType), ePeriodicity, nTimeframe, True)
		Else
			'use existing oDP
		End If

		Return oDP
	End Function

	''' <summary>
	''' Produces one value per record in nStartRec..nStartRec+nNumRec-1 from a system: its
	''' long/short signal codes, or the chosen measurement when nSystemMeas is not -1. With
	''' nTolerance above 0, each signal record's value is copied forward to up to nTolerance
	''' following records, stopping at the next signal; records reached by no signal stay 0. afData
	''' is reallocated on every call, so with no system or an empty oDP it comes back all zeros.
	''' </summary>
	Private Sub LoadSystem(ByVal oSystem As ZenveLor.CSystemBase, ByVal oDP As ZenveLor.CNSDPBase, _
	ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
	ByVal nSystemMeas As Integer, ByVal nTolerance As Integer, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afData() As Single)
		Dim n As Integer, p As Integer
		Dim anSig() As Integer
		Dim afMeas() As Single
		Dim afDataTemp() As Single
		Dim vSigs As System.Array
		Dim oSignals As ZenveLor.CSignalsExBase

		oSignals = New VelnoMex.CSignals
		' Sized from index 0 so array positions are record indexes even when nStartRec is above 0.
		ReDim afData(0 To nStartRec + nNumRec - 1)
		If Not oSystem Is Nothing Then
			If oDP.NumRec = 0 Then Exit Sub
			ReDim anSig(0 To nStartRec + nNumRec - 1)
			oSystem.CreateSignals(nStartRec, nStartRec + nNumRec - 1, oDP, oSignals, oIndicators)
			With oSignals
				' Expands the sparse signal list (codes paired with record numbers) into one entry
				' per record.
				vSigs = VelnoMex.modSignals.ConvertSignalsToArray(.ArrSignals, .ArrRecordNumbers, .NumberOfSignals, nStartRec + nNumRec)
			End With

			For n = nStartRec To nStartRec + nNumRec - 1
				' Any code other than the long or short signal is stored as 0.
				If CInt(vSigs.GetValue(n)) = ZenveLor.enuSignals.enuSignalsLong Then
					anSig(n) = ZenveLor.enuSignals.enuSignalsLong
				ElseIf CInt(vSigs.GetValue(n)) = ZenveLor.enuSignals.enuSignalsShort Then
					anSig(n) = ZenveLor.enuSignals.enuSignalsShort
				Else
					anSig(n) = 0
				End If
			Next

			If nSystemMeas <> -1 Then
				oSystem.CalculateSystemMeasurements(nStartRec, nStartRec + nNumRec - 1, oDP, oSignals, oIndicators, nSystemMeas, afMeas)
				For n = nStartRec To nStartRec + nNumRec - 1
					afData(n) = CSng(afMeas.GetValue(n))
				Next
			End If

			'fix tolerance
			ReDim afDataTemp(0 To nStartRec + nNumRec - 1)
			' Example with nTolerance 2 and signals only at records 10 and 11: record 10's value
			' fills record 10 only, because the copy stops at the next signal, while record 11's
			' value fills 11, 12 and 13. With nTolerance 0 or less, every record is copied as it
			' is.
			For n = nStartRec To nStartRec + nNumRec - 1
				If nTolerance > 0 Then
					If anSig(n) = ZenveLor.enuSignals.enuSignalsLong Or anSig(n) = ZenveLor.enuSignals.enuSignalsShort Then
						For p = n To Math.Min(n + nTolerance, nStartRec + nNumRec - 1)
							' The p > n test lets the signal's own record through. The loop then
							' stops at the next long or short signal, so two signals' windows
							' never overlap.
							If p > n And (anSig(p) = ZenveLor.enuSignals.enuSignalsLong Or anSig(p) = ZenveLor.enuSignals.enuSignalsShort) Then Exit For
							If nSystemMeas <> -1 Then
								afDataTemp(p) = afData(n)
							Else
								afDataTemp(p) = anSig(n)
							End If
						Next
					End If
				ElseIf nSystemMeas <> -1 Then
					afDataTemp(n) = afData(n)
				Else
					afDataTemp(n) = anSig(n)
				End If
			Next
			' The results are built in a separate array because later iterations still read the
			' original afData values at their own records.
			For n = nStartRec To nStartRec + nNumRec - 1
				afData(n) = afDataTemp(n)
			Next
		End If
	End Sub

	''' <summary>
	''' Finds the training window as an end record and a length, sets nStartBT and nNumBT, and
	''' returns nNumBT. The end date and length come from the floating or fixed settings; the chosen
	''' solver's last date and bar count replace them when that solver's flag calls for it (GA when
	''' bGA, else the network, else the matrix). The window starts at nWarmup when it would
	''' otherwise reach into the warm-up records.
	''' </summary>
	Public Function GetTrainingPeriod(ByVal bGA As Boolean, ByVal oGA As VTGeneticAlgorithmSolver110.CGeneticAlgorithm, ByVal oNN As VTNeuralNetworkSolver110.CNeuralNetwork, ByVal oMatrix As VTConsensusMatrixSolver110.CMatrix, ByVal oDP As ZenveLor.CNSDPBase, _
	ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal tSettings As ZenveLor.TypeAnalyzeSettings, ByVal nWarmup As Integer, _
	ByRef nStartBT As Integer, ByRef nNumBT As Integer) As Integer
		Dim sNativeException As String = String.Empty

		Dim dBTEndDate As Date, nBTStart As Integer, nBTEnd As Integer, nLenBT As Integer, nEndBT As Integer

		Try
			If tSettings.bFloatingBacktest Then
				dBTEndDate = tSettings.dBTEndDate
				nLenBT = tSettings.nLenBT
			Else
				dBTEndDate = tSettings.dBTFixedEndDate
				' Fixed mode derives the length from the record positions of the fixed start and
				' end dates, each clamped to at least 0.
				nBTStart = Math.Max(oDP.FindRecordByDate(tSettings.dBTFixedStartDate), 0)
				nBTEnd = Math.Max(oDP.FindRecordByDate(tSettings.dBTFixedEndDate), 0)
				nLenBT = nBTEnd - nBTStart
			End If

			If bGA Then
				If oGA.DataPeriod Then
					dBTEndDate = oGA.LastDate
					nLenBT = oGA.BarsPriorTo
				End If
			ElseIf Not oNN Is Nothing Then
				If Not oNN.BackTest Then
					dBTEndDate = oNN.LastDate
					nLenBT = oNN.BarsPriorTo
				End If
			Else
				If Not oMatrix.BackTest Then
					dBTEndDate = oMatrix.LastDate
					nLenBT = oMatrix.BarsPriorTo
				End If
			End If

			nEndBT = oDP.FindRecordByDate(dBTEndDate)

			' Example: end record 500, length 200, warm-up 50. Since 500 > 250 the window starts
			' at 300 with 200 bars. With end record 200 instead, it starts at 50 with 150 bars.
			If nEndBT > nLenBT + nWarmup Then
				nStartBT = nEndBT - nLenBT
				nNumBT = nLenBT
			Else
				nStartBT = nWarmup
				nNumBT = nEndBT - nWarmup
			End If
			' A zero or negative length, such as an end record before the warm-up, is reported as
			' 0.
			If nNumBT < 1 Then nNumBT = 0

			GetTrainingPeriod = nNumBT
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Counts the inputs that take part on one side: all except short-only inputs when bLong, and
	''' all except long-only inputs otherwise. Example: signals (both, long-only, short-only) give 2
	''' for either side.
	''' </summary>
	Public Function CountInputs(ByVal colInputs As Collection, ByVal bLong As Boolean) As Integer
		Dim sNativeException As String = String.Empty

		Dim nInput As Integer, nCount As Integer
		Dim tInput As TypeInput

		Try
			For nInput = 1 To colInputs.Count
				tInput = colInputs.Item(nInput)
				If tInput.nSignal <> CInt(IIf(bLong, VelnoMex.modAITypes.enuAISignalType.enuShort, VelnoMex.modAITypes.enuAISignalType.enuLong)) Then nCount += 1 'only copy non long-only or short-only inputs
			Next

			CountInputs = nCount
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Returns each input's signal type at its 1-based Collection position; element 0 is unused and
	''' stays 0.
	''' </summary>
	Public Function GetSignalTypes(ByVal colInputs As Collection) As Integer()
		Dim sNativeException As String = String.Empty

		Dim nInput As Integer, anResult() As Integer
		Dim tInput As TypeInput

		Try
			ReDim anResult(0 To colInputs.Count)

			For nInput = 1 To colInputs.Count
				tInput = colInputs.Item(nInput)
				anResult(nInput) = tInput.nSignal
			Next

			GetSignalTypes = anResult
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Counts the side's inputs with numbers up to nIndex, walking atInputs from index 1 and
	''' skipping element 0. For an input on that side the result is its 1-based position on the
	''' side. Example, long side with numbers 1 (both), 2 (short-only), 3 (long) and nIndex 3: input
	''' 1 counts, input 2 is skipped, input 3 counts, and 2 is returned. If no number reaches
	''' nIndex, the result is 0.
	''' </summary>
	Public Function GetInputIndex(ByVal atInputs() As TypeInput, ByVal nIndex As Integer, ByVal bLong As Boolean) As Integer
		Dim sNativeException As String = String.Empty

		Dim n As Integer, nNewIndex As Integer

		Try
			For n = 1 To atInputs.Length - 1
				If CBool(IIf(bLong, atInputs(n).nSignal <> VelnoMex.modAITypes.enuAISignalType.enuShort, atInputs(n).nSignal <> VelnoMex.modAITypes.enuAISignalType.enuLong)) Then 'only copy non long-only or short-only inputs
					If atInputs(n).nNumber > nIndex Then
						Return nNewIndex
					Else
						nNewIndex += 1
					End If
				End If
				If atInputs(n).nNumber >= nIndex Then Return nNewIndex
			Next
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Renumbers the ID column of a table in a DAO database so IDs run consecutively in their
	''' current ascending order. nSection 0 renumbers the whole table from 0 or 1. For section n,
	''' only rows with ID above (n-1)*nNumRecords are renumbered, starting at that base or one above
	''' it, and the loop stops after writing the first ID above n*nNumRecords. Example: section 2
	''' with 100 records renumbers from 101 and stops after writing 201.
	''' </summary>
	Public Sub ReorderTable(ByVal sTable As String, ByVal nSection As Integer, ByVal nNumRecords As Integer, ByVal sPath As String, ByVal bStartFromZero As Boolean)
		Dim sNativeException As String = String.Empty

		Dim nID As Integer
		Dim rs As Dao.Recordset, db As Dao.Database, sSQL As String

		Try
			db = VelnoMex.modUtility.goDBEngine.OpenDatabase(sPath, Options:=False, [ReadOnly]:=False)
			sSQL = "SELECT * FROM [" & sTable & "]"
			If nSection > 0 Then
				nID = (nSection - 1) * nNumRecords
				sSQL &= " WHERE ID > " & nID
			End If
			sSQL &= " ORDER BY [ID] ASC"
			' A dynaset is opened so rows can be edited in place while moving through the
			' ascending order.
			rs = db.OpenRecordset(sSQL, Dao.RecordsetTypeEnum.dbOpenDynaset)
			If Not bStartFromZero Then nID += 1
			While Not rs.EOF
				If rs.NoMatch Then
				Else
					rs.Edit()
					rs.Fields("ID").Value = nID
					rs.Update(UpdateType:=Dao.UpdateTypeEnum.dbUpdateRegular, Force:=False)
					If nSection > 0 And nID > nSection * nNumRecords Then Exit While
					nID += 1
				End If
				rs.MoveNext()
			End While

			rs.Close()
			db.Close()
			db = Nothing
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Sub

	''' <summary>
	''' Returns the measurement types of the side's inputs, packed from index 0 in Collection order,
	''' or Nothing when no input qualifies. ReDim Preserve grows the array by one element for each
	''' qualifying input.
	''' </summary>
	Public Function GetInputTypes(ByVal colInputs As Collection, ByVal bLong As Boolean) As Integer()
		Dim sNativeException As String = String.Empty

		Dim nInput As Integer, anResult() As Integer
		Dim tInput As TypeInput, nIndex As Integer

		Try
			anResult = Nothing
			For nInput = 1 To colInputs.Count
				tInput = colInputs.Item(nInput)
				If CBool(IIf(bLong, tInput.nSignal <> VelnoMex.modAITypes.enuAISignalType.enuShort, tInput.nSignal <> VelnoMex.modAITypes.enuAISignalType.enuLong)) Then 'only copy non long-only or short-only inputs
					ReDim Preserve anResult(0 To nIndex)
					anResult(nIndex) = tInput.nType
					nIndex += 1
				End If
			Next

			GetInputTypes = anResult
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Finds nRec in the voted record list and reports whether the vote there is the requested
	''' side. BinarySearch needs anVotedRec sorted ascending; a negative result (not found) gives
	''' False.
	''' </summary>
	Public Function IsVotedRec(ByVal nRec As Integer, ByVal anVotedSig As System.Array, ByVal anVotedRec As System.Array, ByVal bLong As Boolean) As Boolean
		Dim sNativeException As String = String.Empty

		Dim nIndex As Integer

		Try
			If anVotedRec Is Nothing Then Return False

			'Run binary search
			nIndex = System.Array.BinarySearch(anVotedRec, nRec)
			If nIndex >= 0 Then
				Return CInt(anVotedSig.GetValue(nIndex)) = CInt(IIf(bLong, ZenveLor.enuSignals.enuSignalsLong, ZenveLor.enuSignals.enuSignalsShort))
			Else
				Return False
			End If
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Appends nRec and its long or short code at position nSig and advances nSig, so both arrays
	''' always hold exactly nSig entries. Each call reallocates both arrays.
	''' </summary>
	Public Sub AddSignal(ByVal nRec As Integer, ByVal bLong As Boolean, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef nSig As Integer)
		Dim sNativeException As String = String.Empty

		Try
			ReDim Preserve anRec(0 To nSig), anSig(0 To nSig)
			anRec(nSig) = nRec
			anSig(nSig) = IIf(bLong, ZenveLor.enuSignals.enuSignalsLong, ZenveLor.enuSignals.enuSignalsShort)
			nSig += 1
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Sub

	''' <summary>
	''' Copies the voted signal at nRec, if there is one, onto the end of the growing arrays, in the
	''' same way as AddSignal. anVotedRec must be sorted ascending for BinarySearch, and anVotedSig
	''' must be parallel to it.
	''' </summary>
	Public Sub AddSignalFromOrder(ByVal anVotedRec() As Integer, ByVal anVotedSig() As Integer, ByVal nRec As Integer, ByVal nExecution As Integer, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef nSig As Integer)
		Dim sNativeException As String = String.Empty

		Dim nIndex As Integer

		Try
			nIndex = Array.BinarySearch(anVotedRec, nRec)
			If nIndex >= 0 Then
				ReDim Preserve anRec(0 To nSig), anSig(0 To nSig)
				anRec(nSig) = nRec
				anSig(nSig) = anVotedSig(nIndex)
				nSig += 1
			End If
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Sub

	''' <summary>
	''' Passes an order when its side's prediction (bTargetCutoff) or score at the entry record
	''' reaches that side's cutoff. Example: a long order entering at record 40 with score 3 passes
	''' a cutoff of 2.5.
	''' </summary>
	Public Function FilterByOrder(ByVal oOrder As ZenveLor.COrderStrategy, ByVal afPredictionLong() As Single, ByVal anScoreLong() As Short, ByVal afPredictionShort() As Single, ByVal anScoreShort() As Short, ByVal bTargetCutoff As Boolean, ByVal fLongCutoff As Single, ByVal fShortCutoff As Single) As Boolean
		Dim sNativeException As String = String.Empty

		Try
			If oOrder.bLong Then
				If bTargetCutoff Then
					Return afPredictionLong(oOrder.nSigEntryRec) >= fLongCutoff
				Else
					Return anScoreLong(oOrder.nSigEntryRec) >= fLongCutoff
				End If
			Else
				If bTargetCutoff Then
					Return afPredictionShort(oOrder.nSigEntryRec) >= fShortCutoff
				Else
					Return anScoreShort(oOrder.nSigEntryRec) >= fShortCutoff
				End If
			End If
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' For each input in the AI type's input table, compares the number of stored parameter rows
	''' with the parameter count of the system named by its measurement. When they differ and the
	''' system reports Compiled, it logs the mismatch and re-adds that input's parameter rows.
	''' Returns True if any input was re-added.
	''' </summary>
	Public Function UpdateMeasurements(ByVal oConnection As VelnoMex.CADOConnection, ByVal sUniqueID As String, ByVal nAIType As VelnoMex.modAITypes.enuAIType, ByVal bDataFilters As Boolean) As Boolean
		Dim sNativeException As String = String.Empty

		Dim p As Integer, sFullTable As String
		Dim rs As OleDb.OleDbDataReader, sSQL As String
		Dim nNumber As Integer, sMeasurement As String, nNumParam1 As Integer, nNumParam2 As Integer
		Dim oSystem As ZenveLor.CSystemBase
		Dim bChangesMade As Boolean
		Dim sError As String
		Dim sPrefix As String

		Try
			Select Case nAIType
				Case VelnoMex.modAITypes.enuAIType.enuFuzzyLogic
					sFullTable = sUniqueID & "_Variables"
				Case VelnoMex.modAITypes.enuAIType.enuGeneticAlgorithm
					sFullTable = sUniqueID & CStr(IIf(bDataFilters, "_DataFilters", "_GAGenes"))
				Case VelnoMex.modAITypes.enuAIType.enuNeuralNetwork
					sFullTable = sUniqueID & "_NNInputs"
			End Select

			If bDataFilters Then
				sPrefix = sUniqueID & "_FilterParams"
			Else
				sPrefix = sUniqueID & "_SystemParams"
			End If

			' The LEFT JOIN with COUNT of the parameter column gives 0 for an input with no
			' parameter rows, so such an input is still listed and compared.
			sSQL = ZenveLor.modLocalize.TL("SELECT [" & sFullTable & "].Number, [" & sFullTable & "].Measurement, COUNT([" & sPrefix & "].Parameter) As NumParam" & _
			" FROM [" & sFullTable & "] LEFT JOIN [" & sPrefix & "]" & _
			" ON [" & sFullTable & "].Number = [" & sPrefix & "].Number" & _
			" GROUP BY [" & sFullTable & "].Number, [" & sFullTable & "].Measurement")

			rs = oConnection.GetDataReaderEx(sSQL)

			While rs.Read
				nNumber = rs.GetValue(0)
				sMeasurement = rs.GetString(1)
				nNumParam2 = rs.GetValue(2)

				' Drops the part after the last dot, so "Sys.Gain" is checked as system "Sys".
				' Names not found in gcolAllSystems, such as formulas, are skipped.
				p = InStrRev(sMeasurement, ".") - 1
				If p > 0 Then
					sMeasurement = Left(sMeasurement, p)
				End If

				If gcolAllSystems.Contains(sMeasurement) Then
					' sError holds the system's ProgID here, before it is reused below for the log
					' message.
					sError = gcolAllSystems.Item(sMeasurement)
					oSystem = CVotingEngineLib.CreateSystemObject(sError)

					nNumParam1 = oSystem.NumParameters

					If nNumParam1 <> nNumParam2 AndAlso oSystem.Compiled Then
						bChangesMade = True
						sError = ZenveLor.modLocalize.TL("Mismatch between number of parameters (%1) in table, and in the system (%2). Re-adding parameters for: %3", nNumParam2, nNumParam1, sMeasurement)
						ZenveLor.modOTError.Log(sError)
						AddMeasurementParameters(oConnection, oSystem, nNumber, sUniqueID)
					End If
				End If
			End While

			rs.Close()
			rs = Nothing

			Return bChangesMade
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Replaces an input's rows in the _SystemParams table with one row for each current system
	''' parameter, holding its fixed value. Plot and string parameters are stored as 0.
	''' </summary>
	Private Sub AddMeasurementParameters(ByVal oConnection As VelnoMex.CADOConnection, ByVal oSystem As ZenveLor.CSystemBase, _
	ByVal nNumber As Integer, ByVal sUniqueID As String)
		Dim sSQL As String
		Dim p As Integer, nNumParam As Integer
		Dim afParamValues() As Single
		Dim asParams() As String

		sSQL = "DELETE FROM [" & sUniqueID & "_SystemParams]" & _
		" WHERE [Number] = " & nNumber
		oConnection.ExecuteNonQuery(sSQL)

		nNumParam = oSystem.NumParameters
		ReDim asParams(0 To nNumParam - 1), afParamValues(0 To nNumParam - 1)
		For p = 0 To nNumParam - 1
			asParams(p) = oSystem.ParameterName(p)
			If Not oSystem.ParameterType(p) = ZenveLor.enuParamType.enuParamTypePlot And Not oSystem.ParameterType(p) = ZenveLor.enuParamType.enuParamTypeString Then
				afParamValues(p) = oSystem.ParameterFixedValue(p)
			End If
		Next

		' Every parameter gets a row, the skipped types with 0, as InitInputs reads the rows by
		' position.
		For p = 0 To nNumParam - 1
			' Names are passed through SQLFixup and values through NumericToUS before they go into
			' the statement text, and Parameter holds the position p.
			sSQL = "INSERT INTO [" & sUniqueID & "_SystemParams] ([Number], [Parameter], [ParameterName], [Value])" & _
			" VALUES (" & CStr(nNumber) & ", " & CStr(p) & ", '" & VelnoMex.modDBUtils.SQLFixup(asParams(p)) & "', " _
			& VelnoMex.modDBUtils.NumericToUS(afParamValues(p)) & ")"
			oConnection.ExecuteNonQuery(sSQL)
		Next
	End Sub

	''' <summary>
	''' Loads both stop types from the ini, then picks the exit source in this order: an enabled
	''' next-pivot-point stop, an enabled N-bar stop, or, when bInitExits is set, the orders or
	''' trade plans block at the root or the first child of the saved voting tree. bTradePlan is set
	''' True only when a trade plans block is chosen. When nothing applies, oStops and oTradePlans
	''' are left as the caller passed them.
	''' </summary>
	Public Sub InitStops(ByVal oIni As VelnoMex.CIni, ByVal sPath As String, ByRef oTradePlans As CBlockTradePlans, ByRef oStops As CBlockStops, ByRef oStopNBar As ZenveLor.CStopBase, ByRef oStopNPP As ZenveLor.CStopBase, ByRef bTradePlan As Boolean, ByVal bInitExits As Boolean)
		'Choose Stop: NPP, N-Bar, or Strategy (only the last is saved)
		'	NPP: 
		'		Iterations Stop: Off
		'		Fixed Stop: N-Bar Low/High at stop (only the last is saved)
		'		Trailing and End Stop: Off
		'		Profit Target Stop: N-Bar Low/High at stop (only the last is saved)
		'	N-Bar:
		'		Iterations Stop: On/Off (only the last is saved)
		'		Fixed Stop: Off
		'		Trailing Stop: Off
		'		End Stop: Off
		'		Profit Target Stop: On
		'	Strategy Orders:
		'		Orders can only use either NPP and N-Bar exits.
		'		Option to use strategy percentage stops through notes - otherwise the N-Bar or NPP stops will be used

		Dim sNativeException As String = String.Empty
		Dim oVotingTree As CVotingTree

		Try
			oStopNBar = New VTStops110.CStops_NBar()
			LoadStop(oIni, oStopNBar)
			oStopNPP = New VTStops110.CStops_NextPivotPoint()
			LoadStop(oIni, oStopNPP)

			' Next-pivot-point wins when both stops are enabled, and an enabled stop means the
			' voting tree is never read.
			If oStopNPP.Enabled Then
				oStops = New CBlockStops
				oStops.AddStop(oStopNPP)
				bTradePlan = False
			ElseIf oStopNBar.Enabled Then
				oStops = New CBlockStops
				oStops.AddStop(oStopNBar)
				bTradePlan = False
			ElseIf bInitExits Then
				oVotingTree = New CVotingTree
				oVotingTree.Load(sPath, "_VotingTree", "")
				' The root block is tried first; after that, only the first entry of maoTree is
				' examined.
				If TypeOf oVotingTree.moBlock Is CBlockStops Then
					oStops = New CBlockStops
					oStops.UniqueID = oVotingTree.moBlock.UniqueID
					oStops.LoadSettings(sPath, Nothing, Nothing, "")
				ElseIf TypeOf oVotingTree.moBlock Is CBlockTradePlans Then
					oTradePlans = New CBlockTradePlans
					oTradePlans.UniqueID = oVotingTree.moBlock.UniqueID
					oTradePlans.LoadSettings(sPath, Nothing, Nothing, "")
					bTradePlan = True
				ElseIf Not oVotingTree.maoTree Is Nothing AndAlso oVotingTree.maoTree.Length <> 0 Then
					If TypeOf oVotingTree.maoTree(0).moBlock Is CBlockStops Then
						oStops = New CBlockStops
						oStops.UniqueID = oVotingTree.maoTree(0).moBlock.UniqueID
						oStops.LoadSettings(sPath, Nothing, Nothing, "")
					ElseIf TypeOf oVotingTree.maoTree(0).moBlock Is CBlockTradePlans Then
						oTradePlans = New CBlockTradePlans
						oTradePlans.UniqueID = oVotingTree.maoTree(0).moBlock.UniqueID
						oTradePlans.LoadSettings(sPath, Nothing, Nothing, "")
						bTradePlan = True
					Else	'default back to NBar
						MsgBox(ZenveLor.modLocalize.TL("Neither an Orders Block nor a Trade Plans Block was not found in the strategy flowchart. " & vbCrLf & "An N-Bar target will be used instead."), MsgBoxStyle.OkOnly, "AI Components")
						' The N-bar stop is enabled here so the fallback block has an active exit
						' even when its ini setting was off.
						oStops = New CBlockStops
						oStops.AddStop(oStopNBar)
						oStopNBar.Enabled = True
					End If
				End If
			End If
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Sub

	''' <summary>
	''' Reads a stop's settings from the ini section named after the stop. Enabled defaults to
	''' False; the other settings default to the stop's current or fixed values; Term is read only
	''' when the stop uses one. SaveStop writes the same keys.
	''' </summary>
	Private Sub LoadStop(ByVal oIni As VelnoMex.CIni, ByVal oStop As ZenveLor.CStopBase)
		oStop.Enabled = oIni.LoadData(oStop.Name, "Enabled", False)
		oStop.UseClosePrice = oIni.LoadData(oStop.Name, "UseClosePrice", oStop.UseClosePrice)
		oStop.Unit = oIni.LoadData(oStop.Name, "Unit", CInt(oStop.Unit))
		Dim n As Integer
		For n = 0 To oStop.NumParameters - 1
			oStop.ParameterValue(n) = oIni.LoadData(oStop.Name, "Param_" & n, oStop.ParameterFixedValue(n))
		Next
		If oStop.TermUsed Then
			oStop.Term = oIni.LoadData(oStop.Name, "Term", ZenveLor.enuTerm.enuTermNone)
		End If
	End Sub

	''' <summary>
	''' Writes the keys LoadStop reads. Param_0 to Param_n-1 hold the current parameter values, and
	''' Term is written only when the stop uses one.
	''' </summary>
	Public Sub SaveStop(ByVal oIni As VelnoMex.CIni, ByVal oStop As ZenveLor.CStopBase)
		Dim sNativeException As String = String.Empty

		Try
			oIni.SaveData(oStop.Name, "Enabled", oStop.Enabled)
			oIni.SaveData(oStop.Name, "UseClosePrice", oStop.UseClosePrice)
			oIni.SaveData(oStop.Name, "Unit", CInt(oStop.Unit))
			Dim n As Integer
			For n = 0 To oStop.NumParameters - 1
				oIni.SaveData(oStop.Name, "Param_" & n, oStop.ParameterValue(n))
			Next
			If oStop.TermUsed Then
				oIni.SaveData(oStop.Name, "Term", CInt(oStop.Term))
			End If
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Sub

	''' <summary>
	''' Builds a signal array with a single long or short signal at nRec and asks the trade plans
	''' block or the stops block for the resulting orders. It returns the first order and its length
	''' in bars, or False when no order is produced.
	''' </summary>
	Public Function GetTargetOrders(ByVal bLong As Boolean, ByVal nRec As Integer, ByVal oDP As ZenveLor.COTDPBase, _
	ByVal oSymbol As ZenveLor.INSSymbol, ByVal bTradePlan As Boolean, ByVal oTradePlans As CBlockTradePlans, ByVal oStops As CBlockStops, ByVal tSettings As ZenveLor.TypeAnalyzeSettings, _
	ByVal oResult As ZenveLor.CVotingResultBase, ByVal anLongScore() As Short, ByVal anShortScore() As Short, ByVal sUniqueID As String, ByVal sStrategyName As String, _
	ByRef nBarsInTrade As Integer, ByRef oOrder As ZenveLor.COrderStrategy) As Boolean
		Dim sNativeException As String = String.Empty

		Dim anSig() As Integer, aoTradePlans() As ZenveLor.COrderStrategy
		Dim eEntryType As ZenveLor.ITradePlan.enuEntryType

		Try
			ReDim anSig(0 To oDP.NumRec - 1)
			anSig(nRec) = IIf(bLong, ZenveLor.enuSignals.enuSignalsLong, ZenveLor.enuSignals.enuSignalsShort)
			eEntryType = IIf(bLong, ZenveLor.ITradePlan.enuEntryType.enuLongs, ZenveLor.ITradePlan.enuEntryType.enuShorts)
			If bTradePlan Then
				oTradePlans.GetStops(oDP, anSig, nRec, oSymbol, tSettings, sUniqueID, sStrategyName, eEntryType, aoTradePlans)
			Else
				oStops.GetStops(oDP, anSig, anLongScore, anShortScore, nRec, oSymbol, tSettings, oResult, aoTradePlans)
			End If
			If aoTradePlans Is Nothing OrElse aoTradePlans.Length = 0 Then
				Return False
			End If
			oOrder = aoTradePlans(0)
			' Example: entry record 120 and exit record 127 give 7 bars in trade.
			nBarsInTrade = aoTradePlans(0).nSigExitRec - aoTradePlans(0).nSigEntryRec
			Return True
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Divides the mean bar-to-bar close return over the nBarsInTrade bars after nRec by the ATR at
	''' nRec plus the root-mean-square deviation of those returns from the mean, and negates the
	''' result for shorts. When that denominator is not positive it returns Single.MaxValue or
	''' Single.MinValue by the mean's sign.
	''' </summary>
	Public Function SignalToNoiseRatio(ByVal bLong As Boolean, ByVal nRec As Integer, ByVal nBarsInTrade As Integer, ByVal oDP As ZenveLor.COTDPBase) As Single
		Dim sNativeException As String = String.Empty

		Dim n As Integer, fMedian As Single, fResult As Single

		Try
			'Calculate the signal
			'Median of the change in close since entry
			For n = nRec + 1 To nRec + nBarsInTrade
				' Reads records nRec through nRec + nBarsInTrade, so that whole range must exist
				' in oDP.
				fMedian += (oDP.Close(n) - oDP.Close(n - 1)) / oDP.Close(n - 1)
			Next
			If nBarsInTrade > 0 Then fMedian /= nBarsInTrade

			'Geometric average absolute deviation from fMedian
			For n = nRec + 1 To nRec + nBarsInTrade
				fResult += CSng(Math.Pow((oDP.Close(n) - oDP.Close(n - 1)) / oDP.Close(n - 1) - fMedian, 2))
			Next
			' Example: closes 100, 102, 101 give returns 0.02 and -0.0098 with mean 0.0051. Both
			' deviations are 0.0149, so the root mean square is 0.0149, and with an ATR of 1.5 the
			' long result is 0.0051 / 1.5149 ≈ 0.0034.
			fResult = CSng(Math.Pow(fResult / nBarsInTrade, 0.5))

			'Calculate the noise
			If oDP.ATR(nRec) + fResult <= 0 Then
				'no range - indicates new trend; set to high value
				Return CSng(IIf(fMedian > 0, Single.MaxValue, Single.MinValue))
			Else
				fResult = fMedian / (oDP.ATR(nRec) + fResult)
				If bLong Then
					Return fResult
				Else
					Return -fResult
				End If
			End If
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Divides fProfitPerTrade by one plus the summed per-bar excursion, so a larger total gives a
	''' smaller result for a positive profit. For a long, each bar adds the larger of the drop from
	''' the previous close to the low (as a fraction of that close) and the bar's range over its
	''' high, floored at 0. For a short, it uses (previous close minus high) over the previous close
	''' and the range over the low. Example: profit 10 and total 0.25 give 8.
	''' </summary>
	Public Function Excursion(ByVal bLong As Boolean, ByVal nRec As Integer, ByVal nBarsInTrade As Integer, ByVal fProfitPerTrade As Single, ByVal oDP As ZenveLor.COTDPBase) As Single
		Dim sNativeException As String = String.Empty

		Dim n As Integer, fTotal As Single

		Try
			For n = nRec + 1 To nRec + nBarsInTrade
				If bLong Then
					fTotal += Math.Max(Math.Max((oDP.Close(n - 1) - oDP.Low(n)) / oDP.Close(n - 1), (oDP.High(n) - oDP.Low(n)) / oDP.High(n)), 0)
				Else
					fTotal += Math.Max(Math.Max((oDP.Close(n - 1) - oDP.High(n)) / oDP.Close(n - 1), (oDP.High(n) - oDP.Low(n)) / oDP.Low(n)), 0)
				End If
			Next

			Excursion = fProfitPerTrade / (1 + fTotal)
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Divides the mean close-to-close return over the trade's bars by the mean ATR over the same
	''' bars, and negates the result for shorts. Zero bars leave both sums at 0 and return
	''' Single.MinValue. Example: mean return 0.004 and mean ATR 2 give 0.002 for a long and -0.002
	''' for a short.
	''' </summary>
	Public Function WildersRisk(ByVal bLong As Boolean, ByVal nRec As Integer, ByVal nBarsInTrade As Integer, ByVal oDP As ZenveLor.COTDPBase) As Single
		Dim sNativeException As String = String.Empty

		Dim n As Integer, fDenominator As Single, fGross As Single

		Try
			'Calculate the numerator
			'Median of the change in close since entry
			For n = nRec + 1 To nRec + nBarsInTrade
				fGross += (oDP.Close(n) - oDP.Close(n - 1)) / oDP.Close(n - 1)
			Next
			If nBarsInTrade > 0 Then fGross /= nBarsInTrade

			'Calculate the denominator
			For n = nRec + 1 To nRec + nBarsInTrade
				fDenominator += oDP.ATR(n)
			Next
			If nBarsInTrade > 0 Then fDenominator /= nBarsInTrade

			'Calculate fGross
			If fDenominator <= 0 Then
				'no range - indicates new trend; set to high value
				Return CSng(IIf(fGross > 0, Single.MaxValue, Single.MinValue))
			Else
				If bLong Then
					Return fGross / fDenominator
				Else
					Return -fGross / fDenominator
				End If
			End If
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Measures the highest high minus the lowest low over the bars after nRec, in ticks, using the
	''' data's tick size or fTickSize when the data has none. fHigh starts at 0 and fLow at the
	''' first bar's high, so the first bar sets both. Example: high 105.5, low 103 and tick 0.25
	''' give 10. Returns 0 when nRec is at or past the last record.
	''' </summary>
	Public Function Range(ByVal nRec As Integer, ByVal nBarsInTrade As Integer, ByVal oDP As ZenveLor.COTDPBase, ByVal fTickSize As Single) As Integer
		Dim sNativeException As String = String.Empty

		Dim n As Integer, fTickSize2 As Double, fHigh As Single, fLow As Single

		Try
			If nRec >= oDP.NumRec - 1 Then Return 0

			fLow = oDP.High(nRec + 1)
			For n = nRec + 1 To nRec + nBarsInTrade
				fHigh = Math.Max(oDP.High(n), fHigh)
				fLow = Math.Min(oDP.Low(n), fLow)
			Next
			fTickSize2 = IIf(oDP.TickSize <> 0, oDP.TickSize, fTickSize)
			Range = CInt((fHigh - fLow) / fTickSize2)
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Absolute distance in ticks from the open of the first bar after nRec to the close of the
	''' trade's last bar. Example: open 100, close 98.75 and tick 0.25 give 5. Returns 0 when nRec
	''' is at or past the last record.
	''' </summary>
	Public Function NetRange(ByVal nRec As Integer, ByVal nBarsInTrade As Integer, ByVal oDP As ZenveLor.COTDPBase, ByVal fTickSize As Single) As Integer
		Dim sNativeException As String = String.Empty

		Dim fTickSize2 As Double

		Try
			If nRec >= oDP.NumRec - 1 Then Return 0
			fTickSize2 = IIf(oDP.TickSize <> 0, oDP.TickSize, fTickSize)
			NetRange = CInt(Math.Abs(oDP.Open(nRec + 1) - oDP.Close(nRec + nBarsInTrade)) / fTickSize2)
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Counts how often the bar colour (close against open) flips across the trade, starting from
	''' the first bar after nRec. A bar with close equal to open continues the current colour,
	''' because the up test uses &gt;= after an up bar and &gt; after a down bar. Example: up, down,
	''' equal, up gives 2.
	''' </summary>
	Public Function RangeSignChanges(ByVal nRec As Integer, ByVal nBarsInTrade As Integer, ByVal oDP As ZenveLor.COTDPBase) As Integer
		Dim sNativeException As String = String.Empty

		Dim n As Integer, nResult As Integer, nLastSign As Boolean

		Try
			If nRec >= oDP.NumRec - 1 Then Return 0

			nLastSign = oDP.Close(nRec + 1) >= oDP.Open(nRec + 1)
			For n = nRec + 2 To nRec + nBarsInTrade
				If nLastSign = True Then
					nLastSign = oDP.Close(n) >= oDP.Open(n)
					If Not nLastSign Then nResult += 1
				Else
					nLastSign = oDP.Close(n) > oDP.Open(n)
					If nLastSign Then nResult += 1
				End If
			Next

			RangeSignChanges = nResult
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Same counting as RangeSignChanges, but the direction is each close against the previous
	''' close, starting with the first bar after nRec against nRec. An unchanged close continues the
	''' current direction. Example: closes 10, 11, 10, 10, 12 give 2.
	''' </summary>
	Public Function DirectionChanges(ByVal nRec As Integer, ByVal nBarsInTrade As Integer, ByVal oDP As ZenveLor.COTDPBase) As Integer
		Dim sNativeException As String = String.Empty

		Dim n As Integer, nResult As Integer, nLastSign As Boolean

		Try
			If nRec >= oDP.NumRec - 1 Then Return 0

			nLastSign = oDP.Close(nRec + 1) >= oDP.Close(nRec)
			For n = nRec + 2 To nRec + nBarsInTrade
				If nLastSign = True Then
					nLastSign = oDP.Close(n) >= oDP.Close(n - 1)
					If Not nLastSign Then nResult += 1
				Else
					nLastSign = oDP.Close(n) > oDP.Close(n - 1)
					If nLastSign Then nResult += 1
				End If
			Next

			DirectionChanges = nResult
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>Computes the (rescaled range) Hurst Exponent from a set of points
	''' Supports a lookback period in units of records before the current record.
	''' The lookback period will use only the most recent records.</summary>
	''' <param name="nRec">a number reflecting a records index within an array</param>
	''' <param name="nBarsInTrade">the number of bars that a trade has lasted</param>
	''' <param name="oDP">holds the arrays of price history data for a given symbol</param>
	''' <param name="fLookback">the number of records that make up the Lookback period</param>
	Public Function HurstExponent(ByVal nRec As Integer, ByVal nBarsInTrade As Integer, ByVal oDP As ZenveLor.COTDPBase, ByVal fLookback As Single) As Single
		' Rescales bar index and close over records nRec+1..nRec+fLookback to the unit square,
		' measures the length L of the resulting curve, and returns 1 - log(L)/log(2(N-1)) with N
		' the lookback. A negative lookback is replaced by the trade length, and any step that
		' fails returns 0.
		Dim sNativeException As String = String.Empty

		Dim fExponent As Single, fLength As Double
		Dim afY(), afNormX() As Single, afNormY() As Single, afX() As Single
		Dim nCount As Integer

		Try
			ReDim afX(0 To (oDP.NumRec - 1))

			If fLookback < 0 Then
				'Signal should go from (nRec - nBarsInTrade + 1) to (nRec + 1).
				fLookback = nBarsInTrade
			End If

			For nCount = 0 To oDP.NumRec - 1
				afX(nCount) = CSng(nCount)
			Next

			afY = oDP.ArrClose

			' Example: lookback 10 uses records nRec+1 through nRec+10. An end record past the
			' data makes NormalizeValues fail, and the result is 0.
			If Not NormalizeValues(afX, afY, nRec + 1, nRec + CInt(fLookback), afNormX, afNormY) Then Return 0
			If Not GetLength(afNormX, afNormY, fLength) Then Return 0
			If Not CalculateExponent(fLength, CInt(fLookback), fExponent) Then Return 0

			Return fExponent
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Copies StartRec..EndRec of both arrays into new arrays rescaled by min-max to 0..1, with the
	''' first point of the range seeding the minimum and maximum. It fails for a negative or
	''' reversed range, an end past the data, or arrays of different lengths. A flat series has
	''' range 0, and Single division then yields NaN rather than a failure. Example: x values 5 to 9
	''' become 0, 0.25, 0.5, 0.75, 1.
	''' </summary>
	Friend Function NormalizeValues(ByRef afXValues() As Single, ByRef afYValues() As Single, ByVal StartRec As Integer, ByVal EndRec As Integer, ByRef NormX() As Single, ByRef NormY() As Single) As Boolean

		Dim nSize As Integer
		Dim nCount As Integer
		Dim MaxX As Single, MinX As Single, RangeX As Single
		Dim MaxY As Single, MinY As Single, RangeY As Single

		If StartRec < 0 Then Return False
		If StartRec > EndRec Then Return False
		If EndRec > afXValues.Length - 1 Then Return False

		If afXValues.Length <> afYValues.Length Then Return False

		nSize = EndRec - StartRec + 1

		MaxX = afXValues(StartRec)
		MinX = afXValues(StartRec)
		MaxY = afYValues(StartRec)
		MinY = afYValues(StartRec)

		For nCount = StartRec + 1 To EndRec
			If afXValues(nCount) > MaxX Then MaxX = afXValues(nCount)
			If afXValues(nCount) < MinX Then MinX = afXValues(nCount)
			If afYValues(nCount) > MaxY Then MaxY = afYValues(nCount)
			If afYValues(nCount) < MinY Then MinY = afYValues(nCount)
		Next

		ReDim NormX(0 To (nSize - 1))
		ReDim NormY(0 To (nSize - 1))

		RangeX = MaxX - MinX
		RangeY = MaxY - MinY

		For nCount = 0 To nSize - 1
			NormX(nCount) = CSng((afXValues(StartRec + nCount) - MinX) / RangeX)
			NormY(nCount) = CSng((afYValues(StartRec + nCount) - MinY) / RangeY)
		Next

		Return True
	End Function

	''' <summary>
	''' Sums the straight-line distances between consecutive points, giving the length of the
	''' normalized curve. Needs at least two points. Example: (0,0), (0.5,1), (1,0) give 2 × √1.25 ≈
	''' 2.236.
	''' </summary>
	Friend Function GetLength(ByRef NormX() As Single, ByRef NormY() As Single, ByRef fLength As Double) As Boolean
		Dim nSize As Integer
		Dim nCount As Integer

		nSize = NormX.Length

		If NormX.Length <> NormY.Length Then Return False
		If NormX.Length < 2 Then Return False

		fLength = 0

		For nCount = 0 To nSize - 2
			fLength = fLength + Math.Sqrt(((NormX(nCount) - NormX(nCount + 1)) ^ 2) + ((NormY(nCount) - NormY(nCount + 1)) ^ 2))
		Next

		Return True

	End Function

	Friend Function CalculateExponent(ByVal fLength As Double, ByVal nCount As Integer, ByRef fExponent As Single) As Boolean
		' A zero length has no logarithm, and a count of 1 would make the divisor log(0). Example:
		' L 2.236 over 3 points gives ln 2.236 / ln 4 ≈ 0.805 / 1.386 ≈ 0.58, so the exponent is
		' about 0.42.
		If fLength <= 0 Then Return False
		If nCount <= 1 Then Return False

		'Hurst exponent is taken as 1 - Slope where slope = log(L)/log(2*(N-1))

		'Log(2*(N-1))
		Dim Log2N As Double = Math.Log(2 * (nCount - 1))

		'Log(L)
		Dim LogL As Double = (Math.Log(fLength))

		'Slope
		Dim fSlope As Double = LogL / Log2N

		'HEx
		fExponent = CSng(1 - fSlope)

		Return True

	End Function


	''' <summary>
	''' Evaluates the saved TargetLong or TargetShort float script over all of oDP and returns its
	''' value at the exit record nRec + nBarsInTrade. Exit Function returns 0 when that record lies
	''' past the series.
	''' </summary>
	Public Function VBATarget(ByVal bLong As Boolean, ByVal nRec As Integer, ByVal nBarsInTrade As Integer, ByVal oDP As ZenveLor.COTDPBase, ByVal sVBAPath As String) As Single
		Dim sNativeException As String = String.Empty

		Dim oVBAFunc As VTVBA110.CVBAFuncFloat, afTargets() As Single
		Dim oIndicators As ZenveLor.CIndicatorLibBase, bOK As Boolean

		Try
			oIndicators = New VTIndi110.CIndicatorLib
			oVBAFunc = New VTVBA110.CVBAFuncFloat(sVBAPath & "Target" & CStr(IIf(bLong, "Long", "Short")))
			bOK = oVBAFunc.GetFloatData(oDP, oIndicators, afTargets)
			oVBAFunc.Dispose()
			If nRec + nBarsInTrade > afTargets.Length - 1 Then Exit Function
			Return afTargets(nRec + nBarsInTrade)
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Function

	''' <summary>
	''' Converts an AI component stored as separate measurement, parameter and chromosome or input
	''' tables into one input table, _GAGenes or _NNInputs. Each indicator input gets a formula text
	''' built from up to three indicators: a value, an optional operator with a second value, and an
	''' optional divisor. System inputs also get their parameters in _SystemParams. The target
	''' tables are emptied first and the old tables are dropped at the end.
	''' </summary>
	Public Sub ConvertToOT2006(ByVal oConn As VelnoMex.CADOConnection, ByVal sUniqueID As String, ByVal bGA As Boolean, ByVal sPath As String)
		Dim sNativeException As String = String.Empty

		Dim nInput As Integer, nBarsAgo1 As Integer, nBarsAgo2 As Integer, nMeasurementIndex As Integer
		Dim nCount As Integer, nType As VelnoMex.modAITypes.enuAISignalType, nNewType As VelnoMex.modAITypes.enuAIMeasurementType
		Dim nTimeframe As Integer, nTolerance As Integer, nPeriod As Integer
		Dim nGAIterationsLong As Integer, nGAIterationsShort As Integer
		Dim bHasEnum1 As Boolean, bHasEnum2 As Boolean, bHasEnum3 As Boolean
		Dim bUseAll1 As Boolean, bUseAll2 As Boolean, bUseAll3 As Boolean
		Dim bUseAllMeas1 As Boolean, bUseAllMeas2 As Boolean, bUseAllMeas3 As Boolean
		Dim bIsIndicator As Boolean, bIsSystem As Boolean, bHasFormula As Boolean, bHasNormalization As Boolean
		Dim bForceAddFormula As Boolean, bChangeFormula1 As Boolean, bChangeFormula2 As Boolean, bChangeFormula3 As Boolean
		Dim aoEnumList1() As String, aoEnumList2() As String, aoEnumList3() As String
		Dim anEnumIndex1() As Integer, anEnumIndex2() As Integer, anEnumIndex3() As Integer
		Dim aoArrayIndex1() As Integer, aoArrayIndex2() As Integer, aoArrayIndex3() As Integer
		Dim afParameters() As Single, afParameters1() As Single
		Dim afParameters2() As Single = Nothing
		Dim afParameters3() As Single = Nothing
		Dim sName As String = Nothing, sSymbol As String = Nothing
		Dim sMeasurement1 As String, sMeasurement2 As String, sMeasurement3 As String
		Dim sOperator As String = Nothing, sProgID As String, sMeasurementType As String, sMeasurementName As String
		Dim sShortName1 As String, sShortName2 As String = Nothing, sShortName3 As String = Nothing
		Dim sShortMeasurement1 As String, sShortMeasurement2 As String = Nothing, sShortMeasurement3 As String = Nothing
		Dim sSQL As String
		Dim oIndicator1 As ZenveLor.CIndicatorBase
		Dim oIndicator2 As ZenveLor.CIndicatorBase = Nothing
		Dim oIndicator3 As ZenveLor.CIndicatorBase = Nothing
		Dim oSystem As ZenveLor.CSystemBase
		Dim oBB As VTVBA110.CFormulaBuildingBlocksMgr
		Dim dt As DataTable = Nothing, dt2 As DataTable = Nothing, dt3 As DataTable = Nothing, oDS As DataSet = Nothing, dvParam As DataView = Nothing

		Try
			' The inner Try only ensures the tables and the view are disposed; errors still reach
			' the outer Catch that logs them.
			Try

				'get the updated data tables
				If Not oConn.TableExists(sUniqueID & "_Measurements") Then Exit Sub
				dt = oConn.GetDataTable("SELECT * FROM [" & sUniqueID & "_Measurements] ORDER BY Name ASC", sUniqueID & "_Measurements")
				If Not oConn.TableExists(sUniqueID & "_Parameters") Then Exit Sub
				dt2 = oConn.GetDataTable("SELECT * FROM [" & sUniqueID & "_Parameters] ORDER BY Name ASC, Parameter ASC", sUniqueID & "_Parameters")
				If Not oConn.TableExists(sUniqueID & CStr(IIf(bGA, "_Chromosome", "_Inputs"))) Then Exit Sub
				dt3 = oConn.GetDataTable("SELECT * FROM [" & sUniqueID & CStr(IIf(bGA, "_Chromosome] ", "_Inputs] ")) & "ORDER BY Number ASC", sUniqueID & CStr(IIf(bGA, "_Chromosome", "_Inputs")))
				If oConn.TableExists(sUniqueID & "_SystemParams") Then
					' Existing target rows are deleted so the conversion rebuilds those tables
					' completely.
					oConn.ExecuteNonQuery("DELETE FROM [" & sUniqueID & "_SystemParams]")
				End If
				If oConn.TableExists(sUniqueID & CStr(IIf(bGA, "_GAGenes", "_NNInputs"))) Then
					oConn.ExecuteNonQuery("DELETE FROM [" & sUniqueID & CStr(IIf(bGA, "_GAGenes]", "_NNInputs]")))
				End If

				'combine them
				oDS = VelnoMex.CADOConnection.ConnectTables("Parameters", dt, "Name", dt2, "Name")

				'get the number of iterations if a GA
				If bGA Then
					' Each iteration count is read only when its info table exists; otherwise it
					' stays 0.
					Dim oGA As New VTGeneticAlgorithmSolver110.CGeneticAlgorithm
					oGA.Name = sUniqueID
					oGA.Path = sPath
					sSQL = sUniqueID & "_Info-L"
					If oConn.TableExists(sSQL) Then
						oGA.GetNoOfIterations(True, Date.MinValue, nGAIterationsLong)
					Else
						nGAIterationsLong = 0
					End If
					sSQL = sUniqueID & "_Info-S"
					If oConn.TableExists(sSQL) Then
						oGA.GetNoOfIterations(True, Date.MinValue, nGAIterationsShort)
					Else
						nGAIterationsShort = 0
					End If
				End If

				oBB = VTVBA110.CFormulaBuildingBlocksMgr.GetInstance

				' nCount is the new input number. It advances once per undeleted row and once more
				' for each extra short row, so new numbers need not match the old row positions.
				For nInput = 0 To dt3.Rows.Count - 1
					'start
					bChangeFormula1 = False : bChangeFormula2 = False : bChangeFormula3 = False : bForceAddFormula = False
					bHasEnum1 = False : aoEnumList1 = Nothing : anEnumIndex1 = Nothing : bUseAll1 = False : bUseAllMeas1 = False : aoArrayIndex1 = Nothing
					bHasEnum2 = False : aoEnumList2 = Nothing : anEnumIndex2 = Nothing : bUseAll2 = False : bUseAllMeas2 = False : aoArrayIndex2 = Nothing
					bHasEnum3 = False : aoEnumList3 = Nothing : anEnumIndex3 = Nothing : bUseAll3 = False : bUseAllMeas3 = False : aoArrayIndex3 = Nothing

					If dt3.Rows(nInput).RowState <> DataRowState.Deleted Then
						nCount += 1
						sMeasurement1 = CStr(dt3.Rows(nInput)("Measurement1"))
						' FindMeasurementType sets nMeasurementIndex to the matching measurement
						' row, and the input's symbol and timeframe are read from that row.
						sMeasurementType = FindMeasurementType(dt, sMeasurement1, nMeasurementIndex)

						sSymbol = CStr(dt.Rows(nMeasurementIndex)("Symbol"))
						nTimeframe = dt.Rows(nMeasurementIndex)("Timeframe")

						bIsIndicator = gcolAllIndicators.Contains(sMeasurementType)
						bIsSystem = gcolAllSystems.Contains(sMeasurementType)
						' Indicators get a display formula. Systems instead store the system's
						' short name and copy their parameters into _SystemParams.
						If bIsIndicator Then
							sProgID = gcolAllIndicators.Item(sMeasurementType)
							If oBB.IsIgnoreClassNames(sProgID) Then
								' Exit Sub stops the whole conversion at this input, before any
								' old table is dropped. The Finally block still disposes the
								' tables.
								Exit Sub
							End If
							afParameters1 = GetParameterArray(dt2, sMeasurement1)
							oIndicator1 = CVotingEngineLib.CreateIndicatorObject(sProgID)
							If afParameters1.Length <> oIndicator1.NumParameters Then
								'Occurs with oscillators, which originally had less parameters
								afParameters1 = LoadDefaultParameters(oIndicator1)
							End If

							bHasEnum1 = oBB.HasEnumerationField(sProgID, afParameters1, aoEnumList1, anEnumIndex1)

							' The name is looked up once with True, kept as sShortName1, and once
							' with False, kept as sShortMeasurement1. A difference between the two
							' later splits the input into long and short rows.
							sShortName1 = oBB.GetShortNameFromClassName(sProgID, afParameters1, bUseAll1, True)
							sShortMeasurement1 = oBB.GetShortNameFromClassName(sProgID, afParameters1, bUseAllMeas1, False)

							' The name text is the building-block short name, a name found through
							' an enumeration, or the indicator's own ShortName, followed by the
							' parameter list unless bUseAll1 is set. Example: a name "SMA" with
							' parameters 14 and 2 gives "SMA (14, 2) ".
							If sShortName1.Length = 0 Then
								If oBB.GetShortNameByEnum(sProgID, True, afParameters1, aoArrayIndex1, sShortName1) Then
									sName = sShortName1 & GetParameters(afParameters1, bHasEnum1, aoEnumList1, anEnumIndex1, aoArrayIndex1, IsIndicator(sShortName1))
									oBB.GetShortNameByEnum(sProgID, False, afParameters1, aoArrayIndex1, sShortMeasurement1)
								Else
									sName = oIndicator1.ShortName & GetParameters(afParameters1, bHasEnum1, aoEnumList1, anEnumIndex1, Nothing, IsIndicator(oIndicator1.ShortName))
								End If
							Else
								sName = sShortName1
								If Not bUseAll1 Then sName &= GetParameters(afParameters1, bHasEnum1, aoEnumList1, anEnumIndex1, Nothing, IsIndicator(sShortName1))
							End If

							bChangeFormula1 = (sShortName1 <> sShortMeasurement1)

							nBarsAgo1 = dt3.Rows(nInput)("NumBarsAgo1")
							' A non-zero bars-ago count is appended in brackets, for example
							' "[3]".
							If nBarsAgo1 <> 0 Then sName &= "[" & CStr(nBarsAgo1) & "]"

							' A single indicator is continuous; a second operand compared with >
							' or < makes the input binary.
							nNewType = VelnoMex.modAITypes.enuAIMeasurementType.enuContinuous

							bHasFormula = (CStr(dt3.Rows(nInput)("Measurement2")).Length > 0)
							If bHasFormula Then
								sMeasurement2 = CStr(dt3.Rows(nInput)("Measurement2"))
								sMeasurementType = FindMeasurementType(dt, sMeasurement2, nMeasurementIndex)
								sProgID = gcolAllIndicators.Item(sMeasurementType)
								afParameters2 = GetParameterArray(dt2, sMeasurement2)
								oIndicator2 = CVotingEngineLib.CreateIndicatorObject(sProgID)
								If afParameters2.Length <> oIndicator2.NumParameters Then
									'Occurs with oscillators, which originally had less parameters
									afParameters2 = LoadDefaultParameters(oIndicator2)
								End If

								bHasEnum2 = oBB.HasEnumerationField(sProgID, afParameters2, aoEnumList2, anEnumIndex2)

								sShortName2 = oBB.GetShortNameFromClassName(sProgID, afParameters2, bUseAll2, True)
								sShortMeasurement2 = oBB.GetShortNameFromClassName(sProgID, afParameters2, bUseAllMeas2, False)

								sOperator = CStr(dt3.Rows(nInput)("Operator"))
								' The operator is placed between the two indicator texts with a
								' space on each side.
								sName &= " " & sOperator & " "
								If sShortName2.Length = 0 Then
									If oBB.GetShortNameByEnum(sProgID, True, afParameters2, aoArrayIndex2, sShortName2) Then
										sName &= sShortName2 & GetParameters(afParameters2, bHasEnum2, aoEnumList2, anEnumIndex2, aoArrayIndex2, IsIndicator(sShortName2))
										oBB.GetShortNameByEnum(sProgID, False, afParameters2, aoArrayIndex2, sShortMeasurement2)
									Else
										sName &= oIndicator2.ShortName & GetParameters(afParameters2, bHasEnum2, aoEnumList2, anEnumIndex2, Nothing, IsIndicator(oIndicator2.ShortName))
									End If
								Else
									sName &= sShortName2
									If Not bUseAll2 Then sName &= GetParameters(afParameters2, bHasEnum2, aoEnumList2, anEnumIndex2, Nothing, IsIndicator(sName))
								End If

								bChangeFormula2 = (sShortName2 <> sShortMeasurement2)

								nBarsAgo2 = dt3.Rows(nInput)("NumBarsAgo2")
								If nBarsAgo2 <> 0 Then sName &= "[" & CStr(nBarsAgo2) & "]"

								If sOperator = ">" Or sOperator = "<" Then
									nNewType = VelnoMex.modAITypes.enuAIMeasurementType.enuBinary
								End If
							End If

							bHasNormalization = (CStr(dt3.Rows(nInput)("Normalization")).Length > 0)
							If bHasNormalization Then
								sMeasurement3 = CStr(dt3.Rows(nInput)("Normalization"))
								sMeasurementType = FindMeasurementType(dt, sMeasurement3, nMeasurementIndex)
								sProgID = gcolAllIndicators.Item(sMeasurementType)
								afParameters3 = GetParameterArray(dt2, sMeasurement3)
								oIndicator3 = CVotingEngineLib.CreateIndicatorObject(sProgID)
								If afParameters3.Length <> oIndicator3.NumParameters Then
									'Occurs with oscillators, which originally had less parameters
									afParameters3 = LoadDefaultParameters(oIndicator3)
								End If

								bHasEnum3 = oBB.HasEnumerationField(sProgID, afParameters3, aoEnumList3, anEnumIndex3)

								sShortName3 = oBB.GetShortNameFromClassName(sProgID, afParameters3, bUseAll3, True)
								sShortMeasurement3 = oBB.GetShortNameFromClassName(sProgID, afParameters3, bUseAllMeas3, False)

								' With a normalizer, the formula built so far is wrapped in
								' parentheses and divided by it, for example "(A > B) / C".
								sName = "(" & sName & ") / "
								If sShortName3.Length = 0 Then
									If oBB.GetShortNameByEnum(sProgID, True, afParameters3, aoArrayIndex3, sShortName3) Then
										sName &= sShortName3 & GetParameters(afParameters3, bHasEnum3, aoEnumList3, anEnumIndex3, aoArrayIndex3, IsIndicator(sShortName3))
										oBB.GetShortNameByEnum(sProgID, False, afParameters3, aoArrayIndex3, sShortMeasurement3)
									Else
										sName &= oIndicator3.ShortName & GetParameters(afParameters3, bHasEnum3, aoEnumList3, anEnumIndex3, Nothing, IsIndicator(oIndicator3.ShortName))
									End If
								Else
									sName &= sShortName3
									If Not bUseAll3 Then sName &= GetParameters(afParameters3, bHasEnum3, aoEnumList3, anEnumIndex3, Nothing, IsIndicator(sShortName3))
								End If

								bChangeFormula3 = (sShortName3 <> sShortMeasurement3)
							End If

							' Indicator inputs always get tolerance -1, the value InitInputs
							' treats as a formula input.
							nTolerance = -1
							bForceAddFormula = bChangeFormula1 Or bChangeFormula2 Or bChangeFormula3
							' When any short name differs from its measurement name, the input is
							' stored twice: first as a long-only row using the short names, then
							' under the next number as a short-only row using the measurement
							' names. The single row below is then skipped.
							If bForceAddFormula Then
								nType = VelnoMex.modAITypes.enuAISignalType.enuLong 'long setup
								sName = CStr(IIf(bChangeFormula1, sShortName1, oIndicator1.ShortName))
								sName &= CStr(IIf(bUseAll1, "", GetParameters(afParameters1, bHasEnum1, aoEnumList1, anEnumIndex1, aoArrayIndex1, IsIndicator(sName)))) & _
								CStr(IIf(nBarsAgo1 <> 0, "[" & CStr(nBarsAgo1) & "]", ""))
								If bHasFormula Then
									sName = sName & " " & sOperator & " " & CStr(IIf(bChangeFormula2, sShortName2, oIndicator2.ShortName)) & _
									CStr(IIf(bUseAll2, "", GetParameters(afParameters2, bHasEnum2, aoEnumList2, anEnumIndex2, aoArrayIndex2, IsIndicator(CStr(IIf(bChangeFormula2, sShortName2, oIndicator2.ShortName)))))) & _
									CStr(IIf(nBarsAgo2 <> 0, "[" & CStr(nBarsAgo2) & "]", ""))
								End If
								If bHasNormalization Then
									sName = "(" & sName & ") / " & CStr(IIf(bChangeFormula3, sShortName3, oIndicator3.ShortName)) & _
									CStr(IIf(bUseAll3, "", GetParameters(afParameters3, bHasEnum3, aoEnumList3, anEnumIndex3, aoArrayIndex3, IsIndicator(CStr(IIf(bChangeFormula3, sShortName3, oIndicator3.ShortName))))))
								End If
								' Genetic algorithm rows also get both disable flags set False,
								' IterationsLong set to the count read earlier, and
								' IterationsShort set to 0.
								sSQL = "INSERT INTO [" & sUniqueID & CStr(IIf(bGA, "_GAGenes", "_NNInputs")) & "] ([Number], [Measurement], [Symbol], [Tolerance], [Signal], [Type]" & _
								CStr(IIf(bGA, ", [DisabledLong], [DisabledShort], [IterationsLong], [IterationsShort]", "")) & ") VALUES (" & _
								CStr(nCount) & ", '" & VelnoMex.modDBUtils.SQLFixup(sName) & "', '" & VelnoMex.modDBUtils.SQLFixup(sSymbol) & "', " & CStr(nTolerance) & ", " & CStr(nType) & ", " _
								& CStr(nNewType) & CStr(IIf(bGA, ", False, False, " & CStr(nGAIterationsLong) & ", " & CStr(0), "")) & ")"
								oConn.ExecuteNonQuery(sSQL)

								'Add Short measurement
								nCount += 1
								nType = VelnoMex.modAITypes.enuAISignalType.enuShort 'short setup
								sName = CStr(IIf(bChangeFormula1, sShortMeasurement1, oIndicator1.ShortName))
								sName &= CStr(IIf(bUseAllMeas1, "", GetParameters(afParameters1, bHasEnum1, aoEnumList1, anEnumIndex1, aoArrayIndex1, IsIndicator(sName)))) & _
								CStr(IIf(nBarsAgo1 <> 0, "[" & CStr(nBarsAgo1) & "]", ""))
								If bHasFormula Then
									sName = sName & " " & sOperator & " " & CStr(IIf(bChangeFormula2, sShortMeasurement2, oIndicator2.ShortName)) & _
									CStr(IIf(bUseAllMeas2, "", GetParameters(afParameters2, bHasEnum2, aoEnumList2, anEnumIndex2, aoArrayIndex2, IsIndicator(CStr(IIf(bChangeFormula2, sShortMeasurement2, oIndicator2.ShortName)))))) & _
									CStr(IIf(nBarsAgo2 <> 0, "[" & CStr(nBarsAgo2) & "]", ""))
								End If
								If bHasNormalization Then
									sName = "(" & sName & ") / " & CStr(IIf(bChangeFormula3, sShortMeasurement3, oIndicator3.ShortName)) & _
									CStr(IIf(bUseAllMeas3, "", GetParameters(afParameters3, bHasEnum3, aoEnumList3, anEnumIndex3, aoArrayIndex3, IsIndicator(CStr(IIf(bChangeFormula3, sShortMeasurement3, oIndicator3.ShortName))))))
								End If
								sSQL = "INSERT INTO [" & sUniqueID & CStr(IIf(bGA, "_GAGenes", "_NNInputs")) & "] ([Number], [Measurement], [Symbol], [Tolerance], [Signal], [Type]" & _
								CStr(IIf(bGA, ", [DisabledLong], [DisabledShort], [IterationsLong], [IterationsShort]", "")) & ") VALUES (" & _
								CStr(nCount) & ", '" & VelnoMex.modDBUtils.SQLFixup(sName) & "', '" & VelnoMex.modDBUtils.SQLFixup(sSymbol) & "', " & CStr(nTolerance) & ", " & CStr(nType) & ", " _
								& CStr(nNewType) & CStr(IIf(bGA, ", False, False, " & CStr(nGAIterationsLong) & ", " & CStr(0), "")) & ")"
								oConn.ExecuteNonQuery(sSQL)
							End If

						ElseIf bIsSystem Then
							sProgID = gcolAllSystems.Item(sMeasurementType)
							oSystem = CVotingEngineLib.CreateSystemObject(sProgID)
							sName = oSystem.ShortName

							' A system measurement name such as "Sys.Gain" adds the part after the
							' dot to the system's short name and is typed trinary; a bare system
							' name is continuous.
							nPeriod = InStrRev(sMeasurement1, ".") - 1
							sMeasurementName = sMeasurement1
							If nPeriod > 0 Then
								sName = sName & "." & Right(sMeasurement1, sMeasurement1.Length - nPeriod - 1)
								sMeasurementName = Left(sMeasurement1, nPeriod)

								nNewType = VelnoMex.modAITypes.enuAIMeasurementType.enuTrinary 'series ->index
							Else
								nNewType = VelnoMex.modAITypes.enuAIMeasurementType.enuContinuous
							End If

							' For system inputs, the old bars-ago column becomes the tolerance.
							nTolerance = dt3.Rows(nInput)("NumBarsAgo1")

							If oSystem.NumParameters > 0 Then
								' Stored parameter values are used only when their count matches
								' the system's parameter count; otherwise the system's current
								' values are taken.
								dvParam = New DataView(dt2, "Name='" & VelnoMex.modDBUtils.SQLFixup(sMeasurementName) & "'", "Parameter ASC", DataViewRowState.CurrentRows)
								If dvParam.Count <> oSystem.NumParameters Then 'may have recently added new parameter
									afParameters = LoadDefaultParameters(oSystem)
								Else
									ReDim afParameters(0 To oSystem.NumParameters - 1)
									For nMeasurementIndex = 0 To oSystem.NumParameters - 1
										afParameters(nMeasurementIndex) = CSng(dvParam(nMeasurementIndex)("Value"))
									Next
								End If

								For nMeasurementIndex = 0 To oSystem.NumParameters - 1
									sSQL = "INSERT INTO [" & sUniqueID & "_SystemParams] ([Number], [Parameter], [ParameterName], [Value]) VALUES ("
									sSQL &= CStr(nCount) & ", " & CStr(nMeasurementIndex) & ", '" & VelnoMex.modDBUtils.SQLFixup(oSystem.ParameterName(nMeasurementIndex)) & "', " & VelnoMex.modDBUtils.NumericToUS(afParameters(nMeasurementIndex))
									sSQL &= ")"
									oConn.ExecuteNonQuery(sSQL)
								Next
							End If
						End If
					End If

					' Each undeleted input that was not split gets one row usable on both sides,
					' with the name, type and tolerance worked out above.
					If Not bForceAddFormula Then
						nType = VelnoMex.modAITypes.enuAISignalType.enuBoth
						sSQL = "INSERT INTO [" & sUniqueID & CStr(IIf(bGA, "_GAGenes", "_NNInputs")) & "] ([Number], [Measurement], [Symbol], [Tolerance], [Signal], [Type]" & _
						CStr(IIf(bGA, ", [DisabledLong], [DisabledShort], [IterationsLong], [IterationsShort]", "")) & ") VALUES (" & _
						CStr(nCount) & ", '" & VelnoMex.modDBUtils.SQLFixup(sName) & "', '" & VelnoMex.modDBUtils.SQLFixup(sSymbol) & "', " & CStr(nTolerance) & ", " & CStr(nType) & ", " _
						& CStr(nNewType) & CStr(IIf(bGA, ", False, False, " & CStr(nGAIterationsLong) & ", " & CStr(0), "")) & ")"
						oConn.ExecuteNonQuery(sSQL)
					End If
				Next


				' The old tables are dropped only after every input has been written.
				oConn.ExecuteNonQuery("DROP TABLE [" & sUniqueID & "_Measurements]")
				oConn.ExecuteNonQuery("DROP TABLE [" & sUniqueID & "_Parameters]")
				oConn.ExecuteNonQuery("DROP TABLE [" & sUniqueID & CStr(IIf(bGA, "_Chromosome]", "_Inputs]")))

			Finally
				' Disposal runs on every way out of the inner Try, including the early Exit Sub
				' calls.
				If Not dt3 Is Nothing Then dt3.Dispose()
				If Not dt Is Nothing Then dt.Dispose()
				If Not dt2 Is Nothing Then dt2.Dispose()
				If Not dvParam Is Nothing Then dvParam.Dispose()
				If Not oDS Is Nothing Then oDS.Dispose()
			End Try
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Sub

	''' <summary>
	''' Snapshot of the indicator's current parameter values, used when the stored parameters do not
	''' match its parameter count.
	''' </summary>
	Private Function LoadDefaultParameters(ByVal oIndicator As ZenveLor.CIndicatorBase) As Single()
		Dim afParameters(0 To oIndicator.NumParameters - 1) As Single, p As Integer

		For p = 0 To oIndicator.NumParameters - 1
			afParameters(p) = oIndicator.ParameterValue(p)
		Next

		Return afParameters
	End Function

	''' <summary>
	''' Same as the indicator overload, taking the system's current parameter values.
	''' </summary>
	Private Function LoadDefaultParameters(ByVal oSystem As ZenveLor.CSystemBase) As Single()
		Dim afParameters(0 To oSystem.NumParameters - 1) As Single, p As Integer

		For p = 0 To oSystem.NumParameters - 1
			afParameters(p) = oSystem.ParameterValue(p)
		Next

		Return afParameters
	End Function

	Private Function IsIndicator(ByVal sInput As String) As Boolean
		Return StrComp(sInput, "OPEN", CompareMethod.Text) <> 0 Or StrComp(sInput, "CLOSE", CompareMethod.Text) <> 0 Or StrComp(sInput, "HIGH", CompareMethod.Text) <> 0 _
		Or StrComp(sInput, "LOW", CompareMethod.Text) <> 0 Or StrComp(sInput, "VOLUME", CompareMethod.Text) <> 0
	End Function

	''' <summary>
	''' Formats parameters as " (a, b) ". Positions listed in anRemovedIndex are skipped, and
	''' positions listed in anIndexEnum are replaced by the matching asEnum text when bEnum is set.
	''' An empty list gives "" unless bForceParenthesis is set, which gives " () ". Example: values
	''' 14, 1, 3 with position 1 removed give " (14, 3) ".
	''' </summary>
	Private Function GetParameters(ByVal afParams() As Single, ByVal bEnum As Boolean, ByVal asEnum() As String, ByVal anIndexEnum() As Integer, ByVal anRemovedIndex As Integer(), ByVal bForceParenthesis As Boolean) As String
		Dim bExclude As Boolean, bIncludeRemovedIndex As Boolean, n As Integer, nn As Integer, sParam As String = ""

		bIncludeRemovedIndex = Not anRemovedIndex Is Nothing
		For nn = 0 To afParams.Length - 1
			bExclude = False
			If bIncludeRemovedIndex Then
				For n = 0 To anRemovedIndex.Length - 1
					If anRemovedIndex(n) = nn Then
						bExclude = True
						Exit For
					End If
				Next
			End If
			If Not bExclude Then
				' CStr formats with the current culture, so any decimal separator in the formula
				' text follows the machine's settings.
				Dim s As String = CStr(afParams(nn))
				If bEnum Then
					For n = 0 To anIndexEnum.Length - 1
						If anIndexEnum(n) = nn Then
							s = asEnum(n)
							Exit For
						End If
					Next
				End If
				sParam &= s & ", "
			End If
		Next
		' Removes the trailing ", " left after the last value.
		If sParam.Length > 2 Then sParam = sParam.Substring(0, sParam.Length - 2)
		If sParam.Length > 0 OrElse bForceParenthesis Then sParam = " (" & sParam & ") "
		Return sParam
	End Function

	''' <summary>
	''' Returns the values of sName's parameter rows, ordered by the Parameter column. A name with
	''' no rows gives an empty array.
	''' </summary>
	Private Function GetParameterArray(ByVal dtParameters As DataTable, ByVal sName As String) As Single()
		Dim dvParam As New DataView(dtParameters, "Name='" & VelnoMex.modDBUtils.SQLFixup(sName) & "'", "Parameter ASC", DataViewRowState.CurrentRows)
		Dim afParameters(0 To dvParam.Count - 1) As Single, n As Integer

		For n = 0 To dvParam.Count - 1
			afParameters(n) = dvParam(n)("Value")
		Next

		Return afParameters
	End Function

	''' <summary>
	''' Adds the Timeframe and Dynamic columns to an input table that lacks them. Existing rows get
	''' Timeframe 0, which GetDPsSymbolAndTimeframe treats as the data's own period, and Dynamic
	''' True.
	''' </summary>
	Public Sub ConvertTo2011R3G(ByVal oConn As VelnoMex.CADOConnection, ByVal sTable As String)
		Dim sNativeException As String = String.Empty

		Try
			If oConn.TableExists(sTable) Then
				If Not oConn.FieldExists(sTable, "Timeframe") Then
					' Each column is added NOT NULL, then the UPDATE fills every existing row. The
					' two columns are checked separately, so a table missing only one gets only
					' that one.
					oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [Timeframe] INT NOT NULL")
					oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [Timeframe] = 0")
				End If
				If Not oConn.FieldExists(sTable, "Dynamic") Then
					oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [Dynamic] BIT NOT NULL")
					oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [Dynamic] = True")
				End If
			End If
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Sub

	''' <summary>
	''' When missing, adds long and short target date columns to the _Data table, filled from each
	''' row's Date, and a Uniqueness column set to 100 in each rules table.
	''' </summary>
	Public Sub ConvertTo2016R3G(ByVal oConn As VelnoMex.CADOConnection, ByVal sUniqueID As String)
		Dim sNativeException As String = String.Empty
		Dim sTable As String

		Try
			sTable = sUniqueID & "_Data"
			If oConn.TableExists(sTable) Then
				If Not oConn.FieldExists(sTable, "TargetDateLong") Then
					oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [TargetDateLong] DATE NOT NULL")
					oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [TargetDateLong] = [Date]")
				End If
				If Not oConn.FieldExists(sTable, "TargetDateShort") Then
					oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [TargetDateShort] DATE NOT NULL")
					oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [TargetDateShort] = [Date]")
				End If
			End If

			sTable = sUniqueID & "_Rules-L"
			If oConn.TableExists(sTable) AndAlso Not oConn.FieldExists(sTable, "Uniqueness") Then
				oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [Uniqueness] FLOAT NOT NULL")
				oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [Uniqueness] = 100")
			End If

			sTable = sUniqueID & "_Rules-S"
			If oConn.TableExists(sTable) AndAlso Not oConn.FieldExists(sTable, "Uniqueness") Then
				oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [Uniqueness] FLOAT NOT NULL")
				oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [Uniqueness] = 100")
			End If
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Sub

	''' <summary>
	''' Adds FilterLong and FilterShort columns to the _Data table when missing, set True on every
	''' existing row.
	''' </summary>
	Public Sub ConvertTo2016R3H(ByVal oConn As VelnoMex.CADOConnection, ByVal sUniqueID As String)
		Dim sNativeException As String = String.Empty
		Dim sTable As String

		Try
			sTable = sUniqueID & "_Data"
			If oConn.TableExists(sTable) Then
				If Not oConn.FieldExists(sTable, "FilterLong") Then
					oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [FilterLong] BIT NOT NULL")
					oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [FilterLong] = True")
				End If
				If Not oConn.FieldExists(sTable, "FilterShort") Then
					oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [FilterShort] BIT NOT NULL")
					oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [FilterShort] = True")
				End If
			End If
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Sub

	''' <summary>
	''' Adds the Req column to the genes table with False on existing genes, so InitInputs can read
	''' it on every genetic algorithm row.
	''' </summary>
	Public Sub ConvertTo2016R3I(ByVal oConn As VelnoMex.CADOConnection, ByVal sUniqueID As String)
		Dim sNativeException As String = String.Empty
		Dim sTable As String

		Try
			sTable = sUniqueID & "_GAGenes"
			If oConn.TableExists(sTable) AndAlso Not oConn.FieldExists(sTable, "Req") Then
				oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [Req] BIT NOT NULL")
				oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [Req] = False")
			End If
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Sub

	''' <summary>
	''' Adds a StartDate column to each rules table that has a Date column but no StartDate, filling
	''' it with a fixed date formatted by DateFormatToUS inside # delimiters.
	''' </summary>
	Public Sub ConvertTo2016R3I2(ByVal oConn As VelnoMex.CADOConnection, ByVal sUniqueID As String)
		Dim sNativeException As String = String.Empty
		Dim sTable As String

		Try
			sTable = sUniqueID & "_Rules-L"
			If oConn.TableExists(sTable) AndAlso oConn.FieldExists(sTable, "Date") AndAlso Not oConn.FieldExists(sTable, "StartDate") Then
				oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [StartDate] DATE NOT NULL")
				oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [StartDate] = #" & VelnoMex.modDBUtils.DateFormatToUS(#1/2/1970#) & "#")
			End If

			sTable = sUniqueID & "_Rules-S"
			If oConn.TableExists(sTable) AndAlso oConn.FieldExists(sTable, "Date") AndAlso Not oConn.FieldExists(sTable, "StartDate") Then
				oConn.ExecuteNonQuery("ALTER TABLE [" & sTable & "] ADD [StartDate] DATE NOT NULL")
				oConn.ExecuteNonQuery("UPDATE [" & sTable & "] SET [StartDate] = #" & VelnoMex.modDBUtils.DateFormatToUS(#1/2/1970#) & "#")
			End If
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeException, False)
		End Try
	End Sub

End Module
