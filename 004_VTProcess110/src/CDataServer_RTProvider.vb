' Handles the provider's IRTManagerEvents callbacks for CDataServer. Login and connection events
' write the status fields that InitializeRealTime_Login polls and that RTConnected and OpenHandle
' check, and they start or stop real-time processing. Data events go to the CRTData object
' registered for the handle in mcolHandles; events for unknown handles are counted but dropped.
' Handlers that dispatch set mbInEvent while they run, which CheckTimeouts and CloseHandle read.
' OnDataChange stamps mdLastDataChange, which CheckTimeouts uses to wait for a quiet period.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex


Partial Public Class CDataServer
    ''' <summary>
    ''' Every event received; a multi-field event adds its number of field changes.
    ''' </summary>
    Private mnEvents As Integer
    ''' <summary>
    ''' Events that reached a data object or were handled directly. GetProcessingStatistics reports
    ''' this count next to mnEvents.
    ''' </summary>
    Private mnEventsProcessed As Integer
    ''' <summary>
    ''' Starts at -1 so that the first reported value is always forwarded.
    ''' </summary>
    Private mnLastSecondsSinceUpdate As Integer = -1
    Private mdLastLogTime As Date = Now
    ''' <summary>
    ''' Minutes between resets of the interval statistics, used as a divisor of the current minute.
    ''' </summary>
    Private mnLogInterval As Integer

    Private mnNumTradesTotal As Integer
    Private mnNumTradesInterval As Integer
    ''' <summary>
    ''' Lag sums in milliseconds, held as Long so that many trades can be added up. The matching
    ''' averages use integer division.
    ''' </summary>
    Private mlLaggingTotal As Long
    Private mnAvgLaggingTotal As Integer
    Private mlLaggingInterval As Long
    Private mnAvgLaggingInterval As Integer
    Private mnNumBidsInterval As Integer
    Private mnNumAsksInterval As Integer
    Private mnNumBidsTotal As Integer
    Private mnNumAsksTotal As Integer
    Private mbStatsLogStarted As Boolean

#Region " RT-Handlers "

#Region " Status/messages "

    Private Sub OnStatusMessage(sMessage As String) Implements IRTManagerEvents.OnStatusMessage

        ' Counted even when the profile mode is invalid and the message is then ignored.
        mnEvents = mnEvents + 1
        mnEventsProcessed = mnEventsProcessed + 1
        If goProfile IsNot Nothing Then
            If (goProfile.ProfileMode = enuProfileMode.enuInvalid) Then Return
        End If

        sMessage = Trim(sMessage)

        If Len(sMessage) > 0 Then goProcess.ProcessMajor = moRTProvider.VendorName & ": " & sMessage

    End Sub

    Private Sub OnTimeSinceLastUpdate(nNumSeconds As Integer) Implements IRTManagerEvents.OnTimeSinceLastUpdate
        ' Forwards only changes, so a repeated value does not refresh the display.
        If mnLastSecondsSinceUpdate = nNumSeconds Then Return

        mnLastSecondsSinceUpdate = nNumSeconds
        goProcess.RTTimeSinceLastUpdate(nNumSeconds)
    End Sub

    Private Sub OnUserMessage(sMessage As String) Implements IRTManagerEvents.OnUserMessage

        mnEvents = mnEvents + 1
        mnEventsProcessed = mnEventsProcessed + 1

        sMessage = Trim(sMessage)
        If Not moUI Is Nothing And Len(sMessage) > 0 Then
            moUI.ShowMsgBox(sMessage, vbInformation, "Message from " & moRTProvider.VendorName & ":")
        End If
    End Sub

    Private Sub OnLogon(nErrCode As enuErrorCode) Implements IRTManagerEvents.OnLogon
        Log("RealTime OnLogon: " & RTStatusString(nErrCode))

        ' InitializeRealTime_Login polls this status: a failure status ends its wait, while
        ' success keeps it waiting for OnConnect.
        mnLoginStatus = nErrCode

        mbNonRecoverabeError = False
        'don't do anything with the logon info
        mnEvents = mnEvents + 1
        mnEventsProcessed = mnEventsProcessed + 1
    End Sub

    Private Sub OnConnect() Implements IRTManagerEvents.OnConnect
        Log("RealTime OnConnect: " & RTStatusString(mnLoginStatus))

        mnEvents = mnEvents + 1
        mnEventsProcessed = mnEventsProcessed + 1

        ' Allowing requests here is what lets RTConnected report True and OpenHandle open handles.
        ' mbConnected ends the login polling loop.
        mbRequestsAllowed = True
        mbConnected = True
        mbNonRecoverabeError = False

        ' In end-of-day mode, the connection is recorded but no handles are opened.
        If EOD = True Then Exit Sub

        goWorld.ResetDataLoadStatistics(CType(-100, enuPeriodicity), -1) 'this will trigger a refresh of the symbol list in the clock-page
        ' Missing data is requested only on a connection with no earlier disconnect. After
        ' OnDisconnect, ResetAllData or UpdateAllSessions have set the flag, handles reopen
        ' without data requests.
        StartRTProcessing(Not mbDisconnectReceived)
    End Sub

    Private Sub OnDisconnect(nErrCode As enuErrorCode) Implements IRTManagerEvents.OnDisconnect

        Log("RealTime OnDisconnect: " & RTStatusString(nErrCode))

        ' A disconnect requested by the program itself releases the data-server pause through
        ' goProcess.
        If nErrCode = enuErrorCode.enuErrorProgramaticDisconnect Then
            goProcess.PauseDataServer(False)
        End If

        mnEvents = mnEvents + 1
        mnEventsProcessed = mnEventsProcessed + 1

        mbRequestsAllowed = False
        mbConnected = False
        mbDisconnectReceived = True

        ' Recoverable errors only stop processing and keep the provider, so a later OnConnect can
        ' restart it. The other errors close the connection, mark the error as non-recoverable and
        ' tell the user to reconnect manually.
        If IsRecoverableError(nErrCode) Then
            StopRTProcessing()
        Else
            CloseConnection()
            mbNonRecoverabeError = True

            goProcess.ProcessMajor = TL("%1. Please manually reconnect from Tools menu.", RTStatusString(nErrCode))

        End If
        goWorld.ResetDataLoadStatistics(CType(-100, enuPeriodicity), -1) 'this will trigger a refresh of the symbol list in the clock-page
    End Sub

    Private Sub OnError(nErrCode As enuErrorCode, sErrDesc As String, sSource As String) Implements IRTManagerEvents.OnError
        mbInEvent = True
        mnEvents = mnEvents + 1
        mnEventsProcessed = mnEventsProcessed + 1

        Log("RT OnError: " & RTStatusString(nErrCode) & "; " & sErrDesc & " (" & sSource & ")")

        mbInEvent = False
    End Sub

    Private Sub OnSymbolError(nHandle As Integer, nErrCode As enuErrorCode) Implements IRTManagerEvents.OnSymbolError
        mbInEvent = True
        ' Errors for handles not in mcolHandles are neither counted nor logged.
        If mcolHandles.ContainsKey(nHandle) Then
            mnEvents = mnEvents + 1
            mnEventsProcessed = mnEventsProcessed + 1

            Dim oData As CRTData = mcolHandles.Item(nHandle)
            oData.OnSymbolError(nErrCode)

            Log("CDataServer:OnSymbolError " & moRTProvider.VendorName & "'" & oData.Symbol & "': " & RTStatusString(nErrCode))
        End If

        mbInEvent = False
    End Sub

    Private Sub OnFieldChange(nHandle As Integer, nNumFields As Short, anFields() As enuField, avValues() As Object, bCorrection As Boolean) Implements IRTManagerEvents.OnFieldChange
        mbInEvent = True

        mnEvents = mnEvents + 1

        If mcolHandles.ContainsKey(nHandle) Then
            mnEventsProcessed = mnEventsProcessed + 1
            Dim oData As CRTData = mcolHandles.Item(nHandle)
            oData.OnFieldChange(nNumFields, anFields, avValues, bCorrection)
        End If

        mbInEvent = False
    End Sub
    Private Sub LogRealTimeStats(nNumFieldChanges As Integer, pArrFieldChanges() As t_RTFieldChange)

        Dim dtETTime As Date = Now

        For i As Integer = 0 To nNumFieldChanges - 1
            ' Array.BinarySearch requires anFields to be sorted in ascending order.
            If Array.BinarySearch(pArrFieldChanges(i).anFields, enuField.enuFieldAsk) >= 0 Then
                mnNumAsksTotal += 1
                mnNumAsksInterval += 1
            End If

            If Array.BinarySearch(pArrFieldChanges(i).anFields, enuField.enuFieldBid) >= 0 Then
                mnNumBidsTotal += 1
                mnNumBidsInterval += 1
            End If

            Dim oDate As Date
            Dim nIdx As Integer
            Dim nLagging As Integer
            nIdx = Array.BinarySearch(pArrFieldChanges(i).anFields, enuField.enuFieldTradeTime)
            If nIdx >= 0 Then
                oDate = CType(pArrFieldChanges(i).aoValues(nIdx), Date)
                ' Lag in milliseconds: a tick is 100 ns, so dividing the tick difference by 10000
                ' gives ms. For example, a trade stamped 10:00:00.000 and handled at 10:00:01.250
                ' adds 1250.
                nLagging = CInt((dtETTime.Ticks - oDate.Ticks) \ 10000)

                mnNumTradesTotal += 1
                mnNumTradesInterval += 1

                mlLaggingTotal = mlLaggingTotal + nLagging
                mnAvgLaggingTotal = CInt(mlLaggingTotal \ mnNumTradesTotal)

                mlLaggingInterval = mlLaggingInterval + nLagging
                mnAvgLaggingInterval = CInt(mlLaggingInterval \ mnNumTradesInterval)
            End If
        Next i

        ' Interval counters restart on the first call in a new minute that is a multiple of
        ' mnLogInterval; with 5, that is at minutes 0, 5, 10 and so on. The totals keep
        ' accumulating.
        If dtETTime.Minute <> mdLastLogTime.Minute AndAlso (dtETTime.Minute Mod mnLogInterval = 0) Then
            If Not mbStatsLogStarted Then
                mbStatsLogStarted = True
            End If
            mnNumAsksInterval = 0
            mnNumBidsInterval = 0
            mnNumTradesInterval = 0
            mlLaggingInterval = 0
            mnAvgLaggingInterval = 0
            mdLastLogTime = dtETTime
        End If
    End Sub
    Private Sub OnMultiFieldChange(nHandle As Integer, nNumFieldChanges As Integer, pArrFieldChanges() As t_RTFieldChange) Implements IRTManagerEvents.OnMultiFieldChange
        mbInEvent = True

        ' Counted by the number of changes in the batch, not as one event.
        mnEvents = mnEvents + nNumFieldChanges

        If mcolHandles.ContainsKey(nHandle) Then
            mnEventsProcessed = mnEventsProcessed + nNumFieldChanges
            Dim oData As CRTData = mcolHandles.Item(nHandle)
            oData.OnMultiFieldChange(nNumFieldChanges, pArrFieldChanges)
            ' Statistics are gathered only when mbLogRTStats is on, and only for known handles.
            If mbLogRTStats Then
                LogRealTimeStats(nNumFieldChanges, pArrFieldChanges)
            End If
        End If
        mbInEvent = False
    End Sub

    Private Sub OnServerCorrection(sCountry As String, sExchange As String, nSymbolType As enuSymbolType, sSymbol As String, nPeriodicity As enuPeriodicity, nCompression As Short) Implements IRTManagerEvents.OnServerCorrection
        mbInEvent = True

        Try
            Dim oData As CRTData
            Dim sCntry As String
            Dim sExch As String
            Dim nST As enuSymbolType
            Dim sSym As String

            mnEvents = mnEvents + 1

            goProcess.DoEvents(True)

            Log("Received server correction: {0},{1},{2},{3},{4},{5}", sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression)

            ' With a read-only store the correction is only logged; nothing is deleted or
            ' reloaded.
            If moRTLoadSave.ReadOnly Then
                Log("Correction cannot be applied. {0} database is read-only", moRTLoadSave.VendorName)

                Return
            End If


            ' Stored data is deleted first, so the matching objects reload against the emptied
            ' store.
            moRTLoadSave.DeleteSymbol(sSymbol, sCountry, sExchange, nSymbolType, "", enuProfileMode.enuRT, nPeriodicity, nCompression, True)

            ' "*" in symbol, country or exchange, and -1 as type, act as wildcards. Each tracked
            ' object is matched by putting its own value in every wildcard part and comparing the
            ' two keys case-insensitively. For example, symbol "*" with a fixed country, exchange
            ' and type reloads every object that has those three values.
            If sCountry = "*" OrElse sExchange = "*" OrElse sSymbol = "*" _
                OrElse nSymbolType = -1 Then
                For Each oData In mcolRTData.Values
                    sCntry = VelnoMex.modUtility.TIIf(sCountry = "*", oData.Country, sCountry)
                    sExch = VelnoMex.modUtility.TIIf(sExchange = "*", oData.Exchange, sExchange)

                    nST = CType(VelnoMex.modUtility.TIIf(nSymbolType = -1, oData.SymbolType, nSymbolType), enuSymbolType)
                    sSym = VelnoMex.modUtility.TIIf(sSymbol = "*", oData.Symbol, sSymbol)

                    If String.Compare(CProcessUtils.Key(sSym, sCntry, sExch, nST), CProcessUtils.Key(oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType), True) = 0 Then
                        oData.ReloadData(False, True)
                    End If
                Next
            Else
                Dim sKey As String
                sKey = CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType)

                If mcolRTData.ContainsKey(sKey) Then
                    oData = mcolRTData.Item(sKey)
                    oData.ReloadData(False, True)
                End If
            End If
        Finally
            ' Cleared in Finally, so the early return for a read-only store also clears it.
            mbInEvent = False
        End Try
    End Sub

    Private Sub OnDataChange(nHandle As Integer, nPeriodicity As enuPeriodicity, nCompression As Short, nNumRecs As Integer, _
    adDateTime() As Date, afOpen() As Single, afHigh() As Single, afLow() As Single, afClose() As Single, afVolume() As Single, afOpenInt() As Single, _
    bEndOfData As Boolean, bCorrection As Boolean) Implements IRTManagerEvents.OnDataChange

        mbInEvent = True

        mnEvents = mnEvents + 1

        If mcolHandles.ContainsKey(nHandle) Then
            mnEventsProcessed = mnEventsProcessed + 1
            Dim oData As CRTData = mcolHandles.Item(nHandle)
            oData.OnDataChange(nPeriodicity, nCompression, nNumRecs, adDateTime, afOpen, afHigh, afLow, afClose, afVolume, afOpenInt, bEndOfData, bCorrection)
        End If

        ' Stamped even for unknown handles, so any data traffic delays the next timeout scan.
        mdLastDataChange = Timer

        mbInEvent = False
    End Sub
#End Region

#End Region

End Class
