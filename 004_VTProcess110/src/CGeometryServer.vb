Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' ComClass takes the class ID and then the interface ID. COM clients bind to these GUIDs, so
''' changing either one breaks existing registrations.
''' </summary>
<ComClass("9F386B2E-46BA-4D51-8C2F-5CF142FCAA3A", "DF4E9692-5EC2-4F22-B8B1-7043BC9078DE")> Public Class CGeometryServer

    Private moUI As IOTUIDataServer
    ''' <summary>077's client of the geometry scan servers, whose events bring the symbols' geometry and clocks.</summary>
    Private WithEvents moAPI As VTMWAPI110.CServerScanAPI
    Private mbEnabled As Boolean
    Private mbRequestsAllowed As Boolean
    Private mbInEvent As Boolean

    Private mnPeriodicity As enuPeriodicity
    Private mnCompression As Short

    ''' <summary>
    ''' Holds one shared object per Key string. The object carries its own reference count and is
    ''' removed from this list when that count drops below one.
    ''' </summary>
    Private mcolGeometry As SortedList(Of String, CGeometry)
    Private mcolHandles As SortedList(Of Integer, CGeometry)
    ''' <summary>
    ''' Keyed by formatted date text; see HistoryReceived.
    ''' </summary>
    Private mcolHistDates As SortedList(Of String, Date)


    Private mbHistPlaying As Boolean
    Private mbHistoryComplete As Boolean
    Private mdFirstHistDate As Date
    Private mdLastHistDate As Date

    Private malHistHandles() As Integer
    Private mlNumHistHandles As Integer

    Private Const DATE_INVALID As Date = #1/1/1970#

    Public Sub New()
        mcolGeometry = New SortedList(Of String, CGeometry)
        mcolHandles = New SortedList(Of Integer, CGeometry)
        mcolHistDates = New SortedList(Of String, Date)
    End Sub

#Region "Constructor / Initialize"


    Public Sub PeriodicityCompression(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Dim sNativeStack As String = String.Empty

        '**********************************************
        'Arguments:  nPeriodicity, nCompression
        '
        'Returns:   Never
        'Throws:    None known
        'Replace:   None known
        '**********************************************
        Try
            ' Both values are stored as given, with no range check. They are read back only
            ' through Periodicity and Compression.
            mnPeriodicity = nPeriodicity
            mnCompression = nCompression

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            ' Only exceptions the When filter accepts are logged here. Any other exception
            ' propagates to the caller. GetExceptionPointers is read inside the filter, while the
            ' exception is still being dispatched. Err.Number and Err.Description hold the caught
            ' exception. The same pattern guards the public members below, and a logged failure
            ' leaves a function returning its default value.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Logs in at the first of asServers' gateways for the geometry service: True once asked; the
    ''' answer comes with OnLogon. The symbols referenced are registered at once: 077 keeps them and
    ''' sends them at its logon.
    ''' </summary>
    Public Function Initialize(ByRef asServers() As String, ByVal nPort As Integer, _
    ByVal lTimeOut As Integer, ByVal sUserName As String, ByVal sPassword As String) As Boolean
        Dim sNativeStack As String = String.Empty

        '**********************************************
        'Arguments: asServers: Array of servers to try to connect to
        '           nPort: Port number
        '           lTimeout: Connection timeout
        '           sUserName
        '           sPassword
        'Returns:   The initialization result
        'Throws:    None known
        'Replace:   None known
        '**********************************************
        Try
            moAPI = New VTMWAPI110.CServerScanAPI
            moAPI.Initialize(asServers, nPort, lTimeOut, ObviRia.enuScanService.enuGeometry, sUserName, sPassword)
            StartProcessing()
            Initialize = True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    Public Sub CloseConnection()
        Dim sNativeStack As String = String.Empty

        '**********************************************
        'Purpose:   (Currently) Nothing to do on close connection
        '   May later contain this closing each open line to server
        'Arguments: None
        '
        'Returns:   Never
        'Throws:    None known
        'Replace:   None known
        '**********************************************
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub


    Public Sub Terminate()
        'Revision Date: February 20, 2009
        Dim sNativeStack As String = String.Empty

        '**********************************************
        'Arguments:  None
        '
        'Returns:   Never
        'Throws:    None known
        'Replace:   None known
        '
        'Called when Framework is closed
        '**********************************************
        Try
            StopProcessing()
            If Not moAPI Is Nothing Then moAPI.Terminate()
            moAPI = Nothing
            mbRequestsAllowed = False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    Public Sub Reset(ByVal bGeometry As Boolean, ByVal bHistory As Boolean)
        Dim sNativeStack As String = String.Empty

        ' **************************************************************
        ' Returns:   Nothing
        ' Throws:    None known
        ' **************************************************************
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub
    Public Sub SetTransfrom(ByVal sTransformHeight As String, ByVal sTransformRadius As String, _
    ByVal sTransformBodyColor As String, ByVal sTransformRoofColor As String, ByVal sTransformClockLeading As String, _
    ByVal sTransformClockTrend As String)
        Dim sNativeStack As String = String.Empty

        '**********************************************
        'Returns:   Never
        'Throws:    None known
        'Replace:   None known
        '**********************************************
        Try
            ' The measures are the transform's measurements (their ProgIDs, CMeasure<Name>): the
            ' servers measure <Name>.
            If Not moAPI Is Nothing Then moAPI.SetTransform(Measure(sTransformHeight), Measure(sTransformRadius), Measure(sTransformBodyColor), _
                Measure(sTransformRoofColor), Measure(sTransformClockLeading), Measure(sTransformClockTrend))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub
    Private Shared Function Measure(ByVal sProgID As String) As ObviRia.enuMeasure
        Dim nMeasure As ObviRia.enuMeasure = ObviRia.enuMeasure.enuInvalid
        [Enum].TryParse("enu" & Replace(Mid(sProgID, InStrRev(sProgID, ".") + 1), "CMeasure", ""), nMeasure)
        Return nMeasure
    End Function
#End Region

#Region " Geometry Handle Management "

    Public Function GetReference(ByVal sList As String, ByVal sSymbol As String, ByVal sName As String, _
    ByVal sCountry As String, ByVal sExchange As String, ByVal sGroup As String, _
    ByVal nSymbolType As enuSymbolType) As CGeometry
        Dim sNativeStack As String = String.Empty
        Dim oGeometry As CGeometry
        Dim sKey As String

        'Retrieving a GeometryReference
        Try
            ' Only composite symbols keep their list name. For every other type the list is
            ' blanked, so the same symbol requested from different lists shares one object and one
            ' key.
            If nSymbolType <> enuSymbolType.enuSymbolTypeComposite Then
                sList = ""
            End If

            ' The key must come out exactly as FreeReference and KeyGeometry later rebuild it from
            ' the object's own fields, or the Remove on release will miss this entry.
            sKey = Key(sList, sSymbol, sGroup, sCountry, sExchange, nSymbolType)
            If mcolGeometry.ContainsKey(sKey) Then
                oGeometry = mcolGeometry.Item(sKey)
                oGeometry.AddReference()
            Else
                ' A new object is counted before Initialize runs. If Initialize or Add throws and
                ' the filter accepts the exception, it is logged, nothing is stored, and the
                ' caller receives Nothing.
                oGeometry = New CGeometry()
                oGeometry.AddReference()
                oGeometry.Initialize(sKey, sList, sSymbol, sGroup, sCountry, sExchange, nSymbolType)
                mcolGeometry.Add(sKey, oGeometry)
                OpenHandle(oGeometry)
            End If
            ' Every holder of this key gets this same instance, so a change made through one
            ' reference is seen by all of them.
            GetReference = oGeometry

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Each GetReference should be matched by exactly one FreeReference. A Nothing argument fails
    ''' at oGeometry.FreeReference before any key work is done.
    ''' </summary>
    Public Sub FreeReference(ByVal oGeometry As CGeometry)
        Dim sNativeStack As String = String.Empty
        Dim sKey As String

        '*******************************************
        'Frees a GeometryReference
        '
        'Arguments: oGeometry as CGeometry
        '
        'Returns:   Never
        '*******************************************
        Try
            'Decrement the referece count
            oGeometry.FreeReference()

            ' A count of zero or below releases the entry. A second free of an object already
            ' removed finds no key, SortedList.Remove leaves the list unchanged, and CloseHandle
            ' is called again.
            If oGeometry.ReferenceCount < 1 Then

                ' The key is rebuilt from the object's stored fields rather than passed in. For a
                ' non-composite object, List has to return the blank string that GetReference
                ' initialised it with.
                sKey = Key(oGeometry.List, oGeometry.Symbol, oGeometry.Group, oGeometry.Country, oGeometry.Exchange, oGeometry.SymbolType)

                mcolGeometry.Remove(sKey)
                'Remove the geometry handle
                CloseHandle(oGeometry)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    Private Sub OpenHandle(ByVal oGeometry As CGeometry)
        '*****************************************************
        'Purpose:      The symbol is registered with the servers (077
        '   sends it once logged in), under the handle 077 gives it
        'Arguments:    The reference
        'Returns:      Nothing
        '*****************************************************
        If moAPI Is Nothing Then Exit Sub
        SyncLock mcolHandles
            If mcolHandles.ContainsValue(oGeometry) Then Exit Sub
        End SyncLock
        ' 077 raises its events holding its own lock, which RegisterSymbols takes: it is called
        ' outside mcolHandles' lock, which the events take.
        Dim alId() As Integer = Nothing
        moAPI.RegisterSymbols(New String() {oGeometry.Symbol}, New String() {oGeometry.Country}, New String() {oGeometry.Exchange}, New enuSymbolType() {oGeometry.SymbolType}, 1, alId)
        oGeometry.Handle = alId(0)
        SyncLock mcolHandles
            mcolHandles(alId(0)) = oGeometry
        End SyncLock
    End Sub

#End Region

#Region " Playing/Live "

    Public Sub StartPlaying(ByVal dBeginDate As Date, ByVal dEndDate As Date, _
    ByVal bForceReset As Boolean)
        '*********************************************************
        'Purpose:  Main History Play request.
        'Arguments: Begin and End date to process, and if a Reference
        '   Count of 0 (no open references) should force a System Reset
        'Returns:
        '   Never
        '********************************************************
        Dim sNativeStack As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub


    Public Sub StopPlaying()
        Dim sNativeStack As String = String.Empty

        'Signature: Sub
        'Arguments: None
        'Returns:  Nothing
        'Throws:   None known
        'Replace:  None known
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    Public Sub SetTransformDate(ByVal dDate As Date)
        Dim sNativeStack As String = String.Empty

        '**********************************************
        'Returns:   Never
        'Throws:    None known
        'Replace:   None known
        '**********************************************
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub


    Public Function HistoryReceived(ByVal dDate As Date) As Boolean
        Dim sNativeStack As String = String.Empty

        'Purpose:   Returns a Boolean if a particular date has been received
        'Arguments: dDate as Date
        'Returns:   Boolean
        'Throws:    None known
        'Replace:   None known
        Try
            'Return value
            HistoryReceived = mcolHistDates.ContainsKey(Format(dDate))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

#End Region

#Region " Server "


    Private Sub CloseHandle(ByVal oGeometry As CGeometry)
        '**********************************************
        'Returns:   Never
        '**********************************************
        SyncLock mcolHandles
            If Not mcolHandles.ContainsKey(oGeometry.Handle) Then Exit Sub
            mcolHandles.Remove(oGeometry.Handle)
        End SyncLock
        If Not moAPI Is Nothing Then moAPI.UnregisterSymbols(New Integer() {oGeometry.Handle}, 1)
    End Sub

    ''' <summary>
    ''' Logged in (077 then sends the symbols registered), or refused: the UI logs why. Raised on
    ''' 077's threads holding its locks, so nothing here calls 077 back.
    ''' </summary>
    Private Sub moAPI_OnLogon(ByVal nStatus As ObviRia.enuNSError) Handles moAPI.OnLogon
        mbRequestsAllowed = (nStatus = ObviRia.enuNSError.enuNoError)
        If Not mbRequestsAllowed AndAlso Not moUI Is Nothing Then
            moUI.Log("Geometry server: logon refused (" & nStatus.ToString() & ")")
        End If
    End Sub

    ''' <summary>The reference of a handle 077 reports, Nothing when it was closed meanwhile.</summary>
    Private Function HandleReference(ByVal lSymbolId As Integer) As CGeometry
        SyncLock mcolHandles
            Dim oGeometry As CGeometry = Nothing
            mcolHandles.TryGetValue(lSymbolId, oGeometry)
            Return oGeometry
        End SyncLock
    End Function

    ''' <summary>Each symbol's geometry of the servers' timeframe, by its handle.</summary>
    Private Sub moAPI_OnGeometryChange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oGeometryData As VTMWAPI110.CGeometryData) Handles moAPI.OnGeometryChange
        mbInEvent = True
        For nIndex As Integer = 0 To oGeometryData.Count - 1
            Dim tGeometry As ObviRia.tGeometry = oGeometryData.GeometryData(nIndex)
            Dim oGeometry As CGeometry = HandleReference(tGeometry.lSymbolId)
            If Not oGeometry Is Nothing Then oGeometry.SetGeometryDataPC(nPeriodicity, nCompression, _
                tGeometry.nHeight, tGeometry.nTrailHeight, tGeometry.byRadius, tGeometry.byBodyColor, tGeometry.byRoofColor, True)
        Next
        mbInEvent = False
    End Sub

    ''' <summary>
    ''' Each symbol's leading and trend clocks of the servers' timeframe; the servers measure that
    ''' one timeframe, so its clock is also the symbol's composite.
    ''' </summary>
    Private Sub moAPI_OnSymbolClockChange(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal oClockData As VTMWAPI110.CSymbolClockData) Handles moAPI.OnSymbolClockChange
        For nIndex As Integer = 0 To oClockData.Count - 1
            Dim tClock As ObviRia.tSymbolClock = oClockData.ClockData(nIndex)
            Dim oGeometry As CGeometry = HandleReference(tClock.lSymbolId)
            If oGeometry Is Nothing Then Continue For
            Dim nColor As Integer = If(goTransform Is Nothing, 0, goTransform.ClockColor(tClock.fClockLeading))
            oGeometry.SetClockDataPC(nPeriodicity, nCompression, tClock.fClockLeading, tClock.fClockTrend, nColor)
            oGeometry.SetCompClockData(tClock.fClockLeading, tClock.fClockTrend, nColor)
        Next
    End Sub

    Private Function Initialize_Failure(ByRef nCount As Integer) As Boolean
        ' Revision Date: September 22, 2011
        '
        '**********************************************
        'Returns:   True/False
        'Throws:    None known
        'Replace:   None known
        '**********************************************

        Return Nothing
    End Function

    Private Sub StartProcessing()
        '**********************************************
        'Purpose:   Opens all current handles
        'Arguments: None
        '
        'Returns:   Synchronous
        'Throws:    None known
        'Replace:   None known
        '**********************************************
        '*****   Start processing requests, which will subscribe all open GeometryReferences

        Dim oGeometry As CGeometry

        ' Walks the objects in SortedList key order.
        For Each oGeometry In mcolGeometry.Values
            OpenHandle(oGeometry)
        Next oGeometry


    End Sub

    Private Sub StopProcessing()
        '**********************************************
        'Purpose:   Prepares this Service to disconnect
        'Arguments: None
        '
        'Returns:   Never
        'Throws:    None known
        'Replace:   None known
        '**********************************************
        Dim oGeometry As CGeometry
        Dim aoOpen() As CGeometry

        ' CloseHandle removes each from mcolHandles: the loop walks a copy.
        SyncLock mcolHandles
            aoOpen = mcolHandles.Values.ToArray()
        End SyncLock
        For Each oGeometry In aoOpen
            ' ProcessMajor names each symbol as it is being closed.
            goProcess.ProcessMajor = "Closing Geometry requests (disconnected): " & oGeometry.Symbol
            CloseHandle(oGeometry)
        Next oGeometry

        ' Cleared after the loop so ProcessMajor does not keep the last symbol's text once closing
        ' has ended.
        goProcess.ProcessMajor = ""

    End Sub

#End Region

    Public Sub AdjustSaturation(ByVal nPrevBodySaturation As Integer, ByVal nPrevRoofSaturation As Integer)
        Dim sNativeStack As String = String.Empty

        '**********************************************
        'Returns:   Never
        'Throws:    None known
        'Replace:   None known
        '**********************************************
        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    Public Function KeyGeometry(ByVal oGeometry As CGeometry) As String
        Dim sNativeStack As String = String.Empty

        '**********************************************
        'Arguments: oGeometry as CGeometry
        '
        'Returns:   The key of the geometry
        'Throws:    None known
        'Replace:   None known
        '**********************************************
        Try
            ' Uses the same key format as Key. Returns Nothing if the filter logs an exception.
            KeyGeometry = Key(oGeometry.List, oGeometry.Symbol, oGeometry.Group, _
                oGeometry.Country, oGeometry.Exchange, oGeometry.SymbolType)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    Public Function Key(ByVal sList As String, ByVal sSymbol As String, ByVal sGroupName As String, _
    ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
        Dim sNativeStack As String = String.Empty
        Dim sKey As String

        Try
            'Format the key as:  List;Symbol;Group;Country;Exchange;SymbolType
            If sList <> "" Then
                sKey = sList & ";" & sSymbol & ";" & sGroupName & ";" & sCountry & ";" & sExchange & ";"
            Else
                sKey = sSymbol & ";" & sGroupName & ";" & sCountry & ";" & sExchange & ";"
            End If

            Select Case nSymbolType
                Case enuSymbolType.enuSymbolTypeCommodity
                    sKey = sKey & "Commodity"
                Case enuSymbolType.enuSymbolTypeFund
                    sKey = sKey & "Fund"
                Case enuSymbolType.enuSymbolTypeFuture
                    sKey = sKey & "Future"
                Case enuSymbolType.enuSymbolTypeFutureSpread
                    sKey = sKey & "FutureSpread"
                Case enuSymbolType.enuSymbolTypeGroup
                    sKey = sKey & "Group"
                Case enuSymbolType.enuSymbolTypeIndex
                    sKey = sKey & "Index"
                Case enuSymbolType.enuSymbolTypeInvalid
                    sKey = sKey & "Invalid"
                Case enuSymbolType.enuSymbolTypeStock
                    sKey = sKey & "Stock"
                Case enuSymbolType.enuSymbolTypeStockSpread
                    sKey = sKey & "StockSpread"
                Case enuSymbolType.enuSymbolTypeComposite
                    sKey = sKey & "Composite"
                ' Types without a named case are appended through Format, so they still produce a
                ' key instead of failing.
                Case Else
                    sKey = sKey & Format(nSymbolType)
            End Select

            Key = sKey

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    Public ReadOnly Property Periodicity() As enuPeriodicity
        Get
            Dim sNativeStack As String = String.Empty

            '*********************************************
            'Purpose:   Returns the server periodicity selection
            'Throws:    None known
            'Replace:   None known
            '*********************************************
            Try
                Periodicity = mnPeriodicity

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' The stored Short is widened to Integer here.
    ''' </summary>
    Public ReadOnly Property Compression() As Integer
        Get
            Dim sNativeStack As String = String.Empty

            Try
                Compression = mnCompression

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property


    Public Property UIObject() As IOTUIDataServer
        Get
            Dim sNativeStack As String = String.Empty

            Try
                UIObject = moUI

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get

        Set(ByVal oUI As IOTUIDataServer)

            ' Stores the reference as given, including Nothing, without an error handler.
            moUI = oUI
        End Set
    End Property

    Public Property Enabled() As Boolean
        '---------------
        'PURPOSE: Controls whether or not the OLE Server is Enabled
        '---------------
        Get
            Dim sNativeStack As String = String.Empty

            Try
                Enabled = mbEnabled

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get

        Set(ByVal bEnabled As Boolean)
            ' Assigning the current value returns early. Unlike the getter, the setter has no
            ' error handler.
            If bEnabled = mbEnabled Then Exit Property
            mbEnabled = bEnabled
        End Set

    End Property

    Public ReadOnly Property InEvent() As Boolean
        '--------------------
        'PURPOSE: Allows the Server not to initialize infinitely.
        '--------------------
        Get
            Dim sNativeStack As String = String.Empty

            '**********************************************
            'Arguments:  None
            'Returns:   Boolean
            '**********************************************
            Try
                InEvent = mbInEvent

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property


    Public ReadOnly Property Initialized() As Boolean
        Get

            Dim sNativeStack As String = String.Empty

            Try
                Initialized = Not moAPI Is Nothing

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property


    Public ReadOnly Property Connected() As Boolean
        Get
            '********************************************
            'Returns:   Boolean
            'Throws:    None known
            'Replace:   None known
            '********************************************
            Dim sNativeStack As String = String.Empty

            Try
                ' Starts as True so further conditions can be And-ed in. As written, the result
                ' equals mbRequestsAllowed.
                Dim bConnected As Boolean = True
                bConnected = bConnected And mbRequestsAllowed
                Connected = bConnected

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try

        End Get
    End Property


End Class
