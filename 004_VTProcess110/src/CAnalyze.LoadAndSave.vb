' Keeps one record per periodicity and compression pair in matPCS (counted by mnPCCount) and
' loads, saves and queries the analysis state held in those records. PCRecord finds or appends a
' record, while FindPCIndex only looks one up, so the read-only getters never grow the array.
' Signals are stored as a "_VoteLine" binary blob in the voting result: SaveVoteLineSignals writes
' the bar count, the last bar, then the signals, and LoadVoteLine reads them back in that same
' order. The public entry points pass -100 as periodicity to act on every record, and most of them
' catch only the exceptions that FilterNativeException accepts and then log them.
Option Strict On
Option Explicit On

Imports ZenveLor.modTypes
Imports ZenveLor.modDataTypes
Imports ZenveLor.modControlProperties
Imports ZenveLor.modUtility
Imports ZenveLor.modNullUtil
Imports ZenveLor.modUSMarketTx
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports ZenveLor.modMain
Imports ZenveLor.modGraphLib
Imports VelnoMex.modUtility
Imports VelnoMex.modStrings
Imports VelnoMex.modConstants
Imports VelnoMex.modDBUtils
Imports VelnoMex.modErrorsEvents
Imports VelnoMex.modGraphics
Imports VelnoMex.modUtilityMain

Imports ZenveLor
Imports VTVotingEngine110
Imports VTPatternEngine110
Imports QuariVex
Imports VTExchangeMgr110
Imports VelnoMex
Imports VTRTManager110
Imports VTIndicators110
Imports VTWeb110
Imports VTGateway110
Imports VTGraphs110
Imports VTStrategyRunnerAPI110

Partial Public Class CAnalyze
  Implements ZenveLor.IOTDataNotify
  Implements ZenveLor.IAnalyze
  Implements System.IDisposable

#Region "Analysis"
  ''' <summary>
  ''' Searches the records in order and returns the first index whose periodicity and compression
  ''' both match. On a miss it grows matPCS by one and returns the new index. For example, with
  ''' mnPCCount = 2 and no match, the array is resized to indices 0..2, slot 2 is filled in, 2 is
  ''' returned and mnPCCount becomes 3.
  ''' </summary>
  Private Function PCRecord(ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                            ByVal nCompression As Short, _
                            ByVal bForceCreate As Boolean) As Integer
    Dim i As Integer
    Dim oPeriod As VelnoMex.CPeriod = Nothing

    For i = 0 To mnPCCount - 1
      If matPCS(i).nPeriodicity = nPeriodicity And _
         matPCS(i).nCompression = nCompression Then
        Return i
      End If
    Next i
    'not found
    '*************************************************
    ReDim Preserve matPCS(mnPCCount)

    matPCS(mnPCCount).nCompression = nCompression
    matPCS(mnPCCount).nPeriodicity = nPeriodicity
    ' MinValue marks both dates as "never run" until an analysis pass sets them.
    matPCS(mnPCCount).dBarDateAnalysisRun = System.DateTime.MinValue
    matPCS(mnPCCount).dLastUpdate = System.DateTime.MinValue
    '*************************************************
    With matPCS(mnPCCount)
      ' The new record starts with empty collections so later code can add to them without
      ' checking for Nothing.
      .colSetupData = New System.Collections.Generic.SortedList(Of String, CSetupData)(3)
      .colDynamicTrendData = New System.Collections.Generic.SortedList(Of String, CDynamicTrendData)(0)
    End With
    'PCRecord is the return value is usually used as a index
    '*************************************************
    PCRecord = mnPCCount
    ' The count is raised only after the slot is fully set up, so loops bounded by mnPCCount never
    ' reach a half-built record.
    mnPCCount = mnPCCount + 1

  End Function

  ''' <summary>
  ''' Saves orders for every record matching the pair, or for all records when nPeriodicity is -100.
  ''' For each record it saves the parent signal set first, then each child signal, all against the
  ''' same data object and profile name. Records without signals, or without a data object in
  ''' moData, are skipped.
  ''' </summary>
  Public Sub SaveOrders(ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                        ByVal nCompression As Short, _
                        ByRef tSettings As TypeAnalyzeSettings)

    Dim nPCIndex As Integer
    Dim nSigIndex As Integer
    Dim oDP As COTDPBase
    Dim oChildSignal As ZenveLor.INSVotingSignals
    Dim sProcess As String = String.Empty
    '* * *
    Try
      ' Shows a progress message while saving; the message is set back to an empty translated
      ' string after the loop.
      goProcess.ProcessMajor = TL("%1: Saving order's data...", msSymbol)
      For nPCIndex = 0 To mnPCCount - 1
        ' -100 is the "every record" selector. Otherwise both periodicity and compression must
        ' match.
        If nPeriodicity = -100 Or _
          (matPCS(nPCIndex).nPeriodicity = nPeriodicity And matPCS(nPCIndex).nCompression = nCompression) Then
          If Not matPCS(nPCIndex).oSignals Is Nothing Then
            oDP = CType(moData.DPObject(matPCS(nPCIndex).nPeriodicity, matPCS(nPCIndex).nCompression), COTDPBase)
            If Not oDP Is Nothing Then

              matPCS(nPCIndex).oSignals.SaveOrders(oDP, goProfile.Name, matPCS(nPCIndex).nPeriodicity, matPCS(nPCIndex).nCompression, tSettings)

              For nSigIndex = 0 To matPCS(nPCIndex).oSignals.NumChildSignals - 1
                oChildSignal = matPCS(nPCIndex).oSignals.ChildSignals(nSigIndex)
                oChildSignal.SaveOrders(oDP, goProfile.Name, matPCS(nPCIndex).nPeriodicity, matPCS(nPCIndex).nCompression, tSettings)
              Next nSigIndex
            End If
          End If
        End If
      Next nPCIndex
      goProcess.ProcessMajor = TL("")

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcess)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
    End Try

  End Sub

  Private Function EqualStatsFL(ByRef tStats1 As TSTATS, ByRef tStats2 As TSTATS) As Boolean

    Return False

  End Function

  ''' <summary>
  ''' Two missing infos count as equal, and a single missing one counts as unequal. When both are
  ''' present, they are equal only if their strength, pattern, short name and direction all match at
  ''' the given power. Any mismatch, including a strength mismatch, leaves through the default
  ''' return of False.
  ''' </summary>
  Private Function EqualPatternsFL(ByVal oPatternInfo1 As VTPatternEngine110.CPatternInfo, _
                                   ByVal oPatternInfo2 As VTPatternEngine110.CPatternInfo, _
                                   ByVal nStrength As ZenveLor.enuPatternPower) As Boolean

    If oPatternInfo1 Is Nothing Or oPatternInfo2 Is Nothing Then
      Return oPatternInfo1 Is Nothing And oPatternInfo2 Is Nothing
    Else
      If oPatternInfo1.FinalStrength(nStrength) = oPatternInfo2.FinalStrength(nStrength) Then
        If oPatternInfo1.FinalPattern(nStrength) <> oPatternInfo2.FinalPattern(nStrength) Then Exit Function
        If oPatternInfo1.FinalShortName(nStrength) <> oPatternInfo2.FinalShortName(nStrength) Then Exit Function
        If oPatternInfo1.FinalDirection(nStrength) <> oPatternInfo2.FinalDirection(nStrength) Then Exit Function
        Return True
      End If
    End If

  End Function

  ''' <summary>
  ''' For each matching record that has signals, asks moData whether prior-bar completion must be
  ''' notified. If it must, the analysis is queued with the global callback, and then the completion
  ''' stats are recorded in moData.
  ''' </summary>
  Public Sub CheckAnalyzeStatus(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short)

    Dim nPCIndex As Integer
    Dim sProcess As String = String.Empty
    Try
      ' With no data loaded there is nothing to check, so the method returns silently.
      If moData Is Nothing Then
        Exit Sub
      End If

      For nPCIndex = 0 To mnPCCount - 1
        If nPeriodicity = -100 Or _
          (matPCS(nPCIndex).nPeriodicity = nPeriodicity And matPCS(nPCIndex).nCompression = nCompression) Then
          If Not matPCS(nPCIndex).oSignals Is Nothing Then
            If moData.MustNotifyPriorBarCompletion(-1, matPCS(nPCIndex).nPeriodicity, matPCS(nPCIndex).nCompression) Then
              'Notify that run completed...
              goOTProcessCallback.QueueAnalysis(Me, matPCS(nPCIndex).nPeriodicity, matPCS(nPCIndex).nCompression)

              moData.SetPriorBarCompletionStats(-1, matPCS(nPCIndex).nPeriodicity, matPCS(nPCIndex).nCompression)
            End If
          End If
        End If
      Next nPCIndex

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcess)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
    End Try
  End Sub

  ''' <summary>
  ''' Clears the cached pattern info on every matching record (-100 selects all records), so the
  ''' next comparison starts from Nothing. Nothing is cleared when moData is Nothing.
  ''' </summary>
  Public Sub ResetPatternStats(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short)

    Dim nPCIndex As Integer
    Dim sProcess As String = String.Empty
    Try
      If moData Is Nothing Then
        Exit Sub
      End If

      For nPCIndex = 0 To mnPCCount - 1
        If nPeriodicity = -100 Or _
          (matPCS(nPCIndex).nPeriodicity = nPeriodicity And matPCS(nPCIndex).nCompression = nCompression) Then
          matPCS(nPCIndex).oPatternInfo = Nothing
        End If
      Next nPCIndex

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcess)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
    End Try

  End Sub

  ''' <summary>
  ''' Returns True only when every period marked for analysis in goVote has a loaded regular signal
  ''' set; with no such periods it returns True. PCRecord appends records for periods not seen
  ''' before, so calling this can grow matPCS. If a caught exception is logged, the function falls
  ''' through and returns the default False.
  ''' </summary>
  Public Function SignalsExists() As Boolean

    Dim nPeriod As Integer
    Dim nPCIndex As Integer
    Dim oPeriod As VelnoMex.CPeriod
    Dim sProcess As String = String.Empty
    Try
      For nPeriod = 0 To goVote.NumPeriods - 1
        oPeriod = goVote.Period(nPeriod)
        If oPeriod.Analyze = True Then
          nPCIndex = PCRecord(oPeriod.Periodicity, oPeriod.Compression, False)
          If nPCIndex < 0 Then
            Return False
          Else
            If matPCS(nPCIndex).oSignals Is Nothing Then
              Return False
            End If
          End If

        End If
      Next nPeriod

      Return True

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcess)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
    End Try

  End Function

  ''' <summary>
  ''' Loads the saved signals for each analyzed period, using the DSS or regular voting result and
  ''' condition manager according to bDSS. It stops at the first period that fails and returns
  ''' False, and periods loaded before that point keep their new signals.
  ''' </summary>
  Public Function LoadSignals(ByVal oData As CRTData, ByVal bCheckOutdated As Boolean, ByVal bDSS As Boolean) As Boolean

    Dim nPeriod As Integer
    Dim nPCIndex As Integer
    Dim oPeriod As VelnoMex.CPeriod
    Dim oResult As ZenveLor.CVotingResultBase
    Dim sProcess As String = String.Empty
    Dim oConditionsMgr As ZenveLor.CConditionManager
    Try
      ' IIf evaluates both of its arguments, so both condition-manager accessors are called even
      ' though only one result is used.
      oConditionsMgr = CType(IIf(bDSS, goConditionsMgrDSS(), goConditionsMgr()), ZenveLor.CConditionManager)

      oResult = goVote.GetResult(msSymbol, msCountry, msExchange, mnSymbolType, bDSS)

      For nPeriod = 0 To goVote.NumPeriods - 1
        oPeriod = goVote.Period(nPeriod)
        If oPeriod.Analyze = True Then
          nPCIndex = PCRecord(oPeriod.Periodicity, oPeriod.Compression, False)
          If nPCIndex < 0 Then
            'Vote line out of sync
            Return False
          End If

          If Not Me.LoadVoteLine(nPCIndex, oData, oResult, oConditionsMgr, bCheckOutdated, 0, bDSS) Then
            Return False
          End If
        End If
      Next nPeriod

      Return True

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcess)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
    End Try

  End Function

  ''' <summary>
  ''' Rebuilds the DSS signal sets from the regular saved blob. It reads the non-DSS result with the
  ''' regular condition manager and skips the outdated check, but passes bDSS = True so the results
  ''' land in oSignalsDSS. It has no exception handler, so failures reach the caller.
  ''' </summary>
  Friend Function LoadDSSSignalsFromRegularSignals(ByVal oData As CRTData) As Boolean

    Dim nPeriod As Integer
    Dim nPCIndex As Integer
    Dim oPeriod As VelnoMex.CPeriod
    Dim oResult As ZenveLor.CVotingResultBase

    oResult = goVote.GetResult(msSymbol, msCountry, msExchange, mnSymbolType, False)

    For nPeriod = 0 To goVote.NumPeriods - 1
      oPeriod = goVote.Period(nPeriod)
      If oPeriod.Analyze = True Then
        nPCIndex = PCRecord(oPeriod.Periodicity, oPeriod.Compression, False)
        If nPCIndex < 0 Then
          'Vote line out of sync
          Return False
        End If

        If Not Me.LoadVoteLine(nPCIndex, oData, oResult, goConditionsMgr, False, 0, True) Then
          Return False
        End If
      End If
    Next nPeriod

    Return True

  End Function

  ''' <summary>
  ''' Clamps a Single into the Int32 range before converting. For example, 3.7 gives 4 (CInt rounds
  ''' to nearest, with halves going to even), 1E10 gives Int32.MaxValue and -1E10 gives
  ''' Int32.MinValue.
  ''' </summary>
  Private Function ConvertSingleToInteger(ByVal fValue As Single) As Integer
    If fValue >= Int32.MinValue And fValue <= Int32.MaxValue Then
      Return CInt(fValue)
    ElseIf fValue > Int32.MaxValue Then
      Return Int32.MaxValue
    Else
      Return Int32.MinValue
    End If
  End Function

  ''' <summary>
  ''' Writes one indicator series into a Single column of the LabSignalsEx table, creating the
  ''' column the first time it is needed. It walks trade dates from oTP and, for each date that has
  ''' a bar, updates the row keyed by symbol, country, exchange, type, date, periodicity and
  ''' compression. Any failure is rethrown wrapped in CException.
  ''' </summary>
  Private Sub DumpLabIndicatorColumns(ByVal sColName As String, _
                                      ByVal sSymbol As String, _
                                      ByVal oDP As ZenveLor.COTDPBase, _
                                      ByVal afLong() As Single, _
                                      ByVal tSettings As TypeAnalyzeSettings, _
                                      ByVal oTP As ZenveLor.INSTradePeriodPC)

    Dim oTableDef As dao.TableDef
    Dim oDate As System.DateTime
    Dim dEndDate As System.DateTime
    Dim dPriorDate As Date
    Dim nSignalBar As Integer
    Dim nBar As Integer
    Dim fValue As Single
    Dim sSQL As String
    Try
      oTableDef = goGlobals.gdbProfile.TableDefs("LabSignalsEx")
      If Not DAOFieldExists(oTableDef, sColName) Then
        DAOCreateField(goGlobals.gdbProfile, "LabSignalsEx", sColName, dao.DataTypeEnum.dbSingle, False, Nothing)
      End If

      ' In a floating backtest the range runs from the backtest end date to the lab data end date;
      ' otherwise it runs from the lab start date to the backtest end date.
      If tSettings.bFloatingBacktest Then
        oDate = tSettings.dBTEndDate
        dEndDate = goGlobals.LabModeEndDataDate
      Else
        oDate = goGlobals.LabModeStartDate
        dEndDate = tSettings.dBTEndDate
      End If
      Do While oDate < dEndDate
        nSignalBar = oDP.FindRecordByDate(oDate)
        If nSignalBar >= 0 Then
          ' For periodicities that are not time based, a row is written only when the second of
          ' the date is later than that of the previous date. dPriorDate starts at the default
          ' date, whose second is 0.
          If CPeriod.IsTimeBased(oDP.Periodicity) OrElse oDate.Second > dPriorDate.Second Then
            nBar = nSignalBar
            fValue = afLong(nSignalBar)

            ' Values and dates are formatted in US style for the SQL text, and the string fields
            ' are passed through SQLFixup before they are quoted.
            sSQL = "UPDATE [LabSignalsEx] SET " & sColName & " = " & NumericToUS(fValue) _
                   & " WHERE Symbol = '" & SQLFixup(sSymbol) & "' AND Country = '" & SQLFixup(oDP.Country) _
                   & "' AND ExchangeName ='" & SQLFixup(oDP.Exchange) _
                   & "' AND Type = " & CStr(oDP.SymbolType) & " AND [Date] = #" & DateFormatToUS(oDate) _
                   & "# AND Periodicity = " & CStr(oDP.Periodicity) & " AND Compression =" & CStr(oDP.Compression)
            goGlobals.gdbProfile.Execute(sSQL, dao.RecordsetOptionEnum.dbFailOnError)
          End If
        End If
        dPriorDate = oDate
        oDate = oTP.NextTradeDate(oDate)
        ' For periodicities that are not time based, the loop ends when NextTradeDate returns the
        ' same date again, because the date would otherwise never advance.
        If Not CPeriod.IsTimeBased(oDP.Periodicity) Then
          If oDate = dPriorDate Then Exit Sub
        End If
      Loop

    Catch ex As Exception
      Throw New CException(ex.Message, ex)
    End Try

  End Sub

#Region "Persistence"
  ''' <summary>
  ''' Rebuilds one record's signals from its "_VoteLine" blob, reading the layout that
  ''' SaveVoteLineSignals writes: a bar count, the last bar, then the signals. nNumDPRec is set to 0
  ''' first, so every early return reports zero. After the read it holds the stored count, even when
  ''' the outdated check then fails.
  ''' </summary>
  Private Function LoadVoteLine(ByVal nPCIndex As Integer, _
                                ByVal oData As CRTData, _
                                ByVal oResult As ZenveLor.CVotingResultBase, _
                                ByVal oConditionsMgr As ZenveLor.CConditionManager, _
                                ByVal bCheckOutdated As Boolean, _
                                ByRef nNumDPRec As Integer, _
                                ByVal bDSS As Boolean) As Boolean

    Dim vReader() As Byte
    Dim oBinReader As System.IO.BinaryReader
    Dim oBinDataStream As System.IO.MemoryStream
    Dim tVoteLine As TypeBarInfo
    Dim tCurrVoteLine As TypeBarInfo
    Dim oPrilaVik As ZenveLor.CNSDPBase

    nNumDPRec = 0

    If oData Is Nothing Then
      Return False
    End If

    If oResult Is Nothing Then
      Return False
    End If

    ' The signals are bound to this data object's date array, so a missing object or one with no
    ' bars cannot be used.
    oPrilaVik = CType(oData.DPObject(matPCS(nPCIndex).nPeriodicity, matPCS(nPCIndex).nCompression), ZenveLor.CNSDPBase)
    If oPrilaVik Is Nothing Then
      Return False
    End If

    If oPrilaVik.NumRec = 0 Then
      Return False
    End If

    ' The fixed 1900 date and the "_VoteLine" suffix must match the ones used in
    ' SaveVoteLineSignals for the blob to be found.
    vReader = oResult.LoadBinary(matPCS(nPCIndex).nPeriodicity, matPCS(nPCIndex).nCompression, #1/1/1900#, "_VoteLine")
    If vReader Is Nothing Then
      Return False
    End If

    oBinDataStream = New System.IO.MemoryStream(vReader)
    oBinReader = New System.IO.BinaryReader(oBinDataStream)
    Try
      nNumDPRec = oBinReader.ReadInt32()
      ' With the check on, the blob counts as current only if its stored bar count equals the live
      ' count and its stored last bar equals one built from the live last record. Any new or
      ' changed bar makes the load fail.
      If bCheckOutdated Then
        If nNumDPRec <> oPrilaVik.NumRec Then
          Return False
        End If

        tCurrVoteLine.FromBinary(oBinReader)

        tVoteLine.dDate = oPrilaVik.Date(oPrilaVik.NumRec - 1)
        tVoteLine.tQuote.fOpen = oPrilaVik.Open(oPrilaVik.NumRec - 1)
        tVoteLine.tQuote.fHigh = oPrilaVik.High(oPrilaVik.NumRec - 1)
        tVoteLine.tQuote.fLow = oPrilaVik.Low(oPrilaVik.NumRec - 1)
        tVoteLine.tQuote.fClose = oPrilaVik.Close(oPrilaVik.NumRec - 1)
        tVoteLine.tQuote.fVolume = oPrilaVik.Volume(oPrilaVik.NumRec - 1)
        tVoteLine.tQuote.fOpenInt = oPrilaVik.OpenInt(oPrilaVik.NumRec - 1)

        If tVoteLine.CompareTo(tCurrVoteLine, True) <> 0 Then
          Return False
        End If
      Else
        ' The bar is still read here so that the stream is positioned at the signals, even though
        ' it is not compared.
        tCurrVoteLine.FromBinary(oBinReader)
      End If

      If bDSS Then
        ' DSS and regular signals go into separate fields, so loading one kind never replaces the
        ' other.
        matPCS(nPCIndex).oSignalsDSS = goVote.GetSignals(oBinReader, oPrilaVik.ArrDate, oConditionsMgr)
      Else
        matPCS(nPCIndex).oSignals = goVote.GetSignals(oBinReader, oPrilaVik.ArrDate, oConditionsMgr)
      End If
      Return True
    Finally
      ' Closing the reader also closes the MemoryStream beneath it, on every return path.
      oBinReader.Close()
    End Try

  End Function

  ''' <summary>
  ''' Saves only the regular signals of the pair; DSS signals are saved by calling
  ''' SaveVoteLineSignals directly. A record that does not exist yet is created by PCRecord, and the
  ''' method returns if that record has no signals.
  ''' </summary>
  Private Sub SaveVoteLine(ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                           ByVal nCompression As Short)
    Dim nPCIndex As Integer

    nPCIndex = PCRecord(nPeriodicity, nCompression, False)
    If nPCIndex < 0 Then
      Exit Sub
    End If

    If matPCS(nPCIndex).oSignals Is Nothing Then
      Exit Sub
    End If

    SaveVoteLineSignals(nPeriodicity, nCompression, matPCS(nPCIndex).oSignals, False)

  End Sub

  ''' <summary>
  ''' Serializes a signal set together with the live bar count and last bar, then stores it as the
  ''' pair's "_VoteLine" blob in the DSS or regular voting result. It returns without saving when
  ''' there is no data object or it has no bars. The field order written here must stay in step with
  ''' LoadVoteLine.
  ''' </summary>
  Friend Sub SaveVoteLineSignals(ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                                 ByVal nCompression As Short, _
                                 ByVal oSignals As ZenveLor.CVotingSignalsBase, _
                                 ByVal bDSS As Boolean)

    Dim oVOData As ZenveLor.CNSDPBase
    Dim oBinStream As System.IO.MemoryStream
    Dim oBinWriter As System.IO.BinaryWriter
    Dim oVoteResult As ZenveLor.CVotingResultBase
    Dim tVoteLine As TypeBarInfo

    If moData Is Nothing Then
      Exit Sub
    End If

    oVOData = CType(moData.DPObject(nPeriodicity, nCompression), ZenveLor.CNSDPBase)
    If oVOData Is Nothing Then
      Exit Sub
    End If

    If oVOData.NumRec = 0 Then
      Exit Sub
    End If

    oBinStream = New System.IO.MemoryStream
    oBinWriter = New System.IO.BinaryWriter(oBinStream)

    ' The bar count is written first because LoadVoteLine reads it first and compares it with the
    ' live count when bCheckOutdated is set.
    oBinWriter.Write(oVOData.NumRec)

    If oVOData.NumRec > 0 Then
      tVoteLine.dDate = oVOData.Date(oVOData.NumRec - 1)
      tVoteLine.tQuote.fOpen = oVOData.Open(oVOData.NumRec - 1)
      tVoteLine.tQuote.fHigh = oVOData.High(oVOData.NumRec - 1)
      tVoteLine.tQuote.fLow = oVOData.Low(oVOData.NumRec - 1)
      tVoteLine.tQuote.fClose = oVOData.Close(oVOData.NumRec - 1)
      tVoteLine.tQuote.fVolume = oVOData.Volume(oVOData.NumRec - 1)
      tVoteLine.tQuote.fOpenInt = oVOData.OpenInt(oVOData.NumRec - 1)
    End If
    tVoteLine.ToBinary(oBinWriter)
    If bDSS Then
      ' The condition manager chosen by bDSS must be the same one used on load, so the two
      ' serializations stay separate.
      oSignals.ToBinary(oBinWriter, oVOData, True, False, False, False, False, 1, goConditionsMgrDSS())
    Else
      oSignals.ToBinary(oBinWriter, oVOData, True, False, False, False, False, 1, goConditionsMgr())
    End If

    oVoteResult = goVote.GetResult(msSymbol, msCountry, msExchange, mnSymbolType, bDSS)
    oVoteResult.SaveBinary(nPeriodicity, nCompression, #1/1/1900#, "_VoteLine", oBinStream.GetBuffer())
    oBinWriter.Close()

  End Sub

  ''' <summary>
  ''' A read-only lookup that returns -1 when the pair has no record. The getters below use it so
  ''' that a query never appends to matPCS.
  ''' </summary>
  Private Function FindPCIndex(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Integer

    Dim i As Integer
    Dim nIndex As Integer = -1

    For i = 0 To mnPCCount - 1
      If matPCS(i).nPeriodicity = nPeriodicity And matPCS(i).nCompression = nCompression Then
        nIndex = i
        Exit For
      End If
    Next

    Return nIndex

  End Function

#End Region

  Public Sub Initialize(ByVal sSymbol As String, _
                        ByVal sCountry As String, _
                        ByVal sExchange As String, _
                        ByVal nSymbolType As ZenveLor.enuSymbolType)
    Dim sProcess As String = String.Empty

    Try
      ' The caller tag string is passed along with the symbol identity to moSymbol.Initialize.
      moSymbol.Initialize(sSymbol, sCountry, sExchange, nSymbolType, "CAnalyze.Initialize")

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcess)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
    End Try
  End Sub

  ''' <summary>
  ''' Returns the pair's stored backtest start date, or Date.MinValue when the pair has no record.
  ''' </summary>
  Public Function BTStartDate(ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                              ByVal nCompression As Short) As Date

    Dim i As Integer
    Dim sProcess As String = String.Empty
    Try
      i = FindPCIndex(nPeriodicity, nCompression)
      If i >= 0 Then
        Return matPCS(i).dDataBTStart
      Else
        Return Date.MinValue
      End If

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcess)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)

    End Try

  End Function

  ''' <summary>
  ''' Returns the pair's stored backtest end date, or Date.MinValue when the pair has no record.
  ''' </summary>
  Public Function BTEndDate(ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                            ByVal nCompression As Short) As Date

    Dim i As Integer
    Dim sProcess As String = String.Empty
    Try
      i = FindPCIndex(nPeriodicity, nCompression)
      If i >= 0 Then
        Return matPCS(i).dDateBTEnd
      Else
        Return Date.MinValue
      End If

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcess)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)

    End Try

  End Function

  Public Property ShowReinforcedSignals() As Boolean
    Get
      Dim sProcess As String = String.Empty
      Try
        Return mbShowReinforcedSignals
      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcess)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                 "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)

      End Try

    End Get
    Set(ByVal bShowReinforcedSignals As Boolean)
      mbShowReinforcedSignals = bShowReinforcedSignals
    End Set
  End Property

  ''' <summary>
  ''' Returns the pair's last update time. For a missing record, Nothing converts to the default
  ''' DateTime, which is the same value as MinValue.
  ''' </summary>
  Public Function LastAnalysisRun(ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                                  ByVal nCompression As Short) As DateTime

    Dim i As Integer
    Dim sProcess As String = String.Empty
    Try
      i = FindPCIndex(nPeriodicity, nCompression)
      If i >= 0 Then
        Return matPCS(i).dLastUpdate
      Else
        Return Nothing
      End If

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcess)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)

    End Try

  End Function


  ''' <summary>
  ''' Returns the bar date of the pair's last analysis run. A missing record gives the default
  ''' DateTime, which matches the MinValue that PCRecord stores for a record that has not run.
  ''' </summary>
  Public Function BarDateAnalysisRun(ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                                     ByVal nCompression As Short) As DateTime

    Dim i As Integer
    Dim sProcess As String = String.Empty
    Try
      i = FindPCIndex(nPeriodicity, nCompression)
      If i >= 0 Then
        Return matPCS(i).dBarDateAnalysisRun
      Else
        Return Nothing
      End If

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcess)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)

    End Try

  End Function

  ''' <summary>
  ''' Returns the date of the newest bar in the live data. Date.MinValue stands for "no data" when
  ''' moData is Nothing, the pair has no data object, or it has no records.
  ''' </summary>
  Public Function LastBarDate(ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                              ByVal nCompression As Short) As Date

    Dim oDP As ZenveLor.IOTDP
    Dim nBar As Integer
    Dim sProcess As String = String.Empty
    Try
      If moData Is Nothing Then
        Return Date.MinValue
      End If

      oDP = moData.DPObject(nPeriodicity, nCompression)
      If oDP Is Nothing Then
        Return Date.MinValue
      End If

      If oDP.NumRec = 0 Then
        Return Date.MinValue
      End If
      nBar = oDP.NumRec - 1
      Return oDP.Date(nBar)

    Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcess)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
               "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)

    End Try

  End Function

#End Region

End Class
