' Implements the COM-visible data-provider manager that a voting/scan engine calls to obtain
' price-series objects, symbol objects, trade periods, list membership and fundamentals. Most
' interface members simply forward to global services; the core path is GetDP, which first
' marshals itself onto the thread owning gfrmThreadSynch. It then picks a real-time data reference
' by symbol kind, loads or refreshes that data, and returns either a detached copy of the series
' (freeing the reference) or the live series (keeping it). Two shared strings hold the symbol and
' group currently being plotted, and GetDP consults them for user-group requests.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports VelnoMex
Imports VTVotingEngine110
Imports QuariVex
Imports System.Windows.Forms

<ComClass("49DD3624-B067-4736-8004-9DC6369B177E", "CC62C9E6-C67C-4B84-85F3-68A394794EB6")> _
Public Class CDPMgr
    Implements IOTDPMgr

    ''' <summary>
    ''' Shared by every instance; GetDP uses it only in the "$UserGroup" path, and only when
    ''' CurrentPlottingSymbol is also set and matches the requested symbol.
    ''' </summary>
    Private Shared msCurrentPlottingGroup As String
    Private Shared msCurrentplottingSymbol As String

    ''' <summary>
    ''' Built once in the constructor so GetDP can hand the same delegate to Invoke whenever it is
    ''' called off the synchronizing thread.
    ''' </summary>
    Private mdelGetDP As GetDPDelegate

    Public Sub New()
        MyBase.New()

        mdelGetDP = New GetDPDelegate(AddressOf GetDP)
    End Sub

    Private Sub IOTDPMgr_GetConfirmingSymbolOT(ByVal nType As ZenveLor.enuDPConfirmation, ByVal sDPSymbol As String, ByVal sDPCountry As String, ByVal sDPExchange As String, ByVal nDPSymbolType As ZenveLor.enuSymbolType, ByRef sSymbol As String, ByRef sCountry As String, ByRef sExchange As String, ByRef nSymbolType As ZenveLor.enuSymbolType) Implements ZenveLor.IOTDPMgr.GetConfirmingSymbolOT

    End Sub

    ''' <summary>
    ''' Delegates to GetDPExEx with bKeepReference False, so callers of this member always receive a
    ''' copied series and hold no data reference.
    ''' </summary>
    Private Function IOTDPMgr_GetDPEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByRef tDPSymbol As ZenveLor.tSymbol, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal bUselDP As Boolean) As ZenveLor.IOTDP Implements ZenveLor.IOTDPMgr.GetDPEx
        Return IOTDPMgr_GetDPExEx(sSymbol, sCountry, sExchange, nSymbolType, tDPSymbol, nPeriodicity, nCompression, bUselDP, False)
    End Function

    ''' <summary>
    ''' The data reference produced by GetDP is discarded here; with bKeepReference True the caller
    ''' must release it through other means, because this member does not return it.
    ''' </summary>
    Private Function IOTDPMgr_GetDPExEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByRef tDPSymbol As ZenveLor.tSymbol, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal bUselDP As Boolean, ByVal bKeepReference As Boolean) As ZenveLor.IOTDP Implements ZenveLor.IOTDPMgr.GetDPExEx
        Dim oData As CRTData = Nothing

        Return GetDP(sSymbol, sCountry, sExchange, nSymbolType, tDPSymbol, nPeriodicity, nCompression, bUselDP, bKeepReference, oData)
    End Function

    Private Function IOTDPMgr_GetDataReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByRef tDPSymbol As ZenveLor.tSymbol, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal bUselDP As Boolean, ByRef oData As IOTRTData) As ZenveLor.IOTDP Implements IOTDPMgr.GetDataReference
        Dim oDP As IOTDP
        Dim oOtData As CRTData = Nothing

        oDP = GetDP(sSymbol, sCountry, sExchange, nSymbolType, tDPSymbol, nPeriodicity, nCompression, bUselDP, False, oOtData)

        ' GetDP returns a copy and has already released its data reference, so no reference is
        ' passed out for the caller to free again.
        oData = Nothing

        Return oDP
    End Function

    Private Sub IOTDPMgr_FreeDataReference(ByVal oRTData As IOTRTData) Implements ZenveLor.IOTDPMgr.FreeDataReference
        ' The CType cast requires the reference to be a CRTData; any other IOTRTData
        ' implementation raises InvalidCastException before the data server is reached.
        goDataServer.FreeReference(CType(oRTData, CRTData), Nothing)
    End Sub

    Private Function IOTDPMgr_GetSymbolObject(ByVal oDP As IOTDP) As ZenveLor.INSSymbol Implements ZenveLor.IOTDPMgr.GetSymbolObject
        Dim oSymbol As ZenveLor.INSSymbol

        oSymbol = New CSymbol
        ' Builds a fresh symbol object from the series' own identity fields; the caller owns it,
        ' since nothing here disposes it.
        oSymbol.Initialize(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType, "IOTDPMgr_GetSymbolObject")
        Return oSymbol
    End Function

    Private Function IOTDPMgr_GetTradePeriod(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As ZenveLor.INSTradePeriodPC Implements ZenveLor.IOTDPMgr.GetTradePeriod
        ' Trade periods are always requested in the system time zone, whatever the symbol's
        ' exchange.
        Return goTradePeriodMgr.GetReference(sSymbol, sCountry, sExchange, nPeriodicity, nCompression, ZenveLor.enuNSTimeZone.enuTZSystem, Nothing)
    End Function

    Private Function IOTDPMgr_CreateDP(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal oPeriod As ZenveLor.IPeriod) As ZenveLor.IOTDP Implements ZenveLor.IOTDPMgr.CreateDP
        Dim oDP As ZenveLor.IOTDP
        Dim dTickSize As Double
        Dim oSymbol As ZenveLor.INSSymbol
        Dim oCOT As ZenveLor.IOTCOTCommodityData
        Dim oDPConcrete As ZenveLor.IOTDP
        Dim oTradePeriod As ZenveLor.INSTradePeriodPC
        Dim oSeas As ZenveLor.IOTSeasonalityData

        Try
            ' Only forex, future, group and composite symbols have a tick size looked up; every
            ' other type passes a tick size of 0 to the new series.
            If nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeForex Or _
               nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeFuture Or _
               nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeGroup Or _
               nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeComposite Then
                oSymbol = New CSymbol
                oSymbol.Initialize(sSymbol, sCountry, sExchange, nSymbolType, "IOTDPMgr_CreateDP")
                dTickSize = oSymbol.TickSize
            End If

            ' COT and seasonality data exist only for forex and futures and are keyed by the
            ' symbol's commodity; oSymbol is guaranteed to be initialized here because these two
            ' types are a subset of the types handled above.
            If nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeForex Or _
               nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeFuture Then
                oCOT = goCOTData.Item(oSymbol.Commodity, True)
                oSeas = goSeasonality.Item(oSymbol.Commodity, True)
            Else
                oCOT = Nothing
                oSeas = Nothing
            End If
        Finally
            ' The temporary symbol object is disposed even if a lookup throws; dTickSize, oCOT and
            ' oSeas have already been copied out of it.
            If oSymbol IsNot Nothing Then oSymbol.Dispose()
        End Try

        oDPConcrete = New VTVotingEngine110.CDP()
        ' The trade period follows the base periodicity and compression of oPeriod, not any
        ' derived period the caller may request later.
        oTradePeriod = modUtilityMain.goTradePeriodMgr.GetReference(sSymbol, sCountry, sExchange, oPeriod.BasePeriodicity, oPeriod.BaseCompression, ZenveLor.enuNSTimeZone.enuTZSystem, Nothing)
        ' Passing Me lets the new series call back into this manager for further data.
        oDPConcrete.Initialize(sSymbol, sCountry, sExchange, nSymbolType, dTickSize, oPeriod, oTradePeriod, Me, oCOT, oSeas)

        oDP = oDPConcrete

        Return oDP
    End Function

    Private Function IOTDPMgr_InList(ByVal sListName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As Boolean Implements ZenveLor.IOTDPMgr.InList
        Dim bInList As Boolean

        bInList = False
        ' Only the list name "VTFocusList" (any letter case) is recognized; any other name returns
        ' False without a lookup.
        If StrComp(sListName, "VTFocusList", CompareMethod.Text) = 0 Then
            bInList = goDataServer.IsSymbolInList(sSymbol, sCountry, sExchange, nSymbolType, "")
        End If

        Return bInList
    End Function

    Private Function IOTDPMgr_ResolveSymbol(ByRef tSymbolToResolve As ZenveLor.tSymbol, ByRef tRefSymbol As ZenveLor.tSymbol, ByRef tSymbolResolved As ZenveLor.tSymbol) As Boolean Implements ZenveLor.IOTDPMgr.ResolveSymbol
        Return goOTProcessCallback.ResolveSymbolEx(tSymbolToResolve.sSymbol, tSymbolToResolve.sCountry, tSymbolToResolve.sExchange, tSymbolToResolve.nSymbolType, tRefSymbol, tSymbolResolved)
    End Function

    Private Function IOTDPMgr_GetFundamentalsSingle(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nFundamental As ZenveLor.enuFundamentalHistoricalField, ByVal adDates() As Date, ByVal nNumRec As Integer) As Single() Implements ZenveLor.IOTDPMgr.GetFundamentalsSingle
        Return goOmniScans.GetFundamentalsSingle(sSymbol, sCountry, sExchange, nSymbolType, nFundamental, adDates, nNumRec)
    End Function

    Private Function IOTDPMgr_GetFundamentalsDate(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nFundamental As ZenveLor.enuFundamentalHistoricalField, ByVal adDates() As Date, ByVal nNumRec As Integer) As Date() Implements ZenveLor.IOTDPMgr.GetFundamentalsDate
        Return goOmniScans.GetFundamentalsDate(sSymbol, sCountry, sExchange, nSymbolType, nFundamental, adDates, nNumRec)
    End Function

    ''' <summary>
    ''' Returns True only when OmniScans is installed, a scan list with the given name exists, and
    ''' one of its symbols matches; every failure path returns False.
    ''' </summary>
    Public Function SymbolExistsInScanList(ByVal sListName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType) As Boolean
        Dim bInList As Boolean
        Dim sSymbolListsInstalled As String
        Dim tSymbols() As tSymbol
        Dim i As Integer
        Dim nNumSymbols As Integer
        Dim oList As CSymbolList

        sSymbolListsInstalled = String.Empty
        Try
            bInList = False

            If Not goOmniScans.IsInstalled Then Exit Try

            ' List names are compared case-insensitively and the first match wins, so duplicate
            ' names resolve to the earlier list.
            With goOmniScans.GetListsReferences(False, "")
                For i = 0 To .Count - 1
                    If StrComp(.Item(i).ListName, sListName, CompareMethod.Text) = 0 Then
                        oList = .Item(i)
                        Exit For
                    End If
                Next
            End With

            ' An unknown list name leaves oList as Nothing, and the method returns False.
            If oList Is Nothing Then Exit Try
            oList.GetSymbolsUsedInVb60(tSymbols, nNumSymbols)
            For i = 0 To nNumSymbols - 1
                ' An empty country or exchange and enuSymbolTypeInvalid act as wildcards. For
                ' example, sSymbol "IBM" with empty sCountry and sExchange matches an "IBM" entry
                ' on any exchange, but only if its type matches nSymbolType.
                If StrComp(tSymbols(i).sSymbol, sSymbol, CompareMethod.Text) = 0 And _
                    (StrComp(tSymbols(i).sCountry, sCountry, CompareMethod.Text) = 0 Or Len(sCountry) = 0) And _
                    (StrComp(tSymbols(i).sExchange, sExchange, CompareMethod.Text) = 0 Or Len(sExchange) = 0) And _
                    (tSymbols(i).nSymbolType = nSymbolType Or nSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeInvalid) Then
                    bInList = True
                    Exit Try
                End If
            Next i
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sSymbolListsInstalled)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSymbolListsInstalled, False)
        End Try

        Return bInList
    End Function

    ''' <summary>
    ''' Read by GetDP when a "$UserGroup" symbol is requested: if it and CurrentPlottingSymbol are
    ''' set and the symbol matches, this group's data is used instead of the group found by lookup.
    ''' </summary>
    Public Shared Property CurrentPlottingGroup() As String
        Get
            Dim sExceptionInfo As String = String.Empty
            Try
                CurrentPlottingGroup = msCurrentPlottingGroup
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
            End Try
        End Get
        Set(ByVal value As String)
            msCurrentPlottingGroup = value
        End Set
    End Property

    ''' <summary>
    ''' The comparison against it in GetDP is case-sensitive, unlike most symbol comparisons in this
    ''' class.
    ''' </summary>
    Public Shared Property CurrentPlottingSymbol() As String
        Get
            Dim sExceptionInfo As String = String.Empty
            Try
                CurrentPlottingSymbol = msCurrentplottingSymbol
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sExceptionInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sExceptionInfo, False)
            End Try
        End Get
        Set(ByVal value As String)
            msCurrentplottingSymbol = value
        End Set
    End Property

    Private Function GetDP(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                           ByVal nSymbolType As ZenveLor.enuSymbolType, ByRef tDPSymbol As ZenveLor.tSymbol, _
                           ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, _
                           ByVal bUselDP As Boolean, ByVal bKeepReference As Boolean, _
                           ByRef oData As CRTData) As ZenveLor.IOTDP

        Dim sGroupName As String
        Dim oDP As ZenveLor.IOTDP
        Dim bDataLoadDone As Boolean
        Dim bUsePrincipalMarketData As Boolean
        Dim tPrincipalSymbol As ZenveLor.tSymbol
        Dim sKeyl2 As String
        Dim oReturnVal As Object
        Dim sDataSource As String

        ' Calls from other threads re-enter GetDP through Invoke on the synchronizing form. The
        ' delegate's ByRef parameters write back into aoArgs, so slots 4 and 9 are copied back to
        ' restore tDPSymbol and oData for the caller.
        If gfrmThreadSynch.InvokeRequired Then
            Dim aoArgs As Object() = New Object() {sSymbol, sCountry, sExchange, nSymbolType, _
                                                tDPSymbol, nPeriodicity, nCompression, bUselDP, bKeepReference, _
                                                oData}
            oReturnVal = gfrmThreadSynch.Invoke(mdelGetDP, aoArgs)
            tDPSymbol = DirectCast(aoArgs(4), ZenveLor.tSymbol)
            oData = CType(aoArgs(9), CRTData)
            If oReturnVal Is Nothing Then
                Return Nothing
            Else
                Return DirectCast(oReturnVal, ZenveLor.IOTDP)
            End If
        End If


        sGroupName = String.Empty
        sKeyl2 = String.Empty

        'Set the Principal Symbol in Focus List to be the sGroupName. Does not apply to Indices.
        If IsIndexSymbol(sSymbol) OrElse _
            Not goDataServer.IsSymbolInListEx(sSymbol, sCountry, sExchange, nSymbolType, sGroupName) Then
            ' "$UserGroup" means that tDPSymbol.sSymbol names either a group directly or a symbol
            ' whose group is found through goWorld; if neither exists, Nothing is returned.
            If StrComp(sSymbol, "$UserGroup", CompareMethod.Text) = 0 Then
                If goWorld.GroupExists(tDPSymbol.sSymbol) Then
                    oData = CType(goWorld.GetRTDataGroup(tDPSymbol.sSymbol), CRTData)
                ElseIf goWorld.FindSymbolEx(tDPSymbol.sSymbol, sSymbol, sKeyl2, sCountry, sExchange, sGroupName, nSymbolType) Then
                    If Len(msCurrentplottingSymbol) > 0 And msCurrentplottingSymbol = tDPSymbol.sSymbol And Len(msCurrentPlottingGroup) > 0 Then
                        oData = CType(goWorld.GetRTDataGroup(msCurrentPlottingGroup), CRTData)
                    Else
                        oData = CType(goWorld.GetRTDataGroup(sGroupName), CRTData)
                    End If
                Else
                    Return Nothing
                End If

            Else
                ' Other unlisted symbols must resolve to a principal symbol, whose market data is
                ' used under the group name "_DummyGp"; if resolution fails, GetDP returns
                ' Nothing.
                If Not goOTProcessCallback.ResolveSymbolEx(sSymbol, sCountry, sExchange, nSymbolType, tDPSymbol, tPrincipalSymbol) Then
                    Return Nothing
                End If

                sGroupName = "_DummyGp"
                bUsePrincipalMarketData = True

                'The Symbol Name refers to another symbol. Use the resolved principal symbol to get its DP.
                If bKeepReference Then
                    oData = goDataServer.KeepGetReference(tPrincipalSymbol.sSymbol, tPrincipalSymbol.sCountry, tPrincipalSymbol.sExchange, tPrincipalSymbol.nSymbolType)
                Else
                    oData = goDataServer.GetReferenceVT(tPrincipalSymbol.sSymbol, String.Empty, "", tPrincipalSymbol.sCountry, tPrincipalSymbol.sExchange, sGroupName, tPrincipalSymbol.nSymbolType, False, False, Nothing)
                End If
            End If
        ElseIf bKeepReference Then
            oData = goDataServer.KeepGetReference(sSymbol, sCountry, sExchange, nSymbolType)
        Else
            oData = goDataServer.GetReferenceVT(sSymbol, String.Empty, "", sCountry, sExchange, sGroupName, nSymbolType, False, False, Nothing)
        End If


        oDP = oData.DPObject(nPeriodicity, nCompression)
        ' With a real-time feed and a data load still pending, the load is treated as done so a
        ' refresh is not forced; otherwise both the load-done and initial-load flags must be True.
        If goGlobals.RealTimeDataFeed Then
            If goOTProcessCallback.DataLoadIsPending() Then
                bDataLoadDone = True
            Else
                bDataLoadDone = (oData.DataLoadDonePC(nPeriodicity, nCompression) AndAlso oData.InitialDataLoadedPC(nPeriodicity, nCompression))
            End If
        Else
            bDataLoadDone = (oData.DataLoadDonePC(nPeriodicity, nCompression) AndAlso oData.InitialDataLoadedPC(nPeriodicity, nCompression))
        End If
        ' Jumps to NewInstance only when a series already exists, its data is loaded, and this is
        ' not a kept principal-symbol request. A missing series, unloaded data, or a kept
        ' principal reference all fall through to Refresh.
        If (Not oDP Is Nothing) Then
            If Not bDataLoadDone Then GoTo Refresh
            If Not (bUsePrincipalMarketData AndAlso bKeepReference) Then GoTo NewInstance
        End If
Refresh:
        sDataSource = goOTProcessCallback.GetDefaultDataSource()
        ' The data source is switched only when it is unset or differs from the default, so
        ' matching references are not reset.
        If oData.DataSource Is Nothing OrElse oData.DataSource <> sDataSource Then
            oData.SetDataSource(sDataSource, "")
        End If

        oData.LoadData("", 0)

        'If bKeepReference and bUsePrincipalMarketData the Rt Data remains the same between calls. We need to load in the background
        'in case data is missing.
        If bKeepReference AndAlso (bUsePrincipalMarketData OrElse Not bDataLoadDone) Then
            oData.RequestMissingData(True)
        Else
            oDP = oData.DPObject(nPeriodicity, nCompression)
            'Call a method that will request synch Intra day data if there is no data.
            If Not oDP Is Nothing AndAlso oDP.NumRec = 0 Then
                oData.RequestIntradayDataByPC(nPeriodicity, nCompression)
            End If
        End If


NewInstance:
        'When bKeepReference is true, the reference is retained outside.
        oDP = oData.DPObject(nPeriodicity, nCompression)
        ' Without bKeepReference the caller receives a copy, and the data reference is freed
        ' immediately. The oData handed back ByRef therefore already points to a freed reference.
        If Not bKeepReference Then
            'Return a copy, so that the scan engine can set properties without influencing the market data objects.
            If Not oDP Is Nothing Then oDP = oDP.Copy()
            goDataServer.FreeReferenceEx(oData, True, Nothing, Nothing)
        Else

            ' With bKeepReference the live series is returned and oData stays referenced for the
            ' caller to release.
            oDP = oData.DPObject(nPeriodicity, nCompression)
        End If

        Return oDP
    End Function

    Private Function IsIndexSymbol(ByVal sSymbol As String) As Boolean
        ' Matches whole tokens only, case-sensitively. "$SECTOR" becomes "|$SECTOR|" and is found;
        ' "$SEC" becomes "|$SEC|" and is not; "$index" is not found; an empty symbol becomes "||",
        ' which does not occur.
        Return "|$INDEX|$SECTOR|$GROUP|$SUBGROUP|".IndexOf("|" & sSymbol & "|") >= 0
    End Function

    ''' <summary>
    ''' The signature must mirror GetDP exactly, including both ByRef parameters, so that the Invoke
    ''' call in GetDP can bind to it and copy tDPSymbol and oData back through the argument array.
    ''' </summary>
    Private Delegate Function GetDPDelegate(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                           ByVal nSymbolType As ZenveLor.enuSymbolType, ByRef tDPSymbol As ZenveLor.tSymbol, _
                           ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, _
                           ByVal bUselDP As Boolean, ByVal bKeepReference As Boolean, _
                           ByRef oData As CRTData) As ZenveLor.IOTDP

End Class
