' Loads a profile's strategies and keeps, for each strategy, a set of enabled/disabled flags for
' the profile's time frames. LoadStrategies records the current strategy keys, calls Reset, drops
' keys whose files no longer exist, then reloads and compiles the rest, registers the server
' strategies and can resolve the symbols each strategy uses into matSymbols. Time-frame flags are
' stored in a "TimeFrameEnabled_<strategy>" section keyed by period description, in the profile
' INI and, when strategies are not being loaded, also in the strategy's .ots file. InitStrategy
' gives a strategy every period in mcolPeriods and then enables those that LoadStrategyTimeFrames
' reports as on. mbLoadingStrategies is shared state that SaveStrategyTimeFrames reads to decide
' whether it writes the .ots file.
Option Strict Off
Option Explicit On

Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports ZenveLor.modTradingVTDataStore
Imports VelnoMex.modAppUtils
Imports VelnoMex.modGlobals
Imports VelnoMex.modString
Imports VelnoMex.modText
Imports VelnoMex.modUtilityMain
Imports VTVBA110.modVBA
Imports OleDb
Imports System.IO
Imports System.Runtime.InteropServices

Imports VTDataStoreAPI110.DataStoreClient
Imports ZenveLor.modVTDataStore
Imports VTVotingEngineResource110

Partial Public Class CStrategyManager
	Inherits ZenveLor.CStrategyBlockBase
	Implements VelnoMex.IStrategyManager

	''' <summary>
	''' Returns the accumulated missing-symbol message, or Nothing when validation is off or every
	''' symbol was found. nError records the last step reached so the failure log shows how far
	''' loading got.
	''' </summary>
	Public Function LoadStrategies(ByVal sProfilePath As String, ByVal nProfileMode As ZenveLor.enuProfileMode, ByVal oSymbol As ZenveLor.INSSymbol, ByVal bValidateStrategySymbols As Boolean) As String Implements VelnoMex.IStrategyManager.LoadStrategies
		Dim i As Integer
		Dim oStrat As CStrategyMain
		Dim nError As Integer
		Dim astrSymbols() As String
		Dim oConfirmSymbol As ZenveLor.INSSymbol
		Dim sBestStrategySaved, sBestStrategy As String
		Dim sMissingSymbols As String
		Dim oTypes() As ZenveLor.TypeStrategyRecord
		Dim tSymbol As ZenveLor.tSymbol
		Dim sStrategyFile As String

		Dim anStrategy As ArrayList
		Dim sNativeInfo As String = String.Empty

		Try
			Dim colScripts As New SortedList
			Dim sKey As String = Nothing
			sBestStrategySaved = Nothing
			sMissingSymbols = Nothing

			Try
				gbCacheExits = False
				nError = 1

				' Cleared again after InitStrategy and in the failure handler, so
				' SaveStrategyTimeFrames resumes writing .ots files afterwards.
				mbLoadingStrategies = True 'to prevent updating the backtestdatefilter (too slow)

				'remember the orig list of strategies before reset
				anStrategy = New ArrayList()
				' The keys are captured before Reset() so the same set of strategy files can be
				' reloaded afterwards.
				For i = 0 To mcolStrategies.Count - 1
					anStrategy.Add(mcolStrategies.GetKey(i))
				Next i

				Reset()

				nError = 2
				msProfilePath = sProfilePath
				msProfileName = Path.GetFileNameWithoutExtension(sProfilePath)

				'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
				' Load strategies already loaded to simulate running import strategies.
				'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
				nError = 3
				sBestStrategySaved = ""
				sBestStrategy = ""
				mdChangedBackTest = DateTestPeriod
				nError = 4

				'If a strategy no longer exists,then remove it from the list. Otherwise it'll loadnothing, which is undesired
				For i = anStrategy.Count - 1 To 0 Step -1
					' Dir returns an empty string when no visible file matches. The loop runs
					' backwards so RemoveAt does not shift entries that have not been checked yet.
					sStrategyFile = Dir(CStr(anStrategy(i)), FileAttribute.Normal) 'last param is necessary so it won't include hidden files!
					If sStrategyFile.Length = 0 Then
						anStrategy.RemoveAt(i)
					End If
				Next i
				nError = 5
				GetStrategiesInfo(oTypes, True)
				' colScripts is read later as a SortedList of CStrategyMain keyed by strategy
				' name.
				LoadVerifyCompileStrategies(sBestStrategySaved, anStrategy, colScripts)

				'set server strategies
				Dim type As ZenveLor.TypeStrategyRecord
				' Only types flagged to run on the server and currently enabled are added as
				' server strategies.
				For Each type In oTypes
					If type.bRunOnServer Then
						If IsStrategyEnabled((type.sName)) Then
							AddServerStrategy(type.sName)
						End If
					End If
				Next

				anStrategy.Clear()

				nError = 6
				' The empty path makes InitStrategy skip loading per-strategy time frames for the
				' manager itself.
				InitStrategy(Me, "")

				mbLoadingStrategies = False
				nError = 7
				' sBestStrategy is never changed after being set to "", so BestStrategy is cleared
				' here.
				BestStrategy = sBestStrategy
				nError = 8
				If bValidateStrategySymbols Then
					For i = 0 To colScripts.Count - 1
						nError = 9
						oStrat = colScripts.GetByIndex(i)
						nError = 10
						sKey = colScripts.GetKey(i)
						astrSymbols = oStrat.GetBlockSymbols()
						nError = 11
						For Each tSym As String In astrSymbols
							If Len(tSym) > 0 Then
								' Pseudo-symbols such as $INDEX or $SECTOR are skipped. The test
								' is a case-insensitive substring search, so any symbol text
								' contained in that list is skipped too.
								If InStr("|$INDEX|$SECTOR|$GROUP|$SUBGROUP|", tSym, CompareMethod.Text) <= 0 Then
									nError = 12
									' Adds a slot at index mnNumSymbols. The count advances only
									' at the end of the block, so a slot abandoned by Continue For
									' is overwritten by the next symbol.
									ReDim Preserve matSymbols(mnNumSymbols)

									' Cleared before each lookup because tSymbol is handed to
									' GetConfirmSymbol again on every iteration.
									tSymbol.sSymbol = ""
									tSymbol.nSymbolType = -1

									' Inside this branch Not bValidateStrategySymbols is always
									' False. This first lookup therefore runs with that flag off,
									' and the retry below runs with it on.
									oConfirmSymbol = oSymbol.GetConfirmSymbol(tSym, "", "", -1, tSymbol, Not bValidateStrategySymbols, "CStrategyManager.LoadStrategies")
									' A symbol that is not found or not in the focus list is
									' reported and stored with only its text and type -1.
									If oConfirmSymbol Is Nothing OrElse Not oConfirmSymbol.InFocusList Then
										sMissingSymbols = sMissingSymbols & TL("The strategy '%1' uses symbol '%2' which is not in your profile!\n", sKey, tSym)
										matSymbols(mnNumSymbols).sSymbol = tSym
										matSymbols(mnNumSymbols).sCountry = ""
										matSymbols(mnNumSymbols).sExchange = ""
										matSymbols(mnNumSymbols).nSymbolType = -1

									Else
										matSymbols(mnNumSymbols).sSymbol = oConfirmSymbol.Symbol
										matSymbols(mnNumSymbols).sCountry = oConfirmSymbol.Country
										matSymbols(mnNumSymbols).sExchange = oConfirmSymbol.Exchange
										matSymbols(mnNumSymbols).nSymbolType = oConfirmSymbol.SymbolType
									End If

									' The flag test is always true here, so any entry still typed
									' -1 gets a second lookup. This includes a found symbol whose
									' own type is -1.
									If bValidateStrategySymbols AndAlso matSymbols(mnNumSymbols).nSymbolType = -1 Then
										oConfirmSymbol = oSymbol.GetConfirmSymbol(tSym, "", "", -1, tSymbol, True, "CStrategyManager.LoadStrategies")
										' Skips the count increment, leaving the half-filled slot
										' to be reused.
										If oConfirmSymbol Is Nothing Then Continue For

										matSymbols(mnNumSymbols).sCountry = oConfirmSymbol.Country
										matSymbols(mnNumSymbols).sExchange = oConfirmSymbol.Exchange
										matSymbols(mnNumSymbols).nSymbolType = oConfirmSymbol.SymbolType
									End If
									mnNumSymbols = mnNumSymbols + 1

								End If
							End If
						Next
						nError = 13
					Next i
					nError = 14
					If Len(sMissingSymbols) > 0 Then
						' The advice text is appended once, after all per-symbol lines.
						sMissingSymbols = sMissingSymbols & TL("Add this symbol to your profile. Make also sure this (index) symbol is supported by your data vendor. \nIf you use a different index symbol, you will need to modify the symbol inside the strategy.")
					End If
				End If
				LoadStrategies = sMissingSymbols

			Catch ex As Exception
				' Reset here so a failed load does not leave .ots writes suppressed.
				mbLoadingStrategies = False
				Log("LoadStrategies failure. Step=" & nError _
					& vbNewLine & vbTab & "Strategy=" & sKey _
						& ", BestStrategy Saved=" & sBestStrategySaved _
						& ", BestStrategy Current=" & BestStrategy _
						& "Error: " & ex.Message)
				' Rethrown to the outer Try, whose handler logs only when FilterNativeException
				' accepts the exception.
				Throw ex
			End Try

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Function

	''' <summary>
	''' Returns True only when the project scripts are deleted without an exception. If a filtered
	''' exception is logged, the default False is returned.
	''' </summary>
	Public Function CleanStrategyScripts(ByVal sStrategy As String) As Boolean
		Dim sNativeInfo As String = String.Empty

		Try
			VTVBA110.CIDE.DeleteProjectScripts(ZenveLor.enuVBACompileProject.enuCompileStrategies, sStrategy)
			CleanStrategyScripts = True

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	Public Sub InitStrategy(ByVal oStrategy As ZenveLor.CStrategyBlockBase, ByVal sStrategyPath As String)
		Dim sNativeInfo As String = String.Empty

		Try
			InitStrategy(oStrategy, sStrategyPath, Nothing, Nothing)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' oDB's name takes precedence over sStrategyPath for UniqueID. When both are empty, UniqueID
	''' is left unchanged. Results go to Results\&lt;profile name&gt;.otr under UserAppPath.
	''' </summary>
	Public Sub InitStrategy(ByVal oStrategy As ZenveLor.CStrategyBlockBase, ByVal sStrategyPath As String, ByVal oDB As dao.Database, ByVal oADOConn As OleDbConnection)
		Dim sNativeInfo As String = String.Empty
		Dim ahTimeframe() As Short
		Dim ahEnabledTimeframe() As Short
		Dim anPeriodicity() As ZenveLor.enuPeriodicity
		Dim anEnabledPeriodicity() As ZenveLor.enuPeriodicity
		Dim bAll As Boolean
		Dim i As Integer
		Dim nTimeframes As Integer
		Dim tPeriod As VelnoMex.CPeriod
		Dim sDBname As String

		Try
			If oDB Is Nothing Then
				sDBname = sStrategyPath
			Else
				sDBname = oDB.Name
			End If
			If sDBname.Length > 0 Then oStrategy.UniqueID = Path.GetFileNameWithoutExtension(sDBname)
			oStrategy.LoadSettings(sStrategyPath, msProfilePath, UserAppPath & "\Results\" & msProfileName & ".otr", "", oDB, oADOConn)
			' Runs right after LoadSettings, before the time-frame arrays are built.
			CVotingEngineLib.ForceGCShared()

			' The arrays follow mcolPeriods' value order. With no periods they stay unallocated
			' and SetTimeFrames receives a count of 0.
			If mcolPeriods.Count > 0 Then
				ReDim anPeriodicity(mcolPeriods.Count - 1)
				ReDim ahTimeframe(mcolPeriods.Count - 1)
				For Each tPeriod In mcolPeriods.Values
					With tPeriod
						anPeriodicity(i) = .Periodicity
						ahTimeframe(i) = .Compression
					End With
					i = i + 1
				Next
			End If

			oStrategy.SetTimeFrames(mcolPeriods.Count, anPeriodicity, ahTimeframe)
			' Enabled time frames are read only for strategies loaded from a path, keyed by the
			' UniqueID just set.
			If sStrategyPath <> "" Then
				nTimeframes = LoadStrategyTimeFrames(oStrategy.UniqueID, bAll, anEnabledPeriodicity, ahEnabledTimeframe)
				EnableStrategyTimeframes(oStrategy, bAll, nTimeframes, anEnabledPeriodicity, ahEnabledTimeframe)
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' Both arrays are sized to the full period count, while only the enabled entries are packed at
	''' the front. The return value is how many of them are valid. With no periods the arrays are
	''' not allocated and the result is 0.
	''' </summary>
	Public Function LoadStrategyTimeFrames(ByVal sStrategy As String, ByRef bAll As Boolean, ByRef anPeriodicity() As ZenveLor.enuPeriodicity, ByRef anCompression() As Short) As Integer
		Dim sNativeInfo As String = String.Empty

		Try
			If mcolPeriods.Count > 0 Then
				Dim tPeriod As New VelnoMex.CPeriod
				ReDim anPeriodicity(mcolPeriods.Count - 1)
				ReDim anCompression(mcolPeriods.Count - 1)
			End If

			LoadStrategyTimeFrames = GetAllTimeFrames(sStrategy, bAll, anPeriodicity, anCompression)

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	Private Function GetAllTimeFrames(ByVal sStrategy As String, ByRef bALL As Boolean, ByRef anPeriodicity() As ZenveLor.enuPeriodicity, ByRef anCompression() As Short) As Integer
		Dim tPeriod As VelnoMex.CPeriod
		Dim bDefault As Boolean
		Dim bEnable As Boolean
		Dim i As Integer

		' "ALL" is read with a default of True. Each period then defaults to enabled only when it
		' is daily. For example, with Daily, Weekly and 60-minute periods and no stored entries,
		' only Daily is packed at index 0 and the function returns 1.
		bALL = GetTimeFrameEnabled(sStrategy, "ALL", True)

		For Each tPeriod In mcolPeriods.Values
			With tPeriod
				bDefault = (.Periodicity = ZenveLor.enuPeriodicity.enuPeriodDaily)
				bEnable = GetTimeFrameEnabled(sStrategy, .Description, bDefault)
				If bEnable Then
					anPeriodicity(i) = .Periodicity
					anCompression(i) = .Compression
					i = i + 1
				End If
			End With
		Next
		GetAllTimeFrames = i
	End Function

	''' <summary>
	''' Compares the strategy's current enabled set with the stored flags and writes only entries
	''' that differ. Here every stored flag, including "ALL", is read with a default of False.
	''' </summary>
	Public Sub SaveStrategyTimeFrames(ByVal oStrategy As CStrategyMain)
		Dim sNativeInfo As String = String.Empty
		Dim bFound As Boolean
		Dim i As Integer
		Dim tPeriod As VelnoMex.CPeriod
		Dim oIniStrategy As VelnoMex.CIni
		Dim bEnable As Boolean
		Dim tTimeFrame As VelnoMex.CPeriod
		Dim sStrategy As String
		Dim sStrategyPath As String

		Try
			sStrategy = oStrategy.UniqueID
			sStrategyPath = UserAppPath & "\Strategies\" & sStrategy & ".ots"

			'Use the CIni object
			If Not mbLoadingStrategies Then
				' The .ots file is opened only outside a load. Every write to it and its Dispose
				' below use the same guard.
				oIniStrategy = New VelnoMex.CIni(sStrategyPath, "INI", "")
			End If
			bEnable = GetTimeFrameEnabled(sStrategy, "ALL", False)
			If oStrategy.AllTimeframes <> bEnable Then
				SetTimeFrameEnabledProfile(sStrategy, "ALL", oStrategy.AllTimeframes)
				If Not mbLoadingStrategies Then SetTimeFrameEnabledStrategy(oIniStrategy, sStrategy, "ALL", oStrategy.AllTimeframes)
			End If
			For Each tTimeFrame In mcolPeriods.Values
				bFound = False
				For i = 0 To oStrategy.NumEnabledTimeframes - 1
					tPeriod = oStrategy.GetEnabledTimeframe(i)
					' A profile period counts as enabled when some enabled time frame has the same
					' periodicity and compression.
					If tTimeFrame.Periodicity = tPeriod.Periodicity And tTimeFrame.Compression = tPeriod.Compression Then
						bEnable = GetTimeFrameEnabled(sStrategy, tTimeFrame.Description, False)
						If Not bEnable Then
							SetTimeFrameEnabledProfile(sStrategy, tTimeFrame.Description, True)
							If Not mbLoadingStrategies Then SetTimeFrameEnabledStrategy(oIniStrategy, sStrategy, tTimeFrame.Description, True)
						End If
						bFound = True
						Exit For
					End If
				Next i
				' A period missing from the enabled set is written False only if it currently
				' reads as True.
				If Not bFound Then
					bEnable = GetTimeFrameEnabled(sStrategy, tTimeFrame.Description, False)
					If bEnable Then
						SetTimeFrameEnabledProfile(sStrategy, tTimeFrame.Description, False)
						If Not mbLoadingStrategies Then SetTimeFrameEnabledStrategy(oIniStrategy, sStrategy, tTimeFrame.Description, False)
					End If
				End If
			Next

			If Not mbLoadingStrategies Then
				oIniStrategy.Dispose()
				oIniStrategy = Nothing
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Sub SetTimeFrameEnabledProfile(ByVal sStrategy As String, ByVal sDescription As String, ByVal bEnable As Boolean)
		Dim sNativeInfo As String = String.Empty

		Try
			' Uses the same section name, "TimeFrameEnabled_" plus the strategy, that
			' GetTimeFrameEnabled reads.
			goProfileIni.SaveData("TimeFrameEnabled_" & sStrategy, sDescription, bEnable)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	Public Sub SetTimeFrameEnabledStrategy(ByVal oIni As VelnoMex.CIni, ByVal sStrategy As String, ByVal sDescription As String, ByVal bEnable As Boolean)
		Dim sNativeInfo As String = String.Empty

		Try
			' Writes to the INI object the caller supplies, which the caller also disposes.
			oIni.SaveData("TimeFrameEnabled_" & sStrategy, sDescription, bEnable)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

	''' <summary>
	''' Opens its own CIni on the strategy's .ots file and disposes it after a single existence
	''' check.
	''' </summary>
	Private Function IsExistTimeFrameItem(ByVal sStrategy As String, ByVal sItem As String) As Boolean
		Dim sStrategyPath As String
		Dim oIniStrategy As VelnoMex.CIni

		sStrategyPath = UserAppPath & "\Strategies\" & sStrategy & ".ots"
		oIniStrategy = New VelnoMex.CIni(sStrategyPath, "INI", "")
		IsExistTimeFrameItem = oIniStrategy.IsExistData("TimeFrameEnabled_" & sStrategy, sItem)
		oIniStrategy.Dispose()
	End Function

	Private Function IsExistTimeFrameSectionStrategy(ByVal oIni As VelnoMex.CIni, ByVal sStrategy As String) As Boolean
		IsExistTimeFrameSectionStrategy = oIni.IsExistSection("TimeFrameEnabled_" & sStrategy)
	End Function

	Private Function IsExistTimeFrameSectionProfile(ByVal sStrategy As String) As Boolean
		IsExistTimeFrameSectionProfile = goProfileIni.IsExistSection("TimeFrameEnabled_" & sStrategy)
	End Function

	''' <summary>
	''' bDefault is passed to LoadData as the fallback value for an item with no stored entry.
	''' </summary>
	Public Function GetTimeFrameEnabled(ByVal sStrategy As String, _
			 ByVal sDescription As String, ByVal bDefault As Boolean) As Boolean
		Dim sNativeInfo As String = String.Empty

		Try
			GetTimeFrameEnabled = goProfileIni.LoadData("TimeFrameEnabled_" & sStrategy, _
				sDescription, bDefault)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	''' <summary>
	''' "ALL" takes precedence over the individual list. Otherwise the short descriptions of the
	''' enabled periods are joined with ", ", or "NONE" is returned when no period is enabled.
	''' </summary>
	Public Function GetTimeFrameDescription(ByVal sStrategy As String) As String
		Dim sNativeInfo As String = String.Empty
		Dim i As Integer
		Dim sTimeFrame As String
		Dim tPeriod As VelnoMex.CPeriod
		Dim anPeriodicity() As ZenveLor.enuPeriodicity
		Dim anCompression() As Short
		Dim bALL As Boolean
		Dim nTimeframes As Integer

		Try
			sTimeFrame = Nothing
			nTimeframes = LoadStrategyTimeFrames(sStrategy, bALL, anPeriodicity, anCompression)

			If bALL Then
				sTimeFrame = "ALL"
			ElseIf nTimeframes > 0 Then
				For i = 0 To nTimeframes - 1
					tPeriod = VelnoMex.CProfile.GetPeriod(anPeriodicity(i), anCompression(i))
					sTimeFrame = sTimeFrame & IIf(i > 0, ", ", "") & tPeriod.XShortDescriptionTL
				Next i
			Else
				sTimeFrame = "NONE"
			End If

			GetTimeFrameDescription = sTimeFrame

		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Function

	Public Function IsTimeFrameEnabledForStrategy(ByVal sStrategy As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Boolean Implements VelnoMex.IStrategyManager.IsTimeFrameEnabledForStrategy
		Dim sNativeInfo As String = String.Empty
		Dim tPeriod As VelnoMex.CPeriod
		Dim tPeriodIntraday As VelnoMex.CPeriod
		Dim bDefault As Boolean
		Dim bSkip As Boolean

		Try
			' If any profile period has an intraday base periodicity, bDefault stays False, so
			' even Daily must be enabled explicitly.
			For Each tPeriodIntraday In mcolPeriods.Values
				If VelnoMex.CPeriod.IsIntradayPeriodicity(tPeriodIntraday.BasePeriodicity) Then
					bSkip = True
					Exit For
				End If
			Next
			tPeriod = VelnoMex.CProfile.GetPeriod(nPeriodicity, nCompression)

			If Not bSkip Then
				bDefault = (tPeriod.Periodicity = ZenveLor.enuPeriodicity.enuPeriodDaily)
			End If
			' Either the specific period's flag or the "ALL" flag enables it. "ALL" defaults to
			' False here, unlike in GetAllTimeFrames.
			If GetTimeFrameEnabled(sStrategy, tPeriod.Description, bDefault) OrElse GetTimeFrameEnabled(sStrategy, "ALL", False) Then
				IsTimeFrameEnabledForStrategy = True
			Else
				IsTimeFrameEnabledForStrategy = False
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Function

	''' <summary>
	''' Does nothing when no profile database is open. Deleting backwards keeps the remaining
	''' indices valid as queries are removed.
	''' </summary>
	Public Sub KillSignalQueries()
		Dim sNativeInfo As String = String.Empty
		Dim i As Integer

		Try
			If goGlobals.gdbProfile Is Nothing Then Exit Sub
			For i = goGlobals.gdbProfile.QueryDefs.Count - 1 To 0 Step -1
				' Matches are case-insensitive substrings, so any query whose name contains either
				' text is deleted.
				If InStr(1, goGlobals.gdbProfile.QueryDefs(i).Name, "SignalStats", CompareMethod.Text) > 0 Then
					goGlobals.gdbProfile.QueryDefs.Delete(goGlobals.gdbProfile.QueryDefs(i).Name)
				ElseIf InStr(1, goGlobals.gdbProfile.QueryDefs(i).Name, "MasterStrategySignals", CompareMethod.Text) > 0 Then
					goGlobals.gdbProfile.QueryDefs.Delete(goGlobals.gdbProfile.QueryDefs(i).Name)
				End If
			Next
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try
	End Sub

#Region "Training Date"

	''' <summary>
	''' Returns Date.MinValue when no training date is stored in the profile.
	''' </summary>
	Public Function TrainingDate() As Date
		Dim sNativeInfo As String = String.Empty

		Try
			TrainingDate = goProfileIni.LoadData(INI_SECT_TODO, INI_ITEM_DATE_TRAINING, Date.MinValue)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
		End Try

	End Function
#End Region

End Class
