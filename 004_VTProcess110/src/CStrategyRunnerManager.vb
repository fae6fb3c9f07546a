' Wraps a StrategyRunner API connection in a COM-visible manager that lists server strategies,
' turns their published positions and orders into per-symbol signal codes, caches those signals by
' strategy name and publishes orders and positions. Initialize must run first: it creates the
' long-lived API instance and the subscriber and signal dictionaries, and it stores the
' credentials that UploadStrategy reuses for its own short-lived API instance. Most public calls
' check a global enable flag and then go through ConnectInternal, which connects on demand,
' retries at most once every five minutes and turns the feature off on entitlement or credential
' errors. Signals reach the cache either by polling through UpdateSignals or through the API's
' StrategyUpdatedEvent, and GetSignals reads only that cache. When the API reports a new
' connection, the UserConnectedEvent handler resubscribes to every cached strategy id.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTGateway110
Imports VelnoMex
Imports VTExchangeMgr110
Imports QuariVex
Imports StrategyRunner

''' <summary>
''' The three GUIDs are the class, interface and event identifiers that ComClass gives the COM type,
''' so changing any of them changes the identity that registered COM clients bind to.
''' </summary>
<ComClass("5EFA1D49-33AB-4A1A-B523-A8F0B2BB0079", "41B33E3E-ADD6-445C-AF86-665D03F16A06", "F31E2238-75DE-4DAE-9D42-EE41A6310EDE")> _
Public Class CStrategyRunnerManager
    Implements IStrategyRunnerManager

    ''' <summary>
    ''' Declared WithEvents, so the Handles methods below attach when Initialize assigns this field
    ''' and detach when Disconnect sets it to Nothing.
    ''' </summary>
    Private WithEvents moStrategyRunnerAPI As StrategyRunner.StrategyRunnerAPI
    ''' <summary>
    ''' Subscribers keyed by the cookie that SubscribeToStrategyNotifications hands out; the cookie
    ''' is the only handle a caller has for removing its entry.
    ''' </summary>
    Private moColSubscribers As Dictionary(Of Integer, IStrategyRunnerSubscriber)
    ''' <summary>
    ''' Counter behind the cookies: it starts at 0 in Initialize and is incremented before use, so
    ''' the first cookie is 1 and cookies do not repeat within one Initialize.
    ''' </summary>
    Private mlLastSubscriberCookie As Integer
    ''' <summary>
    ''' Signal cache keyed by strategy name without regard to case (see Initialize); entries are
    ''' created and refreshed only by UpdateCachedSignals.
    ''' </summary>
    Private moColCachedSignals As Dictionary(Of String, CStrategySignals)
    Private msSignalsDatabase As String
    ''' <summary>
    ''' The user and password are kept because UploadStrategy builds and initializes its own
    ''' StrategyRunnerAPI instance instead of using moStrategyRunnerAPI.
    ''' </summary>
    Private msUser As String
    Private msPassword As String

    ''' <summary>
    ''' Cached signals for one strategy: Symbols and Signals are parallel arrays in which index i of
    ''' Signals is the code for symbol i, and NumSignals equals their length after each rebuild.
    ''' </summary>
    Private Class CStrategySignals
        Public StrategyId As Integer
        Public StrategyName As String
        Public Symbols() As tSymbol
        Public Signals() As Integer
        Public NumSignals As Integer
        Public SignalsDate As Date

        ''' <summary>
        ''' StrategyId and StrategyName are set only here, from the first data seen for the
        ''' strategy; later refreshes replace only the arrays, count and date.
        ''' </summary>
        Public Sub New(ByVal nStrategyId As Integer, ByVal sStrategyName As String)
            StrategyId = nStrategyId
            StrategyName = sStrategyName
        End Sub
    End Class

    ''' <summary>
    ''' Must be called before any other member, because every other member relies on the API
    ''' instance and dictionaries created here; calling it again replaces them and resets the cookie
    ''' counter, so earlier subscribers and cached signals are dropped.
    ''' </summary>
    Public Sub Initialize(ByVal sUser As String, ByVal sPassword As String) Implements IStrategyRunnerManager.Initialize
        Dim sStack As String
        sStack = ""
        Try

            moStrategyRunnerAPI = New StrategyRunnerAPI

            msUser = sUser
            msPassword = sPassword

            ' The long-lived instance uses dmAuto data mode, while UploadStrategy's temporary
            ' instance uses dmFreeForm.
            moStrategyRunnerAPI.Initialize(sUser, sPassword, Application.ProductName, Application.ProductVersion, 30, TELDAREL.modCommDataFeed.enuDataMode.dmAuto, "")

            moColSubscribers = New Dictionary(Of Integer, IStrategyRunnerSubscriber)
            ' OrdinalIgnoreCase makes the cache key match the case-insensitive name comparisons
            ' used elsewhere here, so "ABC" and "abc" share one entry.
            moColCachedSignals = New Dictionary(Of String, CStrategySignals)(System.StringComparer.OrdinalIgnoreCase)
            mlLastSubscriberCookie = 0

            msSignalsDatabase = AppPath() & "\Database\ServerSignals.otd"

            ' Create empty indicator database
            With New CIni(msSignalsDatabase, "Ini")
                .Dispose()
            End With

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Connects only when server signals are enabled, and reports progress through
    ''' goProcess.ProcessMajor. ConnectInternal reports its own failures, so the success message is
    ''' set even when the five-minute throttle or an error prevented a connection.
    ''' </summary>
    Public Sub Connect() Implements IStrategyRunnerManager.Connect
        Dim sStack As String
        sStack = ""
        Try
            If (goGlobals.EnableServerSignals = False) Then Exit Sub

            goProcess.ProcessMajor = TL("Connecting to the Signals Server...")

            ConnectInternal(True)

            goProcess.ProcessMajor = TL("Connect to Signals Server succeeded.")

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    Public Sub Disconnect() Implements IStrategyRunnerManager.Disconnect
        Dim sStack As String
        sStack = ""
        Try
            ' Safe to call before Initialize or twice, because a Nothing instance returns at once.
            If (moStrategyRunnerAPI Is Nothing) Then Exit Sub

            ' The Finally disposes and clears the instance even when Disconnect throws. After
            ' that, Initialize must run again before any member that dereferences
            ' moStrategyRunnerAPI.
            Try
                moStrategyRunnerAPI.Disconnect()
            Finally
                moStrategyRunnerAPI.Dispose()
                moStrategyRunnerAPI = Nothing
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when publishing is enabled, a connection is available and an owned
    ''' strategy's name matches sStrategyName regardless of case; each failed precondition returns
    ''' False.
    ''' </summary>
    Public Function MyStrategyExists(ByVal sStrategyName As String) As Boolean Implements IStrategyRunnerManager.MyStrategyExists
        Dim sStack As String
        sStack = ""
        Try

            If (goGlobals.OmniVestPublisher = False) Then
                MyStrategyExists = False
                Exit Function
            End If

            If (ConnectInternal(False) = False) Then
                MyStrategyExists = False
                Exit Function
            End If

            Dim bStrategyExists As Boolean

            For Each strategy As StrategyInfo In moStrategyRunnerAPI.StrategiesOwned
                If (String.Compare(strategy.Name, sStrategyName, True) = 0) Then
                    bStrategyExists = True
                    Exit For
                End If
            Next

            MyStrategyExists = bStrategyExists

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    Public Function SubscribeToStrategyNotifications(ByVal oSubscriber As IStrategyRunnerSubscriber) As Integer Implements IStrategyRunnerManager.SubscribeToStrategyNotifications
        Dim sStack As String
        sStack = ""
        Try
            Dim nCookie As Integer

            ' The counter is raised before it is used, so two subscriptions never share a cookie;
            ' for example, after cookies 1 and 2, the next call returns 3 even if 2 was removed.
            mlLastSubscriberCookie += 1
            nCookie = mlLastSubscriberCookie

            moColSubscribers.Add(nCookie, oSubscriber)

            SubscribeToStrategyNotifications = nCookie

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Removing a cookie that was never issued or was already removed does nothing.
    ''' </summary>
    Public Sub UnsubscribeFromStrategyNotifications(ByVal nCookie As Integer) Implements IStrategyRunnerManager.UnsubscribeFromStrategyNotifications
        Dim sStack As String
        sStack = ""
        Try
            If (moColSubscribers.ContainsKey(nCookie)) Then
                moColSubscribers.Remove(nCookie)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns 1 after a completed upload, 0 when the user declines to replace an existing strategy
    ''' of the same name, and -1 on any exception, which is also logged and shown in a message box.
    ''' A separate API instance is used, and it is always disposed in the Finally block.
    ''' </summary>
    Public Function UploadStrategy(ByVal strategyPath As String, _
                                   ByVal strategyName As String, _
                                   ByVal omniVestStrategyName As String, _
                                   ByVal omniVestPortfolioName As String, _
                                   ByVal profilePath As String, _
                                   ByVal vbaPath As String, _
                                   ByVal bUploadAllVBAFiles As Boolean, _
                                   ByVal asVBAFilesToUpload() As String, _
                                   ByVal xmlStrategyInfo As String) As Integer Implements IStrategyRunnerManager.UploadStrategy
        Dim runnerAPI As New StrategyRunnerAPI

        ' The busy cursor is cleared before each modal dialog and before each return path, so the
        ' user is never left with a busy cursor while asked a question.
        goMouse.Busy()

        Try
            ' Prepare runnerAPI
            runnerAPI.Initialize(msUser, msPassword, Application.ProductName, Application.ProductVersion, 30, TELDAREL.modCommDataFeed.enuDataMode.dmFreeForm, "")
            runnerAPI.Connect()

            Dim bStrategyExists As Boolean

            ' The existing-name check is case-insensitive, the same as in MyStrategyExists, but it
            ' uses the temporary connection.
            For Each strategy As StrategyInfo In runnerAPI.StrategiesOwned
                If (String.Compare(strategy.Name, strategyName, True) = 0) Then
                    bStrategyExists = True
                    Exit For
                End If
            Next

            If (bStrategyExists = True) Then
                goMouse.Done()
                If (MessageBox.Show(TL("A strategy with the same name already exists.\nWould you like to replace it?"), TL("Strategy Already Exists"), MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> Windows.Forms.DialogResult.Yes) Then
                    Return 0
                End If
                goMouse.Busy()
            End If

            ' Start the upload
            Dim nStrategyId As Integer
            ' FinalyzeStrategyUpload receives the id returned here together with the OmniVest
            ' names, with the last argument False on success; the failure path below passes -1,
            ' empty names and True instead.
            nStrategyId = runnerAPI.UploadStrategy(strategyPath, strategyName, profilePath, vbaPath, bUploadAllVBAFiles, asVBAFilesToUpload, xmlStrategyInfo)

            runnerAPI.FinalyzeStrategyUpload(nStrategyId, omniVestStrategyName, omniVestPortfolioName, False)

            goMouse.Done()

            UploadStrategy = 1
        Catch ex As Exception
            ' Inform that our connection is going down
            Try
                runnerAPI.Disconnect()
                runnerAPI.Connect()
                runnerAPI.FinalyzeStrategyUpload(-1, "", "", True)
            Catch ex2 As Exception
                LogException(ex2, False)
            End Try
            goMouse.Done()
            LogException(ex, False)
            MessageBox.Show(TL("Failed to upload the strategy: %1", ex.Message), TL("Upload Strategy Error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            UploadStrategy = -1
        Finally
            ' Disconnects only a connected instance. The nested Finally still disposes the
            ' instance when Disconnect throws.
            Try
                If (runnerAPI.Connected) Then
                    runnerAPI.Disconnect()
                End If
            Finally
                runnerAPI.Dispose()
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Does nothing unless publishing is enabled and ConnectInternal succeeds. notifyClients is
    ''' passed to both notification arguments of the API call; the other two publish methods below
    ''' follow the same pattern.
    ''' </summary>
    Public Sub PublishOrder(ByVal orderInfo As PublisherOrder, ByVal notifyClients As Boolean)
        Dim sStack As String
        sStack = ""
        Try
            If (goGlobals.OmniVestPublisher = False) Then Exit Sub

            If (ConnectInternal(False) = False) Then Exit Sub

            moStrategyRunnerAPI.PublishOrder(orderInfo, notifyClients, notifyClients)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    Public Sub PublishPosition(ByVal positionInfo As PublisherPosition, ByVal notifyClients As Boolean)
        Dim sStack As String
        sStack = ""
        Try
            If (goGlobals.OmniVestPublisher = False) Then Exit Sub

            If (ConnectInternal(False) = False) Then Exit Sub

            moStrategyRunnerAPI.PublishPosition(positionInfo, notifyClients, notifyClients)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    Public Sub PublishOrderAndPosition(ByVal orderInfo As PublisherOrder, ByVal positionInfo As PublisherPosition, ByVal notifyClients As Boolean)
        Dim sStack As String
        sStack = ""
        Try
            If (goGlobals.OmniVestPublisher = False) Then Exit Sub

            If (ConnectInternal(False) = False) Then Exit Sub

            moStrategyRunnerAPI.PublishOrderAndPosition(orderInfo, positionInfo, notifyClients, notifyClients)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    ' Return 0 if we don't have any strategy info
    Public Function GetStrategyInfo(ByVal nStrategyId As Integer, ByRef tStrategyInfo As TypeStrategyRecord) As Boolean Implements IStrategyRunnerManager.GetStrategyInfo
        Dim sStack As String
        sStack = ""
        Try
            If (goGlobals.EnableServerSignals = False) Then
                GetStrategyInfo = CBool(0)
                Exit Function
            End If

            If (ConnectInternal(True) = False) Then
                Return CBool(0)
            End If

            Dim oStrategyInfo As StrategyInfo
            oStrategyInfo = moStrategyRunnerAPI.GetStrategy(nStrategyId)

            If (oStrategyInfo Is Nothing) Then Return CBool(0)

            tStrategyInfo.sName = oStrategyInfo.Name
            tStrategyInfo.sShortName = oStrategyInfo.ShortName
            tStrategyInfo.sType = oStrategyInfo.Type
            tStrategyInfo.bRunOnServer = True
            tStrategyInfo.bMechanicalExits = oStrategyInfo.MechanicalExits
            tStrategyInfo.bNonOptimized = Not oStrategyInfo.Optimized
            tStrategyInfo.sRunStatus = oStrategyInfo.RunStatus
            tStrategyInfo.sLastRun = oStrategyInfo.LastPublished.ToShortDateString
            tStrategyInfo.sTimeframe = oStrategyInfo.Periodicity

            Return CBool(1)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    ' Return 0 if we don't have any strategy info
    Public Function GetStrategiesInfo(ByRef atStrategies() As TypeStrategyRecord) As Integer Implements IStrategyRunnerManager.GetStrategiesInfo
        Dim sStack As String
        sStack = ""
        Try
            If (goGlobals.EnableServerSignals = False) Then
                Return 0
            End If

            If (ConnectInternal(True) = False) Then Return 0

            Dim colStrategies As IList(Of StrategyRunner.StrategyInfo)
            colStrategies = moStrategyRunnerAPI.Strategies

            ' SortedList orders the records by name, so a server list of "Beta", "Alpha" comes out
            ' as Alpha at index 0 and Beta at index 1. SortedList.Add throws on a duplicate key,
            ' so two strategies with the same name end in the exception handler.
            Dim colStrategiesSorted As New SortedList(Of String, StrategyInfo)
            For i As Integer = 0 To colStrategies.Count - 1
                colStrategiesSorted.Add(colStrategies.Item(i).Name, colStrategies.Item(i))
            Next

            ' With an empty server list this becomes ReDim atStrategies(-1), a zero-length array,
            ' and the function returns 0.
            ReDim atStrategies(colStrategies.Count - 1)
            Dim iUsedIndex As Integer = 0

            For Each oStrategyInfo As StrategyInfo In colStrategiesSorted.Values
                atStrategies(iUsedIndex).sName = oStrategyInfo.Name
                atStrategies(iUsedIndex).sShortName = oStrategyInfo.ShortName
                atStrategies(iUsedIndex).sType = oStrategyInfo.Type
                atStrategies(iUsedIndex).bRunOnServer = True
                atStrategies(iUsedIndex).bMechanicalExits = oStrategyInfo.MechanicalExits
                atStrategies(iUsedIndex).bNonOptimized = Not oStrategyInfo.Optimized
                atStrategies(iUsedIndex).sRunStatus = oStrategyInfo.RunStatus
                atStrategies(iUsedIndex).sLastRun = oStrategyInfo.LastPublished.ToShortDateString
                atStrategies(iUsedIndex).sTimeframe = oStrategyInfo.Periodicity
                iUsedIndex += 1
            Next

            Return colStrategies.Count


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' A strategy counts as a server strategy when the API resolves its name to a positive id, so
    ''' an id of 0 or less reads as not found.
    ''' </summary>
    Public Function IsServerStrategy(ByVal sStrategy As String) As Boolean Implements IStrategyRunnerManager.IsServerStrategy
        Dim sStack As String
        sStack = ""
        Try
            If (goGlobals.EnableServerSignals = False) Then
                Return False
            End If

            If (ConnectInternal(False) = False) Then
                Return False
            End If

            Return (moStrategyRunnerAPI.StrategyId(sStrategy) > 0)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Asks the server for data newer than dLastUpdated. When the server reports nothing new, the
    ''' result is False and no ByRef argument changes. Otherwise the cache entry is rebuilt and its
    ''' arrays, count and LastPublished date are handed back.
    ''' </summary>
    Public Function UpdateSignals(ByVal sStrategy As String, ByVal dLastUpdated As System.DateTime, ByRef dNewSignalsLastUpdated As System.DateTime, ByRef atSymbols() As tSymbol, ByRef anSignals() As Integer, ByRef nNumSignals As Integer) As Boolean Implements IStrategyRunnerManager.UpdateSignals
        Dim sStack As String
        Dim bStrategyHasNewData As Boolean
        sStack = ""
        Try
            If (goGlobals.EnableServerSignals = False) Then
                Return CBool(0)
            End If

            If (ConnectInternal(True) = False) Then
                Return False
            End If

            Dim strategyData As StrategyInfo
            strategyData = moStrategyRunnerAPI.GetStrategyData(sStrategy, dLastUpdated, bStrategyHasNewData)

            If (bStrategyHasNewData = False) Then
                Return False
            End If

            Dim cachedSignals As CStrategySignals
            cachedSignals = UpdateCachedSignals(strategyData)

            ' The caller receives references to the cached arrays rather than copies, but each
            ' rebuild in GetSignalsArray allocates new arrays, so arrays handed out earlier keep
            ' their contents.
            atSymbols = cachedSignals.Symbols
            anSignals = cachedSignals.Signals
            nNumSignals = cachedSignals.NumSignals
            dNewSignalsLastUpdated = strategyData.LastPublished

            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    ' Return 0 if we don't have any new data
    Public Function GetSignals(ByVal sStrategy As String, ByRef atSymbols() As tSymbol, ByRef anSignals() As Integer, ByRef dSignalsDate As System.DateTime) As Integer Implements IStrategyRunnerManager.GetSignals
        Dim sStack As String
        sStack = ""
        Try
            If (goGlobals.EnableServerSignals = False) Then
                Return 0
            End If

            Dim cachedSignals As CStrategySignals
            ' The lookup ignores case, like the dictionary's comparer.
            If (moColCachedSignals.TryGetValue(sStrategy, cachedSignals) = False) Then Return 0

            atSymbols = cachedSignals.Symbols
            anSignals = cachedSignals.Signals
            dSignalsDate = cachedSignals.SignalsDate
            Return CInt(cachedSignals.NumSignals)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Calls the API directly, with no enable-flag check and no ConnectInternal; when the exception
    ''' handler runs, the result is 0.
    ''' </summary>
    Public Function StrategyId(ByVal sStrategyName As String) As Integer Implements IStrategyRunnerManager.StrategyId
        Dim sStack As String
        Dim nId As Integer
        sStack = ""
        Try
            nId = moStrategyRunnerAPI.StrategyId(sStrategyName)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        Return nId
    End Function

    ''' <summary>
    ''' Like StrategyId, this goes straight to the API; when the exception handler runs, the result
    ''' is Nothing.
    ''' </summary>
    Public Function StrategyName(ByVal nStrategyId As Integer) As String Implements IStrategyRunnerManager.StrategyName
        Dim sStack As String
        Dim sName As String
        sStack = ""
        Try
            sName = moStrategyRunnerAPI.StrategyName(nStrategyId)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
        Return sName
    End Function

    ''' <summary>
    ''' Passes the id list straight to the API without ConnectInternal, so it depends on a
    ''' connection already being open.
    ''' </summary>
    Public Sub ServerSubscribeToStrategies(ByVal strategies As System.Collections.Generic.List(Of Integer)) Implements IStrategyRunnerManager.ServerSubscribeToStrategies
        Dim sStack As String
        sStack = ""
        Try
            If (goGlobals.EnableServerSignals = False) Then Exit Sub

            moStrategyRunnerAPI.SubscribeToStrategies(strategies)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    Public Sub ServerUnsubscribeFromAllStrategies() Implements IStrategyRunnerManager.ServerUnsubscribeFromAllStrategies
        Dim sStack As String
        sStack = ""
        Try
            If (goGlobals.EnableServerSignals = False) Then Exit Sub

            ' Skips the call when not connected. The inner Try logs any failure and swallows it,
            ' so a failed unsubscribe never reaches the outer handler.
            If (Not moStrategyRunnerAPI.Connected) Then Exit Sub

            Try
                moStrategyRunnerAPI.UnsubscribeFromAllStrategies()

            Catch ex As Exception
                Log("Server Signals: Unsubscribe from strategies notifications failed - {0}", ex.Message)
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the API's byte data for one symbol, or Nothing when server signals are disabled or
    ''' no connection is available. The strategy name is resolved through this class's StrategyId,
    ''' which yields 0 if that lookup fails.
    ''' </summary>
    Public Function GetVoteLineData(ByVal strategyName As String, _
                                   ByVal symbol As String, _
                                   ByVal country As String, _
                                   ByVal symbolType As ZenveLor.enuSymbolType, _
                                   ByVal periodicity As enuPeriodicity, _
                                   ByVal compression As Short) As Byte() Implements IStrategyRunnerManager.GetVoteLineData

        Dim sStack As String
        sStack = ""
        Try
            If (goGlobals.EnableServerSignals = False) Then
                Return Nothing
            End If

            goProcess.ProcessMajor = TL("%1: Downloading the vote line from the server...", symbol)

            ' The inner catch only updates the progress text and then rethrows with Throw, which
            ' keeps the original stack, so the outer filter still decides whether to log the
            ' exception.
            Try
                If Not ConnectInternal(True) Then
                    goProcess.ProcessMajor = TL("%1: Download vote line error - failed to connect to the signals server.", symbol)
                    Return Nothing
                End If

                GetVoteLineData = moStrategyRunnerAPI.GetVoteLineData(StrategyId(strategyName), symbol, country, symbolType, periodicity, compression)

                goProcess.ProcessMajor = TL("%1: Download vote line completed.", symbol)
            Catch ex As Exception
                goProcess.ProcessMajor = TL("%1: Download vote line error - %2.", symbol, ex.Message)
                Throw
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds both ByRef arrays from a strategy's data and returns how many entries were filled.
    ''' Open positions are read first, then closing orders, then opening orders, with usedKeys
    ''' (case-insensitive symbol keys) limiting the output to one entry per symbol except where
    ''' noted.
    ''' </summary>
    Private Function GetSignalsArray(ByVal oStrategyData As StrategyInfo, ByRef atSymbols() As tSymbol, ByRef anSignals() As Integer) As Integer
        Dim nSignals As Integer = 0

        ' The oStrategyData object contains two lists:
        ' * open positions - indicates that we need to enter or maintain positions.
        ' * opening orders - indicates that we need to enter new positions.

        ' There is some overlap between these two lists. To optimize, we keep track of the used symbols to avoid duplicates.
        Dim usedKeys As New HashSet(Of String)(System.StringComparer.OrdinalIgnoreCase)

        ' ReDim allocates new arrays of 101 slots each (indexes 0 to 100), so arrays already held
        ' by callers are not overwritten.
        ReDim atSymbols(100)
        ReDim anSignals(100)

        ' Generate signals from open positions
        For Each position As PositionInfo In oStrategyData.OpenPositions
            If (usedKeys.Contains(position.Symbol.Key)) Then
                ' Don't log error since it's going to generate a lot of error messages, since in options
                ' mode, we'll have two open positions for every symbols (Call and Put).
            Else
                usedKeys.Add(position.Symbol.Key)
                ' Growth check shared by all three loops: when nSignals reaches the length, the
                ' arrays become nSignals + 101 long; for example, at nSignals = 101 they grow to
                ' indexes 0 to 201.
                If (nSignals >= atSymbols.Length) Then
                    ReDim Preserve atSymbols(nSignals + 100)
                    ReDim Preserve anSignals(nSignals + 100)
                End If
                atSymbols(nSignals).sSymbol = position.Symbol.Symbol
                atSymbols(nSignals).sCountry = position.Symbol.Country
                atSymbols(nSignals).sExchange = position.Symbol.Exchange
                atSymbols(nSignals).nSymbolType = position.Symbol.Type
                ' Signal code from CloseableQuantity: 2 gives -5, any other positive value gives
                ' -7, -2 gives -6, and anything else, including 0, gives -8; for example, 3 gives
                ' -7 and -1 gives -8.
                anSignals(nSignals) = CInt(TIIf(position.CloseableQuantity > 0, TIIf(position.CloseableQuantity = 2, -5, -7), TIIf(position.CloseableQuantity = -2, -6, -8)))
                nSignals += 1
            End If
        Next position

        ' Generate signals from closing orders
        For Each order As OrderInfo In oStrategyData.ClosingOrders
            ' Unlike the other two loops, a closing order is written even if its symbol already
            ' came from an open position; its key is still recorded so that an opening order for
            ' the same symbol is skipped later.
            If Not usedKeys.Contains(order.Symbol.Key) Then usedKeys.Add(order.Symbol.Key)

            If (nSignals >= atSymbols.Length) Then
                ReDim Preserve atSymbols(nSignals + 100)
                ReDim Preserve anSignals(nSignals + 100)
            End If

            atSymbols(nSignals).sSymbol = order.Symbol.Symbol
            atSymbols(nSignals).sCountry = order.Symbol.Country
            atSymbols(nSignals).sExchange = order.Symbol.Exchange
            atSymbols(nSignals).nSymbolType = order.Symbol.Type

            ' Enter and trailing-enter closing orders both map to -9. Any other event logs the
            ' order and uses Continue For without advancing nSignals, so the symbol fields just
            ' written are overwritten by the next entry or cut off by the final trim.
            If (order.Event = IOrder.enuOrderEvent.enuOrderEnter) Then
                anSignals(nSignals) = -9
            ElseIf (order.Event = IOrder.enuOrderEvent.enuOrderTrailingEnter) Then
                anSignals(nSignals) = -9
            Else
                Log("Can't convert closing order to a signal: " & order.ToString())
                Continue For
            End If

            nSignals += 1
        Next order

        ' Generate signals from opening orders
        For Each order As OrderInfo In oStrategyData.OpeningOrders
            ' An opening order is skipped when its symbol already came from a position or a
            ' closing order, so earlier lists take priority.
            If (usedKeys.Contains(order.Symbol.Key)) Then
                ' Don't log error - we'll have a high rate of false-positive given so many strategies.
                Continue For
            Else
                usedKeys.Add(order.Symbol.Key)
            End If

            If (nSignals >= atSymbols.Length) Then
                ReDim Preserve atSymbols(nSignals + 100)
                ReDim Preserve anSignals(nSignals + 100)
            End If

            atSymbols(nSignals).sSymbol = order.Symbol.Symbol
            atSymbols(nSignals).sCountry = order.Symbol.Country
            atSymbols(nSignals).sExchange = order.Symbol.Exchange
            atSymbols(nSignals).nSymbolType = order.Symbol.Type

            ' Enter orders give -1 for a buy and -2 otherwise; trailing-enter orders give -3 for a
            ' buy and -4 otherwise. Other events are logged and skipped as in the closing-order
            ' loop, but their key stays in usedKeys.
            If (order.Event = IOrder.enuOrderEvent.enuOrderEnter) Then
                anSignals(nSignals) = CInt(TIIf(order.Action = IOrder.enuOrderAction.enuBuy, -1, -2))
            ElseIf (order.Event = IOrder.enuOrderEvent.enuOrderTrailingEnter) Then
                anSignals(nSignals) = CInt(TIIf(order.Action = IOrder.enuOrderAction.enuBuy, -3, -4))
            Else
                Log("Can't convert opening order to a signal: " & order.ToString())
                Continue For
            End If

            nSignals += 1
        Next order

        ' Trims the arrays to exactly nSignals entries, so their length always equals the return
        ' value; with no signals this becomes ReDim Preserve (-1), leaving zero-length arrays.
        If (nSignals <> atSymbols.Length) Then
            ReDim Preserve atSymbols(nSignals - 1)
            ReDim Preserve anSignals(nSignals - 1)
        End If

        Return nSignals
    End Function

    ''' <summary>
    ''' Returns True when already connected or when Connect succeeds. A reconnect is attempted only
    ''' if at least five minutes have passed since the last attempt; otherwise the result is False
    ''' without trying. Failures show a message box and return False.
    ''' </summary>
    Private Function ConnectInternal(ByVal bRefreshSignals As Boolean) As Boolean
        ' Static, so the value survives between calls. It starts at midnight of the earliest date,
        ' so the first attempt is never throttled.
        Static dLastConnectAttempt As Date = #12:00:00 AM#

        Try

            If (moStrategyRunnerAPI.Connected = False) Then
                If (Date.Now.Subtract(dLastConnectAttempt).TotalMinutes < 5) Then
                    Return False
                End If
                ' The time is recorded before Connect, so a failed attempt also starts the
                ' five-minute wait; for example, a failure at 10:00 makes every call until 10:05
                ' return False without trying.
                dLastConnectAttempt = Date.Now
                moStrategyRunnerAPI.Connect()
            End If

            Return True
        Catch ex As Exception
            MsgBox("Failed to connect to the Signals Server:" & vbNewLine & ex.Message, MsgBoxStyle.Exclamation, "Signals Server Error")

            ' Entitlement and bad-credential errors, recognized from the inner exception, turn
            ' server signals off both in memory and in the saved options. After that, every method
            ' that checks EnableServerSignals returns early. Any other error is only logged.
            If Not (ex.InnerException Is Nothing) AndAlso TypeOf ex.InnerException Is ObviRia.CNSException Then
                If (CType(ex.InnerException, ObviRia.CNSException).ErrorCode = ObviRia.enuNSError.enuNotEntitled) Then
                    Log("Failed to connect to the Signals Server: Not entitled")
                    goGlobals.EnableServerSignals = False
                    goGlobals.goIni.SaveData("Options", "ServerSignalsEnabled", False)
                ElseIf (CType(ex.InnerException, ObviRia.CNSException).ErrorCode = ObviRia.enuNSError.enuInvalidUserPassword) Then
                    Log("Failed to connect to the Signals Server: Invalid user or password.")
                    goGlobals.EnableServerSignals = False
                    goGlobals.goIni.SaveData("Options", "ServerSignalsEnabled", False)
                Else
                    LogException(ex, False)
                End If
            Else
                LogException(ex, False)
            End If

            Return False
        End Try

    End Function

    ''' <summary>
    ''' Runs when the API raises StrategyStatusChangedEvent; unlike the public methods, it passes
    ''' True as the last LogError argument.
    ''' </summary>
    Private Sub moStrategyRunnerAPI_StrategyStatusChangedEvent(ByVal nStrategyId As Integer, ByVal sStatus As String, ByVal sDetails As String) Handles moStrategyRunnerAPI.StrategyStatusChangedEvent
        Dim sStack As String
        Dim dNewDataLastUpdated As Date
        sStack = ""
        Try

            Dim sLastUpdated As String
            sLastUpdated = ""

            For Each subscriber As IStrategyRunnerSubscriber In moColSubscribers.Values

                If (sDetails <> String.Empty) Then
                    dNewDataLastUpdated = DateStringToUS(sDetails)
                    sLastUpdated = dNewDataLastUpdated.ToShortDateString
                End If

            Next subscriber

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    Private Sub moStrategyRunnerAPI_StrategyUpdatedEvent(ByVal oStrategy As StrategyRunner.StrategyInfo) Handles moStrategyRunnerAPI.StrategyUpdatedEvent
        Dim sStack As String
        sStack = ""
        Try

            ' Refreshes the cache from the pushed strategy data, so the next GetSignals call
            ' returns it without a server request.
            UpdateCachedSignals(oStrategy)
            For Each subscriber As IStrategyRunnerSubscriber In moColSubscribers.Values
            Next subscriber

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the cache entry for the strategy's name, creating it first when missing, after
    ''' replacing its arrays, count and date from oStrategyData. Both UpdateSignals and the
    ''' StrategyUpdatedEvent handler go through here.
    ''' </summary>
    Private Function UpdateCachedSignals(ByVal oStrategyData As StrategyInfo) As CStrategySignals
        ' Check if we have a cached set of signals

        Dim cachedSignals As CStrategySignals
        If Not moColCachedSignals.TryGetValue(oStrategyData.Name, cachedSignals) Then
            cachedSignals = New CStrategySignals(oStrategyData.Id, oStrategyData.Name)
            moColCachedSignals.Add(oStrategyData.Name, cachedSignals)
        End If

        ' The entry's array fields are passed ByRef, so GetSignalsArray assigns its new arrays
        ' directly to them.
        cachedSignals.NumSignals = GetSignalsArray(oStrategyData, cachedSignals.Symbols, cachedSignals.Signals)
        cachedSignals.SignalsDate = oStrategyData.LastPublished

        Return cachedSignals

    End Function

    ''' <summary>
    ''' Runs on each connection the API reports and resubscribes to the id of every strategy in the
    ''' signal cache. Strategies that were never polled or pushed are not in the cache and so are
    ''' not resubscribed here.
    ''' </summary>
    Private Sub moStrategyRunnerAPI_UserConnectedEvent() Handles moStrategyRunnerAPI.UserConnectedEvent
        Dim sStack As String
        sStack = ""
        Try
            ' We're reconnecting to the signals server

            Dim strategies As New List(Of Integer)
            For Each oSignals As CStrategySignals In moColCachedSignals.Values
                strategies.Add(oSignals.StrategyId)
            Next

            moStrategyRunnerAPI.SubscribeToStrategies(strategies)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStack)
            LogError(ex, Err().Number, Err().Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sStack, True)
        End Try
    End Sub


End Class
