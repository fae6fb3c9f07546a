' Keeps the table of per-symbol real-time data objects, keyed by CProcessUtils.Key, and connects
' them to the loaded timeframe lists and to the real-time provider in moRTProvider. Callers take
' and release symbol objects through the GetReference and FreeReference families, which count
' references per object. OpenHandle opens provider handles and registers each one in mcolHandles
' so that provider events can be routed back to the right object. InitializeRealtime logs in by
' polling until the provider event handlers report a status or a connection, and CloseConnection
' and StopRTProcessing undo that work. Pause state is a stack that Pause and PauseDone must pair,
' and CheckTimeouts retries symbols held in mcolTimeout and drives optional tracing that can send
' e-mail.
Option Strict Off
Option Explicit On

Imports System.Text
Imports ZenveLor
Imports VelnoMex
Imports QuariVex
Imports VTVotingEngine110

<Microsoft.VisualBasic.ComClass("64D7289C-6493-4697-A08E-6EFB33A2CBE8", "34BFAB05-1F26-4CC4-A209-169D0292D344")> _
Partial Public Class CDataServer
    Implements IDataServer
    Implements IRTManagerEvents

    ''' <summary>
    ''' Counts consecutive retryable login failures and is passed ByRef into
    ''' InitializeRealtime_Failure. The first such failure raises it to 1 and retries without asking
    ''' the user. Once the user is prompted it goes back to 0, and a successful or cancelled login
    ''' also clears it. A nonzero value is shown in the login progress text.
    ''' </summary>
    Private mnLoginRetries As Integer
    ''' <summary>
    ''' Wall-clock time of the last tracing pass. CheckTimeouts compares it with Now against the
    ''' configured interval, so the default Date value lets the first pass run immediately.
    ''' </summary>
    Private mdLastTraceTime As Date
    ''' <summary>
    ''' Value of Timer, in seconds since midnight, when CheckTimeouts last scanned the timeout list.
    ''' It limits that scan to once per 15 seconds.
    ''' </summary>
    Private mdLastTimeoutCheck As Double
    ''' <summary>
    ''' Set while EMailThread is sending. A second send that starts in that window is written to the
    ''' log instead of being mailed.
    ''' </summary>
    Private mbEMailSending As Boolean

    ''' <summary>
    ''' Setting the feature flag also clears the UI-detector pause through the PauseUIDetector
    ''' setter. It then recomputes the provider pause as manual pause OR detector pause, so
    ''' switching the feature off cannot leave the provider paused by a stale detector flag.
    ''' </summary>
    Friend Property UIDetectorFeatureEnabled() As Boolean Implements IDataServer.UIDetectorFeatureEnabled
        Get
            Return moRTProvider.UIDetectorFeatureEnabled
        End Get
        Set(Value As Boolean)
            moRTProvider.UIDetectorFeatureEnabled = Value
            PauseUIDetector = False
            moRTProvider.Paused = mbPaused Or mbPauseUIDetector
        End Set
    End Property

    ''' <summary>
    ''' Looks the symbol up through CSymbol and returns its IBSymbol database field. It falls back
    ''' to the symbol as passed when the symbol is not in the database or the field is empty.
    ''' Country, exchange and type are accepted but do not affect the lookup.
    ''' </summary>
    Private Function GetIBSymbol(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType) As String Implements IDataServer.GetIBSymbol
        Dim sIBSymbol As String
        Using oSymbol As New CSymbol()
            oSymbol.SetSymbol(sSymbol, "CDataServer.GetIBSymbol")
            If Not oSymbol.InDatabase Then Return sSymbol
            sIBSymbol = CStr(oSymbol.GetDBField("IBSymbol", dao.DataTypeEnum.dbText))
        End Using
        If sIBSymbol = String.Empty Then Return sSymbol
        Return sIBSymbol
    End Function

    Public Property HistoryOnlyMode() As Boolean
        Get
            Dim sProcess As String = String.Empty
            Try
                Return moRTProvider.HistoryOnlyMode
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return False
        End Get
        Set(Value As Boolean)
            moRTProvider.HistoryOnlyMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Saves every tracked symbol object while showing progress, and does nothing in end-of-day
    ''' mode. The dictionary values are copied to an array first, so a SaveData call that adds or
    ''' removes entries in mcolRTData cannot break the loop.
    ''' </summary>
    Public Sub SaveData()
        Dim sProcess As String = String.Empty
        Dim aoData() As CRTData
        Dim nCount As Integer
        Try
            If EOD Then Return
            goProcess.ProcessMajor = "Saving off the symbol's data..."
            ReDim aoData(mcolRTData.Count - 1)
            mcolRTData.Values.CopyTo(aoData, 0)
            For Each oData As CRTData In aoData
                nCount += 1
                ' Percent done after each save. For example, with 12 objects the third save
                ' reports 3/12 × 100 = 25.
                goProcess.ProcessPercent = CSng(nCount / aoData.Length) * 100
                oData.SaveData()
            Next
            goProcess.ProcessMajor = ""
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Among symbols that have a data object for this periodicity and compression, chooses the
    ''' country and exchange whose trading period has the most bars per year. The comparison is
    ''' strictly greater, so on a tie the first object enumerated wins. If no object qualifies, or
    ''' all report zero bars, the ByRef arguments keep whatever the caller passed in.
    ''' </summary>
    Public Sub GetPlayBackCountryExchange(nPeriodicity As enuPeriodicity, nCompression As Short, ByRef sCountry As String, ByRef sExchange As String)
        Dim sProcess As String = String.Empty
        Dim nMaxBars As Integer
        Dim oDP As CDP
        Try
            For Each oData As CRTData In mcolRTData.Values
                oDP = CType(oData.DPObject(nPeriodicity, nCompression), CDP)
                If oDP IsNot Nothing AndAlso oDP.TradePeriodPC.NumBarsPerYear > nMaxBars Then
                    sCountry = oDP.Country
                    sExchange = oDP.Exchange
                    nMaxBars = oDP.TradePeriodPC.NumBarsPerYear
                End If
            Next
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    Public Sub CreateObject(sAssembly As String, sObject As String)
        Dim sProcess As String = String.Empty
        Try
            moRTProvider.CreateObject(sAssembly, sObject)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    Public Sub DestroyObject()
        Dim sProcess As String = String.Empty
        Try
            moRTProvider.DestroyObject()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the non-recoverable error flag before handing the credentials to the provider, so
    ''' HasNonRecoverableErrors reflects only this new attempt. Unlike InitializeRealtime, it does
    ''' not create the provider object and does not wait for the connection.
    ''' </summary>
    Public Sub InitializeRealtimeDirect(sHostName As String, sUserName As String, sPassword As String, nTimeout As Short)
        Dim sProcess As String = String.Empty
        Try
            mbNonRecoverabeError = False
            moRTProvider.Initialize(sHostName, sUserName, sPassword, nTimeout)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Goes through CloseConnection, so logout recording, stopping of real-time processing and the
    ''' reset of handle and timeout lists all happen, not only provider termination.
    ''' </summary>
    Public Sub TerminateRealtimeDirect()
        Dim sProcess As String = String.Empty
        Try
            CloseConnection()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the provider handle only. Unlike CloseHandle, it leaves mcolHandles, the timeout list
    ''' and the data object's Handle field untouched.
    ''' </summary>
    Public Sub CloseHandleDirect(nHandle As Integer)
        Dim sProcess As String = String.Empty
        Try
            moRTProvider.CloseSymbol(nHandle)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    Public ReadOnly Property IsProcessingEvents() As Boolean
        Get
            Dim sProcess As String = String.Empty
            Try
                Return moRTProvider.IsProcessingEvents
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns the timeout in seconds stored by the last InitializeRealTime_Login call.
    ''' </summary>
    Public ReadOnly Property Timeout() As Integer
        Get
            Dim sProcess As String = String.Empty
            Try
                Return mnTimeout
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return 0
        End Get
    End Property

    Public ReadOnly Property PeriodicityByIndex(nIndex As Integer) As CPeriod
        Get
            Dim sProcess As String = String.Empty
            Try
                Return PeriodicityByIndexEx(nIndex)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Indexes the loaded timeframes in the key order of moPCSSortedOnTime, so index 0 is the first
    ''' CPeriod key. An index outside 0 to Count - 1 raises ArgumentOutOfRangeException inside the
    ''' Try. If the filter accepts that exception the result is Nothing; otherwise it reaches the
    ''' caller.
    ''' </summary>
    Public Function PeriodicityByIndexEx(nIndex As Integer) As CPeriod
        Dim sProcess As String = String.Empty
        Try
            If nIndex >= 0 AndAlso nIndex < moPCSSortedOnTime.Count Then
                Return moPCSSortedOnTime(moPCSSortedOnTime.Keys(nIndex))
            End If
            Throw New ArgumentOutOfRangeException("nIndex", "nIndex needs to be less than moPCs.Count")
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Counts moPCS, which AddPCToLoad and RemoveTimeframe keep in step with moPCSSortedOnTime.
    ''' </summary>
    Public ReadOnly Property NumPeriodicities() As Integer
        Get
            Dim sProcess As String = String.Empty
            Try
                Return moPCS.Count
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return 0
        End Get
    End Property

    ''' <summary>
    ''' Returns the live list, not a copy. A caller that changes it alters the server's timeframe
    ''' set without updating moPCSSortedOnTime.
    ''' </summary>
    Public ReadOnly Property Periodicities() As SortedList(Of String, CPeriod)
        Get
            Dim sProcess As String = String.Empty
            Try
                Return moPCS
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Also returns the live time-sorted list, which is keyed by the same CPeriod instances stored
    ''' in moPCS.
    ''' </summary>
    Public Function PeriodicitiesEx() As SortedList(Of CPeriod, CPeriod)
        Dim sProcess As String = String.Empty
        Try
            Return moPCSSortedOnTime
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds a loaded timeframe by periodicity and compression with a linear scan of moPCS. When
    ''' none matches, it builds a new CPeriod from the same values. That object is not added to
    ''' moPCS, so PCLoadedEx still reports False for it.
    ''' </summary>
    Public ReadOnly Property Period(nPeriodicity As enuPeriodicity, nCompression As Short) As IPeriod Implements IDataServer.Period
        Get
            Dim sProcess As String = String.Empty
            Try
                For Each oPeriod As CPeriod In moPCS.Values
                    If oPeriod.Periodicity = nPeriodicity AndAlso oPeriod.Compression = nCompression Then
                        Return oPeriod
                    End If
                Next
                Return New CPeriod(nPeriodicity, nCompression, nPeriodicity, nCompression, "")
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' A disabled provider always reads as paused. Otherwise only the manual pause flag is
    ''' reported, not the UI-detector pause; PausedNative reflects that one by asking the provider.
    ''' </summary>
    Public ReadOnly Property Paused() As Boolean
        Get
            Dim sProcess As String = String.Empty
            Try
                If Not moRTProvider.Enabled Then Return True
                Return mbPaused
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return False
        End Get
    End Property

    Public ReadOnly Property PausedNative() As Boolean
        Get
            Dim sProcess As String = String.Empty
            Try
                If Not moRTProvider.Enabled Then Return True
                Return moRTProvider.Paused
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Pushes the current manual pause state onto moPaused before replacing it, so every Pause must
    ''' be matched by one PauseDone. Example: Pause(True) then Pause(False) stack False and then
    ''' True; the first PauseDone restores True and the second restores False. The provider is
    ''' paused while either the manual flag or the UI-detector flag is set. UI animation runs only
    ''' while Paused is False.
    ''' </summary>
    Public Sub Pause(bPaused As Boolean) Implements IDataServer.Pause
        Dim sProcess As String = String.Empty
        Try
            moPaused.Push(mbPaused)
            mbPaused = bPaused
            moRTProvider.Paused = mbPaused Or mbPauseUIDetector
            If moUI IsNot Nothing Then
                moUI.EnableAnimation(Not Paused)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' The detector flag is always stored, but it reaches the provider only while the UI-detector
    ''' feature is enabled. With the feature off, the flag is kept and is combined the next time
    ''' Pause, PauseDone or the feature setter recomputes the provider pause.
    ''' </summary>
    Public Property PauseUIDetector() As Boolean
        Get
            Dim sProcess As String = String.Empty
            Try
                Return mbPauseUIDetector
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return False
        End Get
        Set(bPauseUIDetector As Boolean)
            mbPauseUIDetector = bPauseUIDetector
            If UIDetectorFeatureEnabled Then
                moRTProvider.Paused = mbPaused Or mbPauseUIDetector
            End If
        End Set
    End Property

    Public Sub PauseDone()
        Dim sProcess As String = String.Empty
        Try
            ' Restores the state saved by the matching Pause and then recomputes the provider
            ' pause and UI animation exactly as Pause does.
            mbPaused = moPaused.Pop()
            moRTProvider.Paused = mbPaused Or mbPauseUIDetector
            If moUI IsNot Nothing Then
                moUI.EnableAnimation(Not Paused)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    Public Property Enabled() As Boolean Implements IDataServer.Enabled
        Get
            Dim sProcess As String = String.Empty
            Try
                Return moRTProvider.Enabled
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return False
        End Get
        Set(bEnabled As Boolean)
            moRTProvider.Enabled = bEnabled
        End Set
    End Property

    ''' <summary>
    ''' True while a provider event handler of this class is dispatching to a data object.
    ''' CheckTimeouts skips its scan during that time, and CloseHandle logs calls made then.
    ''' </summary>
    Public ReadOnly Property InEvent() As Boolean
        Get
            Dim sProcess As String = String.Empty
            Try
                Return mbInEvent
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return False
        End Get
    End Property

    Public Property MaxBarsSaved() As Integer
        Get
            Dim sProcess As String = String.Empty
            Try
                Return mnMaxBarsSaved
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return 0
        End Get
        Set(nBars As Integer)
            mnMaxBarsSaved = nBars
        End Set
    End Property

    ''' <summary>
    ''' Passed to the provider on every OpenSymbol and RequestData call. A change affects only
    ''' handles opened and requests made afterward.
    ''' </summary>
    Public Property RequestPrePostMarketData() As Boolean
        Get
            Dim sProcess As String = String.Empty
            Try
                Return mbRequestPrePostMarketData
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return False
        End Get
        Set(Value As Boolean)
            mbRequestPrePostMarketData = Value
        End Set
    End Property

    ''' <summary>
    ''' True only when the last login status is success. OnLogon writes that status, and
    ''' CloseConnection and InitializeRealTime_Login reset it to not-initialized.
    ''' </summary>
    Public ReadOnly Property RTInitialized() As Boolean
        Get
            Dim sProcess As String = String.Empty
            Try
                Return mnLoginStatus = enuErrorCode.enuSuccess
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return False
        End Get
    End Property

    Public ReadOnly Property RTVendorName() As String
        Get
            Dim sProcess As String = String.Empty
            Try
                Return moRTProvider.VendorName
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' For the all-services query, a provider connection counts only after OnConnect has set
    ''' mbRequestsAllowed. OnDisconnect and CloseConnection clear that flag, so this reports False
    ''' even if the provider still claims a connection. For a single service, the provider's answer
    ''' is returned unchanged.
    ''' </summary>
    Public ReadOnly Property RTConnected(Optional nType As enuService = enuService.enuServiceAll) As Boolean
        Get
            Dim sProcess As String = String.Empty
            Try
                Dim bConnected As Boolean = moRTProvider.Connected(nType)
                If nType = enuService.enuServiceAll Then
                    bConnected = bConnected And mbRequestsAllowed
                End If
                Return bConnected
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Logging, animation and the login retry prompts go through this UI object, and most members
    ''' skip it when it is Nothing.
    ''' </summary>
    Public Property UIObject() As IOTUIDataServer
        Get
            Dim sProcess As String = String.Empty
            Try
                Return moUI
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return Nothing
        End Get
        Set(oUI As IOTUIDataServer)
            moUI = oUI
        End Set
    End Property

    ''' <summary>
    ''' While set, SaveData and FreeReferenceEx skip saving, OnConnect does not start real-time
    ''' processing, and SetGlobalSymbol updates the shared symbol object.
    ''' </summary>
    Public Property EOD() As Boolean Implements IDataServer.EOD
        Get
            Dim sProcess As String = String.Empty
            Try
                Return mbEOD
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return False
        End Get
        Set(bEOD As Boolean)
            mbEOD = bEOD
        End Set
    End Property

    ''' <summary>
    ''' Returns the newest last-bar date for one periodicity and compression, across every world
    ''' symbol that has a data object here; symbols without one are skipped. The value 1/1/1900 is
    ''' returned when there is no world or symbol list and when no object has records. It is also
    ''' returned as soon as any non-index, non-group symbol has not finished loading that timeframe,
    ''' so callers can read it as not ready yet.
    ''' </summary>
    Public Function DataLastBar(nPeriodicity As enuPeriodicity, nCompression As Short) As Date
        Dim atSymbols() As tSymbol = Nothing
        Dim sProcess As String = String.Empty
        Try
            Dim dLastBar As Date = #1/1/1900#
            If goWorld Is Nothing Then Return #1/1/1900#
            goWorld.GetAllSymbols(atSymbols)
            If atSymbols Is Nothing Then Return #1/1/1900#
            Dim oData As CRTData
            Dim oDP As IOTDP
            Dim sKey As String
            For Each tSym As tSymbol In atSymbols
                sKey = CProcessUtils.Key(tSym.sSymbol, tSym.sCountry, tSym.sExchange, tSym.nSymbolType)
                If mcolRTData.ContainsKey(sKey) Then
                    oData = mcolRTData(sKey)
                    If oData.SymbolType <> enuSymbolType.enuSymbolTypeIndex AndAlso oData.SymbolType <> enuSymbolType.enuSymbolTypeGroup AndAlso Not oData.DataLoadDonePC(nPeriodicity, nCompression) Then
                        Return #1/1/1900#
                    End If
                    oDP = oData.DPObject(nPeriodicity, nCompression)
                    ' Reads the date of the last record at index NumRec - 1 and keeps the largest
                    ' one seen. Objects with no records contribute nothing.
                    If oDP IsNot Nothing AndAlso oDP.NumRec <> 0 AndAlso oDP.Date(oDP.NumRec - 1) > dLastBar Then
                        dLastBar = oDP.Date(oDP.NumRec - 1)
                    End If
                End If
            Next
            Return dLastBar
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Registers a timeframe and pushes it to every existing data object, after resetting the
    ''' world's load statistics for it. For a known key only MinRecs is merged: a positive new value
    ''' replaces the stored one, otherwise the stored value stays. A new timeframe gets MinRecs 350
    ''' unless the caller gave a positive value. The caller's instance is stored in both moPCS and
    ''' moPCSSortedOnTime, which must always change together.
    ''' </summary>
    Public Sub AddPCToLoad(oPeriod As CPeriod, bReloadData As Boolean)
        Dim sProcess As String = String.Empty
        Try
            goWorld.ResetDataLoadStatistics(oPeriod.Periodicity, oPeriod.Compression)
            Dim aoData() As CRTData
            Dim oPC As CPeriod
            If moPCS.ContainsKey(oPeriod.Key()) Then
                oPC = moPCS(oPeriod.Key())
                oPC.MinRecs = CInt(IIf(oPeriod.MinRecs > 0, oPeriod.MinRecs, oPC.MinRecs))
            Else
                oPC = New CPeriod(oPeriod)
                oPeriod.MinRecs = CInt(IIf(oPeriod.MinRecs > 0, oPeriod.MinRecs, 350))
                moPCS.Add(oPeriod.Key(), oPeriod)
                moPCSSortedOnTime.Add(oPeriod, oPeriod)
            End If
            ReDim aoData(mcolRTData.Count - 1)
            mcolRTData.Values.CopyTo(aoData, 0)
            ' The caller's instance is what reaches each object in both branches, and the array
            ' copy keeps the loop intact if an object changes mcolRTData.
            For Each oData As CRTData In aoData
                oData.AddPCToLoad(oPeriod, bReloadData)
            Next
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the timeframe from every data object first, then from both lists. The time-sorted
    ''' list is keyed by the CPeriod instance stored in moPCS, so that instance is fetched and
    ''' removed before its key entry is deleted; reversing the two removals would lose the instance.
    ''' </summary>
    Public Sub RemoveTimeframe(oPeriod As CPeriod)
        Dim sProcess As String = String.Empty
        Try
            For Each oData As CRTData In mcolRTData.Values
                oData.RemoveTimeframe(oPeriod)
            Next
            If moPCS.ContainsKey(oPeriod.Key()) Then
                moPCSSortedOnTime.Remove(moPCS(oPeriod.Key()))
                moPCS.Remove(oPeriod.Key())
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Matches by the period's Key() string, whereas PCLoadedEx compares periodicity and
    ''' compression values.
    ''' </summary>
    Public Function PCLoaded(oPeriod As CPeriod) As Boolean
        Dim sProcess As String = String.Empty
        Try
            Return moPCS.ContainsKey(oPeriod.Key())
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return False
    End Function

    Public Function PCLoadedEx(nPeriodicity As enuPeriodicity, nCompression As Short) As Boolean Implements IDataServer.PCLoadedEx
        Dim sProcess As String = String.Empty
        Try
            For Each oPeriod As CPeriod In moPCS.Values
                If oPeriod.Periodicity = nPeriodicity AndAlso oPeriod.Compression = nCompression Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Empties both timeframe lists together. Timeframes already handed to data objects stay with
    ''' them; RemoveTimeframe is the path that also removes them from the objects.
    ''' </summary>
    Public Sub ResetPCsToLoad()
        Dim sProcess As String = String.Empty
        Try
            moPCS = New SortedList(Of String, CPeriod)
            moPCSSortedOnTime = New SortedList(Of CPeriod, CPeriod)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    Public Sub SetDataSource(sDataSource As String, sDataPath As String)
        Dim sProcess As String = String.Empty
        Try
            Dim aoData(mcolRTData.Count - 1) As CRTData
            mcolRTData.Values.CopyTo(aoData, 0)
            For Each oData As CRTData In aoData
                oData.SetDataSource(sDataSource, sDataPath)
            Next
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Queues a reload command for every data object instead of reloading inline, passing the
    ''' bDelete and bDownload flags through. When connected, objects with UI references get chart
    ''' priority and the rest get bulk priority; when not connected, every object gets chart
    ''' priority. The world's load statistics are reset before each item with the same arguments
    ''' that OnConnect and OnDisconnect use. The result becomes True once an item has been queued
    ''' and has passed the exit check.
    ''' </summary>
    Public Function ReloadAllData(bDelete As Boolean, bDownload As Boolean) As Boolean
        Dim bReloaded As Boolean
        Dim sProcess As String = String.Empty
        Try
            Dim aoData() As CRTData
            Dim nPriority As enuSymbolTestPriority = enuSymbolTestPriority.enuPriorityBulk
            ReDim aoData(mcolRTData.Count - 1)
            mcolRTData.Values.CopyTo(aoData, 0)
            SetProfileSpecificSettings()
            For Each oData As CRTData In aoData
                goWorld.ResetDataLoadStatistics(CType(-100, enuPeriodicity), -1)
                If RTConnected(enuService.enuServiceAll) Then
                    nPriority = CType(IIf(oData.HasUIReferences(), enuSymbolTestPriority.enuPriorityChart, enuSymbolTestPriority.enuPriorityBulk), enuSymbolTestPriority)
                Else
                    nPriority = enuSymbolTestPriority.enuPriorityChart
                End If
                goOTProcessCallback.CmdRequestAddDataItem(enuCommandId.enuSymbolReloadData, oData, CType(-100, enuPeriodicity), -1, Date.MinValue, Date.MinValue, -1, nPriority, enuProcessRequire.NotInDataEvent, bDelete, bDownload)
                If goGlobals.gbExit Then Return bReloaded
                bReloaded = True
            Next
            ' Stamping the data-change time makes CheckTimeouts wait at least 15 seconds before
            ' its next scan. An early return on exit skips the stamp.
            mdLastDataChange = Timer
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return bReloaded
    End Function

    ''' <summary>
    ''' Saves, resets and destroys each data object, then clears the timeout list. It also sets
    ''' mbDisconnectReceived, so the next OnConnect calls StartRTProcessing with False and reopens
    ''' handles without requesting missing data.
    ''' </summary>
    Public Sub ResetAllData()
        Dim sProcess As String = String.Empty
        Try
            Dim aoData(mcolRTData.Count - 1) As CRTData
            mcolRTData.Values.CopyTo(aoData, 0)
            For Each oData As CRTData In aoData
                oData.SaveData()
                oData.Reset()
                oData.Destroy()
            Next
            mcolTimeout = New SortedList(Of String, CRTData)
            mbDisconnectReceived = True
            mdLastDataChange = Timer
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes all stored real-time-profile data through the load/save object returned for the
    ''' intraday source literal. Nothing happens if no such object is returned. In-memory objects
    ''' are not touched, unlike in DeleteData.
    ''' </summary>
    Public Sub DeleteAllData()
        Dim sProcess As String = String.Empty
        Try
            Dim oLoadSave As INSLoadSave = goOTProcessCallback.GetLoadSave("Dalriza", "")
            If oLoadSave IsNot Nothing Then
                oLoadSave.DeleteAllData(enuProfileMode.enuRT)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the all-sessions flag to every object. Like ResetAllData, it then clears the timeout
    ''' list and marks a disconnect, so the next OnConnect starts without requesting missing data.
    ''' </summary>
    Public Sub UpdateAllSessions(bAllSessions As Boolean)
        Dim sProcess As String = String.Empty
        Try
            Dim aoData(mcolRTData.Count - 1) As CRTData
            mcolRTData.Values.CopyTo(aoData, 0)
            For Each oData As CRTData In aoData
                oData.AllSessions = bAllSessions
            Next
            mcolTimeout = New SortedList(Of String, CRTData)
            mbDisconnectReceived = True
            mdLastDataChange = Timer
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one symbol's stored data for a timeframe through the load/save object. If the symbol
    ''' is tracked, it also tells the data object to reset its cached data for that timeframe.
    ''' </summary>
    Public Sub DeleteData(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, nProfileMode As enuProfileMode, nPeriodicity As enuPeriodicity, nCompression As Short, bRefresh As Boolean)
        Dim sProcess As String = String.Empty
        Try
            Dim oData As CRTData
            Dim oLoadSave As INSLoadSave = goOTProcessCallback.GetLoadSave("Dalriza", "")
            If oLoadSave IsNot Nothing Then
                oLoadSave.DeleteSymbol(sSymbol, sCountry, sExchange, nSymbolType, "", nProfileMode, nPeriodicity, nCompression, bRefresh)
            End If
            Dim sKey As String = CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType)
            If mcolRTData.ContainsKey(sKey) Then
                oData = mcolRTData(sKey)
                oData.ResetCachedData(nPeriodicity, nCompression)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Derives mbIntradayDataFeed from the RTService setting, and every service also needs a
    ''' non-blank RT object registered in CPlugins. For the one service compared by name here, the
    ''' feed counts as intraday only when its RTService_BatchDownload setting is False; that setting
    ''' defaults to True, so by default the feed is not intraday. Every other service uses the
    ''' plugin's Intraday flag, and an empty service name means not intraday.
    ''' </summary>
    Public Sub InitializeDataFeedSettings()
        Dim sProcess As String = String.Empty
        Try
            Dim oPlugins As New CPlugins()
            Dim sService As String = goGlobals.goIni.LoadData(INI_SECT_DATA, "RTService", "")
            If Len(sService) > 0 Then
                If StrComp(sService, "Omnidata", CompareMethod.Text) = 0 Then
                    mbIntradayDataFeed = Not goGlobals.goIni.LoadData(INI_SECT_DATA, "RTService_BatchDownload", True) And Not (Trim(oPlugins.ObjectRT(sService)) = "")
                    Return
                End If
                mbIntradayDataFeed = oPlugins.Intraday(sService) And Not (Trim(oPlugins.ObjectRT(sService)) = "")
                Return
            End If
            mbIntradayDataFeed = False
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Logout recording and stopping of real-time processing run only after a successful login. The
    ''' remaining steps always run, so the method can be called in any state. It clears
    ''' mbRequestsAllowed and mbConnected, and it resets the login status so RTInitialized turns
    ''' False. Finally it terminates the provider and starts empty handle and timeout lists.
    ''' </summary>
    Public Sub CloseConnection()
        Dim sProcess As String = String.Empty
        Try
            If moUI IsNot Nothing Then
                moUI.Log(TL("Closing RT-connection"))
            End If
            If RTInitialized Then
                RecordLogout()
                StopRTProcessing()
            End If
            mbRequestsAllowed = False
            mnLoginStatus = enuErrorCode.enuErrorNotInitialized
            mbConnected = False
            moRTProvider.Terminate()
            mcolHandles = New SortedList(Of Integer, CRTData)
            mcolTimeout = New SortedList(Of String, CRTData)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the provider object from library and ProgID, then logs in and waits for the result.
    ''' A data source of exactly "None" (case-sensitive) returns False before anything else happens.
    ''' The manual pause is forced off with Pause(False), which PauseDone balances on both normal
    ''' exits. The Boolean returned comes from the failure dialog or the login path and is the retry
    ''' decision, not the connection state.
    ''' </summary>
    Public Function InitializeRealtime(sDataSource As String, sDataName As String, sLibrary As String, sProgID As String, sHostName As String, sUserName As String, sPassword As String, nTimeout As Short) As Boolean
        Dim bResult As Boolean
        Dim sProcess As String = String.Empty
        Try
            mbNonRecoverabeError = False
            Dim bFailed As Boolean
            Dim sError As String
            If moUI IsNot Nothing Then
                moUI.Log(TL("Initializing RealTime datafeed: %1", sDataSource))
            End If
            If StrComp(sDataSource, "None", CompareMethod.Binary) = 0 Then
                Return False
            End If
            Pause(False)
            bFailed = True
            ' Uses non-short-circuit And: both names must be non-empty, otherwise the
            ' invalid-object message is built instead.
            If Len(sDataName) > 0 And Len(sProgID) > 0 Then
                Try
                    moRTProvider.UIDetectorFeatureEnabled = False
                    moRTProvider.CreateObject(sLibrary, sProgID)
                    bFailed = False
                    sError = ""
                Catch ex As Exception
                    sError = "InitializeRealtime '" & sProgID & "'(" & Format(Err.Number) & "): " & Err.Description
                End Try
            Else
                sError = TL("Invalid RT-object: 'ProgID or Name is empty for: ""%1""'", sDataSource)
            End If
            If Len(sError) > 0 And Not moUI Is Nothing Then
                moUI.Log(sError)
            End If
            ' Marks the status as invalid ProgID so InitializeRealtime_Failure treats it as a
            ' settings error and asks the user. The literal 1 passed ByRef does not matter on that
            ' path.
            If bFailed Then
                mnLoginStatus = enuErrorCode.enuErrorInvalidProgID
                bResult = InitializeRealtime_Failure(1)
                PauseDone()
                Return bResult
            End If
            SetProfileSpecificSettings()
            bResult = InitializeRealTime_Login(sHostName, sUserName, sPassword, nTimeout)
            PauseDone()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Starts the provider login, then polls because the outcome arrives through the event
    ''' handlers: OnLogon writes mnLoginStatus and OnConnect sets mbConnected. Each turn sleeps 1 ms
    ''' and pumps goProcess events so those handlers can run. The loop ends on connection, on user
    ''' cancel or exit, on any failure status, or after nTimeout seconds measured with Timer. Any
    ''' non-success outcome closes the connection unless the application is exiting.
    ''' </summary>
    Private Function InitializeRealTime_Login(sHostName As String, sUserName As String, sPassword As String, nTimeout As Short) As Boolean
        Dim dStart As Double = Timer
        mnLoginStatus = enuErrorCode.enuErrorNotInitialized
        msUserId = sUserName
        mnTimeout = nTimeout
        mbConnected = False
        Dim bRetry As Boolean = False
        goProcess.ProcessIsDone = False
        goMouse.Pointer = enuMousePointers.enuHourGlass
        ' Shows the vendor name, and after failed attempts also the retry count. For example, the
        ' second try reads "Real time data server (X)(1)" for a vendor named X.
        goProcess.ProcessMajor = "Real time data server (" & moRTProvider.VendorName & CStr(IIf(mnLoginRetries > 0, ")(" & Format(mnLoginRetries) & ")", ")"))
        moRTProvider.Initialize(sHostName, sUserName, sPassword, nTimeout)
        Do While Not mbConnected
            Threading.Thread.Sleep(1)
            goProcess.DoEvents(True)
            If goProcess.ProcessIsCanceled Or goGlobals.gbExit Then
                goProcess.ProcessIsCanceled = False
                mnLoginStatus = enuErrorCode.enuErrorLoginCancelledByUser
                Exit Do
            End If
            ' Success is not a stop condition here, because a successful logon still has to wait
            ' for OnConnect. Only failure statuses end the wait early.
            If mnLoginStatus <> enuErrorCode.enuErrorNotInitialized And mnLoginStatus <> enuErrorCode.enuSuccess Then
                Exit Do
            End If
            If Not mbConnected And Timer - dStart > nTimeout Then
                If moUI IsNot Nothing Then
                    moUI.Log("RTDatafeed: Connect timeout: LoginStatus=" & CStr(mnLoginStatus))
                End If
                mnLoginStatus = enuErrorCode.enuErrorConnectTimeout
                Exit Do
            End If
        Loop
        If moUI IsNot Nothing Then
            moUI.Log("RTDatafeed: " & RTStatusString(mnLoginStatus))
        End If
        goProcess.ProcessIsDone = True
        goMouse.Done()
        ' Success or a user cancel resets the retry counter and returns False. Every other status
        ' goes to InitializeRealtime_Failure, whose answer becomes the return value.
        If mnLoginStatus = enuErrorCode.enuSuccess Or mnLoginStatus = enuErrorCode.enuErrorLoginCancelledByUser Then
            mnLoginRetries = 0
        Else
            bRetry = InitializeRealtime_Failure(mnLoginRetries)
        End If
        If mnLoginStatus <> enuErrorCode.enuSuccess Then
            If Not goGlobals.gbExit Then
                CloseConnection()
            End If
        Else
            RecordLogin()
        End If
        Return bRetry
    End Function

    ''' <summary>
    ''' Turns mnLoginStatus into a retry decision. Credential, ProgID and product-ID errors are
    ''' settings errors, and the user is always asked. The API-installed status and a fixed list of
    ''' account, API, entitlement, password, connection-limit and server-closed codes are never
    ''' retried silently. Any other error retries once without asking: nCount goes from 0 to 1
    ''' unless the process was cancelled. Example: the first connect timeout retries silently, and a
    ''' second one in a row prompts the user and resets nCount to 0.
    ''' </summary>
    Private Function InitializeRealtime_Failure(ByRef nCount As Integer) As Boolean
        Dim bNonRetryable As Boolean
        Dim bSettingsError As Boolean = True
        Dim bRetry As Boolean
        Dim sMsg As String
        Select Case mnLoginStatus
            Case enuErrorCode.enuErrorWrongUserName
                sMsg = "Invalid username for your RT data feed."
            Case enuErrorCode.enuErrorWrongPassword
                sMsg = "Invalid password for your RT data feed."
            Case enuErrorCode.enuErrorWrongUserNamePassword
                sMsg = "Invalid username and/or password for your RT data feed."
            Case enuErrorCode.enuErrorInvalidProgID
                sMsg = "An invalid data provider has been specified."
            Case enuErrorCode.enuErrorBadProductId
                sMsg = "Your are not authorized to use this account with this product."
            Case Else
                sMsg = "Login failed: '" & RTStatusString(mnLoginStatus) & "'."
                bSettingsError = False
        End Select
        If bSettingsError Then
            sMsg &= vbNewLine & "Please modify your settings, and try again." & vbNewLine & vbNewLine & "Press 'Retry' to modify your settings now."
            bRetry = moUI.RetryRTLogin(sMsg, RTStatusString(mnLoginStatus), True)
        ElseIf mnLoginStatus = enuErrorCode.APIInstalled Then
            bNonRetryable = True
        Else
            bNonRetryable = (mnLoginStatus = enuErrorCode.enuErrorAccountViolation Or mnLoginStatus = enuErrorCode.enuErrorAPINotInstalled Or mnLoginStatus = enuErrorCode.enuErrorAPIInstallationCorrupted Or mnLoginStatus = enuErrorCode.enuErrorAPIIncorrectVersion Or mnLoginStatus = enuErrorCode.enuErrorNotEntitled Or mnLoginStatus = enuErrorCode.enuErrorNotSupported Or mnLoginStatus = enuErrorCode.enuErrorPasswordExpired Or mnLoginStatus = enuErrorCode.enuErrorTooManyConnections Or mnLoginStatus = enuErrorCode.enuErrorBadProductId Or mnLoginStatus = enuErrorCode.enuErrorServerClosed)
            If Not bNonRetryable And nCount < 1 Then
                nCount += 1
                bRetry = Not goProcess.ProcessIsCanceled
                goProcess.ProcessIsCanceled = False
            Else
                nCount = 0
                sMsg = "Failed to login with error message: " & vbNewLine & "'" & RTStatusString(mnLoginStatus) & "'." & vbNewLine & vbNewLine & "Do you want to retry?"
                bRetry = moUI.RetryRTLogin(sMsg, "RT-Datafeed failed", False)
            End If
        End If
        ' Clears the cancel flag and progress text on every path, so a cancel used here does not
        ' leak into the next operation.
        goProcess.ProcessIsCanceled = False
        goProcess.ProcessMajor = ""
        Return bRetry
    End Function

    ''' <summary>
    ''' Maps each status code to its display text. Codes without a case fall back to the generic
    ''' text plus the numeric value, so a new code still yields a readable message.
    ''' </summary>
    Private Function RTStatusString(nStatus As enuErrorCode) As String
        Dim sStatus As String
        Select Case nStatus
            Case enuErrorCode.enuSuccess
                sStatus = "Success"
            Case enuErrorCode.enuErrorServerBusy
                sStatus = "Request refused. The data server is overloaded"
            Case enuErrorCode.enuErrorTooManyConnections
                sStatus = "Request refused. Quote server has too many open connections for this account"
            Case enuErrorCode.enuErrorAlreadyConnected
                sStatus = "Client is already connected"
            Case enuErrorCode.enuErrorWrongUserName
                sStatus = "Invalid username"
            Case enuErrorCode.enuErrorWrongPassword
                sStatus = "Invalid password"
            Case enuErrorCode.enuErrorWrongUserNamePassword
                sStatus = "Invalid username or password"
            Case enuErrorCode.enuErrorClosedByAdmin
                sStatus = "Connection was closed by administrator"
            Case enuErrorCode.enuErrorServerNotAvailable
                sStatus = "Server is not available"
            Case enuErrorCode.enuErrorNotEntitled
                sStatus = "Not entitled for a service or symbol type"
            Case enuErrorCode.enuErrorAddressChange
                sStatus = "Address change disconnect"
            Case enuErrorCode.enuErrorNotEndOfDay
                sStatus = "Not authorized for usage during market hours. Try again after market hours"
            Case enuErrorCode.enuErrorNotConnected
                sStatus = "Client is not connected"
            Case enuErrorCode.enuErrorMemoryAlloc
                sStatus = "Memory allocation error"
            Case enuErrorCode.enuErrorNotSupported
                sStatus = "Function not supported"
            Case enuErrorCode.enuErrorNotInitialized
                sStatus = "Not initialized"
            Case enuErrorCode.enuErrorInvalidParam
                sStatus = "Invalid parameter passed in"
            Case enuErrorCode.enuErrorInvalidHostAddress
                sStatus = "Invalid host name or IP Address"
            Case enuErrorCode.enuErrorConnRefused
                sStatus = "Connection refused or server not listening"
            Case enuErrorCode.enuErrorWinsock
                sStatus = "Socket communication error"
            Case enuErrorCode.enuErrorProxy
                sStatus = "Proxy server error"
            Case enuErrorCode.enuErrorServerClosed
                sStatus = "Server closed"
            Case enuErrorCode.enuErrorTooManySymbols
                sStatus = "Symbol limit has been exceeded for the service"
            Case enuErrorCode.enuErrorInvalidSymbol
                sStatus = "Invalid symbol (not recognized by the data feed)"
            Case enuErrorCode.enuErrorLoginCancelledByUser
                sStatus = "Login cancelled by user"
            Case enuErrorCode.enuErrorInvalidProgID
                sStatus = "Could not create the RealTime-datafeed object"
            Case enuErrorCode.enuErrorConnectTimeout
                sStatus = "Connection or login timed out"
            Case enuErrorCode.enuErrorUnknown
                sStatus = "Unknown error"
            Case enuErrorCode.enuErrorAccountViolation
                sStatus = "You have logged in from another location"
            Case enuErrorCode.enuErrorBadResponse
                sStatus = "Bad/wrong response received from the server"
            Case enuErrorCode.enuErrorBadData
                sStatus = "Bad data received from the server"
            Case enuErrorCode.enuErrorFatal
                sStatus = "Unknown fatal error occurred"
            Case enuErrorCode.enuErrorPasswordLockedTooManyLoginFailures
                sStatus = "Password locked, too many login failures"
            Case enuErrorCode.enuErrorPasswordExpired
                sStatus = "Password expired"
            Case enuErrorCode.enuErrorAccessDenied
                sStatus = "Access denied"
            Case enuErrorCode.enuErrorAPINotInstalled
                sStatus = "Required data provider API is not installed"
            Case enuErrorCode.enuErrorAPIInstallationCorrupted
                sStatus = "Data provider API installation is corrupted"
            Case enuErrorCode.enuErrorAPIIncorrectVersion
                sStatus = "Installed Data provider API has an incorrect version"
            Case enuErrorCode.enuErrorAPIInstallationEnforced
                sStatus = "Failed to install the data provider API"
            Case enuErrorCode.enuErrorBadProductId
                sStatus = "Your are not authorized to use this account with this product."
            Case enuErrorCode.enuErrorDisconnectedFromStreamingServer
                sStatus = "Disconnected from streaming server."
            Case enuErrorCode.enuErrorDisconnectedFromHistoryServer
                sStatus = "Disconnected from history server."
            Case enuErrorCode.enuErrorStreamingServerConnection
                sStatus = "Streaming server connection error."
            Case enuErrorCode.enuErrorHistoryServerConnection
                sStatus = "History server connection error."
            Case enuErrorCode.enuErrorStreamingServerCRC
                sStatus = "Streaming server CRC error."
            Case enuErrorCode.enuErrorHistoryServerCRC
                sStatus = "History server CRC error."
            Case enuErrorCode.enuErrorStreamingServerDropPacket
                sStatus = "Streaming server drop pachet error."
            Case enuErrorCode.enuErrorHistoryServerDropPacket
                sStatus = "History server drop pachet error."
            Case enuErrorCode.enuErrorStreamingServerDataLen
                sStatus = "Streaming server data len error."
            Case enuErrorCode.enuErrorHistoryServerDataLen
                sStatus = "History server data len error."
            Case enuErrorCode.enuErrorStreamingServerDropRequestOut
                sStatus = "Streaming server drop request out error."
            Case enuErrorCode.enuErrorHistoryServerDropRequestOut
                sStatus = "History server drop request out error."
            Case enuErrorCode.enuErrorStreamingServerDropRequestIn
                sStatus = "Streaming server drop request in error."
            Case enuErrorCode.enuErrorHistoryServerDropRequestIn
                sStatus = "History server drop request in error."
            Case enuErrorCode.enuErrorStreamingServerSlaveRetryConnection
                sStatus = "Streaming server is retrying connection."
            Case enuErrorCode.enuErrorHistoryServerSlaveRetryConnection
                sStatus = "History server is retrying connection."
            Case enuErrorCode.enuErrorStreamingServerServerFull
                sStatus = "Streaming server full."
            Case enuErrorCode.enuErrorHistoryServerServerFull
                sStatus = "History server full."
            Case enuErrorCode.enuErrorStreamingServerStackFull
                sStatus = "Streaming server stack full."
            Case enuErrorCode.enuErrorHistoryServerStackFull
                sStatus = "History server stack full."
            Case enuErrorCode.enuErrorStreamingServerUnknown
                sStatus = "Streaming server unknown error."
            Case enuErrorCode.enuErrorHistoryServerUnknown
                sStatus = "History server unknown error."
            Case Else
                sStatus = "Unknown error-status: " & Format(nStatus)
        End Select
        Return sStatus
    End Function

    ''' <summary>
    ''' Keeps one extra reference per symbol key in mcolKeep, so the data object survives other
    ''' callers freeing theirs. The first request resolves the current data source and creates the
    ''' reference through GetReferenceVTEx with no notifiers and no handle or data request. Later
    ''' requests return the cached object without adding a reference. KeepFreeReferences releases
    ''' all of them at once.
    ''' </summary>
    Public Function KeepGetReference(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType) As CRTData
        Dim sProcess As String = String.Empty
        Dim oData As CRTData
        Dim sKey As String
        Dim sDataPath As String = Nothing
        Dim sDataSource As String = Nothing
        Try
            sKey = CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType)
            If mcolKeep.ContainsKey(sKey) Then
                oData = mcolKeep(sKey)
            Else
                Dim sGroup As String = ""
                GetCurrentDataSourceInUse(sDataSource, sDataPath)
                oData = GetReferenceVTEx(sSymbol, String.Empty, "", sCountry, sExchange, sGroup, nSymbolType, sDataSource, sDataPath, False, False, Nothing, Nothing)
                mcolKeep.Add(sKey, oData)
            End If
            Return oData
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Frees each kept object once through FreeReference, which saves data and may destroy an
    ''' object whose count drops to zero. The list is then replaced with an empty one that compares
    ''' keys case-insensitively.
    ''' </summary>
    Public Sub KeepFreeReferences()
        Dim sProcess As String = String.Empty
        Try
            For Each oData As CRTData In mcolKeep.Values
                FreeReference(oData, Nothing)
            Next
            mcolKeep = New SortedList(Of String, CRTData)(StringComparer.CurrentCultureIgnoreCase)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the value cached by InitializeDataFeedSettings. IsIntradayDataFeed instead
    ''' recomputes from the settings on every call.
    ''' </summary>
    Public ReadOnly Property IntradayDataFeed() As Boolean Implements IDataServer.IntradayDataFeed
        Get
            Dim sProcess As String = String.Empty
            Try
                Return mbIntradayDataFeed
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return False
        End Get
    End Property

    Private ReadOnly Property Connected() As Boolean Implements IDataServer.Connected
        Get
            Return RTConnected(enuService.enuServiceAll)
        End Get
    End Property

    ''' <summary>
    ''' For an intraday feed, the data source is the literal that GetReferenceVTEx and
    ''' StartRTProcessing test before opening handles (the intraday source literal), and sDataPath
    ''' is left as the caller passed it. Otherwise the login info is read through the callback, the
    ''' service is mapped to a source, and the path is set to an empty string.
    ''' </summary>
    Private Sub GetCurrentDataSourceInUse(ByRef sDataSource As String, ByRef sDataPath As String)
        If IsIntradayDataFeed() Then
            sDataSource = "Dalriza"
            Return
        End If
        Dim sDatafeedName As String = Nothing
        Dim sService As String = Nothing
        Dim sHostName As String = Nothing
        Dim sUserName As String = Nothing
        Dim sPassword As String = Nothing
        Dim sLibrary As String = Nothing
        Dim sProgID As String = Nothing
        Dim nTimeout As Short = 0
        goOTProcessCallback.GetLoginInfo(sService, sHostName, sUserName, sPassword, sLibrary, sDatafeedName, sProgID, nTimeout)
        sDataSource = GetDataSouceFromDatafeedAndService(sDatafeedName, sService)
        sDataPath = ""
    End Sub

    ''' <summary>
    ''' Maps the service name to a data-source string, case-insensitively. The one service named
    ''' here maps to its own lower-case name, an intraday feed maps to the intraday source literal,
    ''' "none" maps to an empty string, and anything else gives Nothing. The datafeed name does not
    ''' affect the result.
    ''' </summary>
    Private Function GetDataSouceFromDatafeedAndService(sDatafeedName As String, sService As String) As String
        Dim sDataSource As String = Nothing
        If StrComp(sService, "omnidata", CompareMethod.Text) = 0 Then
            sDataSource = "omnidata"
        ElseIf IsIntradayDataFeed() Then
            sDataSource = "Dalriza"
        ElseIf StrComp(sService, "none", CompareMethod.Text) = 0 Then
            sDataSource = ""
        End If
        Return sDataSource
    End Function

    ''' <summary>
    ''' Rereads RTService on each call and applies the same Intraday and RT-object test as
    ''' InitializeDataFeedSettings, without that method's special case for the batch-download
    ''' service.
    ''' </summary>
    <Obsolete()> _
    Public Function IsIntradayDataFeed() As Boolean
        Dim sProcess As String = String.Empty
        Dim bIntraday As Boolean
        Try
            Dim oPlugins As New CPlugins()
            Dim sService As String = goGlobals.goIni.LoadData(INI_SECT_DATA, "RTService", "")
            If Len(sService) > 0 Then
                bIntraday = oPlugins.Intraday(sService) And Not (Trim(oPlugins.ObjectRT(sService)) = "")
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return bIntraday
    End Function

    Public Function GetReference(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, oNotify As IOTDataNotify) As CRTData
        Dim sProcess As String = String.Empty
        Try
            Return GetReferenceEx(sSymbol, sCountry, sExchange, nSymbolType, oNotify, Nothing)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Calls GetReferenceVTEx with an empty data source and path, so SetDataSource is not called
    ''' for either an existing or a new object.
    ''' </summary>
    Public Function GetReferenceVT(sSymbol As String, sDisplaySymbol As String, sName As String, sCountry As String, sExchange As String, sGroup As String, nSymbolType As enuSymbolType, bOpenHandle As Boolean, bRequestData As Boolean, oNotify As IOTDataNotify) As CRTData
        Dim sProcess As String = String.Empty
        Try
            Return GetReferenceVTEx(sSymbol, sDisplaySymbol, sName, sCountry, sExchange, sGroup, nSymbolType, "", "", bOpenHandle, bRequestData, oNotify, Nothing)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the data object for the symbol key, creating it on first use, and adds one reference
    ''' for the given notifiers on every call. An existing object only reloads its ratio settings. A
    ''' new object is filled in, given its group-trader fields and stored in mcolRTData before its
    ''' first reference is added. Each call must be balanced by FreeReferenceEx or one of its
    ''' wrappers.
    ''' </summary>
    Public Function GetReferenceEx(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, oNotify As IOTDataNotify, oNotifyTicks As IOTDataNotifyTicks) As CRTData
        Dim aoSymbols() As CNSSymbol = Nothing
        Dim sProcess As String = String.Empty
        Try
            Dim i As Integer
            Dim nCount As Integer
            Dim oData As CRTData
            Dim oGroup As CCustomGroup
            Dim sKey As String = CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType)
            If mcolRTData.ContainsKey(sKey) Then
                oData = mcolRTData(sKey)
                oData.LoadRatioSettings(False)
                oData.AddReference(oNotify, oNotifyTicks)
                Return oData
            End If
            oData = New CRTData()
            oData.Symbol = sSymbol
            oData.Country = sCountry
            oData.Exchange = sExchange
            oData.SymbolType = nSymbolType
            oData.AllSessions = goGlobals.AllSessions
            SetDataObjectGroupFields(oData)
            mcolRTData.Add(sKey, oData)
            oData.AddReference(oNotify, oNotifyTicks)
            ' For a group that the groups manager knows, each member symbol is added to the new
            ' object. Groups never get a provider handle in OpenHandle.
            If nSymbolType = enuSymbolType.enuSymbolTypeGroup AndAlso goGroupsManager.GroupExists(sSymbol) Then
                oGroup = goGroupsManager.Groups(sSymbol)
                nCount = oGroup.GetSymbols(aoSymbols)
                For i = 0 To nCount - 1
                    oData.AddSymbolToGroup(aoSymbols(i).Symbol, aoSymbols(i).Country, aoSymbols(i).Exchange, aoSymbols(i).SymbolType)
                Next
            End If
            If nSymbolType = enuSymbolType.enuSymbolTypeStockSpread OrElse nSymbolType = enuSymbolType.enuSymbolTypeStockSpread Then
                GetSpreadInfo(sSymbol, oData, nSymbolType)
            End If
            ' The handle is opened before the timeframes are added, the reverse of
            ' GetReferenceVTEx. Timeframes are added in moPCSSortedOnTime order.
            OpenHandle(oData, sSymbol, sCountry, sExchange, nSymbolType, "CDataServer.GetReferenceEx")
            For Each oPeriod As CPeriod In moPCSSortedOnTime.Values
                oData.AddPCToLoad(oPeriod, False)
            Next
            Return oData
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Drops one reference for the given notifiers. When none remain, the object is saved if asked
    ''' and not in end-of-day mode, its group is terminated, and it is removed from mcolRTData. Its
    ''' handle is then closed and removed from mcolHandles, and the object is destroyed, so callers
    ''' must not use it afterward.
    ''' </summary>
    Public Sub FreeReferenceEx(oData As CRTData, bSaveData As Boolean, oNotify As IOTDataNotify, oNotifyTicks As IOTDataNotifyTicks)
        Dim sProcess As String = String.Empty
        Try
            oData.FreeReference(oNotify, oNotifyTicks)
            If oData.ReferenceCount < 1 Then
                Dim sKey As String = CProcessUtils.Key(oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType)
                If bSaveData AndAlso Not EOD Then
                    oData.SaveData()
                End If
                oData.TerminateGroup()
                mcolRTData.Remove(sKey)
                CloseHandle(oData, True, "CDataServer.FreeReferenceEx (I)")
                oData.Destroy()
                Return
            End If
            ' In geometry-server mode, an object still referenced but with no UI references is
            ' saved, has its handle closed, is reset and is disabled. It stays tracked until
            ' GetReferenceVTEx enables it again.
            If goGlobals.GeometryServer AndAlso Not oData.HasUIReferences() Then
                If Not EOD Then
                    oData.SaveData()
                End If
                CloseHandle(oData, True, "CDataServer.FreeReferenceEx (II)")
                oData.Reset()
                oData.Enabled = False
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Interface entry point returning GetReferenceEx's object. FreeDataReference casts the object
    ''' it receives back to CRTData, so it must receive an object from here.
    ''' </summary>
    Public Function GetDataReference(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, oNotify As IOTDataNotify, oNotifyTicks As IOTDataNotifyTicks) As IOTRTData Implements IDataServer.GetDataReference
        Dim sProcess As String = String.Empty
        Try
            Return GetReferenceEx(sSymbol, sCountry, sExchange, nSymbolType, oNotify, oNotifyTicks)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return Nothing
    End Function

    Public Sub FreeDataReference(oData As IOTRTData, oNotify As IOTDataNotify, oNotifyTicks As IOTDataNotifyTicks) Implements IDataServer.FreeDataReference
        Dim sProcess As String = String.Empty
        Try
            FreeReferenceEx(CType(oData, CRTData), True, oNotify, oNotifyTicks)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the first Spreads row for the symbol with CreatedBy = 1 from the profile database and
    ''' makes the data object a pair trader with two weighted legs. Each leg is resolved to its
    ''' country, exchange and type through ResolveSymbolEx. If a leg cannot be resolved the method
    ''' stops, so PairTrader stays unset and OpenHandle still treats the object as a plain symbol.
    ''' Without a profile database nothing happens.
    ''' </summary>
    Private Sub GetSpreadInfo(sSymbol As String, oData As CRTData, nType As enuSymbolType)
        If nType <> enuSymbolType.enuSymbolTypeStockSpread AndAlso nType <> enuSymbolType.enuSymbolTypeStockSpread Then
            Return
        End If
        Dim fWeight1 As Single
        Dim fWeight2 As Single
        Dim nType1 As enuSymbolType
        Dim nType2 As enuSymbolType
        Dim rs As dao.Recordset
        Dim sOperator As String
        Dim sSQL As String
        Dim sSym1 As String
        Dim sSym2 As String
        Dim sTable As String
        Dim tSymbolIn As tSymbol
        Dim tSymbolOut As tSymbol
        If goGlobals.gdbProfile IsNot Nothing Then
            sTable = "Spreads"
            sSQL = "SELECT * FROM " & sTable & " WHERE symbol = '" & modDBUtils.SQLFixup(sSymbol) & "' AND CreatedBy = 1"
            rs = goGlobals.gdbProfile.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenSnapshot, dao.RecordsetOptionEnum.dbReadOnly)
            If Not rs.EOF Then
                With rs
                    sSym1 = CStr(.Fields("Sym1").Value)
                    sSym2 = CStr(.Fields("Sym2").Value)
                    fWeight1 = CSng(.Fields("Wt1").Value)
                    fWeight2 = CSng(.Fields("Wt2").Value)
                    sOperator = CStr(.Fields("Operator").Value)
                    nType1 = CType(CInt(.Fields("Type1").Value), enuSymbolType)
                    nType2 = CType(CInt(.Fields("Type2").Value), enuSymbolType)
                End With
                rs.Close()
                oData.LoadRatioSettings(False)
                If Not goOTProcessCallback.ResolveSymbolEx(sSym1, "", "", nType1, tSymbolIn, tSymbolOut) Then
                    Return
                End If
                oData.AddSymbolToPairTrader(sSym1, tSymbolOut.sCountry, tSymbolOut.sExchange, tSymbolOut.nSymbolType, fWeight1)
                If Not goOTProcessCallback.ResolveSymbolEx(sSym2, "", "", nType2, tSymbolIn, tSymbolOut) Then
                    Return
                End If
                oData.AddSymbolToPairTrader(sSym2, tSymbolOut.sCountry, tSymbolOut.sExchange, tSymbolOut.nSymbolType, fWeight2)
                ' Set only after both legs are added. OpenHandle skips opening a provider handle
                ' for pair traders.
                oData.PairTrader = True
            Else
                rs.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Fuller variant of GetReferenceEx. For an existing object it sets the name when one is given,
    ''' sets the group only if none is stored, and adds a reference. If a data source is given, it
    ''' applies it and, outside geometry-server mode, opens a handle when that source is the
    ''' intraday source literal. A new object is built from these fields, stored, referenced and
    ''' given all loaded timeframes before its handle is opened.
    ''' </summary>
    Public Function GetReferenceVTEx(sSymbol As String, sDisplaySymbol As String, sName As String, sCountry As String, sExchange As String, sGroup As String, nSymbolType As enuSymbolType, sDataSource As String, sDataPath As String, bOpenHandle As Boolean, bRequestData As Boolean, oNotify As IOTDataNotify, oNotifyTicks As IOTDataNotifyTicks) As CRTData
        Dim sProcess As String = String.Empty
        Dim oData As CRTData
        Dim sKey As String
        Try
            sKey = CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType)
            If mcolRTData.ContainsKey(sKey) Then
                oData = mcolRTData(sKey)
                If Len(sName) > 0 Then
                    oData.Name = sName
                End If
                If Len(sGroup) > 0 AndAlso oData.Group = String.Empty Then
                    oData.Group = sGroup
                End If
                oData.AddReference(oNotify, oNotifyTicks)
                If Len(sDataSource) > 0 Then
                    oData.SetDataSource(sDataSource, sDataPath)
                    If Not goGlobals.GeometryServer And sDataSource = "Dalriza" Then
                        OpenHandle(oData, sSymbol, sCountry, sExchange, nSymbolType, "CDataServer.GetReferenceVTEx")
                    End If
                End If
            Else
                oData = New CRTData()
                oData.Symbol = sSymbol
                oData.Name = sName
                oData.Group = sGroup
                oData.Country = sCountry
                oData.Exchange = sExchange
                oData.SymbolType = nSymbolType
                oData.AllSessions = goGlobals.AllSessions
                If Len(sDataSource) > 0 Then
                    oData.SetDataSource(sDataSource, sDataPath)
                End If
                mcolRTData.Add(sKey, oData)
                oData.AddReference(oNotify, oNotifyTicks)
                For Each oPeriod As CPeriod In moPCSSortedOnTime.Values
                    oData.AddPCToLoad(oPeriod, False)
                Next
                If Not goGlobals.GeometryServer And oData.DataSource = "Dalriza" Then
                    OpenHandle(oData, sSymbol, sCountry, sExchange, nSymbolType, "CDataServer.GetReferenceVTEx")
                ElseIf goGlobals.DownloadFLSymbolsOnly AndAlso oData.SymbolType <> enuSymbolType.enuSymbolTypeGroup Then
                    goOTProcessCallback.CmdRequestAddDataItem(enuCommandId.enuDownloadDataForSymbol, oData, CType(-100, enuPeriodicity), -1, Date.MinValue, Date.MinValue, -1, enuSymbolTestPriority.enuPriorityChart, enuProcessRequire.NotInDataEvent, False, True)
                End If
            End If
            ' In geometry-server mode the caller's flags decide whether the object is live. It is
            ' enabled only if a handle or data was requested, and only then is StartRT called with
            ' bRequestData. This is also how objects disabled by FreeReferenceEx are brought back.
            If goGlobals.GeometryServer Then
                oData.Enabled = bOpenHandle Or bRequestData
                If oData.Enabled Then
                    oData.StartRT(bRequestData)
                End If
            End If
            Return oData
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Always asks FreeReferenceEx to save on final release, and passes Nothing for the tick
    ''' notifier.
    ''' </summary>
    Public Sub FreeReference(oData As CRTData, oNotify As IOTDataNotify)
        Dim sProcess As String = String.Empty
        Try
            FreeReferenceEx(oData, True, oNotify, Nothing)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Tests presence by key only; it does not add a reference.
    ''' </summary>
    Public Function DataObjectExist(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType) As Boolean Implements IDataServer.ContainsData
        Dim sProcess As String = String.Empty
        Try
            Dim sKey As String = CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType)
            Return mcolRTData.ContainsKey(sKey)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns False for untracked symbols; otherwise the data object's own ChartReferenceExists
    ''' decides.
    ''' </summary>
    Public Function ChartReferenceExists(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType) As Boolean
        Dim bExists As Boolean
        Dim sProcess As String = String.Empty
        Try
            bExists = False
            Dim oData As CRTData
            Dim sKey As String = CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType)
            If Not mcolRTData.ContainsKey(sKey) Then
                Return bExists
            End If
            oData = mcolRTData(sKey)
            bExists = oData.ChartReferenceExists()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return bExists
    End Function

    ''' <summary>
    ''' Does two independent jobs: optional real-time tracing, then rechecking of timed-out symbols.
    ''' </summary>
    Public Sub CheckTimeouts()
        Dim sProcess As String = String.Empty
        Dim colTimeout As SortedList(Of String, CRTData)
        Dim dEastern As Date
        Try
            If goRTTracing.TraceEnabled() Then
                ' Tracing runs at most once per Interval seconds from DEBUG.INI, 10 by default.
                ' DoRealTimeTracing runs only when modUtility.EasternTime gives 570 to just under
                ' 960 minutes past midnight, that is 09:30 up to 16:00. The trace time advances
                ' even outside that window.
                If Now.Subtract(mdLastTraceTime).TotalSeconds >= Integer.Parse(CIni.LoadStringFromIni(modAppUtils.AppPath & "\DEBUG.INI", "RTTracing", "Interval", "10")) Then
                    dEastern = modUtility.EasternTime(Now)
                    If dEastern.TimeOfDay.TotalMinutes >= 570 Then
                        If dEastern.TimeOfDay.TotalMinutes < 960 Then
                            DoRealTimeTracing()
                        End If
                    End If
                    mdLastTraceTime = Now
                End If
            End If
            ' The scan runs only when more than 15 seconds have passed since the last scan; Abs
            ' also lets it run right after Timer restarts at midnight. No event may be
            ' dispatching, and data must have changed at least once but not in the last 15
            ' seconds. Example: a data change at Timer 1000 blocks scans until after 1015.
            If Math.Abs(Timer - mdLastTimeoutCheck) > 15 And Not InEvent And (mdLastDataChange <> 0 And Timer - mdLastDataChange > 15) Then
                mdLastTimeoutCheck = Timer
                ' Also requires a successful login, a full connection and something to check. With
                ' 1000 or more events queued in the provider, the scan is skipped.
                If RTInitialized AndAlso RTConnected(enuService.enuServiceAll) AndAlso mcolTimeout.Count > 0 AndAlso moRTProvider.NumEvents < 1000 Then
                    ' The list is swapped for a fresh one before iterating. Objects re-added
                    ' through AddTimeOut therefore land in the new list, not the one being
                    ' enumerated, and an object stays queued only while its CheckTimeOut returns
                    ' True.
                    colTimeout = mcolTimeout
                    mcolTimeout = New SortedList(Of String, CRTData)
                    For Each oData As CRTData In colTimeout.Values
                        If oData.CheckTimeOut() Then
                            AddTimeOut(oData)
                        End If
                    Next
                    ' After a non-empty scan in real-time profile mode, the progress text is
                    ' cleared.
                    If colTimeout.Count > 0 And Not goProfile Is Nothing AndAlso goProfile.ProfileMode = enuProfileMode.enuRT Then
                        goProcess.ProcessMajor = ""
                    End If
                End If
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' For every object, loads stored data first and then requests whatever is still missing,
    ''' passing bForce through. The array copy protects the loop from changes to mcolRTData.
    ''' </summary>
    Public Sub RequestLoadAllDataEx(bForce As Boolean)
        Dim sProcess As String = String.Empty
        Try
            Dim aoData(mcolRTData.Count - 1) As CRTData
            mcolRTData.Values.CopyTo(aoData, 0)
            For Each oData As CRTData In aoData
                oData.LoadData("", 0)
                oData.RequestMissingData(bForce)
            Next
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Requests every loaded timeframe for one object in moPCSSortedOnTime order. RequestLoadDataPC
    ''' skips timeframes already requested.
    ''' </summary>
    Public Sub RequestLoadAllData(oData As CRTData)
        Dim sProcess As String = String.Empty
        Try
            For Each oPeriod As CPeriod In moPCSSortedOnTime.Values
                RequestLoadDataPC(oData, oPeriod.Periodicity, oPeriod.Compression)
            Next
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Enables the object before requesting. Calling again for the same timeframe sends nothing new
    ''' while DataRequestedPC reports True.
    ''' </summary>
    Public Sub RequestLoadDataPC(oData As CRTData, nPeriodicity As enuPeriodicity, nCompression As Short)
        Dim sProcess As String = String.Empty
        Try
            If Not oData.DataRequestedPC(nPeriodicity, nCompression) Then
                oData.Enabled = True
                oData.RequestIntradayDataPCSpecific(nPeriodicity, nCompression)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Adds an object to the set that CheckTimeouts rechecks, at most once per symbol key.
    ''' CloseHandle and RemoveTimeout take it out again.
    ''' </summary>
    Public Sub AddTimeOut(oData As CRTData)
        Dim sProcess As String = String.Empty
        Try
            Dim sKey As String = CProcessUtils.Key(oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType)
            If Not mcolTimeout.ContainsKey(sKey) Then
                mcolTimeout.Add(sKey, oData)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    Public Sub RemoveTimeout(oData As CRTData)
        Dim sProcess As String = String.Empty
        Try
            Dim sKey As String = CProcessUtils.Key(oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType)
            If mcolTimeout.ContainsKey(sKey) Then
                mcolTimeout.Remove(sKey)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a provider handle for a data object and registers it so provider events find the
    ''' object through mcolHandles. NoInlining and NoOptimization keep the method as its own stack
    ''' frame in the traces the catch logs.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining Or Runtime.CompilerServices.MethodImplOptions.NoOptimization)> _
    Public Sub OpenHandle(oData As CRTData, sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, sCaller As String)
        Dim sProcess As String = String.Empty
        Dim oExisting As CRTData
        Try
            ' Disabled objects are ignored, so callers must enable an object before expecting a
            ' handle.
            If Not oData.Enabled Then
                Return
            End If
            ' Nothing is opened while requests are not allowed (before OnConnect or after a
            ' disconnect), when the object already holds a handle, or for groups and pair traders.
            ' The request uses the current pre/post-market flag.
            If mbRequestsAllowed And oData.Handle = 0 And Not oData.SymbolType = enuSymbolType.enuSymbolTypeGroup And Not oData.PairTrader Then
                oData.Handle = moRTProvider.OpenSymbol(sSymbol, sCountry, sExchange, nSymbolType, mbRequestPrePostMarketData)
                ' Zero is the value this method treats as an invalid handle. Raising turns it into
                ' an exception for the filtered catch to log.
                If oData.Handle = 0 Then
                    Err.Raise(-1, "CDataServer:OpenHandle", moRTProvider.VendorName & " returned an invalid handle (0) for '" & oData.Symbol & "'!")
                End If
                goRTTracing.TraceInfo("{0}-{1}: OpenHandle called by {2}, RT Handle={3} successfully created.", sSymbol, nSymbolType, sCaller, Hex(oData.Handle))
                ' A handle already in mcolHandles is raised as an error naming both symbols, and
                ' the existing entry is kept.
                If mcolHandles.ContainsKey(oData.Handle) Then
                    oExisting = mcolHandles(oData.Handle)
                    Err.Raise(-2, "CDataServer:OpenHandle", moRTProvider.VendorName & " returned a duplicated handle (" & CStr(oData.Handle) & ") for '" & oData.Symbol & "'! '" & oExisting.Symbol & "' has the same handle.")
                Else
                    ' Records each symbol type seen in this session, keyed by its Short value.
                    ' RecordLogin clears this set on each login.
                    If Not mcolSymbolTypes.ContainsKey(CShort(nSymbolType)) Then
                        mcolSymbolTypes.Add(CShort(nSymbolType), nSymbolType)
                    End If
                    mcolHandles.Add(oData.Handle, oData)
                    ' mnNumSymbols mirrors the number of open handles.
                    mnNumSymbols = mcolHandles.Count
                End If
                ' Asks for field updates for every object except custom baskets, which pass False.
                oData.SetFieldInterest(Not oData.SymbolType = enuSymbolType.enuCustomBasket, "CDataServer.OpenHandle")
                ' A symbol in an open position of any account of the default broker gets the
                ' highest event priority. SetDataPriority repeats this for all positions after
                ' StartRTProcessing.
                If goBrokerManager.DefaultBroker IsNot Nothing AndAlso goBrokerManager.DefaultBroker.OpenPositionCollection IsNot Nothing Then
                    For Each oAccount As IAccount In goBrokerManager.DefaultBroker.AccountCollection.Accounts
                        If goBrokerManager.DefaultBroker.OpenPositionCollection.ContainsPosition(oAccount.AccountName, oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType) Then
                            SetSymbolPriority("Position", oData.Handle, enuEventPriority.enuPriorityHighest)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes the object from the timeout set and, if it holds a handle, closes that handle with
    ''' the provider. Queued events for it are dropped, its priority is cleared and the handle is
    ''' zeroed, so OpenHandle can reopen it later. Pass bRemoveFromCollection as False only when the
    ''' caller is enumerating mcolHandles and replaces it afterward, as StopRTProcessing does.
    ''' Otherwise the table would keep an entry for a closed handle.
    ''' </summary>
    Public Sub CloseHandle(oData As CRTData, bRemoveFromCollection As Boolean, sCaller As String)
        Dim sProcess As String = String.Empty
        Try
            Dim sKey As String = CProcessUtils.Key(oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType)
            If mcolTimeout.ContainsKey(sKey) Then
                mcolTimeout.Remove(sKey)
            End If
            If oData.Handle <> 0 Then
                ' Closing from inside a provider event is only logged; the close still goes ahead.
                If mbInEvent Then
                    Log("CDataServer:CloseHandle for '" & oData.Symbol & "' called while in an event.")
                End If
                moRTProvider.CloseSymbol(oData.Handle)
                goRTTracing.TraceInfo("{0}-{1} - CloseHandle called by {2}, handle={3} closed.", oData.Symbol, oData.SymbolType, sCaller, oData.Handle)
                If bRemoveFromCollection AndAlso mcolHandles.ContainsKey(oData.Handle) Then
                    mcolHandles.Remove(oData.Handle)
                End If
                goEventProcessingManager.RemoveEvent(oData.Handle)
                oData.EventsPriority = enuEventPriority.enuPriorityNone
                oData.Handle = 0
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Records the priority on the tracked object when the handle is in mcolHandles. It forwards
    ''' the priority to the provider for any nonzero handle, tracked or not. sSource names the
    ''' requester, for example "Position" or "StrategySymbols".
    ''' </summary>
    Public Sub SetSymbolPriority(sSource As String, nSymbolHandle As Integer, nPriority As enuEventPriority)
        Dim sProcess As String = String.Empty
        Try
            If moRTProvider Is Nothing Then
                Return
            End If
            Dim oData As CRTData = Nothing
            If mcolHandles.TryGetValue(nSymbolHandle, oData) Then
                oData.EventsPriority = nPriority
            End If
            If moRTProvider IsNot Nothing AndAlso nSymbolHandle <> 0 Then
                moRTProvider.SetSymbolPriority(sSource, nSymbolHandle, nPriority)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same by symbol key. Only tracked objects are updated, and the provider is told only when the
    ''' object currently holds a handle.
    ''' </summary>
    Public Sub SetSymbolPriority(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, sSource As String, nPriority As enuEventPriority) Implements IDataServer.SetSymbolPriority
        Dim sProcess As String = String.Empty
        Try
            If moRTProvider Is Nothing Then
                Return
            End If
            Dim oData As CRTData = Nothing
            If mcolRTData.TryGetValue(CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType), oData) Then
                oData.EventsPriority = nPriority
                If oData.Handle <> 0 Then
                    moRTProvider.SetSymbolPriority(sSource, oData.Handle, nPriority)
                End If
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads or writes the provider's requested-field mask for a handle as enuField flags. The
    ''' setter traces the handle and mask in hex together with the caller's name.
    ''' </summary>
    Public Property FieldInterest(nSymbolHandle As Integer, sCaller As String) As enuField
        Get
            Dim sProcess As String = String.Empty
            Try
                Return CType(moRTProvider.RequestFields(nSymbolHandle), enuField)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
            End Try
            Return Nothing
        End Get
        Set(nFieldInterest As enuField)
            goRTTracing.TraceInfo("Handle {0}: FieldInterest called by {1}, with value {2}", Hex(nSymbolHandle), sCaller, Hex(CInt(nFieldInterest)))
            moRTProvider.RequestFields(nSymbolHandle, CInt(nFieldInterest))
        End Set
    End Property

    ''' <summary>
    ''' Asks the provider for bars of one timeframe. Objects without a handle and non-time-based
    ''' periodicities are skipped. The provider receives the requested compression, a download
    ''' compression from DetermineDownloadCompression and the pre/post-market flag.
    ''' </summary>
    Public Sub RequestData(oData As CRTData, dStartDate As Date, dEndDate As Date, nNumRecs As Integer, nPeriodicity As enuPeriodicity, nCompression As Short)
        Dim sProcess As String = String.Empty
        Try
            Dim nDownloadCompression As Short
            Dim oPeriod As CPeriod
            Dim sPeriod As String = ""
            If oData.Handle = 0 Then
                Return
            End If
            If CPeriod.IsNonTimeBased(nPeriodicity) Then
                Return
            End If
            oPeriod = CProfile.GetPeriod(nPeriodicity, nCompression)
            If oPeriod IsNot Nothing Then
                sPeriod = oPeriod.ShortDescriptionTL
            End If
            goProcess.ProcessMajor = TL("%1: Requesting %2 data...", oData.Symbol, sPeriod)
            ' The download compression is derived from the object returned by oData.TP for daily
            ' periodicity and compression 1, whose session open and close
            ' DetermineDownloadCompression reads.
            nDownloadCompression = DetermineDownloadCompression(nPeriodicity, nCompression, oData.TP(enuPeriodicity.enuPeriodDaily, 1))
            moRTProvider.RequestData(oData.Handle, dStartDate, dEndDate, nNumRecs, nPeriodicity, nCompression, nDownloadCompression, mbRequestPrePostMarketData)
            ' Stamping the change time makes CheckTimeouts wait 15 quiet seconds before scanning.
            mdLastDataChange = Timer
            goProcess.ProcessMajor = ""
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Resets the provider, then opens handles in two passes, so symbols from the strategy
    ''' manager's block list get their handles and highest priority first. Both passes act only on
    ''' enabled objects whose source is the intraday source literal. Both request missing data when
    ''' bRequestData is True. SetDataPriority then applies position and chart priorities.
    ''' </summary>
    Public Sub StartRTProcessing(bRequestData As Boolean)
        Dim sProcess As String = String.Empty
        Try
            moRTProvider.Reset()
            Dim aoData(mcolRTData.Count - 1) As CRTData
            mcolRTData.Values.CopyTo(aoData, 0)
            Dim asBlockSymbols() As String = CType(goVote, CStrategyManager).GetBlockSymbols()
            If asBlockSymbols.Length > 0 Then
                For Each oData As CRTData In aoData
                    ' Array.BinarySearch requires GetBlockSymbols to return an array sorted with
                    ' the default string comparison.
                    If Array.BinarySearch(asBlockSymbols, oData.Symbol) >= 0 AndAlso (oData.Enabled And oData.DataSource = "Dalriza") Then
                        OpenHandle(oData, oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType, "CDataServer.StartRTProcessing (I)")
                        If bRequestData Then
                            oData.RequestMissingData(True)
                        End If
                        SetSymbolPriority("StrategySymbols", oData.Handle, enuEventPriority.enuPriorityHighest)
                    End If
                Next
            End If
            For Each oData As CRTData In aoData
                ' With no block list every object is handled here; otherwise only objects still
                ' without a handle after the first pass are handled.
                If asBlockSymbols.Length = 0 OrElse oData.Handle = 0 Then
                    If oData.Enabled And oData.DataSource = "Dalriza" Then
                        OpenHandle(oData, oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType, "CDataServer.StartRTProcessing (II)")
                        If bRequestData Then
                            oData.RequestMissingData(True)
                        End If
                    End If
                End If
            Next
            SetDataPriority()
            mdLastDataChange = Timer
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' For each enabled object holding a handle, saves it, closes the handle without touching
    ''' mcolHandles (which is being enumerated), and resets it. The handle table is then replaced
    ''' with an empty one, and the data queue and event manager are cleared, so no queued events
    ''' refer to closed handles.
    ''' </summary>
    Public Sub StopRTProcessing()
        Dim sProcess As String = String.Empty
        Try
            For Each oData As CRTData In mcolHandles.Values
                If oData.Enabled Then
                    goProcess.ProcessMajor = "Closing RT requests (disconnected): " & oData.Symbol
                    oData.SaveData()
                    CloseHandle(oData, False, "CDataServer.StopRTProcessing")
                    oData.Reset()
                End If
            Next
            mcolHandles = New SortedList(Of Integer, CRTData)
            goOTProcessCallback.ClearDataQueue()
            goGlobals.EventProcessingManager.Reset()
            goProcess.ProcessMajor = ""
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Resets only enabled objects that currently hold handles.
    ''' </summary>
    Public Sub ResetRTDataFlags()
        Dim sProcess As String = String.Empty
        Try
            For Each oData As CRTData In mcolHandles.Values
                If oData.Enabled Then
                    oData.Reset()
                End If
            Next
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' mnEvents counts every provider event received, and mnEventsProcessed counts those that
    ''' reached a known handle or were handled directly; both are kept by the provider-event
    ''' handlers. The queue length is the provider's live count.
    ''' </summary>
    Public Sub GetProcessingStatistics(ByRef nSymbolsTotal As Integer, ByRef nEvents As Integer, ByRef nEventsProcessed As Integer, ByRef nQueuedEvents As Integer)
        Dim sProcess As String = String.Empty
        Try
            nSymbolsTotal = mcolRTData.Count
            nEvents = mnEvents
            nEventsProcessed = mnEventsProcessed
            nQueuedEvents = moRTProvider.NumEvents
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    Public Function NumEvents() As Integer
        Dim sProcess As String = String.Empty
        Try
            Return moRTProvider.NumEvents
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return 0
    End Function

    Public Function SymbolsTotal() As Integer
        Dim sProcess As String = String.Empty
        Try
            Return mcolRTData.Count
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return 0
    End Function

    Public Function OldestDataItemDate() As Date
        Dim sProcess As String = String.Empty
        Try
            Return moRTProvider.OldestQueItem
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reapplies the group-trader symbol class and relative symbol to every tracked object, as
    ''' GetReferenceEx does for a new one.
    ''' </summary>
    Public Sub UpdateExistingDataObjects()
        Dim sProcess As String = String.Empty
        Try
            Dim aoData(mcolRTData.Count - 1) As CRTData
            mcolRTData.Values.CopyTo(aoData, 0)
            For Each oData As CRTData In aoData
                SetDataObjectGroupFields(oData)
            Next
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' In group-trader mode, the callback classifies the symbol and names its relative symbol.
    ''' Otherwise each object gets the default class and an empty relative symbol. The fields are
    ''' written through the IOTRTData interface.
    ''' </summary>
    Private Sub SetDataObjectGroupFields(oData As CRTData)
        Dim nSymbolClass As enuSymbolClass
        Dim oRTData As IOTRTData = oData
        Dim sRelativeSymbol As String = Nothing
        If goGlobals.GroupTrader Then
            goOTProcessCallback.IsGroupSymbol(oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType, nSymbolClass, sRelativeSymbol)
        Else
            sRelativeSymbol = ""
            nSymbolClass = enuSymbolClass.enuDefault
        End If
        oRTData.SymbolClass = nSymbolClass
        oRTData.RelativeSymbol = sRelativeSymbol
    End Sub

    ''' <summary>
    ''' Acts only in end-of-day mode: it resets the shared symbol object, sets its type and loads
    ''' the symbol. In real-time mode nothing happens.
    ''' </summary>
    Public Sub SetGlobalSymbol(sSymbol As String, nType As enuSymbolType)
        Dim sProcess As String = String.Empty
        Try
            If modMain.goDataServer.EOD Then
                modMain.goDataSymbolObject.Reset()
                modMain.goDataSymbolObject.SymType = nType
                modMain.goDataSymbolObject.SetSymbol(sSymbol, "CDataServer.SetGlobalSymbol")
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Exact key lookup. sGroup receives the object's group, or an empty string when the symbol is
    ''' not tracked.
    ''' </summary>
    Public Function IsSymbolInList(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, ByRef sGroup As String) As Boolean
        Dim sProcess As String = String.Empty
        Try
            Dim sKey As String = CProcessUtils.Key(sSymbol, sCountry, sExchange, nSymbolType)
            If mcolRTData.ContainsKey(sKey) Then
                sGroup = mcolRTData(sKey).Group
                Return True
            End If
            sGroup = ""
            Return False
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Matches on symbol text alone, ignoring case, and fills country, exchange, type and group
    ''' from the first match in mcolRTData order. A symbol tracked on two exchanges therefore yields
    ''' only one of them. When nothing matches, the ByRef arguments keep their input values.
    ''' </summary>
    Public Function IsSymbolInListEx(sSymbol As String, ByRef sCountry As String, ByRef sExchange As String, ByRef nSymbolType As enuSymbolType, ByRef sGroup As String) As Boolean
        Dim sProcess As String = String.Empty
        Try
            For Each oData As CRTData In mcolRTData.Values
                If String.Compare(oData.Symbol, sSymbol, True) = 0 Then
                    sCountry = oData.Country
                    sExchange = oData.Exchange
                    nSymbolType = oData.SymbolType
                    sGroup = oData.Group
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Set by OnDisconnect for errors that IsRecoverableError rejects. It is cleared when a new
    ''' login starts and in OnLogon and OnConnect.
    ''' </summary>
    Public Function HasNonRecoverableErrors() As Boolean
        Dim sProcess As String = String.Empty
        Try
            Return mbNonRecoverabeError
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return False
    End Function

    Public Sub SetProfileSpecificSettings()
        Dim sProcess As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' For minute bars, picks the largest download compression not above the requested one that
    ''' evenly divides the session length, the requested compression and the session's opening
    ''' minute of day. Whole download bars then fit evenly into the session and into each requested
    ''' bar. Other periodicities, and sessions of zero or negative length, return the requested
    ''' compression unchanged.
    ''' </summary>
    Private Function DetermineDownloadCompression(nPeriodicity As enuPeriodicity, nCompression As Short, oTP As INSTradePeriodPC) As Short
        If nPeriodicity <> enuPeriodicity.enuPeriodMinutes Then
            Return nCompression
        End If
        Dim dClose As Date
        Dim dOpen As Date = oTP.SessionOpen(Now, 0)
        dClose = oTP.SessionClose(Now, 0)
        ' A close at minute 59 is moved up to the full hour; for example, 15:59 becomes 16:00,
        ' giving a session length that is a round number of minutes.
        If dClose.Minute = 59 Then
            dClose = dClose.AddMinutes(1)
        End If
        Dim nDownloadCompression As Short
        Dim nOpenMinutes As Integer = dOpen.Hour * 60 + dOpen.Minute
        Dim nSessionMinutes As Integer = CInt(DateDiff(DateInterval.Minute, dOpen, dClose))
        If nSessionMinutes <= 0 Then
            Return nCompression
        End If
        nDownloadCompression = nCompression
        ' Example: a 09:30 to 16:00 session is 390 minutes with opening minute 570. For 60-minute
        ' bars the loop steps down to 30, because 390, 60 and 570 are all multiples of 30. For
        ' 7-minute bars it falls all the way to 1, where every Mod is 0, so the loop always ends.
        Do While nSessionMinutes Mod nDownloadCompression <> 0 OrElse nCompression Mod nDownloadCompression <> 0 OrElse (nOpenMinutes <> 0 AndAlso nOpenMinutes Mod nDownloadCompression <> 0)
            nDownloadCompression = CShort(nDownloadCompression - 1)
        Loop
        Return nDownloadCompression
    End Function

    ''' <summary>
    ''' Only account violation, expired password, wrong credentials and bad product ID count as
    ''' non-recoverable. For these, OnDisconnect closes the connection instead of just stopping
    ''' processing.
    ''' </summary>
    Private Function IsRecoverableError(nError As enuErrorCode) As Boolean
        Return Not (nError = enuErrorCode.enuErrorAccountViolation Or nError = enuErrorCode.enuErrorPasswordExpired Or nError = enuErrorCode.enuErrorWrongUserNamePassword Or nError = enuErrorCode.enuErrorBadProductId)
    End Function

    ''' <summary>
    ''' Starts a new session record. It clears the per-session symbol-type set, symbol count and
    ''' login date, and computes the computer ID once, then caches it. It collects session details
    ''' from the provider, reports the login through moOTWeb and keeps the returned date. Failures
    ''' are logged without interrupting the login.
    ''' </summary>
    Private Sub RecordLogin()
        Dim sSessionId As String = Nothing
        Dim sAccountType As String = Nothing
        Dim sServerVersion As String = Nothing
        Dim sPassword As String = Nothing
        Dim sServerName As String = Nothing
        Try
            mcolSymbolTypes = New Dictionary(Of Short, enuSymbolType)
            mnNumSymbols = 0
            mdLoginDate = Date.MinValue
            If msComputerId Is Nothing OrElse msComputerId = "" Then
                msComputerId = modGeneral.GetComputerID()
            End If
            moRTProvider.GetSessionInfo(sSessionId, sServerName, sServerVersion, sAccountType)
            mdLoginDate = moOTWeb.LoginUser(moRTProvider.VendorName, msUserId, sPassword, "VT110", "11.3.36.0", sSessionId, Environment.OSVersion.ToString(), msComputerId, sServerName, sServerVersion, sAccountType, "")
        Catch ex As Exception
            LogException(ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Wraps SortPeriodByTime's order in a list keyed "0", "1" and so on, with a numeric comparer.
    ''' This puts "10" after "9" instead of before "2", as plain string sorting would.
    ''' </summary>
    Public Function GetPeriodicitiesByTimeOrder(oTp As INSTradePeriodPC) As SortedList(Of String, CPeriod)
        Dim sProcess As String = String.Empty
        Try
            Dim i As Integer
            Dim colPeriods As New SortedList(Of String, CPeriod)(New CNumericKeyComparer())
            Dim alPeriods As ArrayList = SortPeriodByTime(oTp)
            For i = 0 To alPeriods.Count - 1
                colPeriods.Add(CStr(i), CType(alPeriods(i), CPeriod))
            Next
            Return colPeriods
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Compares keys as integers. CInt throws on a non-numeric key, so this comparer only suits the
    ''' index keys built above.
    ''' </summary>
    Private Class CNumericKeyComparer
        Implements IComparer(Of String)
        Public Function Compare(x As String, y As String) As Integer Implements IComparer(Of String).Compare
            Return CInt(x).CompareTo(CInt(y))
        End Function
    End Class

    ''' <summary>
    ''' Orders a copy of moPCS, taken in its key order, by approximate bar length. Intraday periods
    ''' and daily 1 are taken as they come. A longer period is compared with the next entry of a
    ''' different periodicity, estimating each bar as compression days for daily, 5 × compression
    ''' days for weekly and 30 days for monthly, converted through oTP.MakeTradeDate. If the current
    ''' period is not shorter, the other one is emitted first, removed, and the current one examined
    ''' again.
    ''' </summary>
    Private Function SortPeriodByTime(oTP As INSTradePeriodPC) As ArrayList
        Dim dDate1 As Date
        Dim dDate2 As Date
        Dim nNext As Integer
        Dim colPeriods As SortedList(Of String, CPeriod)
        Dim alSorted As New ArrayList()
        colPeriods = New SortedList(Of String, CPeriod)(moPCS)
        Dim i As Integer
        Dim nCount As Integer = colPeriods.Count
        i = 0
        Do While i <= nCount - 1
            Dim oPeriod As CPeriod = colPeriods.Values(i)
            Dim oNext As CPeriod
            Dim oCurrent As CPeriod = oPeriod
            ' AndAlso binds tighter than OrElse, so this reads as intraday, or daily with
            ' compression 1.
            If CPeriod.IsIntradayPeriodicity(oCurrent.Periodicity) OrElse oCurrent.Periodicity = enuPeriodicity.enuPeriodDaily AndAlso oCurrent.Compression = 1 Then
                alSorted.Add(oPeriod)
                i += 1
            Else
                If i + 1 < nCount Then
                    oNext = colPeriods.Values(i + 1)
                    nNext = i + 1
                Else
                    oNext = Nothing
                End If
                ' Skips entries with the same periodicity as the current one, to find the first
                ' entry of a different periodicity, or stops at the end of the list.
                Do While oNext Is Nothing OrElse oNext.Periodicity = oCurrent.Periodicity
                    nNext += 1
                    If nNext >= nCount Then Exit Do
                    oNext = colPeriods.Values(nNext)
                Loop
                If oNext IsNot Nothing Then
                    If oCurrent.Periodicity = enuPeriodicity.enuPeriodDaily Then
                        dDate1 = Now.AddDays(oCurrent.Compression)
                    ElseIf oCurrent.Periodicity = enuPeriodicity.enuPeriodWeekly Then
                        dDate1 = Now.AddDays(5 * oCurrent.Compression)
                    ElseIf oCurrent.Periodicity = enuPeriodicity.enuPeriodMonthly Then
                        dDate1 = Now.AddDays(30)
                    End If
                    If oNext.Periodicity = enuPeriodicity.enuPeriodDaily Then
                        dDate2 = Now.AddDays(oNext.Compression)
                    ElseIf oNext.Periodicity = enuPeriodicity.enuPeriodWeekly Then
                        dDate2 = Now.AddDays(5 * oNext.Compression)
                    ElseIf oNext.Periodicity = enuPeriodicity.enuPeriodMonthly Then
                        dDate2 = Now.AddDays(30)
                    End If
                    ' Example: daily 10 followed by weekly 1 compares now + 10 days with now + 5
                    ' days. Daily 10 is not earlier, so weekly 1 is added first and removed from
                    ' the copy. Then i -= 1 here and i += 1 below leave i unchanged, so daily 10
                    ' is examined again.
                    If oTP.MakeTradeDate(dDate1) < oTP.MakeTradeDate(dDate2) Then
                        alSorted.Add(oPeriod)
                    Else
                        alSorted.Add(oNext)
                        colPeriods.RemoveAt(nNext)
                        i -= 1
                        nCount -= 1
                    End If
                Else
                    alSorted.Add(oPeriod)
                End If
                oCurrent = Nothing
                i += 1
            End If
        Loop
        Return alSorted
    End Function

    ''' <summary>
    ''' Raises every symbol in an open position of any default-broker account to highest priority
    ''' through the symbol-key overload. It also raises every handle whose object has UI references,
    ''' sent directly to the provider as source "Chart". The chart branch does not update the
    ''' object's stored EventsPriority.
    ''' </summary>
    Public Sub SetDataPriority()
        Dim sProcess As String = String.Empty
        Dim anSymbolTypes() As enuSymbolType = Nothing
        Dim asCountries() As String = Nothing
        Dim asExchanges() As String = Nothing
        Dim asSymbols() As String = Nothing
        Dim nCount As Integer
        Dim i As Integer
        Try
            If goBrokerManager.DefaultBroker IsNot Nothing AndAlso goBrokerManager.DefaultBroker.OpenPositionCollection IsNot Nothing Then
                For Each oAccount As IAccount In goBrokerManager.DefaultBroker.AccountCollection.Accounts
                    nCount = goBrokerManager.DefaultBroker.OpenPositionCollection.GetSymbols(oAccount.AccountName, asSymbols, asCountries, asExchanges, anSymbolTypes)
                    For i = 0 To nCount - 1
                        SetSymbolPriority(asSymbols(i), asCountries(i), asExchanges(i), anSymbolTypes(i), "Position", enuEventPriority.enuPriorityHighest)
                    Next
                Next
            End If
            For Each oData As CRTData In mcolHandles.Values
                If oData.HasUIReferences() Then
                    moRTProvider.SetSymbolPriority("Chart", oData.Handle, enuEventPriority.enuPriorityHighest)
                End If
            Next
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcess)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcess, False)
        End Try
    End Sub

    ''' <summary>
    ''' Loads an optional SymbolsToTrace.txt from the application folder, one symbol per line,
    ''' trimmed, skipping blanks and case-insensitive duplicates. An empty set makes
    ''' DoRealTimeTracing report every stale symbol; a non-empty set limits reports to listed
    ''' symbols and those in a trade.
    ''' </summary>
    Private Sub InitializeSymbolsToTrace()
        mcolSymbolsToTrace = New HashSet(Of String)(StringComparer.CurrentCultureIgnoreCase)
        If Not IO.File.Exists(modAppUtils.AppPath & "\SymbolsToTrace.txt") Then
            Return
        End If
        Using oReader As New IO.StreamReader(modAppUtils.AppPath & "\SymbolsToTrace.txt")
            Do While Not oReader.EndOfStream
                Dim sLine As String = oReader.ReadLine().Trim()
                If sLine <> String.Empty AndAlso Not mcolSymbolsToTrace.Contains(sLine) Then
                    mcolSymbolsToTrace.Add(sLine)
                End If
            Loop
        End Using
    End Sub

    ''' <summary>
    ''' Checks every object in the handle table for stale feeds and reports them. Settings come from
    ''' DEBUG.INI: QuotesTimeout in seconds (30 by default), TraceQuotes, and CheckOpenPositions
    ''' (True by default). If anything was listed, an e-mail is composed with the details and the
    ''' end of the application log. Any exception sends a forced e-mail instead.
    ''' </summary>
    Private Sub DoRealTimeTracing()
        Dim aoData() As CRTData
        Dim bCheckOpenPositions As Boolean
        Dim bInTrade As Boolean
        Dim bTraceQuotes As Boolean
        Dim colSymbols As Dictionary(Of String, String)
        Dim nTimeout As Integer
        Dim sbDuplicates As StringBuilder
        Dim sbDetails As StringBuilder
        Dim sbNotTrading As StringBuilder
        Dim sbTrading As StringBuilder
        Dim sLogTail As String
        Dim sLogFile As String
        Try
            sbDuplicates = New StringBuilder()
            colSymbols = New Dictionary(Of String, String)
            nTimeout = Integer.Parse(CIni.LoadStringFromIni(modAppUtils.AppPath & "\DEBUG.INI", "RTTracing", "QuotesTimeout", "30"))
            bTraceQuotes = Not (CIni.LoadStringFromIni(modAppUtils.AppPath & "\\DEBUG.INI", "RTTracing", "TraceQuotes", "0") = "0")
            bCheckOpenPositions = CIni.LoadStringBooleanFromIni(modAppUtils.AppPath & "\\DEBUG.INI", "RTTracing", "CheckOpenPositions", True)
            sbDetails = New StringBuilder(1000)
            sbNotTrading = New StringBuilder()
            sbTrading = New StringBuilder()
            goRTTracing.TraceInfo("CDataServer RT trace enter: QueuedEvents={0}.", moRTProvider.NumEvents)
            ReDim aoData(mcolHandles.Count - 1)
            mcolHandles.Values.CopyTo(aoData, 0)
            For Each oData As CRTData In aoData
                ' Duplicates are detected by symbol text alone, so the same symbol under two keys
                ' is reported with both keys.
                If colSymbols.ContainsKey(oData.Symbol) Then
                    sbDuplicates.AppendLine(CProcessUtils.Key(oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType) & "===>>>" & colSymbols(oData.Symbol))
                Else
                    colSymbols.Add(oData.Symbol, CProcessUtils.Key(oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType))
                End If
                If oData.Handle = 0 Then
                    goRTTracing.TraceInfo("CDataServer module: {0} has zero handle. Last trade received at {1}.", oData.Symbol, oData.LastTradeAt)
                ElseIf oData.LastTradeAt = Date.MinValue Then
                    goRTTracing.TraceInfo("CDataServer module: {0} has no trade received yet.", oData.Symbol)
                Else
                    ' A last trade older than the timeout is always traced. It is e-mailed only if
                    ' the symbol passes the SymbolsToTrace filter or is in a trade, and it is
                    ' listed as trading when the default account holds a position in it.
                    If Now.Subtract(oData.LastTradeAt).TotalSeconds > nTimeout Then
                        goRTTracing.TraceInfo("CDataServer module: {0} didn't receive any trade withing the last {1} seconds. Last trade received at {2}.", oData.Symbol, nTimeout, oData.LastTradeAt)
                        bInTrade = bCheckOpenPositions AndAlso goBrokerManager.DefaultBroker.OpenPositionCollection.ContainsPosition(goBrokerManager.DefaultBroker.DefaultAccount.AccountName, oData.Symbol, oData.Country, oData.Exchange, oData.SymbolType)
                        If mcolSymbolsToTrace.Count = 0 OrElse mcolSymbolsToTrace.Contains(oData.Symbol) OrElse bInTrade Then
                            If bInTrade Then
                                sbTrading.Append(oData.Symbol)
                                sbTrading.Append(" ")
                            Else
                                sbNotTrading.Append(oData.Symbol)
                                sbNotTrading.Append(" ")
                            End If
                            sbDetails.Append(oData.Symbol)
                            sbDetails.Append(", LastTrade @ ")
                            sbDetails.Append(oData.LastTradeAt)
                            If bInTrade Then
                                sbDetails.Append(", In Trade")
                            End If
                            sbDetails.Append(vbNewLine)
                        End If
                    End If
                    ' Quote staleness is only traced, never e-mailed, and symbols starting with
                    ' "$" are excluded.
                    If bTraceQuotes AndAlso Not oData.Symbol.StartsWith("$") Then
                        If Now.Subtract(oData.LastQuoteAt).TotalSeconds > nTimeout Then
                            goRTTracing.TraceInfo("CDataServer module: {0} didn't receive any quote withing the last {1} seconds. Last quote received at {2}.", oData.Symbol, nTimeout, oData.LastQuoteAt)
                        End If
                    End If
                End If
            Next
            goRTTracing.TraceInfo("CDataServer RT trace exit: QueuedEvents={0}.", moRTProvider.NumEvents)
            If sbDuplicates.Length <> 0 Then
                goRTTracing.TraceInfo("CDataServer module duplicate symbols: " & vbNewLine & sbDuplicates.ToString())
            End If
            If sbDetails.Length <> 0 Then
                sLogFile = modAppUtils.AppPath & "\VelmeVik.log"
                Using oReader As New IO.StreamReader(sLogFile)
                    ' Only the tail of the log is read: when the file is longer than 2048 bytes,
                    ' the reader is positioned 2048 bytes before its end.
                    If oReader.BaseStream.Length > 2048 Then
                        oReader.BaseStream.Position = oReader.BaseStream.Length - 2048
                    End If
                    sLogTail = oReader.ReadToEnd()
                End Using
                EMail(String.Format(goGlobals.DalrizaId & " - VT110" & String.Format(": No trades in {0} sec: {1} (Trading: {2})", nTimeout, sbNotTrading.ToString(), If(sbTrading.Length > 0, sbTrading.ToString(), "N/A"))), sbDetails.ToString() & vbNewLine & New String("="c, 80) & vbNewLine & sLogTail, False)
            End If
        Catch ex As Exception
            EMail(goGlobals.DalrizaId & " - VT110: RT Tracing Exception!", ex.ToString(), True)
        End Try
    End Sub

    ''' <summary>
    ''' Sends only when forced or when the RTTracing Email setting is on, and then True means the
    ''' message was queued. Otherwise the message is written to the log when LogEmails is on (the
    ''' default), returning True; if LogEmails is off it is dropped and False is returned.
    ''' </summary>
    Private Function EMail(sSubject As String, sBody As String, bForce As Boolean) As Boolean
        If bForce OrElse CIni.LoadStringBooleanFromIni(modAppUtils.AppPath & "\DEBUG.INI", "RTTracing", "Email", False) Then
            ' The mail server is a setting ([RTTracing] SmtpHost of DEBUG.INI), this machine unless set.
            Return EMail(CIni.LoadStringFromIni(modAppUtils.AppPath & "\DEBUG.INI", "RTTracing", "SmtpHost", "127.0.0.1"), "", "", "rttrace@vendor.example", "rttrace@vendor.example", sSubject, sBody, False, True)
        End If
        If CIni.LoadStringBooleanFromIni(modAppUtils.AppPath & "\DEBUG.INI", "RTTracing", "LogEmails", True) Then
            Log("Email - " & sSubject & vbNewLine & sBody)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Packs the arguments in a fixed order that EMailThread unpacks by index, and queues the send
    ''' on a thread-pool thread. UnsafeQueueUserWorkItem does not carry the caller's execution
    ''' context. True means only that the send was queued; send errors later appear only as log
    ''' entries.
    ''' </summary>
    Private Function EMail(sHost As String, sUser As String, sPassword As String, sFrom As String, sTo As String, sSubject As String, sBody As String, bHighPriority As Boolean, enableSSL As Boolean) As Boolean
        Dim bQueued As Boolean
        Dim aoParams() As Object
        Try
            aoParams = New Object() {sHost, sUser, sPassword, sFrom, sTo, sSubject, sBody, bHighPriority, enableSSL}
            Threading.ThreadPool.UnsafeQueueUserWorkItem(New Threading.WaitCallback(AddressOf EMailThread), aoParams)
            bQueued = True
        Catch ex As Exception
            Log("Email failed: " & ex.Message)
            bQueued = False
        End Try
        Return bQueued
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread, and indexes 0 to 8 must match the array built in EMail. While
    ''' mbEMailSending marks another send in progress, this message goes to the log instead. The
    ''' Finally block clears the flag even when sending throws.
    ''' </summary>
    Private Sub EMailThread(aoParams As Object)
        Dim bHighPriority As Boolean
        Dim bEnableSSL As Boolean
        Dim sBody As String
        Dim sFrom As String
        Dim sHost As String = CStr(CType(aoParams, Object())(0))
        Dim sPassword As String
        Dim sSubject As String
        Dim sTo As String
        Dim sUser As String = CStr(CType(aoParams, Object())(1))
        sPassword = CStr(CType(aoParams, Object())(2))
        sFrom = CStr(CType(aoParams, Object())(3))
        sTo = CStr(CType(aoParams, Object())(4))
        sSubject = CStr(CType(aoParams, Object())(5))
        sBody = CStr(CType(aoParams, Object())(6))
        bHighPriority = CBool(CType(aoParams, Object())(7))
        bEnableSSL = CBool(CType(aoParams, Object())(8))
        Try
            If mbEMailSending Then
                Log("Email (Semaphore) - " & sSubject & vbNewLine & sBody)
                Return
            End If
            mbEMailSending = True
            Try
                Using oClient As New Net.Mail.SmtpClient()
                    ' With a user name, explicit credentials and the SSL flag are applied. Without
                    ' one, default credentials are used and EnableSsl keeps the client's default.
                    If sUser <> String.Empty Then
                        oClient.UseDefaultCredentials = False
                        oClient.EnableSsl = bEnableSSL
                        oClient.Credentials = New Net.NetworkCredential(sUser, sPassword)
                    Else
                        oClient.UseDefaultCredentials = True
                    End If
                    oClient.Host = sHost
                    oClient.Send(sFrom, sTo, sSubject, sBody)
                End Using
            Finally
                mbEMailSending = False
            End Try
        Catch ex As Exception
            Log("Email failed: " & ex.Message)
        End Try
    End Sub

End Class
