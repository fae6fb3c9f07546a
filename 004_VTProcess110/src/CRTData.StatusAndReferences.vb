' Reports the load, save and freshness status of a real-time data object and keeps the list of
' objects listening to it. Status queries take one of two paths. Spread and pair-trader symbols
' combine the answers of the dependent objects in mcolRTData. Other symbols combine the flags of
' their per-periodicity records in maryPCS, indexed 0 to mnPCCount - 1. SetDataSource and
' SetDataSourceDirect pick the loader in moLoadSave and set the native flag that DataLoadDonePC
' reads; the source properties return empty strings while that loader is Nothing. AddReference and
' FreeReference change the listener collections under a lock on mcolNotify, and the reference
' queries take the same lock.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports QuariVex.modNSUtility
Imports ZenveLor
Imports ZenveLor.enuPeriodicity
Imports VelnoMex
Imports VelnoMex.modStrings
Imports QuariVex
Imports VTGraphs110
Imports VTWeb110.modMain

Partial Public Class CRTData
    Implements ZenveLor.IOTRTData
    Implements ZenveLor.IOTDataNotify

    Public ReadOnly Property DataStatus() As enuDataStatus
        Get
            DataStatus = mnDataStatus
        End Get
    End Property

    ''' <summary>
    ''' Returns the loader's vendor name. Resume Next swallows a failing loader call, so the
    ''' property then returns Nothing instead of raising.
    ''' </summary>
    ReadOnly Property DataSource() As String
        Get
            On Error Resume Next
            If moLoadSave Is Nothing Then
                DataSource = ""
            Else
                DataSource = moLoadSave.VendorName
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only directory-based loaders have a file path. The path is always built for daily
    ''' periodicity with compression 1, whatever periodicities this object holds.
    ''' </summary>
    ReadOnly Property DataPathFull() As String
        Get
            On Error Resume Next
            If moLoadSave Is Nothing Then
                DataPathFull = ""
            ElseIf moLoadSave.DirectoryBased = True Then
                DataPathFull = moLoadSave.FullPath(msSymbol, msCountry, msExchange, mnSymbolType, msDataPath, enuPeriodicity.enuPeriodDaily, 1)
            Else
                DataPathFull = ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Mirrors DataPathFull: it gives the stored path only when the loader is directory-based and
    ''' an empty string otherwise.
    ''' </summary>
    ReadOnly Property DataPath() As String
        Get
            On Error Resume Next
            If moLoadSave Is Nothing Then
                DataPath = ""
            ElseIf moLoadSave.DirectoryBased = True Then
                DataPath = msDataPath
            Else
                DataPath = ""
            End If
        End Get
    End Property

    Friend ReadOnly Property LastTradeAt() As Date
        Get
            LastTradeAt = mdLastTradeAt
        End Get
    End Property
    Friend ReadOnly Property LastQuoteAt() As Date
        Get
            LastQuoteAt = mdLastQuoteAt
        End Get
    End Property

    ''' <summary>
    ''' Does the same source switch as SetDataSource but skips the login-info lookup. An unknown
    ''' source leaves moLoadSave as Nothing and the native flag False.
    ''' </summary>
    Public Sub SetDataSourceDirect(ByVal sDataSource As String, ByVal sDataPath As String)
        On Error GoTo HandleError

        msDataSource = sDataSource
        msDataPath = sDataPath
        moLoadSave = goOTProcessCallback.GetLoadSave(sDataSource, sDataPath)
        If moLoadSave Is Nothing Then
            mbNativeDataSource = False
        Else
            mbNativeDataSource = (StrComp(moLoadSave.VendorName, "Dalriza", vbTextCompare) = 0)
        End If

        Exit Sub
HandleError:
        LogError(Err, Erl(), , True)

    End Sub

    ''' <summary>
    ''' Stores the source and path first, so they are kept even when no loader is found for them.
    ''' </summary>
    Public Sub SetDataSource(ByVal sDataSource As String, ByVal sDataPath As String)
        On Error GoTo HandleError

        Dim bClearNativeCache As Boolean = False

        Dim sODBC As String
        Dim sDB As String

        ' Requests the login details from the process callback before the loader is looked up.
        Call goOTProcessCallback.GetLoginInfo(sDB, Nothing, Nothing, Nothing, Nothing, sODBC, Nothing, Nothing)

        msDataSource = sDataSource
        msDataPath = sDataPath
        ' The loader depends on both the source name and the path. Calling this again replaces the
        ' previous loader and recomputes the native flag.
        moLoadSave = goOTProcessCallback.GetLoadSave(sDataSource, sDataPath)
        If moLoadSave Is Nothing Then
            mbNativeDataSource = False
        Else
            ' Only the Dalriza vendor counts as native, and that flag drives the per-period
            ' pending checks.
            mbNativeDataSource = (StrComp(moLoadSave.VendorName, "Dalriza", vbTextCompare) = 0)
        End If

        Exit Sub
HandleError:
        LogError(Err, Erl(), , True)
    End Sub

    ''' <summary>
    ''' Allow the dataserver to use brand new parameters (not from the client app update) when creating a new strategy
    ''' </summary>
    Public Property OldParameters() As String
        Get
            OldParameters = msOldParameters
        End Get
        Set(ByVal sOldParameters As String)
            msOldParameters = sOldParameters
        End Set
    End Property

    Public Property FLFieldInterestHandle() As Integer
        Get
            FLFieldInterestHandle = mlFLFieldInterestHandle
        End Get
        Set(ByVal lFLFieldInterestHandle As Integer)
            mlFLFieldInterestHandle = lFLFieldInterestHandle
        End Set
    End Property

    '   Return number of references
    Public ReadOnly Property ReferenceCount() As Integer Implements IOTRTData.ReferenceCount
        Get
            ' The lock is the same one AddReference and FreeReference take, so the count never
            ' reflects a half-done change. A listener added twice is counted twice.
            SyncLock mcolNotify
                ReferenceCount = mcolNotify.Count
            End SyncLock
        End Get
    End Property

    '   Return Shares Outstanding
    Public ReadOnly Property SharesOutstanding() As Double
        Get
            SharesOutstanding = mdFieldSharesOutstanding
        End Get
    End Property

    ''' <summary>
    ''' Returns True as soon as any listener implements IGalmeLia or IOTGraph. Empty slots are
    ''' skipped, and the collection is read 1-based as a VB Collection.
    ''' </summary>
    Friend Function HasUIReferences() As Boolean
        Dim nIndex As Integer

        SyncLock mcolNotify
            For nIndex = 1 To mcolNotify.Count
                If mcolNotify(nIndex) IsNot Nothing Then
                    If (TypeOf mcolNotify(nIndex) Is IGalmeLia) OrElse (TypeOf mcolNotify(nIndex) Is IOTGraph) Then
                        Dim oDataUser As IOTDataNotify = CType(mcolNotify(nIndex), IOTDataNotify)
                        Return True
                    End If
                End If
            Next
        End SyncLock
        Return False
    End Function

    '   Have the data loads been completed?
    Public ReadOnly Property DataLoadDone() As Boolean Implements IOTRTData.DataLoadDone
        Get
            On Error GoTo HandleError

            ' For spreads and pair traders the answer is True only when every dependent reports
            ' done. An empty dependent set therefore yields True.
            If mnSymbolType = enuSymbolType.enuSymbolTypeStockSpread OrElse mbPairTrader Then
                For Each oDependent As CRTData In mcolRTData.Values
                    If Not oDependent.DataLoadDone Then
                        Return False
                    End If
                Next
                Return True
            Else
                Dim bDataLoadIsPending As Boolean = False
                Dim nPCIndex As Integer
                For nPCIndex = 0 To mnPCCount - 1
                    ' Or collects the flags, so one pending periodicity record is enough to report
                    ' the load as not done.
                    bDataLoadIsPending = bDataLoadIsPending Or maryPCS(nPCIndex).DataLoadIsPending
                Next
                ' Outside EOD mode, an object whose Handle is still 0 counts as pending unless the
                ' data server is in EOD.
                bDataLoadIsPending = bDataLoadIsPending Or (goGlobals.Mode <> EODMode And Me.Handle = 0 And Not goDataServer.EOD)
                Return Not bDataLoadIsPending
            End If

            Exit Property
HandleError:
            ' After logging, the property falls through with its default value, False.
            LogError(Err, Erl())

        End Get
    End Property

    '   Have the data loads been completed?  Periodicity centric version
    Public ReadOnly Property DataLoadDonePC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean Implements IOTRTData.DataLoadDonePC
        Get
            On Error GoTo HandleError

            ' A periodicity and compression pair with no record gives a negative index, and that
            ' is reported as not done.
            Dim nPCIndex As Integer = PCRecordIndex(nPeriodicity, nCompression)

            If nPCIndex < 0 Then Return False

            ' Not binds tighter than Or, so this reads (Not native) Or (Not pending). For a
            ' non-native source it is always True; for a native one it is True only when that
            ' record's load is not pending.
            Return Not mbNativeDataSource Or Not maryPCS(nPCIndex).DataLoadIsPending

            Exit Property
HandleError:
            LogError(Err, Erl())

        End Get
    End Property

    '   Are indicators and history databases complete & up to date?
    Private ReadOnly Property DataSavedUpToDate() As Boolean
        Get
            ' No error handler here, so a failure propagates to the caller. It recurses into each
            ' dependent's private property, which is reachable because they share the class.
            If mnSymbolType = enuSymbolType.enuSymbolTypeStockSpread OrElse mbPairTrader Then
                For Each oDependent As CRTData In mcolRTData.Values
                    If Not oDependent.DataSavedUpToDate Then
                        Return False
                    End If
                Next
                Return True
            Else
                Dim bSavedUpToDate As Boolean = True
                Dim nPCIndex As Integer

                ' Stops at the first record not saved up to date. With zero records the loop is
                ' skipped and the result is True.
                For nPCIndex = 0 To mnPCCount - 1
                    If Not maryPCS(nPCIndex).bDataSavedUpToDate Then
                        bSavedUpToDate = False
                        Exit For
                    End If
                Next

                Return bSavedUpToDate
            End If
        End Get
    End Property

    Public ReadOnly Property InitialDataLoaded() As Boolean Implements IOTRTData.InitialDataLoaded
        Get
            On Error GoTo HandleError

            If mnSymbolType = enuSymbolType.enuSymbolTypeStockSpread OrElse mbPairTrader Then
                For Each oDependent As CRTData In mcolRTData.Values
                    If Not oDependent.InitialDataLoaded Then
                        Return False
                    End If
                Next
                Return True
            Else
                Dim bDataLoaded As Boolean = True
                Dim nPCIndex As Integer

                For nPCIndex = 0 To mnPCCount - 1
                    ' AndAlso skips reading further records once one is False. With no records the
                    ' result stays True.
                    bDataLoaded = bDataLoaded AndAlso maryPCS(nPCIndex).InitialDataLoaded
                Next

                Return bDataLoaded
            End If

            Exit Property
HandleError:
            LogError(Err, Erl())

        End Get
    End Property

    Public ReadOnly Property InitialDataLoadedPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean Implements IOTRTData.InitialDataLoadedPC
        Get
            On Error GoTo HandleError

            ' Dependents are asked about the same periodicity and compression. An empty dependent
            ' set returns True.
            If mnSymbolType = enuSymbolType.enuSymbolTypeStockSpread OrElse mbPairTrader Then
                For Each oDependent As CRTData In mcolRTData.Values
                    If Not oDependent.InitialDataLoadedPC(nPeriodicity, nCompression) Then
                        Return False
                    End If
                Next
                Return True
            Else
                ' Any error raised while finding or reading the record is logged, and the property
                ' returns its default, False.
                Dim nPCIndex As Integer = PCRecord(nPeriodicity, nCompression)
                Return maryPCS(nPCIndex).InitialDataLoaded
            End If

            Exit Property
HandleError:
            LogError(Err, Erl())

        End Get
    End Property

    '   Do I need to start a load?  (non-nt method)
    Public ReadOnly Property DataOutdated() As Boolean Implements IOTRTData.DataOutdated
        Get
            On Error GoTo HandleError

            If mnSymbolType = enuSymbolType.enuSymbolTypeStockSpread OrElse mbPairTrader Then
                For Each oDependent As CRTData In mcolRTData.Values
                    ' Each dependent skips its own Calculated periods; the spread is outdated as
                    ' soon as any dependent says so.
                    If oDependent.DataOutdated Then
                        Return True
                    End If
                Next
                Return False
            Else
                Dim bDataOutdated As Boolean = False
                Dim nPCIndex As Integer
                For nPCIndex = 0 To mnPCCount - 1
                    ' Calculated periods are left out of the check. For example, with two records
                    ' where only the non-calculated one is outdated, the result is True; if only
                    ' the calculated one is outdated, it is False.
                    If maryPCS(nPCIndex).oPeriod.Calculated = False Then
                        bDataOutdated = bDataOutdated Or maryPCS(nPCIndex).DataOutdated
                    End If
                Next
                ' An object with Handle 0 is outdated unless the server is in EOD. Unlike
                ' DataLoadDone, this test does not consult goGlobals.Mode.
                bDataOutdated = bDataOutdated Or (Me.Handle = 0 And Not goDataServer.EOD)
                DataOutdated = bDataOutdated
            End If

            Exit Property
HandleError:
            LogError(Err, Erl())

        End Get
    End Property

    '   Do I need to start a load?  (non-nt method)
    Public ReadOnly Property DataOutdatedPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean Implements IOTRTData.DataOutdatedPC
        Get
            On Error GoTo HandleError

            If mnSymbolType = enuSymbolType.enuSymbolTypeStockSpread OrElse mbPairTrader Then
                For Each oDependent As CRTData In mcolRTData.Values
                    If oDependent.DataOutdatedPC(nPeriodicity, nCompression) Then
                        Return True
                    End If
                Next
                Return False
            Else
                ' This per-period version reads the record's flag directly, whether or not its
                ' period is calculated.
                Dim nPCIndex As Integer = PCRecord(nPeriodicity, nCompression)
                Dim bDataOutdated As Boolean = maryPCS(nPCIndex).DataOutdated
                ' Uses the same Handle 0 rule as DataOutdated, so a handle-less object outside EOD
                ' is outdated for every periodicity.
                bDataOutdated = bDataOutdated Or (Me.Handle = 0 And Not goDataServer.EOD)
                Return bDataOutdated
            End If

            Exit Property
HandleError:
            LogError(Err, Erl())

        End Get
    End Property

    '   Get the last completed bar
    Public Function LastCompletedBar(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Date
        On Error GoTo HandleError

        Dim nPCIndex As Integer
        Dim dDate As Date

        ' An unknown periodicity and compression pair returns Date.MinValue rather than raising.
        nPCIndex = PCRecord(nPeriodicity, nCompression)

        If nPCIndex < 0 Then Return Date.MinValue

        With maryPCS(nPCIndex)
            ' With no bars loaded there is no completed bar, so Date.MinValue is returned.
            ' Example: NumRec 0 gives MinValue, and NumRec 5 with no trade time gives the date of
            ' bar index 4.
            If .oDP.NumRec <= 0 Then
                LastCompletedBar = Date.MinValue
            ElseIf mdFieldTradeTime <= #1/1/1970# Then
                LastCompletedBar = .oDP.Date(.oDP.NumRec - 1)
            Else
                dDate = .oTradePeriodPC.MakeTradeDate(mdFieldTradeTime)
                ' While the trade time is inside the session, its bar is still forming, so the
                ' previous trade date is returned instead. Outside the session, the bar for the
                ' trade time itself is complete.
                If .oTradePeriodPC.InSession(mdFieldTradeTime) Then
                    dDate = .oTradePeriodPC.PrevTradeDate(dDate)
                End If
                LastCompletedBar = dDate
            End If
        End With

        Exit Function
HandleError:
        LogError(Err, Erl())

    End Function

    Private Property IOTRTData_SymbolClass() As ZenveLor.enuSymbolClass Implements ZenveLor.IOTRTData.SymbolClass
        Get
            IOTRTData_SymbolClass = mnSymbolClass
        End Get
        Set(ByVal Value As ZenveLor.enuSymbolClass)
            ' The value is stored first. Then, without that authorization, the enuInvalid bit is
            ' cleared through And Not, and all other bits are kept.
            mnSymbolClass = Value
            If goSecurity.AuthorizedGroupTrader3 = False Then
                mnSymbolClass = mnSymbolClass And Not enuSymbolClass.enuInvalid
            End If
        End Set
    End Property

    Private Property IOTRTData_RelativeSymbol() As String Implements ZenveLor.IOTRTData.RelativeSymbol
        Get
            IOTRTData_RelativeSymbol = msRelativeSymbol
        End Get
        Set(ByVal Value As String)
            msRelativeSymbol = Value
        End Set
    End Property

    ''' <summary>
    ''' Calls the interface implementation and logs any error rather than passing it on to the
    ''' caller.
    ''' </summary>
    Public Sub SaveData()
        On Error GoTo LErrorHandler

        IOTRTData_SaveData()

        Exit Sub
LErrorHandler:
        LogError(Err, Erl())

    End Sub

    Public Sub AddReference(ByVal oNotify As ZenveLor.IOTDataNotify, ByVal oNotifyTicks As ZenveLor.IOTDataNotifyTicks)
        On Error GoTo HandleError

        SyncLock mcolNotify
            ' The notify target is added even if it is Nothing, and duplicates are kept. The tick
            ' target is added only when one is given, so the two collections can differ in length.
            mcolNotify.Add(oNotify)
            If Not oNotifyTicks Is Nothing Then
                mcolNotifyTicks.Add(oNotifyTicks)
            End If
        End SyncLock

        Exit Sub
HandleError:
        LogError(Err, Erl())

    End Sub

    Public Sub FreeReference(ByVal oDataUser As ZenveLor.IOTDataNotify, ByVal oNotifyTicks As ZenveLor.IOTDataNotifyTicks)
        On Error GoTo HandleError

        SyncLock mcolNotify
            Dim nIndex As Integer
            Dim nRefIndex As Integer

            nRefIndex = -1
            ' Finds the first entry that is the same object reference. Only one entry is removed
            ' per call, so a listener added twice needs two calls to FreeReference.
            For nIndex = 1 To mcolNotify.Count
                If mcolNotify(nIndex) Is oDataUser Then
                    nRefIndex = nIndex
                    Exit For
                End If
            Next

            ' The collection is 1-based, so -1 left from the search means the target was not found
            ' and nothing is removed.
            If nRefIndex > 0 Then
                mcolNotify.Remove(nRefIndex)
            End If

            ' The tick collection is searched on its own, because its positions do not match those
            ' in mcolNotify.
            If Not oNotifyTicks Is Nothing Then
                nRefIndex = -1
                For nIndex = 1 To mcolNotifyTicks.Count
                    If mcolNotifyTicks(nIndex) Is oNotifyTicks Then
                        nRefIndex = nIndex
                        Exit For
                    End If
                Next

                If nRefIndex > 0 Then
                    mcolNotifyTicks.Remove(nRefIndex)
                End If
            End If
        End SyncLock
        Exit Sub
HandleError:
        LogError(Err, Erl())

    End Sub
    ''' <summary>
    ''' Asks each listener through IsChart instead of testing its type as HasUIReferences does.
    ''' Items that do not implement IOTDataNotify are skipped.
    ''' </summary>
    Public Function ChartReferenceExists() As Boolean
        Try

            SyncLock mcolNotify
                For Each item As Object In mcolNotify
                    Dim dn As IOTDataNotify = TryCast(item, IOTDataNotify)
                    If dn IsNot Nothing Then
                        If dn.IsChart Then Return True
                    End If
                Next
            End SyncLock
            Return False
        Catch ex As Exception
            ' After logging, the function ends without a Return, so it yields False.
            LogError(Err, Erl())
        End Try
    End Function
End Class
