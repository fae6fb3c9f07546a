' Keeps one shared real-time data object per symbol key and relays its callbacks to named
' subscribers of two kinds: bar and tick notifiees, and trade-tick notifiees. A subscriber is
' first registered by name (AddNotify or AddNotifyTicks). Symbols are then attached to it (Notify
' or NotifyTicks), which gets the data object from the signal watch with this class passed as both
' callbacks. Callbacks from data objects go only to subscribers whose symbol set holds the
' object's key, and removing a symbol or subscriber releases the data object only when no
' subscriber of either kind still lists that key. GetDP, the field value methods and
' GetLastBarInfo load history on demand and read values, and GetLastBarInfo picks its record by
' the global mode.
Option Strict On
Option Explicit On
Imports System.IO
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex.modUtilityMain
Imports VelnoMex.CPeriod
Imports ZenveLor.modMain
Imports ZenveLor.modOTError
Imports ZenveLor.enuMode
Imports ZenveLor.enuField
Imports ZenveLor.enuSymbolType
Imports ZenveLor.enuPeriodicity
Imports ZenveLor.enuDataChangedType
Public Class CDataManager
    Implements IDisposable
    Implements IDataManager
    Implements IOTDataNotify
    Implements IOTDataNotifyTicks

    ''' <summary>
    ''' Holds the set of symbols that one IOTDataNotify subscriber follows, keyed by the same string
    ''' Key builds, so the outer class can test membership with the key of an incoming data object.
    ''' </summary>
    Private Class CNotifyTick : Implements IDisposable
        Private moNotify As IOTDataNotify
        ''' <summary>
        ''' Keys are Key(symbol, country, exchange, type), and each value holds those four parts, so
        ''' ObtainDataObjects can rebuild the data objects from the values alone.
        ''' </summary>
        Private mcolSymbols As Dictionary(Of String, tSymbol)

        Friend Sub New(ByVal oNotify As IOTDataNotify)
            Me.moNotify = oNotify
            mcolSymbols = New Dictionary(Of String, tSymbol)
        End Sub

        ''' <summary>
        ''' Drops the subscriber and its symbol set; after this Contains, Keys and Symbols can no
        ''' longer be used, so callers read Keys before disposing.
        ''' </summary>
        Friend Sub Dispose()
            Me.moNotify = Nothing
            mcolSymbols = Nothing
            GC.SuppressFinalize(Me)
        End Sub

        Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
            Me.Dispose()
        End Sub

        ''' <summary>
        ''' Duplicate symbols are ignored, so adding the same symbol twice leaves one entry and one
        ''' later Remove is enough to drop it.
        ''' </summary>
        Friend Sub Add(ByVal sSymbol As String, ByVal sCountry As String, _
                       ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
            Dim sKey As String = Key(sSymbol, sCountry, sExchange, nSymbolType)
            Dim tNewSymbol As tSymbol
            If Not mcolSymbols.ContainsKey(sKey) Then
                tNewSymbol.sSymbol = sSymbol
                tNewSymbol.sCountry = sCountry
                tNewSymbol.sExchange = sExchange
                tNewSymbol.nSymbolType = nSymbolType
                mcolSymbols.Add(sKey, tNewSymbol)
            End If
        End Sub

        ''' <summary>
        ''' Removing a key that is not present does nothing.
        ''' </summary>
        Friend Sub Remove(ByVal sKey As String)
            If (mcolSymbols.ContainsKey(sKey)) Then
                mcolSymbols.Remove(sKey)
            End If
        End Sub

        Friend Function Contains(ByVal sKey As String) As Boolean
            Contains = mcolSymbols.ContainsKey(sKey)
        End Function

        ''' <summary>
        ''' Returns a new list rather than the live key collection, so callers can keep it after
        ''' Dispose or while the set changes.
        ''' </summary>
        Friend ReadOnly Property Keys() As List(Of String)
            Get
                Keys = New List(Of String)(mcolSymbols.Keys)
            End Get
        End Property

        Friend ReadOnly Property Symbols() As List(Of tSymbol)
            Get
                Symbols = New List(Of tSymbol)(mcolSymbols.Values)
            End Get
        End Property

        Friend ReadOnly Property DataNotify() As IOTDataNotify
            Get
                DataNotify = moNotify
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same symbol set as CNotifyTick, but for an IOTDataNotifyTicks subscriber that receives trade
    ''' arrays through NotifyTrades.
    ''' </summary>
    Private Class CNotifyTicks : Implements IDisposable
        Private moNotify As IOTDataNotifyTicks
        Private mcolSymbols As Dictionary(Of String, tSymbol)

        Friend Sub New(ByVal oNotify As IOTDataNotifyTicks)
            Me.moNotify = oNotify
            mcolSymbols = New Dictionary(Of String, tSymbol)
        End Sub

        Friend Sub Dispose()
            Me.moNotify = Nothing
            mcolSymbols = Nothing
            GC.SuppressFinalize(Me)
        End Sub

        Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
            Me.Dispose()
        End Sub

        Friend Sub Add(ByVal sSymbol As String, ByVal sCountry As String, _
                       ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
            Dim sKey As String = Key(sSymbol, sCountry, sExchange, nSymbolType)
            Dim tNewSymbol As tSymbol
            If Not mcolSymbols.ContainsKey(sKey) Then
                tNewSymbol.sSymbol = sSymbol
                tNewSymbol.sCountry = sCountry
                tNewSymbol.sExchange = sExchange
                tNewSymbol.nSymbolType = nSymbolType
                mcolSymbols.Add(sKey, tNewSymbol)
            End If
        End Sub

        Friend Sub Remove(ByVal sKey As String)
            If (mcolSymbols.ContainsKey(sKey)) Then
                mcolSymbols.Remove(sKey)
            End If
        End Sub

        Friend Function Contains(ByVal sKey As String) As Boolean
            Contains = mcolSymbols.ContainsKey(sKey)
        End Function

        Friend ReadOnly Property Keys() As List(Of String)
            Get
                Keys = New List(Of String)(mcolSymbols.Keys)
            End Get
        End Property

        Friend ReadOnly Property Symbols() As List(Of tSymbol)
            Get
                Symbols = New List(Of tSymbol)(mcolSymbols.Values)
            End Get
        End Property

        Friend ReadOnly Property DataNotify() As IOTDataNotifyTicks
            Get
                DataNotify = moNotify
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One data object per Key string, shared by every subscriber of both kinds that follows that
    ''' symbol; entries come from GetDataReferenceEx and are released through FreeDataReferenceEx.
    ''' </summary>
    Private mcolDataObjects As New Dictionary(Of String, IOTRTData)
    ''' <summary>
    ''' Subscribers keyed by their Name, so a second subscriber with a name already present is not
    ''' registered and its later Notify calls go to the first one's entry.
    ''' </summary>
    Private mcolNotifeesTick As New Dictionary(Of String, CNotifyTick)
    Private mcolNotifeesTicks As New Dictionary(Of String, CNotifyTicks)
    Private moSignalWatch As IOTSignalWatch
    Private moDataManager As IOTDPMgr

    ''' <summary>
    ''' The signal watch supplies and releases every data object; the data-point manager is used
    ''' only by ResolveSymbol.
    ''' </summary>
    Friend Sub New(ByVal oSignalWatch As IOTSignalWatch, ByVal oDPManager As IOTDPMgr)
        moSignalWatch = oSignalWatch
        moDataManager = oDPManager
    End Sub

    ''' <summary>
    ''' The order matters: data objects are freed first because that needs moSignalWatch, which is
    ''' cleared at the end, and subscriber sets are disposed before the dictionaries are dropped.
    ''' </summary>
    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        Dim oNotify As CNotifyTick
        Dim oNotifyTicks As CNotifyTicks

        Me.IDataManager_FreeDataObjects()
        'Free Data Notify Objects
        For Each oNotify In mcolNotifeesTick.Values
            oNotify.Dispose()
            oNotify = Nothing
        Next
        For Each oNotifyTicks In mcolNotifeesTicks.Values
            oNotifyTicks.Dispose()
            oNotifyTicks = Nothing
        Next
        'Clear Dictionaries and free object
        mcolDataObjects = Nothing
        mcolNotifeesTick = Nothing
        mcolNotifeesTicks = Nothing
        moSignalWatch = Nothing
        moDataManager = Nothing
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Must be called before Notify for this subscriber, since Notify ignores names that are not
    ''' registered here.
    ''' </summary>
    Private Sub IDataManager_AddNotify(ByVal oDataNotify As IOTDataNotify) Implements IDataManager.AddNotify
        'Add Data Notify Object
        If (Not mcolNotifeesTick.ContainsKey(oDataNotify.Name)) Then
            Dim oNotify As New CNotifyTick(oDataNotify)
            mcolNotifeesTick.Add(oDataNotify.Name, oNotify)
        End If
    End Sub

    Private Sub IDataManager_AddNotifyTicks(ByVal oDataNotify As IOTDataNotifyTicks) Implements IDataManager.AddNotifyTicks
        'Add Data Notify Object
        If (Not mcolNotifeesTicks.ContainsKey(oDataNotify.Name)) Then
            Dim oNotify As New CNotifyTicks(oDataNotify)
            mcolNotifeesTicks.Add(oDataNotify.Name, oNotify)
        End If
    End Sub

    ''' <summary>
    ''' Drops the subscriber and every data object that only it was using; a null subscriber or a
    ''' null name returns without change.
    ''' </summary>
    Private Sub IDataManager_RemoveNotify(ByVal oDataNotify As IOTDataNotify) Implements IDataManager.RemoveNotify
        Dim arrKeys As New List(Of String)
        If oDataNotify Is Nothing Then Exit Sub
        If oDataNotify.Name Is Nothing Then Exit Sub
        'Remove Data Notify Object and data objects 
        'if there are no other notifies using the data object 
        If (mcolNotifeesTick.ContainsKey(oDataNotify.Name)) Then
            Dim oNotify As CNotifyTick = mcolNotifeesTick(oDataNotify.Name)
            ' The keys are copied before Dispose because Dispose discards the subscriber's symbol
            ' set.
            arrKeys.AddRange(oNotify.Keys)
            oNotify.Dispose()
            oNotify = Nothing
            ' The subscriber is removed before the keys are checked, so its own entries do not
            ' keep the data objects alive.
            mcolNotifeesTick.Remove(oDataNotify.Name)
            'Free Data Object
            Dim sKey As String
            For Each sKey In arrKeys
                Me.KeepDataObjectAlive(sKey)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Mirrors RemoveNotify for trade-tick subscribers; KeepDataObjectAlive still checks both
    ''' subscriber kinds, so a symbol still held by a bar/tick subscriber keeps its data object.
    ''' </summary>
    Private Sub IDataManager_RemoveNotifyTicks(ByVal oDataNotify As IOTDataNotifyTicks) Implements IDataManager.RemoveNotifyTicks
        Dim arrKeys As New List(Of String)
        If oDataNotify Is Nothing Then Exit Sub
        If oDataNotify.Name Is Nothing Then Exit Sub
        'Remove Data Notify Object and data objects 
        'if there are no other notifies using the data object 
        If mcolNotifeesTicks.ContainsKey(oDataNotify.Name) Then
            Dim oNotify As CNotifyTicks = mcolNotifeesTicks(oDataNotify.Name)
            arrKeys.AddRange(oNotify.Keys)
            oNotify.Dispose()
            oNotify = Nothing
            mcolNotifeesTicks.Remove(oDataNotify.Name)
            'Free Data Object
            Dim sKey As String
            For Each sKey In arrKeys
                Me.KeepDataObjectAlive(sKey)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Attaches a symbol to a registered subscriber and makes sure a data object exists for it; if
    ''' the subscriber was not added through AddNotify, nothing is attached or created.
    ''' </summary>
    Private Sub IDataManager_Notify(ByVal sSymbol As String, _
                                        ByVal sCountry As String, _
                                        ByVal sExchange As String, _
                                        ByVal nSymbolType As ZenveLor.enuSymbolType, _
                                        ByVal oDataNotify As ZenveLor.IOTDataNotify) _
                                        Implements ZenveLor.IDataManager.Notify
        'AddNotify
        If (mcolNotifeesTick.ContainsKey(oDataNotify.Name)) Then
            Dim oNotify As CNotifyTick = mcolNotifeesTick(oDataNotify.Name)
            oNotify.Add(sSymbol, sCountry, sExchange, nSymbolType)
            Me.IDataManager_ObtainDataObject(sSymbol, sCountry, sExchange, nSymbolType)
        End If
    End Sub

    Private Sub IDataManager_NotifyTicks(ByVal sSymbol As String, _
                                        ByVal sCountry As String, _
                                        ByVal sExchange As String, _
                                        ByVal nSymbolType As ZenveLor.enuSymbolType, _
                                        ByVal oDataNotify As ZenveLor.IOTDataNotifyTicks) _
                                        Implements ZenveLor.IDataManager.NotifyTicks
        'AddNotify 
        If (mcolNotifeesTicks.ContainsKey(oDataNotify.Name)) Then
            Dim oNotify As CNotifyTicks = mcolNotifeesTicks(oDataNotify.Name)
            oNotify.Add(sSymbol, sCountry, sExchange, nSymbolType)
            Me.IDataManager_ObtainDataObject(sSymbol, sCountry, sExchange, nSymbolType)
        End If
    End Sub

    ''' <summary>
    ''' Detaches a symbol from the subscriber and frees its data object if no subscriber of either
    ''' kind still follows it.
    ''' </summary>
    Private Sub IDataManager_UnNotify(ByVal sSymbol As String, _
                                        ByVal sCountry As String, _
                                        ByVal sExchange As String, _
                                        ByVal nSymbolType As ZenveLor.enuSymbolType, _
                                        ByVal oDataNotify As ZenveLor.IOTDataNotify) _
                                        Implements ZenveLor.IDataManager.UnNotify
        'RemoveNotify
        Dim sKey As String = Me.Key(sSymbol, sCountry, sExchange, nSymbolType)
        If (mcolNotifeesTick.ContainsKey(oDataNotify.Name)) Then
            Dim oNotify As CNotifyTick = mcolNotifeesTick(oDataNotify.Name)
            oNotify.Remove(sKey)
        End If
        'Free data object
        Me.KeepDataObjectAlive(sKey)
    End Sub

    Private Sub IDataManager_UnNotifyTicks(ByVal sSymbol As String, _
                                        ByVal sCountry As String, _
                                        ByVal sExchange As String, _
                                        ByVal nSymbolType As ZenveLor.enuSymbolType, _
                                        ByVal oDataNotify As ZenveLor.IOTDataNotifyTicks) _
                                        Implements ZenveLor.IDataManager.UnNotifyTicks
        'RemoveNotify
        Dim sKey As String = Me.Key(sSymbol, sCountry, sExchange, nSymbolType)
        If (mcolNotifeesTicks.ContainsKey(oDataNotify.Name)) Then
            Dim oNotify As CNotifyTicks = mcolNotifeesTicks(oDataNotify.Name)
            oNotify.Remove(sKey)
        End If
        'Free data object
        Me.KeepDataObjectAlive(sKey)
    End Sub

    ''' <summary>
    ''' Only reports the dictionary; it never creates a data object.
    ''' </summary>
    Private Function IDataManager_ContainsDataObject(ByVal sSymbol As String, _
                                        ByVal sCountry As String, _
                                        ByVal sExchange As String, _
                                        ByVal nSymbolType As ZenveLor.enuSymbolType) _
                                        As Boolean _
                                        Implements ZenveLor.IDataManager.ContainsDataObject
        Dim sKey As String = Me.Key(sSymbol, sCountry, sExchange, nSymbolType)
        IDataManager_ContainsDataObject = mcolDataObjects.ContainsKey(sKey)
    End Function

    ''' <summary>
    ''' Looks up an existing data object and returns Nothing when none was obtained; it never asks
    ''' the signal watch for one.
    ''' </summary>
    Private Function IDataManager_GetDataObject(ByVal sSymbol As String, _
                                        ByVal sCountry As String, _
                                        ByVal sExchange As String, _
                                        ByVal nSymbolType As ZenveLor.enuSymbolType) _
                                        As ZenveLor.IOTRTData _
                                        Implements ZenveLor.IDataManager.GetDataObject
        Dim sKey As String
        sKey = Me.Key(sSymbol, sCountry, sExchange, nSymbolType)
        If (mcolDataObjects.ContainsKey(sKey)) Then
            Return mcolDataObjects(sKey)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the bar series for one symbol, periodicity and compression, creating the data object
    ''' and loading history if needed; Nothing when the preconditions fail, after Dispose, or when
    ''' the signal watch returns no data object.
    ''' </summary>
    Private Function IDataManager_GetDP(ByVal sSymbol As String, _
                                        ByVal sCountry As String, _
                                        ByVal sExchange As String, _
                                        ByVal nSymbolType As ZenveLor.enuSymbolType, _
                                        ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
                                        ByVal nCompression As Short) _
                                        As ZenveLor.CNSDPBase _
                                        Implements ZenveLor.IDataManager.GetDP
        Dim oRTData As IOTRTData
        Dim oDP As CNSDPBase
        Dim sKey As String
        Dim oSymbol As INSSymbol

        ' Both globals being Nothing is the only case that stops here; either one alone is enough
        ' to go on.
        If (goWorld Is Nothing AndAlso goProfile Is Nothing) Then Return Nothing
        If (mcolDataObjects Is Nothing) Then Return Nothing
        ' Periodicities that are not time-based are returned only when PCLoadedEx reports them
        ' loaded for this compression.
        If (Not IsTimeBased(nPeriodicity)) Then
            If (Not goIDataServer.PCLoadedEx(nPeriodicity, nCompression)) Then
                Return Nothing
            End If
        End If

        'Get Data Object
        sKey = Me.Key(sSymbol, sCountry, sExchange, nSymbolType)
        If (mcolDataObjects.ContainsKey(sKey)) Then
            oRTData = mcolDataObjects(sKey)
        Else
            'create data object
            oRTData = moSignalWatch.GetDataReferenceEx(sSymbol, sCountry, sExchange, nSymbolType, Me, Me)
            If Not oRTData Is Nothing Then
                mcolDataObjects.Add(sKey, oRTData)
            End If
        End If

        If Not oRTData Is Nothing Then
            ' History is loaded when the requested series is missing, the one-day series is
            ' missing, or the one-day series has no records.
            If oRTData.DP(nPeriodicity, nCompression) Is Nothing OrElse _
            oRTData.DP(enuPeriodicity.enuPeriodDaily, 1) Is Nothing OrElse _
                oRTData.DP(enuPeriodicity.enuPeriodDaily, 1).NumRec = 0 Then

                'Load Data
                If (goWorld Is Nothing AndAlso goProfile Is Nothing) Then Return Nothing

                ' Groups and composites load with an empty path and zero source; other types take
                ' the path and source from the symbol's fields.
                If nSymbolType = enuSymbolType.enuSymbolTypeGroup OrElse _
                   nSymbolType = enuSymbolType.enuSymbolTypeComposite Then
                    oRTData.LoadData("", 0)
                Else
                    'Hybrid
                    oSymbol = moSignalWatch.GetSymbol(oRTData.Symbol, oRTData.Country)
                    If Not oSymbol Is Nothing Then
                        If oSymbol.FieldExists("Path", enuFieldType.enuFieldTypeString) Then
                            ' If the "source" field does not fit a Short, CShort throws
                            ' OverflowException; when the symbol has no "Path" string field
                            ' nothing is loaded here.
                            oRTData.LoadData(oSymbol.GetString("Path"), CShort(oSymbol.GetLong("source")))
                        End If
                        oSymbol.Dispose()
                    End If
                End If
            End If

            ' The series is read again after any load above, rather than using the one tested
            ' earlier.
            oDP = CType(oRTData.DP(nPeriodicity, nCompression), CNSDPBase)
            If Not oDP Is Nothing Then
                'Check if data is loaded
                If oDP.NumRec = 0 Then
                    'Load Data
                    Call oRTData.LoadData("", 0)
                    ' A feed's symbol that nothing has charted has no stored bars: its bars are
                    ' asked of the feed and waited for, as a chart asks for them.
                    If oRTData.StreamingData AndAlso oRTData.DP(nPeriodicity, nCompression).NumRec = 0 Then oRTData.RequestAllMissingData(True, 30, True, CPeriod.IsIntradayPeriodicity(nPeriodicity))
                    ' Read once more so the caller gets the series as it stands after the load and
                    ' the feed request.
                    oDP = CType(oRTData.DP(nPeriodicity, nCompression), CNSDPBase)
                End If
            End If
            Return oDP
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses only an existing data object; if none was obtained, the Ex call returns 0 and leaves
    ''' dTimeStamp as the caller passed it.
    ''' </summary>
    Private Function IDataManager_GetRTFieldValue(ByVal sSymbol As String, _
                                                  ByVal sCountry As String, _
                                                  ByVal sExchange As String, _
                                                  ByVal nSymbolType As ZenveLor.enuSymbolType, _
                                                  ByVal nRTField As ZenveLor.enuField, _
                                                  ByVal bRealTime As Boolean, _
                                                  ByRef dTimeStamp As DateTime) _
                                                   As Double _
                                                   Implements ZenveLor.IDataManager.GetRTFieldValue
        Dim oRTData As IOTRTData
        oRTData = Me.IDataManager_GetDataObject(sSymbol, sCountry, sExchange, nSymbolType)
        IDataManager_GetRTFieldValue = Me.IDataManager_GetRTFieldValueEx(oRTData, nRTField, bRealTime, dTimeStamp)
    End Function

    ''' <summary>
    ''' With bRealTime the value is the live statistic; otherwise it is the end-of-day value, and
    ''' GetEODSingle also sets dTimeStamp.
    ''' </summary>
    Private Function IDataManager_GetRTFieldValueEx(ByVal oRTData As ZenveLor.IOTRTData, _
                                                  ByVal nRTField As ZenveLor.enuField, _
                                                  ByVal bRealTime As Boolean, _
                                                  ByRef dTimeStamp As DateTime) _
                                                   As Double _
                                                   Implements ZenveLor.IDataManager.GetRTFieldValueEx
        Dim oSymbol As INSSymbol

        If Not oRTData Is Nothing Then
            If (bRealTime) Then
                IDataManager_GetRTFieldValueEx = CDbl(oRTData.GetRTStatistic(nRTField))
                If oRTData.AllSessions Then
                    ' For objects that trade in all sessions the timestamp is simply one minute
                    ' past the current time.
                    dTimeStamp = Now.AddMinutes(1)
                Else
                    ' Otherwise one minute past now is passed to MakeTradeDate of the one-minute
                    ' trade period.
                    dTimeStamp = oRTData.TradePeriodPC(enuPeriodicity.enuPeriodMinutes, 1).MakeTradeDate(Now.AddMinutes(1))
                End If
            Else
                ' The end-of-day read needs the one-day series, so it is loaded from the symbol's
                ' path when it is missing.
                If oRTData.DP(enuPeriodicity.enuPeriodDaily, 1) Is Nothing Then
                    oSymbol = moSignalWatch.GetSymbol(oRTData.Symbol, oRTData.Country)
                    If (Not oSymbol Is Nothing) Then
                        If oSymbol.FieldExists("Path", enuFieldType.enuFieldTypeString) Then
                            oRTData.LoadData(oSymbol.GetString("Path"), CShort(oSymbol.GetLong("source")))
                        End If
                        oSymbol.Dispose()
                    End If
                End If

                ' A null oRTData skips both branches, and the function then returns 0.
                IDataManager_GetRTFieldValueEx = oRTData.GetEODSingle(nRTField, dTimeStamp)
            End If
        End If
    End Function

    ''' <summary>
    ''' Fills the index and date of the last bar to use and the close to value it at, picked by the
    ''' global mode; on a null or empty series, or when nothing is found, the ByRef values are left
    ''' as passed in.
    ''' </summary>
    Private Sub IDataManager_GetLastBarInfo(ByVal oDP As ZenveLor.CNSDPBase, _
                                            ByVal bBroker As Boolean, _
                                            ByRef nEndRec As Integer, _
                                            ByRef dEndDate As Date, _
                                            ByRef dLastClose As Double _
                                            ) Implements ZenveLor.IDataManager.GetLastBarInfo
        Dim dtDate As Date
        Dim nSkipNoTradeAdjust As Integer
        Dim bUseBaseDP As Boolean
        Dim oDPBase As CNSDPBase

        If oDP Is Nothing Then Return
        If oDP.NumRec <= 0 Then Return

        ' For the broker on a calculated period, the close comes from the series at its base
        ' periodicity and compression; if that series is missing the method exits without setting
        ' anything.
        If bBroker AndAlso oDP.Period.Calculated Then
            'Broker Module
            'The last close is obtained with the base periodicity
            oDPBase = oDP.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, _
                                       oDP.Period.BasePeriodicity, _
                                       oDP.Period.BaseCompression)
            If oDPBase Is Nothing Then
                Exit Sub
            End If
        Else
            ' bUseBaseDP is True exactly when oDPBase is oDP itself, which lets LAB mode reuse the
            ' index it found.
            bUseBaseDP = True
            oDPBase = oDP
        End If

        ' REAL mode takes the last record, e.g. NumRec 250 gives nEndRec 249 and its date, while
        ' the close is the last record of oDPBase, which for a calculated period can have another
        ' count.
        If (goGlobals.Mode = enuMode.REAL_MODE) Then
            nEndRec = oDP.NumRec - 1
            dEndDate = oDP.Date(nEndRec)

            dLastClose = oDPBase.Close(oDPBase.NumRec - 1)
        ElseIf (goGlobals.Mode = enuMode.LAB_MODE) Then
            ' LAB mode looks up the lab market date: by close date for periods that are not
            ' time-based and by date otherwise; a negative result leaves all outputs unchanged.
            dtDate = goGlobals.LabMarketDate

            If Not oDP.Period.TimeBased Then
                nEndRec = oDP.FindRecordByCloseDate(dtDate)
            Else
                nEndRec = oDP.FindRecordByDate(dtDate)
            End If

            If (nEndRec >= 0) Then
                dEndDate = oDP.Date(nEndRec)

                ' When oDPBase is a different series, the same date is looked up in it with the
                ' same time-based rule, and the close is set only if that lookup finds a record.
                If bUseBaseDP Then
                    nSkipNoTradeAdjust = nEndRec
                ElseIf Not oDPBase.Period.TimeBased Then
                    nSkipNoTradeAdjust = oDPBase.FindRecordByCloseDate(dtDate)
                Else
                    nSkipNoTradeAdjust = oDPBase.FindRecordByDate(dtDate)
                End If

                If nSkipNoTradeAdjust >= 0 Then _
                    dLastClose = oDPBase.Close(nSkipNoTradeAdjust)

            End If
        ElseIf (goGlobals.Mode = enuMode.GAME_MODE) Then
            ' GAME mode uses the game market date; oDP is searched with the time-based rule, but
            ' oDPBase is always searched by FindRecordByDate.
            dtDate = goGlobals.GameMarketDate
            If Not oDP.Period.TimeBased Then
                nEndRec = oDP.FindRecordByCloseDate(dtDate)
            Else
                nEndRec = oDP.FindRecordByDate(dtDate)
            End If
            If (nEndRec >= 0) Then
                dEndDate = oDP.Date(nEndRec)
                nSkipNoTradeAdjust = oDPBase.FindRecordByDate(dtDate)

                If nSkipNoTradeAdjust >= 0 Then _
                    dLastClose = oDPBase.Close(nSkipNoTradeAdjust)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Passes the call on to the data-point manager and returns False when there is none.
    ''' </summary>
    Private Function IDataManager_ResolveSymbol(ByRef tSymbolToResolve As ZenveLor.tSymbol, _
                                    ByRef tRefSymbol As ZenveLor.tSymbol, _
                                    ByRef tSymbolResolved As ZenveLor.tSymbol) As Boolean _
                                    Implements IDataManager.ResolveSymbol
        If moDataManager Is Nothing Then
            Return False
        Else
            Return moDataManager.ResolveSymbol(tSymbolToResolve, tRefSymbol, tSymbolResolved)
        End If
    End Function

    ''' <summary>
    ''' Gets a data object for every symbol that any subscriber of either kind follows; symbols
    ''' shared by several subscribers still get one object because ObtainDataObject skips existing
    ''' keys.
    ''' </summary>
    Private Sub IDataManager_ObtainDataObjects() Implements IDataManager.ObtainDataObjects
        Dim oNotify As CNotifyTick
        Dim oNotifyTicks As CNotifyTicks
        Dim tNotifySymbol As tSymbol
        If Not mcolNotifeesTick Is Nothing Then
            For Each oNotify In mcolNotifeesTick.Values
                For Each tNotifySymbol In oNotify.Symbols
                    Me.IDataManager_ObtainDataObject(tNotifySymbol.sSymbol, tNotifySymbol.sCountry, tNotifySymbol.sExchange, tNotifySymbol.nSymbolType)
                Next
            Next
        End If

        If Not mcolNotifeesTicks Is Nothing Then
            For Each oNotifyTicks In mcolNotifeesTicks.Values
                For Each tNotifySymbol In oNotifyTicks.Symbols
                    Me.IDataManager_ObtainDataObject(tNotifySymbol.sSymbol, tNotifySymbol.sCountry, tNotifySymbol.sExchange, tNotifySymbol.nSymbolType)
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Called by Notify, NotifyTicks and ObtainDataObjects; each new data object is given interest
    ''' in the trade time and last price fields before it is stored.
    ''' </summary>
    Private Sub IDataManager_ObtainDataObject(ByVal sSymbol As String, _
                                                ByVal sCountry As String, _
                                                ByVal sExchange As String, _
                                                ByVal nSymbolType As ZenveLor.enuSymbolType) _
                                                Implements ZenveLor.IDataManager.ObtainDataObject
        Dim oRTData As ZenveLor.IOTRTData
        Dim sKey As String

        sKey = Me.Key(sSymbol, sCountry, sExchange, nSymbolType)
        ' One data object is kept per key. Repeated calls do not add a second reference or repeat
        ' the field interests. Nothing is kept when the signal watch has no data object.
        If Not mcolDataObjects.ContainsKey(sKey) Then
            oRTData = moSignalWatch.GetDataReferenceEx(sSymbol, sCountry, sExchange, nSymbolType, Me, Me)
            If Not oRTData Is Nothing Then
                oRTData.AddFieldInterest(enuField.enuFieldTradeTime)
                oRTData.AddFieldInterest(enuField.enuFieldLast)
                mcolDataObjects.Add(sKey, oRTData)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Releases one data object whatever subscribers still list it; the subscriber sets are left
    ''' unchanged, so a later ObtainDataObjects brings it back.
    ''' </summary>
    Private Sub IDataManager_FreeDataObject(ByVal sSymbol As String, _
                                                ByVal sCountry As String, _
                                                ByVal sExchange As String, _
                                                ByVal nSymbolType As ZenveLor.enuSymbolType) _
                                                Implements ZenveLor.IDataManager.FreeDataObject
        Dim oRTData As ZenveLor.IOTRTData
        Dim sKey As String

        sKey = Me.Key(sSymbol, sCountry, sExchange, nSymbolType)

        If mcolDataObjects Is Nothing Then Exit Sub

        If (mcolDataObjects.ContainsKey(sKey)) Then
            oRTData = mcolDataObjects(sKey)
            moSignalWatch.FreeDataReferenceEx(oRTData, Me, Me)
            oRTData = Nothing
            mcolDataObjects.Remove(sKey)
        End If

    End Sub

    ''' <summary>
    ''' Releases every data object but keeps the subscriber sets, so ObtainDataObjects can rebuild
    ''' them all.
    ''' </summary>
    Private Sub IDataManager_FreeDataObjects() Implements ZenveLor.IDataManager.FreeDataObjects
        Dim oRTData As ZenveLor.IOTRTData

        If Not mcolDataObjects Is Nothing Then
            For Each oRTData In mcolDataObjects.Values
                moSignalWatch.FreeDataReferenceEx(oRTData, Me, Me)
                oRTData = Nothing
            Next
            mcolDataObjects.Clear()
        End If
    End Sub


    ''' <summary>
    ''' The same name is returned for both notify interfaces.
    ''' </summary>
    Public ReadOnly Property Name() As String Implements ZenveLor.IOTDataNotify.Name
        Get
            Dim sStackTrace As String = String.Empty
            Try
                Name = "BrokerageEngine.CDataManager"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE " & "EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Always False for this class.
    ''' </summary>
    Private ReadOnly Property IOTDataNotify_IsChart() As Boolean Implements ZenveLor.IOTDataNotify.IsChart
        Get
            IOTDataNotify_IsChart = False
        End Get
    End Property

    ''' <summary>
    ''' Forwards new bars only to bar/tick subscribers whose set holds the data object's key.
    ''' </summary>
    Public Sub NotifyBars(ByVal oRTData As IOTRTData, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nNumBars As Integer) Implements IOTDataNotify.NotifyBars
        Dim sStackTrace As String = String.Empty
        Try
            Dim sKey As String
            Dim arrNotifiees As List(Of CNotifyTick)
            Dim oNotify As CNotifyTick

            sKey = Me.Key(oRTData.Symbol, oRTData.Country, oRTData.Exchange, oRTData.SymbolType)

            ' The subscribers are copied to a list first, so a subscriber that adds or removes
            ' subscribers inside its callback does not break this loop.
            arrNotifiees = New List(Of CNotifyTick)(mcolNotifeesTick.Values)
            For Each oNotify In arrNotifiees
                If oNotify.Contains(sKey) Then
                    oNotify.DataNotify.NotifyBars(oRTData, nPeriodicity, nCompression, nNumBars)
                End If
            Next

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE " & "EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards every change to all bar/tick subscribers whatever their symbols, skipping any whose
    ''' subscriber reference has been cleared.
    ''' </summary>
    Public Sub NotifyChange(ByVal oRTData As IOTRTData, _
                        ByVal nMessage As enuDataChangedType, _
                        ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) _
                            Implements IOTDataNotify.NotifyChange
        Dim sStackTrace As String = String.Empty
        Try
            Dim arrNotifiees As List(Of CNotifyTick)
            Dim oNotify As CNotifyTick
            arrNotifiees = New List(Of CNotifyTick)(mcolNotifeesTick.Values)
            For Each oNotify In arrNotifiees
                If Not oNotify.DataNotify Is Nothing Then
                    oNotify.DataNotify.NotifyChange(oRTData, nMessage, nPeriodicity, nCompression)
                End If

            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE " & "EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards ticks the same way as NotifyBars, by key match over a copied list of subscribers.
    ''' </summary>
    Public Sub NotifyTick(ByVal oRTData As IOTRTData, ByVal bTrade As Boolean, ByVal bLastTick As Boolean) Implements IOTDataNotify.NotifyTick
        Dim sStackTrace As String = String.Empty
        Try
            Dim sKey As String
            Dim arrNotifiees As List(Of CNotifyTick)
            Dim oNotify As CNotifyTick
            sKey = Me.Key(oRTData.Symbol, oRTData.Country, oRTData.Exchange, oRTData.SymbolType)
            arrNotifiees = New List(Of CNotifyTick)(mcolNotifeesTick.Values)
            For Each oNotify In arrNotifiees
                If oNotify.Contains(sKey) Then
                    oNotify.DataNotify.NotifyTick(oRTData, bTrade, bLastTick)
                End If
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE " & "EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same name as the IOTDataNotify Name property.
    ''' </summary>
    Private ReadOnly Property IOTDataNotifyTicks_Name() As String Implements ZenveLor.IOTDataNotifyTicks.Name
        Get
            Dim sStackTrace As String = String.Empty
            Try
                IOTDataNotifyTicks_Name = "BrokerageEngine.CDataManager"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE " & "EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Passes the trade arrays ByRef to each trade-tick subscriber that follows the data object's
    ''' symbol.
    ''' </summary>
    Public Sub NotifyTrades(ByVal oRTData As IOTRTData, ByRef afTicks() As Single, ByRef adTimes() As Date) Implements IOTDataNotifyTicks.NotifyTrades
        Dim sStackTrace As String = String.Empty
        Try
            Dim sKey As String
            Dim oNotify As CNotifyTicks
            sKey = Me.Key(oRTData.Symbol, oRTData.Country, oRTData.Exchange, oRTData.SymbolType)
            For Each oNotify In mcolNotifeesTicks.Values
                If oNotify.Contains(sKey) Then
                    oNotify.DataNotify.NotifyTrades(oRTData, afTicks, adTimes)
                End If
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE " & "EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try
    End Sub


#Region " Private Properties and Methods "

    ''' <summary>
    ''' Frees the data object for the key only when no subscriber of either kind still lists it; a
    ''' key without a data object is ignored.
    ''' </summary>
    Private Sub KeepDataObjectAlive(ByVal sKey As String)
        Dim oNotify As CNotifyTick
        Dim oNotifiess As CNotifyTicks
        For Each oNotify In mcolNotifeesTick.Values
            If oNotify.Contains(sKey) Then
                Exit Sub
            End If
        Next
        For Each oNotifiess In mcolNotifeesTicks.Values
            If oNotifiess.Contains(sKey) Then
                Exit Sub
            End If
        Next
        If (Me.mcolDataObjects.ContainsKey(sKey)) Then
            moSignalWatch.FreeDataReferenceEx(Me.mcolDataObjects(sKey), Me, Me)
            Me.mcolDataObjects.Remove(sKey)
        End If
    End Sub

    ''' <summary>
    ''' Joins the four parts with semicolons; CStr gives the enum's numeric value, e.g. symbol
    ''' "ABC", country "US", exchange "XYZ" and a type of value 2 give "ABC;US;XYZ;2".
    ''' </summary>
    Private Shared Function Key(ByVal sSymbol As String, ByVal sCountry As String, _
            ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
        Key = sSymbol & ";" & sCountry & ";" & sExchange & ";" & CStr(nSymbolType)
    End Function

    ''' <summary>
    ''' Unlike Key, ToString writes the enum member names, so a KeyPC string never starts with the
    ''' matching Key string.
    ''' </summary>
    Private Shared Function KeyPC(ByVal sSymbol As String, ByVal sCountry As String, _
            ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, _
            ByVal nPeriodicity As enuPeriodicity, _
            ByVal nCompression As Short) _
            As String
        KeyPC = sSymbol & ";" & sCountry & ";" & sExchange & ";" & nSymbolType.ToString() & _
            ";" & nPeriodicity.ToString() & ";" & nCompression.ToString()
    End Function

#End Region

End Class
