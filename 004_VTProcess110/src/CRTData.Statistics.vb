' Produces the real-time statistics shown for a symbol: labelled text for one field, raw
' end-of-day numbers from the daily series, and resets or rebuilds of cached bar data. Each reader
' locates a series through PCRecord and the maryPCS table, keyed by periodicity and compression.
' GetRTStatisticEx prefers values from a bar of that series and falls back to quote values held in
' member fields; GetEODSingle reads only the daily series. ResetCachedData notifies listeners when
' a series is trimmed and, for group or pair-trader symbols, resets each component in mcolRTData
' too, while RecalculateGroupData calls CompositeCreateDP for every series those symbols hold.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic 'This will allow usage of VB.AppActivate
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports ZenveLor.modRTDataAccessMethods
Imports VelnoMex.CUtility
Imports VelnoMex.modUtilityMain
Imports VTVotingEngine110.CDP
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Drawing
Imports System.Runtime.InteropServices

Partial Public Class CRTData

Implements ZenveLor.IOTRTData
Implements ZenveLor.IOTDataNotify

    ''' <summary>
    ''' Builds a label plus formatted value for nField, using the short label when bShort is set.
    ''' The first Select reads one bar of the series; any field it leaves empty falls through to the
    ''' second Select, which reads cached quote fields, so a field handled by neither yields no
    ''' text. Only exceptions accepted by FilterNativeException are caught; they are logged and the
    ''' result stays as assigned so far.
    ''' </summary>
    Public Function GetRTStatisticEx(ByVal nField As ZenveLor.enuChartField, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal bShort As Boolean) As String Implements ZenveLor.IOTRTData.GetRTStatisticEx
                        
        Dim sTemp As String
        Dim oDP As ZenveLor.IOTDP
        Dim nRecNum As Integer
        Dim nPC As Integer
        Dim sExceptionInfo As String = String.Empty
        
        ' This is what is returned if an exception is caught before any text is assigned.
        GetRTStatisticEx = vbNullString
        
        Try
            
            ' Group symbols always try the bar path first; other symbols jump straight to the
            ' cached quote fields when the field is not a bar statistic and the feed is intraday.
            If Not IsGroupSymbolType(mnSymbolType) Then
                If Not IsBarStatistic(nField) AndAlso goDataServer.IsIntradayDataFeed Then GoTo IsBarStatistic
            End If
            
            ' 88ms
            nPC = PCRecord(nPeriodicity, nCompression) '
            ' Without a series for this periodicity and compression the result is empty.
            oDP = maryPCS(nPC).oDP
        
            If oDP Is Nothing Then
                GetRTStatisticEx = ""
                Exit Function
            End If
        
            ' Figure out the number of values to plot
            If (goGlobals.Mode = ZenveLor.enuMode.LAB_MODE) Then
            ' Figure Out the num of Value to Plot based on the date selection of lab mode
                nRecNum = oDP.FindRecordByDate(goGlobals.OT_Now())
            Else
                ' Need to get size of current period
                nRecNum = oDP.NumRec - 1
            End If
            
            ' Any index below 1, from either branch, returns empty, because the Prev and Net
            ' fields read the record at nRecNum - 1.
            If nRecNum < 1 Then
                GetRTStatisticEx = ""
                Exit Function
            End If
        
            ' Add in prices
            
            Select Case nField
                ' Fields with and without the bar prefix read the same bar; only the label
                ' differs. Last and Close both read the bar's close.
                Case YFieldOpen
                    sTemp = IIf(bShort, TL("O: "), TL("Open: ")) & FormatPrice(oDP.Open(nRecNum)) '1
                Case YFieldBarOpen
                    sTemp = IIf(bShort, TL("BO: "), TL("BOpen: ")) & FormatPrice(oDP.Open(nRecNum)) '1
                Case YFieldHigh
                    sTemp = IIf(bShort, TL("H: "), TL("High: ")) & FormatPrice(oDP.High(nRecNum)) '2
                Case YFieldBarHigh
                    sTemp = IIf(bShort, TL("BH: "), TL("High: ")) & FormatPrice(oDP.High(nRecNum)) '2
                Case YFieldLow
                    sTemp = IIf(bShort, TL("L: "), TL("Low: ")) & FormatPrice(oDP.Low(nRecNum)) '4
                Case YFieldBarLow
                    sTemp = IIf(bShort, TL("BL: "), TL("Low: ")) & FormatPrice(oDP.Low(nRecNum)) '4
                Case YFieldLast
                    sTemp = IIf(bShort, TL("C: "), TL("Last: ")) & FormatPrice(oDP.Close(nRecNum)) '8
                Case YFieldClose
                    sTemp = IIf(bShort, TL("C: "), TL("Close: ")) & FormatPrice(oDP.Close(nRecNum))
                Case YFieldBarClose
                    sTemp = IIf(bShort, TL("BC: "), TL("BClose: ")) & FormatPrice(oDP.Close(nRecNum))
                Case YFieldPrevClose
                    sTemp = IIf(bShort, TL("P: "), TL("Prev: ")) & FormatPrice(oDP.Close(nRecNum - 1)) '16
                Case YFieldBarPrevClose
                    sTemp = IIf(bShort, TL("BP: "), TL("BPrev: ")) & FormatPrice(oDP.Close(nRecNum - 1)) '16
                Case YFieldVolume
                    sTemp = IIf(bShort, TL("V: "), TL("Volume: ")) & FormatVolume(oDP.Volume(nRecNum)) '128
                Case YFieldBarVolume
                    sTemp = IIf(bShort, TL("BV: "), TL("BVolume: ")) & FormatVolume(oDP.Volume(nRecNum)) '128
                Case YFieldOpenInt
                    sTemp = IIf(bShort, TL("OI: "), TL("OpenInt: ")) & FormatVolume(oDP.OpenInt(nRecNum)) '256
                Case YFieldNet
                    ' Net is this bar's close minus the previous close, e.g. 10.50 - 10.00 shows
                    ' as 0.50.
                    sTemp = IIf(bShort, TL("N: "), TL("Net: ")) & Format(oDP.Close(nRecNum) - oDP.Close(nRecNum - 1), "0.00") '131072
                Case YFieldBarNet
                    sTemp = IIf(bShort, TL("BN: "), TL("BNet: ")) & Format(oDP.Close(nRecNum) - oDP.Close(nRecNum - 1), "0.00") '131072
                Case YFieldBarEnds
                    sTemp = IIf(bShort, TL("BE: "), TL("BarEnds: ")) & GetTimeTillBarComplete(oDP)
                Case YFieldNetPct
                    ' Skipped when the prior close is zero or negative, which leaves sTemp empty
                    ' so control falls through to the cached-field Select. The "0.00%" format
                    ' scales by 100, so (10.50 - 10.00) / 10.00 = 0.05 shows as 5.00%.
                    If oDP.Close(nRecNum - 1) > 0 Then
                        sTemp = IIf(bShort, TL("N%: "), TL("NetPct: ")) & Format((oDP.Close(nRecNum) - oDP.Close(nRecNum - 1)) / oDP.Close(nRecNum - 1), "0.00%")
                    End If
                Case YFieldBarNetPct
                    If oDP.Close(nRecNum - 1) > 0 Then
                        sTemp = IIf(bShort, TL("BN%: "), TL("BNetPct: ")) & Format((oDP.Close(nRecNum) - oDP.Close(nRecNum - 1)) / oDP.Close(nRecNum - 1), "0.00%")
                    End If
            End Select
                        
            ' A non-empty result from the bar path wins; otherwise the cached quote fields below
            ' are tried.
            If Len(sTemp) > 0 Then
                GetRTStatisticEx = sTemp
                Exit Function
            End If
            
' Reached by falling through or by the GoTo above; on the GoTo path oDP has not been assigned yet.
IsBarStatistic: ' incase we find out the datafeed is intraday down in the date feed specific stuff
        
            ' Add in prices
            
            If nField = YFieldBarEnds Then
                ' BarEnds needs the series for its trade period, and on the GoTo path it was never
                ' fetched, so it is looked up here.
                nPC = PCRecord(nPeriodicity, nCompression) '
                oDP = maryPCS(nPC).oDP
            End If
            
            ' These values come from member fields rather than bars, so they do not depend on
            ' nRecNum or the lab-mode date.
            Select Case nField
                Case YFieldOpen
                    sTemp = IIf(bShort, TL("O: "), TL("Open: ")) & FormatPrice(mfFieldOpen) '1
                Case YFieldHigh
                    sTemp = IIf(bShort, TL("H: "), TL("High: ")) & FormatPrice(mfFieldHigh) '2
                Case YFieldLow
                    sTemp = IIf(bShort, TL("L: "), TL("Low: ")) & FormatPrice(mfFieldLow) '4
                Case YFieldLast
                    sTemp = IIf(bShort, TL("LS: "), TL("Last: ")) & FormatPrice(mfFieldLast) '8
                Case YFieldClose
                    sTemp = IIf(bShort, TL("C: "), TL("Close: ")) & FormatPrice(mfFieldClose)
                Case YFieldPrevClose
                    sTemp = IIf(bShort, TL("P: "), TL("Prev: ")) & FormatPrice(mfFieldPrevClose) '16
                Case YFieldVolume
                    sTemp = IIf(bShort, TL("V: "), TL("Volume: ")) & FormatVolume(mfFieldVolume) '128
                Case YFieldOpenInt
                    sTemp = IIf(bShort, TL("OI: "), TL("OpenInt: ")) & FormatVolume(mfFieldOpenInt) '256
                Case YFieldNet
                    sTemp = IIf(bShort, TL("N: "), TL("Net: ")) & FormatPrice(mfFieldNet) '131072
                Case YFieldNetPct
                    ' The cached net percent is formatted with "0.00", without the scaling by 100
                    ' that the bar path applies.
                    sTemp = IIf(bShort, TL("N%: "), TL("NetPct: ")) & Format(mfFieldNetPct, "0.00")
                Case YField52WeekHigh
                    sTemp = IIf(bShort, TL("52H: "), TL("52W High: ")) & FormatPrice(mfField52WeekHigh)
                Case YField52WeekLow
                    sTemp = IIf(bShort, TL("52L: "), TL("52W Low: ")) & FormatPrice(mfField52WeekLow)
                Case YFieldTradeTime
                    sTemp = IIf(bShort, TL("T: "), TL("Trade: ")) & Format(mdFieldTradeTime, "HH:mm:ss")
                Case YFieldTradeSize
                    sTemp = IIf(bShort, TL("TS: "), TL("TradeSize: ")) & FormatVolume(mfFieldTradeSize)
                Case YFieldBidIndicator
                    sTemp = IIf(bShort, TL("BI: "), TL("BidInd: ")) & msFieldBidIndicator
                Case YFieldBid
                    sTemp = IIf(bShort, TL("B: "), TL("Bid: ")) & FormatPrice(mfFieldBid)
                Case YFieldAsk
                    sTemp = IIf(bShort, TL("A: "), TL("Ask: ")) & FormatPrice(mfFieldAsk)
                Case YFieldBidSize
                    sTemp = IIf(bShort, TL("BS: "), TL("BidSize: ")) & FormatVolume(mfFieldBidSize)
                Case YFieldAskSize
                    sTemp = IIf(bShort, TL("AS: "), TL("AskSize: ")) & FormatVolume(mfFieldAskSize)
                Case YFieldBidExchange
                    sTemp = IIf(bShort, TL("BEx: "), TL("BidEx: ")) & msFieldBidExchange
                Case YFieldAskExchange
                    sTemp = IIf(bShort, TL("AEx: "), TL("AskEx: ")) & msFieldAskExchange
                Case YFieldSymbol
                    ' In game mode the symbol is replaced with fixed text and country, exchange
                    ' and type are left blank.
                    sTemp = IIf(bShort, TL("Sym: "), TL("Symbol: ")) & IIf(goGlobals.Mode = ZenveLor.enuMode.GAME_MODE, "Game Symbol", msSymbol)
                Case YFieldCountry
                    sTemp = IIf(bShort, TL("Cntr: "), TL("Country: ")) & IIf(goGlobals.Mode = ZenveLor.enuMode.GAME_MODE, "", msCountry)
                Case YFieldExchange
                    sTemp = IIf(bShort, TL("Ex: "), TL("Exchange: ")) & IIf(goGlobals.Mode = ZenveLor.enuMode.GAME_MODE, "", msExchange)
                Case YFieldType
                    sTemp = IIf(bShort, TL("Tp: "), TL("Type: ")) & IIf(goGlobals.Mode = ZenveLor.enuMode.GAME_MODE, "", CSymbol.ConvertSymbolTypeToString(mnSymbolType))
                Case YFieldBarEnds
                    sTemp = IIf(bShort, TL("BE: "), TL("BarEnds: ")) & GetTimeTillBarComplete(oDP)
            End Select
        
            ' For a field neither Select handles, such as BarNetPct when the prior close is not
            ' positive, this returns an empty value.
            GetRTStatisticEx = sTemp
            
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sExceptionInfo)
                    
            ' The native details gathered by the filter are appended to the managed stack trace
            ' before logging.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
            
        End Try
        
    End Function
    
    ''' <summary>
    ''' Returns one field from the last record of the daily, compression-1 series and sets
    ''' dTimeStamp to the close time that value belongs to. A missing series, fewer than two records
    ''' or no trade period return 0 with dTimeStamp left at its initial value.
    ''' </summary>
    Private Function GetEODSingle(ByVal nFieldID As ZenveLor.enuField, ByRef dTimeStamp As Date) As Single Implements ZenveLor.IOTRTData.GetEODSingle
        ' 150 per call
        Dim dOpenTime As Date
        Dim dLastTradeDate As Date
        Dim dDate As Date
        Dim fPrevClose As Single
        Dim nPC As Integer
        Dim oDP As ZenveLor.CNSDPBase
        Dim oTP As ZenveLor.INSTradePeriodPC
        
        dTimeStamp = #1/1/1970#
        
        nPC = PCRecord(ZenveLor.enuPeriodicity.enuPeriodDaily, 1)
        oDP = maryPCS(nPC).oDP
       
        If oDP Is Nothing Then
            GetEODSingle = 0
            Exit Function
        End If
        
        ' Two records are needed because PrevClose, Net and NetPct read the record at NumRec - 2.
        If oDP.NumRec < 2 Then
            GetEODSingle = 0
            Exit Function
        End If
        
        dLastTradeDate = oDP.Date(oDP.NumRec - 1)
        
        oTP = oDP.TradePeriod(ZenveLor.enuPeriodicity.enuPeriodDaily, 1)
        If oTP Is Nothing Then
            GetEODSingle = 0
            Exit Function
        End If
        
        dOpenTime = oTP.MakeTradeDate(goGlobals.OT_Now)
        dDate = oTP.MakeCloseDate(goGlobals.OT_Now)
        ' When the last daily bar belongs to the current trade date, the stamp is today's close,
        ' or the current time if that close is not after the open; otherwise it is the close of
        ' the trade date one bar after the last record.
        If dOpenTime = dLastTradeDate Then
            If dDate > dOpenTime Then
                dTimeStamp = dDate
            Else
                dTimeStamp = goGlobals.OT_Now
            End If
        Else
            dLastTradeDate = oTP.DateBarsAfter(dLastTradeDate, 1)
            dTimeStamp = oTP.MakeCloseDate(dLastTradeDate)
        End If
       
        Select Case nFieldID
            Case ZenveLor.enuField.enuFieldHigh
                GetEODSingle = oDP.High(oDP.NumRec - 1) '2
            Case ZenveLor.enuField.enuFieldLow
                GetEODSingle = oDP.Low(oDP.NumRec - 1) '4
            Case ZenveLor.enuField.enuFieldOpen
                GetEODSingle = oDP.Open(oDP.NumRec - 1) '1
            Case ZenveLor.enuField.enuFieldLast
                GetEODSingle = oDP.Close(oDP.NumRec - 1)  '8
            Case ZenveLor.enuField.enuFieldClose
                GetEODSingle = oDP.Close(oDP.NumRec - 1)
            Case ZenveLor.enuField.enuFieldPrevClose
                GetEODSingle = oDP.Close(oDP.NumRec - 2) '16
            Case ZenveLor.enuField.enuFieldVolume
                GetEODSingle = oDP.Volume(oDP.NumRec - 1) '128
            Case ZenveLor.enuField.enuFieldOpenInt
                GetEODSingle = oDP.OpenInt(oDP.NumRec - 1) '256
            Case ZenveLor.enuField.enuFieldNet ' 131072
                GetEODSingle = oDP.Close(oDP.NumRec - 1) - oDP.Close(oDP.NumRec - 2)
            Case ZenveLor.enuField.enuFieldNetPct ' 262144
                ' Returned as a fraction, not a percentage: closes of 52 and 50 give (52 - 50) /
                ' 50 = 0.04; a prior close of 0 or less gives 0.
                fPrevClose = oDP.Close(oDP.NumRec - 2)
                If fPrevClose > 0 Then
                    GetEODSingle = (oDP.Close(oDP.NumRec - 1) - fPrevClose) / fPrevClose
                Else
                    GetEODSingle = 0
                End If
            ' Quote and 52-week fields have no daily-bar source here and return 0, as does any
            ' field not listed.
            Case ZenveLor.enuField.enuField52WeekHigh
                GetEODSingle = 0
            Case ZenveLor.enuField.enuField52WeekLow
                GetEODSingle = 0
            Case ZenveLor.enuField.enuFieldAsk
                GetEODSingle = 0
            Case ZenveLor.enuField.enuFieldBid
                GetEODSingle = 0
            Case ZenveLor.enuField.enuFieldBidSize
                GetEODSingle = 0
            Case ZenveLor.enuField.enuFieldAskSize
                GetEODSingle = 0
            Case ZenveLor.enuField.enuFieldTradeSize
                GetEODSingle = 0
            Case Else
                GetEODSingle = 0
        End Select
        
    End Function
    
    ''' <summary>
    ''' Trims the series for this periodicity and compression with ReduceData(0) and, only when that
    ''' reports a change, reprocesses it and sends a Reset notification to each registered listener.
    ''' </summary>
    Public Sub ResetCachedData(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short)
        
        Dim bChanged As Boolean
        Dim sExceptionInfo As String = String.Empty
        
        Try
            Dim nPC As Integer
            Dim oRTData As CRTData
            Dim oNotify As ZenveLor.IOTDataNotify = Nothing
            
            nPC = PCRecord(nPeriodicity, nCompression)
            
            With maryPCS(nPC)
                ' ProcessDP runs only when ReduceData returns True, so an unchanged series is
                ' neither reprocessed nor announced.
                If .oDP.ReduceData(0) Then
                    .oDP.ProcessDP(False, False, 0, gbTraceData)
                    bChanged = True
                End If
                
                If bChanged Then
                    ' Listeners are called while mcolNotify is locked, so this loop is serialised
                    ' with other code locking the same collection; the periodicity and compression
                    ' sent come from the stored period.
                    SyncLock mcolNotify
                        For Each oNotify In mcolNotify
                            If Not oNotify Is Nothing Then
                                oNotify.NotifyChange(Me, ZenveLor.enuDataChangedType.Reset, .oPeriod.Periodicity, .oPeriod.Compression)
                            End If
                        Next
                    End SyncLock
                End If
            End With
            
            ' Pass the reset on to the component symbols
            If mnSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeGroup Or mbPairTrader Then
                ' Each component is enabled before its own reset, and that call notifies the
                ' component's own listeners.
                For Each oRTData In mcolRTData.Values
                    oRTData.Enabled = True
                    oRTData.ResetCachedData(nPeriodicity, nCompression)
                Next
            End If
            
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sExceptionInfo)
            
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
            
        End Try
        
    End Sub
    
    ''' <summary>
    ''' For group or pair-trader symbols, calls CompositeCreateDP once per maryPCS entry with that
    ''' entry's periodicity and compression; other symbol types do nothing.
    ''' </summary>
    Public Sub RecalculateGroupData()
        
        Dim sExceptionInfo As String = String.Empty
        
        Try
            If mnSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeGroup OrElse mbPairTrader Then
                For nPC As Integer = 0 To maryPCS.Length - 1
                    CompositeCreateDP(maryPCS(nPC).oPeriod.Periodicity, maryPCS(nPC).oPeriod.Compression)
                Next
            End If
            
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sExceptionInfo)
            
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
            
        End Try
        
    End Sub
    
End Class
