' Manages exchange trading periods behind a COM-visible interface. InitializeADO must run first:
' it calls Terminate, then InitializeInternal, which opens gdbExchanges, initializes goTZManager,
' repairs the database in FixErrors, and loads one CTradePeriod per country/exchange into
' mcolTradePeriods. GetReferenceEx and FreeReference share reference-counted period/compression
' objects cached in mcolTradePeriodsPC, while the date helpers use uncounted entries from
' GetTradePeriodPC in the same cache. Most state lives in shared globals such as gdbExchanges,
' goTZManager, goIni, gdMarketDate and gbFixedMarketDate. CheckDatabaseVersion upgrades a user
' database on its own DAO engine through chained conversion steps.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

<ComClass("48A08FBB-1960-439B-BD33-0021CB31E42D", "FF3E9D7F-96D3-42E1-A779-5C19A0D7E398")> _
Partial Public Class CTradePeriodMgr
    Implements VelnoMex.ITradePeriodMgr

    ''' <summary>
    ''' Backed by the global gbFixedMarketDate, not by instance state, so every manager instance
    ''' sees the same value; Reset sets it back to False.
    ''' </summary>
    Public Property FixedMarketDate() As Boolean Implements VelnoMex.ITradePeriodMgr.FixedMarketDate
        Get
            Dim sNativeStack As String = String.Empty
            Try
                FixedMarketDate = gbFixedMarketDate
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                ' Only exceptions for which FilterNativeException returns True are caught here,
                ' and that call also fills sNativeStack, which is logged after the managed stack
                ' trace. After logging, the getter returns the type's default value (False)
                ' instead of rethrowing.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' The setter writes the global with no error handling and triggers no reload, unlike
            ' UseExchangeTimeZone.
            gbFixedMarketDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the global gdMarketDate, so the value is shared with all other code that
    ''' uses that global.
    ''' </summary>
    Public Property MarketDate() As Date Implements VelnoMex.ITradePeriodMgr.MarketDate
        Get
            Dim sNativeStack As String = String.Empty
            Try
                MarketDate = gdMarketDate
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As Date)
            gdMarketDate = Value
        End Set
    End Property

    ''' <summary>
    ''' Hands out the shared goTZManager reference itself, the same object InitializeInternal
    ''' initialized with the open exchange connection.
    ''' </summary>
    Public ReadOnly Property TimeZoneMgr() As ZenveLor.INSTimeZoneMgr Implements VelnoMex.ITradePeriodMgr.TimeZoneMgr
        Get
            Dim sNativeStack As String = String.Empty
            Try
                TimeZoneMgr = goTZManager
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                ' If the read fails and is logged, the caller receives Nothing.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Plain accessor over msSymbolsDBCountry with no validation of the value.
    ''' </summary>
    Public Property SymbolsDBCountry() As String Implements VelnoMex.ITradePeriodMgr.SymbolsDBCountry
        Get
            Dim sNativeStack As String = String.Empty
            Try
                SymbolsDBCountry = msSymbolsDBCountry
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msSymbolsDBCountry = Value
        End Set
    End Property

    ''' <summary>
    ''' msDefCountry and msDefExchange form the fallback pair used by DefaultTP, GetReferenceEx and
    ''' GetTradePeriodPC. LoadTradingPeriods overwrites both when that pair is not among the loaded
    ''' periods, so a value set here can be replaced by the next load.
    ''' </summary>
    Public Property DefaultCountry() As String Implements VelnoMex.ITradePeriodMgr.DefaultCountry
        Get
            Dim sNativeStack As String = String.Empty
            Try
                DefaultCountry = msDefCountry
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msDefCountry = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this does not check that the pair exists; the check only happens inside
    ''' LoadTradingPeriods.
    ''' </summary>
    Public Property DefaultExchange() As String Implements VelnoMex.ITradePeriodMgr.DefaultExchange
        Get
            Dim sNativeStack As String = String.Empty
            Try
                DefaultExchange = msDefExchange
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As String)
            msDefExchange = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds the path passed to InitializeInternal; FixErrors reads this file's last-write time to
    ''' decide whether its repairs already ran.
    ''' </summary>
    Public ReadOnly Property ExchageFile() As String Implements VelnoMex.ITradePeriodMgr.ExchageFile
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ExchageFile = msExchageFile
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Asks goTZManager on every read rather than returning goSystemTimeZone, which
    ''' InitializeInternal sets to the Greenwich zone.
    ''' </summary>
    Public ReadOnly Property SystemTimeZone() As ZenveLor.enuNSTimeZone Implements VelnoMex.ITradePeriodMgr.SystemTimeZone
        Get
            Dim sNativeStack As String = String.Empty
            Try
                SystemTimeZone = goTZManager.SystemTimeZone
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Property UseExchangeTimeZone() As Boolean Implements VelnoMex.ITradePeriodMgr.UseExchangeTimeZone
        Get
            Dim sNativeStack As String = String.Empty
            Try
                UseExchangeTimeZone = mbExchangeTimeZone
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Work happens only on an actual change. After initialization a change calls Refresh,
            ' which reloads every trade period from the database and rebinds each cached object,
            ' so setting the current value again costs nothing.
            If mbExchangeTimeZone <> Value Then
                mbExchangeTimeZone = Value
                If mbInitialized Then Refresh()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Builds or fetches an uncounted cached object for the default country and exchange.
    ''' Calculated periodicities need a base pair: it comes from the profile's period definition, or
    ''' daily with compression 1 when the profile has none. For other periodicities the requested
    ''' pair is also passed as the base.
    ''' </summary>
    Public ReadOnly Property DefaultTP(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As ZenveLor.INSTradePeriodPC Implements VelnoMex.ITradePeriodMgr.DefaultTP
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Dim oPeriod As VelnoMex.CPeriod

                ' The base matters here because GetTradePeriodPC replaces a calculated periodicity
                ' with its base and throws if the base is Invalid or non-time-based.
                If VelnoMex.CPeriod.IsCalculated(nPeriodicity) Then
                    oPeriod = VelnoMex.CProfile.GetPeriod(nPeriodicity, nCompression)
                    If oPeriod Is Nothing Then
                        ' No profile entry: daily/1 becomes the base. For example, a calculated
                        ' periodicity with compression 3 is cached and initialized as daily/1.
                        DefaultTP = GetTradePeriodPC(msDefCountry, msDefExchange, nPeriodicity, nCompression, enuPeriodicity.enuPeriodDaily, 1)
                    Else
                        DefaultTP = GetTradePeriodPC(msDefCountry, msDefExchange, nPeriodicity, nCompression, oPeriod.BasePeriodicity, oPeriod.BaseCompression)
                    End If
                Else
                    ' GetTradePeriodPC ignores the base for non-calculated periodicities, apart
                    ' from passing it to Initialize. The cache key built there has no symbol, so
                    ' it never includes the base.
                    DefaultTP = GetTradePeriodPC(msDefCountry, msDefExchange, nPeriodicity, nCompression, nPeriodicity, nCompression)
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns the collection built by LoadCurrencySymbols. Each initialization creates a new
    ''' collection, so a caller holding an earlier reference keeps the old contents.
    ''' </summary>
    Public ReadOnly Property CurrencySymbols() As ZenveLor.INSCollection Implements VelnoMex.ITradePeriodMgr.CurrencySymbols
        Get
            Dim sNativeStack As String = String.Empty
            Try
                CurrencySymbols = mcolCurrencySymbols
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Re-initialization is allowed. Terminate closes the previous connection and settings file and
    ''' drops both caches, then InitializeInternal rebuilds everything from the given database path.
    ''' </summary>
    Public Sub InitializeADO(ByVal sExcInfoDb As String) Implements VelnoMex.ITradePeriodMgr.InitializeADO
        Dim sNativeStack As String = String.Empty
        Try
            ' Terminate catches and logs its own failures, so InitializeInternal still runs even
            ' if the previous connection could not be closed.
            Terminate()

            InitializeInternal(sExcInfoDb)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the settings path in the global gsSettingsFile first, because InitializeInternal
    ''' opens goIni only when that global is non-empty. The one-argument overload reuses whatever
    ''' path an earlier call left there.
    ''' </summary>
    Public Sub InitializeADO(ByVal sSettingsFile As String, ByVal sExcInfoDb As String) Implements VelnoMex.ITradePeriodMgr.InitializeADO
        Dim sNativeStack As String = String.Empty
        Try
            gsSettingsFile = sSettingsFile

            InitializeADO(sExcInfoDb)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the connection, then disposes the settings object, setting each global to Nothing so
    ''' a repeated call finds nothing left to close. Cached period/compression objects are not
    ''' terminated or destroyed here; the collections are simply dropped.
    ''' </summary>
    Public Sub Terminate() Implements VelnoMex.ITradePeriodMgr.Terminate
        Dim sNativeStack As String = String.Empty
        Try
            If Not gdbExchanges Is Nothing Then
                gdbExchanges.Close()
                gdbExchanges = Nothing
            End If

            If Not goIni Is Nothing Then
                goIni.Dispose()
                goIni = Nothing
            End If
            mcolTradePeriods = Nothing
            mcolTradePeriodsPC = Nothing
            ' Clearing the flag stops UseExchangeTimeZone from calling Refresh while the
            ' collections are Nothing; Reset and the lookups still need a new InitializeADO before
            ' use.
            mbInitialized = False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Upgrades a user database in place and returns True if any step ran, or if the install
    ''' database has a higher content number. Each If tests the version left by the step before, so
    ''' a database at 2007PR4D passes through every later step in a single call.
    ''' </summary>
    Public Function CheckDatabaseVersion(ByVal sUserDb As String, ByVal sInstallDb As String) As Boolean Implements VelnoMex.ITradePeriodMgr.CheckDatabaseVersion
        Dim sNativeStack As String = String.Empty
        Try
            Dim bConverted As Boolean
            Dim db As DAO.Database, oDBInstall As DAO.Database
            ' A private DAO engine is created for each call. The user database is opened with True
            ' as the second argument, which is exclusive mode in DAO, so another process holding
            ' the file makes the open fail.
            Dim oEngine As New DAO.DBEngine
            Dim sVersion As String

            Try
                ' The status text is cleared again only after both databases are closed on the
                ' success path.
                goProcess.ProcessMajor = "Converting ExchangeInfo database..."
                bConverted = False

                db = oEngine.OpenDatabase(sUserDb, True)
                sVersion = VelnoMex.modDBUtils.GetVersionNumber(db)

                ' UCase is applied only to the stored text, so the constant must itself be upper
                ' case for the comparison to succeed.
                If UCase(sVersion) = DBExInfoVersion2007PR4D Then
                    ConvertExchangeInfoDB2007PR4DTo2008PR2D(db)
                    bConverted = True

                    sVersion = DBExInfoVersion2008PR2D
                    ' The new version is written after each step, so if the chain stops partway,
                    ' the next call resumes after the last step that wrote its version.
                    VelnoMex.modDBUtils.SetVersionNumber(db, sVersion)
                End If

                If UCase(sVersion) = DBExInfoVersion2008PR2D Then
                    ConvertExchangeInfoDB2008PR2DTo2008PR3C(db)
                    bConverted = True

                    sVersion = DBExInfoVersion2008PR3C
                    VelnoMex.modDBUtils.SetVersionNumber(db, sVersion)
                End If

                If UCase(sVersion) = DBExInfoVersion2008PR3C Then
                    ConvertExchangeInfoDB2008PR3CTo2008PR3E(db)
                    bConverted = True

                    ' No later If tests this text, so it is the final version written by the
                    ' chain.
                    sVersion = "OT2008 PR3E"
                    VelnoMex.modDBUtils.SetVersionNumber(db, sVersion)
                End If

                ' The content comparison runs only when no schema step ran. For example, install
                ' content 12 against user content 10 returns True, while equal numbers return
                ' False.
                If Not bConverted Then
                    oDBInstall = oEngine.OpenDatabase(sInstallDb)
                    ' The install database is opened with default options, non-exclusive, and
                    ' closed straight after the comparison, so it is never held open while db is
                    ' closed.
                    bConverted = VelnoMex.modDBUtils.GetContentNumber(oDBInstall) > VelnoMex.modDBUtils.GetContentNumber(db)
                    oDBInstall.Close()
                    oDBInstall = Nothing
                End If

                db.Close()
                db = Nothing

                goProcess.ProcessMajor = ""

                CheckDatabaseVersion = bConverted
            Catch exDB As Exception
                ' When the error number is 3045, the user is told the database is locked and
                ' Application.Exit is requested. Exit does not end this method, so the logging and
                ' cleanup below still run and the function returns False.
                If Err.Number = 3045 Then
                    MsgBox("The ExchangeInfo database cannot be opened. You might be running another copy" & vbCrLf & _
                           " of VelmeVik. Please shutdown the other application and try again.", MsgBoxStyle.Exclamation, "The ExchangeInfo database is locked")
                    Log("ExchangeInfo database is in use. Exiting ...")
                    System.Windows.Forms.Application.Exit()
                End If
                LogError(exDB, Err.Number, Err.Description, False)
                ' oDBInstall is non-Nothing only during the content check, and db only until it is
                ' closed on the success path, so each Close here targets a database that is still
                ' open.
                If Not oDBInstall Is Nothing Then oDBInstall.Close()
                If Not db Is Nothing Then db.Close()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Resets each cached object in place, leaving it in the cache, and clears the shared
    ''' fixed-market-date flag.
    ''' </summary>
    Public Sub Reset() Implements VelnoMex.ITradePeriodMgr.Reset
        Dim sNativeStack As String = String.Empty
        Try
            Dim oTradePeriodPC As CTradePeriodPCBase

            ' mcolTradePeriodsPC is Nothing before InitializeInternal creates it and after
            ' Terminate, so this needs a completed initialization.
            For Each oTradePeriodPC In mcolTradePeriodsPC.Values
                oTradePeriodPC.Reset()
            Next

            gbFixedMarketDate = False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Exact key match only: unlike GetReferenceEx, no prefix or default fallback is tried. After a
    ''' full load the list compares keys case-insensitively, so 'us;abc' and 'US;ABC' are the same
    ''' key.
    ''' </summary>
    Friend Function TradePeriodExists(ByVal sCountry As String, ByVal sExchange As String) As Boolean
        TradePeriodExists = mcolTradePeriods.Contains(Key(sCountry, sExchange))
    End Function

    ''' <summary>
    ''' Reloads one exchange from the database. Removing the entry first means an exchange whose
    ''' rows are gone stays out of the collection, because the filtered load exits early when no
    ''' rows are found.
    ''' </summary>
    Friend Sub LoadTradingPeriod(ByVal sCountry As String, ByVal sExchange As String)
        Dim sKey As String

        sKey = Key(sCountry, sExchange)
        If mcolTradePeriods.Contains(sKey) Then
            mcolTradePeriods.Remove(sKey)
        End If

        ' Both names must be non-empty to get the filtered path; if either is empty,
        ' LoadTradingPeriods rebuilds the whole collection.
        LoadTradingPeriods(sCountry, sExchange)
    End Sub

    ''' <summary>
    ''' Short form of GetReferenceEx: no base pair (Invalid/0), zero offset with Invalid offset
    ''' periodicity, and holidays not ignored. The result is counted, so each call needs a matching
    ''' FreeReference.
    ''' </summary>
    Public Function GetReference(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, Optional ByVal nTimeZone As ZenveLor.enuNSTimeZone = ZenveLor.enuNSTimeZone.enuTZSystem, Optional ByVal oNotify As VelnoMex.ITradePeriodNotify = Nothing) As ZenveLor.INSTradePeriodPC Implements VelnoMex.ITradePeriodMgr.GetReference
        Dim sNativeStack As String = String.Empty
        Try
            GetReference = GetReferenceEx(sSymbol, sCountry, sExchange, nPeriodicity, nCompression, _
                enuPeriodicity.enuPeriodInvalid, 0, nTimeZone, 0, _
                enuPeriodicity.enuPeriodInvalid, False, oNotify)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns a shared, reference-counted object, creating and caching it on first request. The
    ''' trade period is looked up by exact country;exchange, then by the exchange text before the
    ''' first '-'. If neither is found and the default pair is loaded, the default pair is used
    ''' through one recursive call.
    ''' </summary>
    Public Function GetReferenceEx(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                                   ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, _
                                   ByVal nBasePeriodicity As ZenveLor.enuPeriodicity, ByVal nBaseCompression As Short, _
                                   ByVal nTimeZone As ZenveLor.enuNSTimeZone, ByVal nOffset As Integer, _
                                   ByVal nOffsetPeriodicity As ZenveLor.enuPeriodicity, ByVal bIgnoreHolidays As Boolean, _
                                   ByVal oNotify As VelnoMex.ITradePeriodNotify) As ZenveLor.INSTradePeriodPC Implements VelnoMex.ITradePeriodMgr.GetReferenceEx

        Dim sNativeStack As String = String.Empty
        Try
            Dim nIndex As Integer, oTradePeriod As CTradePeriod
            Dim oTradePeriodPC As CTradePeriodPCBase
            Dim sKey As String, sKeyPC As String

            ' Empty names are only logged. The lookups below still use the empty text and reach
            ' the default through the not-found branch.
            If Len(sCountry) = 0 Or Len(sExchange) = 0 Then
                Log("CTradePeriodMgr.GetReference: Invalid exchange/country requested. Default country/exchange will be used.")
            End If

            If nCompression <= 0 OrElse _
               Not (VelnoMex.CPeriod.IsTimeBased(nPeriodicity) OrElse VelnoMex.CPeriod.IsNonTimeBased(nPeriodicity)) Then
                ' Compression must be at least 1, and the periodicity must be time-based or
                ' non-time-based according to CPeriod. The error is raised before the cache is
                ' touched, so an invalid request never creates an entry.
                Err.Raise(vbObjectError + 1000, _
                    "CTradePeriodMgr.GetReference", _
                    "Invalid PC: " & CStr(nPeriodicity) & "/" & CStr(nCompression))
            End If

            'See if TradePeriodPC exists. If is does, return reference
            sKeyPC = KeyPC(sSymbol, sCountry, sExchange, nPeriodicity, nCompression, nBasePeriodicity, nBaseCompression, nTimeZone, nOffset, nOffsetPeriodicity, bIgnoreHolidays)
            ' FreeReference removes the entry by locating this object in the cache.
            If mcolTradePeriodsPC.ContainsKey(sKeyPC) Then
                ' A hit skips all period lookup. The key already encodes country, exchange,
                ' periodicity, compression, zone, offset and the holiday flag (plus symbol and
                ' base for per-symbol keys), so the cached object fits the request exactly.
                oTradePeriodPC = mcolTradePeriodsPC.Item(sKeyPC)
            Else
                sKey = Key(sCountry, sExchange)
                If mcolTradePeriods.Contains(sKey) Then
                    oTradePeriod = mcolTradePeriods.Item(sKey)
                Else
                    'Could be an sub-exchange reference (not perfect but good for now)
                    nIndex = InStr(1, sExchange, "-")
                    ' For exchange 'ABC-X', InStr returns 4 and Left takes 3 characters, giving
                    ' the key 'country;ABC'. A '-' in the first position gives index 1 and is not
                    ' treated as a prefix.
                    If nIndex > 1 Then
                        sKey = Key(sCountry, Left(sExchange, nIndex - 1))
                        If mcolTradePeriods.Contains(sKey) Then
                            oTradePeriod = mcolTradePeriods.Item(sKey)
                        End If
                    End If
                End If
                If Not oTradePeriod Is Nothing Then
                    ' Loaded periods carry the zone they were calculated in. A request for another
                    ' zone gets a derived period from GetForTimezone, which is bound to this
                    ' object only and not stored back in mcolTradePeriods.
                    If oTradePeriod.CalculatedTimeZone <> nTimeZone Then
                        oTradePeriod = oTradePeriod.GetForTimezone(nTimeZone)
                    End If

                    ' Time-based periodicities get CTradePeriodPC and the others get
                    ' CTradePeriodPCNT. Both are held as CTradePeriodPCBase, so the cache and
                    ' FreeReference treat them alike.
                    If VelnoMex.CPeriod.IsTimeBased(nPeriodicity) Then
                        oTradePeriodPC = New CTradePeriodPC
                    Else
                        oTradePeriodPC = New CTradePeriodPCNT
                    End If

                    ' These settings are assigned before Initialize runs and match the offset and
                    ' holiday fields already encoded in sKeyPC.
                    oTradePeriodPC.Offset = nOffset
                    oTradePeriodPC.OffsetPeriodicity = nOffsetPeriodicity
                    oTradePeriodPC.IgnoreHolidays = bIgnoreHolidays

                    oTradePeriodPC.Initialize(oTradePeriod, nPeriodicity, nCompression, _
                        nBasePeriodicity, nBaseCompression)
                    ' No collision is possible here because ContainsKey returned False for this
                    ' key above; the cache compares keys case-insensitively under the current
                    ' culture.
                    mcolTradePeriodsPC.Add(sKeyPC, oTradePeriodPC)
                Else
                    Log("CTradePeriodMgr.GetReference: Trade period not found: " & sCountry & ", " & sExchange)
                    ' A counted object for the default exchange is returned, with the requested
                    ' zone and settings.
                    If mcolTradePeriods.Contains(Key(msDefCountry, msDefExchange)) Then
                        ' The Contains check means the recursive call finds the default period on
                        ' its first lookup, so it recurses only once. It builds its own key from
                        ' the default names and returns its own counted object, so the
                        ' AddReference below is skipped for this call.
                        Return GetReferenceEx(sSymbol, msDefCountry, msDefExchange, nPeriodicity, nCompression, _
                            nBasePeriodicity, nBaseCompression, nTimeZone, nOffset, _
                            nOffsetPeriodicity, bIgnoreHolidays, oNotify)
                    End If
                End If
            End If

            ' Every successful return, whether from the cache or new, adds one reference tied to
            ' oNotify; each FreeReference removes exactly one.
            oTradePeriodPC.AddReference(oNotify)

            GetReferenceEx = oTradePeriodPC
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            ' When a failure is logged, the function returns Nothing.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function 'GetReferenceEx

    ''' <summary>
    ''' Drops one reference. When the count falls below 1, the object leaves the cache and is
    ''' destroyed, so a later request with the same key builds a fresh one.
    ''' </summary>
    Public Sub FreeReference(ByVal oTradePeriodPC As ZenveLor.INSTradePeriodPC, ByVal oNotify As VelnoMex.ITradePeriodNotify) Implements VelnoMex.ITradePeriodMgr.FreeReference
        Dim sNativeStack As String = String.Empty
        Try
            Dim oInternal As CTradePeriodPCBase, nIndex As Integer

            ' The late-bound conversion to CTradePeriodPCBase, allowed by Option Strict Off,
            ' expects an object this manager created.
            oInternal = oTradePeriodPC
            oInternal.FreeReference(oNotify)

            If oInternal.ReferenceCount < 1 Then
                ' The entry is located by value, so the original request parameters are not
                ' needed. IndexOfValue scans the list linearly. A result of -1 means the object is
                ' not in the current cache, for example after InitializeADO created a new one, but
                ' it is still destroyed.
                nIndex = mcolTradePeriodsPC.IndexOfValue(oInternal)
                If nIndex >= 0 Then
                    mcolTradePeriodsPC.RemoveAt(nIndex)
                End If
                oInternal.Destroy()
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Uses an uncounted object from GetTradePeriodPC with base Invalid/1. Such objects are not
    ''' released by any of these helpers and stay cached until Terminate drops the collection. For a
    ''' calculated periodicity, that Invalid base makes GetTradePeriodPC throw.
    ''' </summary>
    Public Function MakeTradeDate(ByVal sCountry As String, ByVal sExchange As String, ByVal dDate As Date, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Date Implements VelnoMex.ITradePeriodMgr.MakeTradeDate
        Dim sNativeStack As String = String.Empty
        Try
            Dim oTradePeriodPC As ZenveLor.INSTradePeriodPC

            oTradePeriodPC = GetTradePeriodPC(sCountry, sExchange, nPeriodicity, nCompression, enuPeriodicity.enuPeriodInvalid, 1)
            If oTradePeriodPC Is Nothing Then
                MakeTradeDate = Date.FromOADate(0)
            End If
            MakeTradeDate = oTradePeriodPC.MakeTradeDate(dDate)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Same lookup path as MakeTradeDate. The offset-to-date conversion itself is done by the
    ''' cached object.
    ''' </summary>
    Public Function ConvertTBOToDate(ByVal sCountry As String, ByVal sExchange As String, ByVal lTBO As Integer, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Date Implements VelnoMex.ITradePeriodMgr.ConvertTBOToDate
        Dim sNativeStack As String = String.Empty
        Try
            Dim oTradePeriodPC As ZenveLor.INSTradePeriodPC

            oTradePeriodPC = GetTradePeriodPC(sCountry, sExchange, nPeriodicity, nCompression, enuPeriodicity.enuPeriodInvalid, 1)
            If oTradePeriodPC Is Nothing Then
                ConvertTBOToDate = Date.FromOADate(0)
            End If
            ConvertTBOToDate = oTradePeriodPC.ConvertTBOToDate(lTBO)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Any helper called with the same country, exchange, periodicity and compression shares one
    ''' cache entry, since the date argument is not part of the key.
    ''' </summary>
    Public Function ConvertDateToTBO(ByVal sCountry As String, ByVal sExchange As String, ByVal dDate As Date, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Integer Implements VelnoMex.ITradePeriodMgr.ConvertDateToTBO
        Dim sNativeStack As String = String.Empty
        Try
            Dim oTradePeriodPC As ZenveLor.INSTradePeriodPC

            oTradePeriodPC = GetTradePeriodPC(sCountry, sExchange, nPeriodicity, nCompression, enuPeriodicity.enuPeriodInvalid, 1)
            If oTradePeriodPC Is Nothing Then
                ConvertDateToTBO = -1
            End If
            ConvertDateToTBO = oTradePeriodPC.ConvertDateToTBO(dDate)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' lNumBars is passed through unchanged; its sign convention is handled by the cached object.
    ''' </summary>
    Public Function DateBarsAfter(ByVal sCountry As String, ByVal sExchange As String, ByVal dDate As Date, ByVal lNumBars As Integer, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Date Implements VelnoMex.ITradePeriodMgr.DateBarsAfter
        Dim sNativeStack As String = String.Empty
        Try
            Dim oTradePeriodPC As ZenveLor.INSTradePeriodPC

            oTradePeriodPC = GetTradePeriodPC(sCountry, sExchange, nPeriodicity, nCompression, enuPeriodicity.enuPeriodInvalid, 1)
            If oTradePeriodPC Is Nothing Then
                DateBarsAfter = Date.FromOADate(0)
            End If
            DateBarsAfter = oTradePeriodPC.DateBarsAfter(dDate, lNumBars)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Both dates go to the cached object in the order given; this method does no reordering or
    ''' range checks.
    ''' </summary>
    Public Function NumTradeBarsBetween(ByVal sCountry As String, ByVal sExchange As String, ByVal dDate1 As Date, ByVal dDate2 As Date, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Integer Implements VelnoMex.ITradePeriodMgr.NumTradeBarsBetween
        Dim sNativeStack As String = String.Empty
        Try
            Dim oTradePeriodPC As ZenveLor.INSTradePeriodPC

            oTradePeriodPC = GetTradePeriodPC(sCountry, sExchange, nPeriodicity, nCompression, enuPeriodicity.enuPeriodInvalid, 1)
            If oTradePeriodPC Is Nothing Then
                NumTradeBarsBetween = -1
            End If
            NumTradeBarsBetween = oTradePeriodPC.NumTradeBarsBetween(dDate1, dDate2)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Validity is judged by the cached object for that exchange and periodicity, so the same date
    ''' can be valid for one periodicity and not another.
    ''' </summary>
    Public Function IsValidDate(ByVal sCountry As String, ByVal sExchange As String, ByVal dDate As Date, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Boolean Implements VelnoMex.ITradePeriodMgr.IsValidDate
        Dim sNativeStack As String = String.Empty
        Try
            Dim oTradePeriodPC As ZenveLor.INSTradePeriodPC

            oTradePeriodPC = GetTradePeriodPC(sCountry, sExchange, nPeriodicity, nCompression, enuPeriodicity.enuPeriodInvalid, 1)
            If oTradePeriodPC Is Nothing Then
                IsValidDate = False
            End If
            IsValidDate = oTradePeriodPC.IsValidDate(dDate)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Pure delegation to goTZManager; bUseDST is passed through unchanged.
    ''' </summary>
    Public Function ConvertDate(ByVal dDate As Date, ByVal nTZFrom As ZenveLor.enuNSTimeZone, ByVal nTZTo As ZenveLor.enuNSTimeZone, ByVal bUseDST As Boolean) As Date Implements VelnoMex.ITradePeriodMgr.ConvertDate
        Dim sNativeStack As String = String.Empty
        Try
            ConvertDate = goTZManager.ConvertDate(dDate, nTZFrom, nTZTo, bUseDST)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Delegates to goTZManager with the control and the zone to select; the control is passed
    ''' late-bound as Object.
    ''' </summary>
    Public Sub FillControl(ByVal oControl As Object, ByVal eTZSelect As ZenveLor.enuNSTimeZone) Implements VelnoMex.ITradePeriodMgr.FillControl
        Dim sNativeStack As String = String.Empty
        Try
            goTZManager.FillControl(oControl, eTZSelect)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a whole-hour GMT difference from -12 to 13 to a zone value; any other value gives
    ''' enuTZInvalid. For example, -5 gives enuTZEastern and 14 gives enuTZInvalid. FixErrors uses
    ''' this to fill missing TimeZoneId values from the older hour offset column.
    ''' </summary>
    Public Function DefaultTimeZoneId(ByVal nDiffGmt As Short) As ZenveLor.enuNSTimeZone Implements VelnoMex.ITradePeriodMgr.DefaultTimeZoneId
        Dim sNativeStack As String = String.Empty
        Try
            Dim eTZId As ZenveLor.enuNSTimeZone

            Select Case nDiffGmt
                Case -12
                    eTZId = enuNSTimeZone.enuTZDateline
                Case -11
                    eTZId = enuNSTimeZone.enuTZSamoa
                Case -10
                    eTZId = enuNSTimeZone.enuTZHawaiian
                Case -9
                    eTZId = enuNSTimeZone.enuTZAlaskan
                Case -8
                    eTZId = enuNSTimeZone.enuTZPacific
                Case -7
                    eTZId = enuNSTimeZone.enuTZMountain
                Case -6
                    eTZId = enuNSTimeZone.enuTZCentral
                Case -5
                    eTZId = enuNSTimeZone.enuTZEastern
                Case -4
                    eTZId = enuNSTimeZone.enuTZAtlantic
                Case -3
                    eTZId = enuNSTimeZone.enuTZSAEastern
                Case -2
                    eTZId = enuNSTimeZone.enuTZMidAtlantic
                Case -1
                    eTZId = enuNSTimeZone.enuTZAzores
                Case 0
                    eTZId = enuNSTimeZone.enuTZGreenwich
                Case 1
                    eTZId = enuNSTimeZone.enuTZWEurope
                Case 2
                    eTZId = enuNSTimeZone.enuTZIsrael
                Case 3
                    eTZId = enuNSTimeZone.enuTZRussian
                Case 4
                    eTZId = enuNSTimeZone.enuTZArabian
                Case 5
                    eTZId = enuNSTimeZone.enuTZIran
                Case 6
                    eTZId = enuNSTimeZone.enuTZNCentralAsia
                Case 7
                    eTZId = enuNSTimeZone.enuTZIndia
                Case 8
                    eTZId = enuNSTimeZone.enuTZNepal
                Case 9
                    eTZId = enuNSTimeZone.enuTZCentralAsia
                Case 10
                    eTZId = enuNSTimeZone.enuTZMyanmar
                Case 11
                    eTZId = enuNSTimeZone.enuTZSEAsia
                Case 12
                    eTZId = enuNSTimeZone.enuTZChina
                Case 13
                    eTZId = enuNSTimeZone.enuTZAUSEastern
                Case Else
                    eTZId = enuNSTimeZone.enuTZInvalid
            End Select

            DefaultTimeZoneId = eTZId
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Builds the key for mcolTradePeriods as country;exchange, for example 'US' and 'ABC' give
    ''' 'US;ABC'. GetReferenceEx, GetTradePeriodPC, LoadTradingPeriods and Refresh all use it, so
    ''' any change must stay consistent with stored keys.
    ''' </summary>
    Private Function Key(ByVal sCountry As String, ByVal sExchange As String) As String
        Key = sCountry & ";" & sExchange
    End Function

    ''' <summary>
    ''' Builds the cache key for mcolTradePeriodsPC. Requests with no symbol, or with a time-based
    ''' periodicity, leave out the symbol and base pair, so all symbols on one exchange share an
    ''' object. A non-time-based request with a symbol gets its own key that includes the base. Enum
    ''' arguments are concatenated as their numeric values.
    ''' </summary>
    Private Function KeyPC(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, _
                           ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, _
                           ByVal nBasePeriodicity As ZenveLor.enuPeriodicity, ByVal nBaseCompression As Short, _
                           ByVal nTimeZone As ZenveLor.enuNSTimeZone, ByVal nOffset As Integer, _
                           ByVal nOffsetPeriodicity As ZenveLor.enuPeriodicity, ByVal bIgnoreHolidays As Boolean) As String
        'Get the PC string
        If sSymbol Is Nothing OrElse sSymbol.Trim.Length = 0 OrElse VelnoMex.CPeriod.IsTimeBased(nPeriodicity) Then
            ' Field order is country;exchange;periodicity;compression;zone;offset;offset
            ' periodicity;holiday flag. For example, 'US;ABC;' then the periodicity number, then
            ' '5;0;0;' for compression 5, zone 0 and offset 0, then the offset periodicity and the
            ' flag from TIIf.
            KeyPC = sCountry & ";" & sExchange & ";" & _
                       nPeriodicity & ";" & _
                       nCompression & ";" & _
                       nTimeZone & ";" & _
                       nOffset & ";" & nOffsetPeriodicity & ";" & _
                       TIIf(bIgnoreHolidays, 1, 0)
        Else
            KeyPC = sSymbol & ";" & sCountry & ";" & sExchange & ";" & _
                       nPeriodicity & ";" & _
                       nCompression & ";" & _
                       nBasePeriodicity & ";" & _
                       nBaseCompression & ";" & _
                       nTimeZone & ";" & _
                       nOffset & ";" & nOffsetPeriodicity & ";" & _
                       TIIf(bIgnoreHolidays, 1, 0)
        End If
    End Function

#Region "Public Helpers"
    ''' <summary>
    ''' Uncounted variant of the GetReferenceEx lookup, used by DefaultTP and the date helpers. It
    ''' never calls AddReference, fixes the zone at 0, the offset at 0 and the offset periodicity at
    ''' Invalid, and builds its key without a symbol. It always creates CTradePeriodPC, even for
    ''' non-time-based periodicities.
    ''' </summary>
    Private Function GetTradePeriodPC(ByVal sCountry As String, ByVal sExchange As String, _
                                      ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, _
                                      ByVal nBasePeriodicity As ZenveLor.enuPeriodicity, ByVal nBaseCompression As Short) As ZenveLor.INSTradePeriodPC
        Dim nIndex As Integer, oTradePeriod As CTradePeriod
        Dim oTradePeriodPC As CTradePeriodPCBase
        Dim sKey As String, sKeyPC As String

        If VelnoMex.CPeriod.IsCalculated(nPeriodicity) Then
            ' For a calculated periodicity, a base that is Invalid or non-time-based throws.
            ' Otherwise the calculated pair is replaced by the base pair, so the cache key and the
            ' new object both describe the base bars.
            If Not (nBasePeriodicity <> enuPeriodicity.enuPeriodInvalid AndAlso Not VelnoMex.CPeriod.IsNonTimeBased(nBasePeriodicity)) Then
                Throw New ApplicationException("Invalid base PC: " & nBasePeriodicity.ToString)
            Else
                nPeriodicity = nBasePeriodicity
                nCompression = nBaseCompression
            End If
        End If

        'See if TradePeriodPC exists. If is does, return reference
        sKeyPC = KeyPC(Nothing, sCountry, sExchange, nPeriodicity, nCompression, nBasePeriodicity, nBaseCompression, _
                       CType(0, enuNSTimeZone), 0, enuPeriodicity.enuPeriodInvalid, False)
        ' The key is built from the names as given, not the resolved ones, so 'ABC-X' and 'ABC'
        ' get separate entries over the same trade period. A GetReferenceEx call with matching key
        ' fields can share the same entry.
        If mcolTradePeriodsPC.ContainsKey(sKeyPC) Then
            GetTradePeriodPC = mcolTradePeriodsPC.Item(sKeyPC)
        Else
            sKey = Key(sCountry, sExchange)
            If mcolTradePeriods.Contains(sKey) Then
                oTradePeriod = mcolTradePeriods.Item(sKey)
            Else
                'Could be an sub-exchange reference (not perfect but good for now)
                nIndex = InStr(1, sExchange, "-")
                If nIndex > 1 Then
                    sKey = Key(sCountry, Left(sExchange, nIndex - 1))
                    If mcolTradePeriods.Contains(sKey) Then
                        oTradePeriod = mcolTradePeriods.Item(sKey)
                    End If
                End If
            End If
            ' Unlike GetReferenceEx, the default pair is used without checking that it exists.
            ' This relies on LoadTradingPeriods having reset msDefCountry and msDefExchange to a
            ' pair that loaded.
            If oTradePeriod Is Nothing Then
                sKey = Key(msDefCountry, msDefExchange)
                oTradePeriod = mcolTradePeriods.Item(sKey)
            End If

            ' No GetForTimezone conversion happens here, so the object uses the period as loaded,
            ' in its own calculated zone.
            oTradePeriodPC = New CTradePeriodPC
            oTradePeriodPC.Initialize(oTradePeriod, nPeriodicity, nCompression, nBasePeriodicity, nBaseCompression)
            mcolTradePeriodsPC.Add(sKeyPC, oTradePeriodPC)

            GetTradePeriodPC = oTradePeriodPC
        End If
    End Function
#End Region

#Region "Database Functions"
    ''' <summary>
    ''' Compares the reader's column names case-insensitively and returns False when the reader has
    ''' no columns.
    ''' </summary>
    Private Function IsFieldExist(ByVal rs As OleDb.OleDbDataReader, ByVal sField As String) As Boolean
        Dim nField As Integer, sName As String
        Dim nFieldCount As Integer

        nFieldCount = rs.FieldCount
        For nField = 0 To nFieldCount - 1
            sName = rs.GetName(nField)
            If String.Compare(sName, sField, True) = 0 Then
                Return True
            End If
        Next nField

        Return False
    End Function

    ''' <summary>
    ''' Checks the live schema through gdbExchanges, so it needs the connection opened by
    ''' InitializeInternal; if that fails and is logged, it returns False.
    ''' </summary>
    Public Function IsTableFieldExist(ByVal sTable As String, ByVal sField As String) As Boolean Implements VelnoMex.ITradePeriodMgr.IsTableFieldExist
        Dim sNativeStack As String = String.Empty
        Try
            IsTableFieldExist = gdbExchanges.FieldExists(sTable, sField)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' ADO counterpart of DAOAddFieldPriceModifier that adds the column only when it is missing. It
    ''' sets no value on existing rows, so they hold NULL, which LoadTradingPeriods reads as 1.
    ''' </summary>
    Private Sub DBAddFieldPriceModifier()
        If Not IsTableFieldExist("ExchangeInfo", "PriceModifier") Then
            Dim sSQL As String = "ALTER TABLE ExchangeInfo ADD PriceModifier Double"
            gdbExchanges.ExecuteNonQuery(sSQL)
        End If
    End Sub

    ''' <summary>
    ''' Builds trade periods from ExchangeInfo, one row per exchange, joined to Exchanges, one row
    ''' per session. A change of country or exchange between consecutive rows closes the current
    ''' period, validates it and starts the next. Holidays are then attached and sessions processed.
    ''' With both filters set, only that pair is reloaded into the existing list; otherwise the
    ''' whole list is replaced.
    ''' </summary>
    Private Sub LoadTradingPeriods(ByVal sFilterCountry As String, ByVal sFilterExchange As String)
        Dim rs As OleDb.OleDbDataReader, rs1 As OleDb.OleDbDataReader, oTP As CTradePeriod
        Dim sExchange As String, sCountry As String, sKey As String
        Dim nState As modTradePeriodUtils.enuDailyBarsInWeekend, bEOF As Boolean, bNewEX As Boolean
        Dim sSQL As String
        Dim bErrors As Boolean, bFilter As Boolean, bSessionsFixed As Boolean
        Dim nTimeZone As ZenveLor.enuNSTimeZone
        Dim dStartTime As Date, dEndTime As Date
        Dim nNumSessions As Integer, nValidate As Integer
        Dim fTickSize As Double, fPriceModifier As Double

        'Init support objects
        If sFilterCountry <> String.Empty AndAlso _
           sFilterExchange <> String.Empty Then
            bFilter = True
        End If
        ' A full load starts a fresh list with capacity 50 and case-insensitive key comparison. A
        ' filtered load reuses the current list, so it needs an earlier full load to have created
        ' it.
        If Not bFilter Then
            'Create a case-insensitive sorted list
            mcolTradePeriods = New SortedList(New System.Collections.CaseInsensitiveComparer, 50)
        End If

        ' Loop thru TradingPeriods table, finding exchanges, then find their start/end times
        '-----------------------------------------------------------------------------------
        sSQL = "SELECT *, [ExchangeInfo].Country AS TPCountry, ExchangeInfo.[Name] AS TPExchange " & _
            "FROM ExchangeInfo INNER JOIN Exchanges " & _
            "ON (ExchangeInfo.Country = Exchanges.Country and ExchangeInfo.Name = Exchanges.Name) "

        ' Filter values are passed through SQLFixup before being placed inside the quoted
        ' literals.
        If bFilter Then
            sSQL = sSQL & String.Format(" WHERE [ExchangeInfo].Country = '{0}' AND ExchangeInfo.[Name] = '{1}'", _
                SQLFixup(sFilterCountry), SQLFixup(sFilterExchange))
        End If

        ' The loop below depends on this order: all rows of one country/exchange must be adjacent,
        ' and their sessions must arrive by start time for AddSession.
        sSQL = sSQL & " ORDER BY ExchangeInfo.Country ASC, ExchangeInfo.Name ASC, Exchanges.[Start Time] ASC"

        Try
        rs = gdbExchanges.GetDataReaderEx(sSQL)
        ' An empty result ends the load here. On a full load this leaves an empty list and skips
        ' the default repair and the holiday pass; the Finally still runs.
        If Not rs.Read Then
            rs.Close()
            Exit Sub
        End If

        Dim nPosCountry As Integer
        Dim nPosExchange As Integer
        Dim nPosTickSize As Integer
        Dim nPosTimeZone As Integer
        Dim nPosDailyBarsInWeekend As Integer
        Dim nPosNumberOfSessions As Integer
        Dim nPosStartTime As Integer
        Dim nPosEndTime As Integer
        Dim nPosPriceModifier As Integer

        ' Ordinals are resolved once for the reader. TPCountry and TPExchange are the aliases from
        ' the SELECT, needed because both joined tables have Country and Name columns.
        nPosCountry = rs.GetOrdinal("TPCountry")
        nPosExchange = rs.GetOrdinal("TPExchange")
        nPosTickSize = rs.GetOrdinal("TickSize")
        nPosTimeZone = rs.GetOrdinal("TimeZoneId")
        nPosDailyBarsInWeekend = rs.GetOrdinal("DailyBarsInWeekend")
        nPosNumberOfSessions = rs.GetOrdinal("NumberOfSessions")
        nPosStartTime = rs.GetOrdinal("Start Time")
        nPosEndTime = rs.GetOrdinal("End Time")


        ' The first row's values seed the current exchange before the loop, since inside the loop
        ' new exchange values are read only after a break.
        sCountry = modDBUtils.StringScreenForNull(rs, nPosCountry, "")
        sExchange = modDBUtils.StringScreenForNull(rs, nPosExchange, "")
        fTickSize = modDBUtils.DoubleScreenForNull(rs, nPosTickSize, 0)

        nPosPriceModifier = rs.GetOrdinal("PriceModifier")
        ' A NULL PriceModifier becomes 1 and a NULL TickSize becomes 0.
        fPriceModifier = modDBUtils.DoubleScreenForNull(rs, nPosPriceModifier, 1)

        ' A NULL TimeZoneId falls back to Eastern, a NULL weekend setting to no daily bars in
        ' weekend, and a NULL session count to 0. With count 0, any session row added below
        ' triggers the session-count repair.
        nTimeZone = modDBUtils.Int16ScreenForNull(rs, nPosTimeZone, CShort(enuNSTimeZone.enuTZEastern))
        nState = modDBUtils.Int16ScreenForNull(rs, nPosDailyBarsInWeekend, CShort(enuDailyBarsInWeekend.enuNoDailyBarsInWeekend))
        nNumSessions = modDBUtils.Int16ScreenForNull(rs, nPosNumberOfSessions, 0)

        oTP = New CTradePeriod
        oTP.TimeZone = goTZManager.TimeZone(nTimeZone)
        ' CalculatedTimeZone records the zone the sessions are expressed in; GetReferenceEx
        ' compares it with the requested zone before deciding whether to call GetForTimezone.
        oTP.CalculatedTimeZone = oTP.TimeZone.Id
        oTP.DailyBarsInWeekend = nState

        ' MAIN LOOP
        While Not bEOF
            ' 1/1/1970 is the marker for a missing time, so a row with either time missing adds no
            ' session. A stored time that equals that date exactly is treated the same way.
            dStartTime = modDBUtils.DateScreenForNull(rs, nPosStartTime, #1/1/1970#)
            dEndTime = modDBUtils.DateScreenForNull(rs, nPosEndTime, #1/1/1970#)
            If dStartTime = #1/1/1970# Or dEndTime = #1/1/1970# Then
                'Session defined through holidays
            Else
                oTP.AddSession(dStartTime, dEndTime)
            End If

            ' advance
            bEOF = Not rs.Read
            ' Running out of rows forces a break so the last exchange gets saved. Otherwise a
            ' break happens when the next row's country or exchange differs from the current one.
            If bEOF Then
                bNewEX = True 'get out of loop
            Else
                ' check for new country/exchange
                bNewEX = Not (sCountry = StringScreenForNull(rs, nPosCountry, "")) Or _
                         Not (sExchange = StringScreenForNull(rs, nPosExchange, ""))
            End If
            ' Empty country and exchange together give code 4 and no Validate call. A session
            ' count that differs from NumberOfSessions is repaired in the database. In that case a
            ' Validate result of 0 becomes 3, so the exchange still loads with a logged warning,
            ' while codes 1 or 2 set bErrors and the exchange is skipped.
            If bNewEX Then
                ' save old TP & go on to next one
                If Len(Trim(sCountry & sExchange)) = 0 Then
                    'Invalid entry?
                    nValidate = 4 'Empty country and exchange names
                    bErrors = bErrors Or (nValidate <> 0)
                Else
                    If oTP.NumSessions <> nNumSessions Then
                        nValidate = oTP.Validate()
                        If nValidate = 0 Then
                            nValidate = 3 '0 sessions in TradingPeriods
                        End If
                        bErrors = bErrors Or (nValidate <> 3)
                        'Fix the error by updating the number of sessions in TradingPeriods with the actual
                        bSessionsFixed = True
                        sSQL = String.Format("SELECT Count(Name) FROM [Exchanges] WHERE [Country] = '{0}' AND [Name]='{1}'", _
                            SQLFixup(sCountry), SQLFixup(sExchange))
                        ' Counts every Exchanges row for the pair, including rows with missing
                        ' times that AddSession skipped, and writes that count back to
                        ' NumberOfSessions.
                        nNumSessions = ScreenForNull(gdbExchanges.ExecuteScalar(sSQL), 0)
                        sSQL = String.Format("UPDATE [ExchangeInfo] SET [NumberOfSessions] = {0} WHERE [Country] = '{1}' AND [Name]='{2}'", _
                            nNumSessions, SQLFixup(sCountry), SQLFixup(sExchange))
                        gdbExchanges.ExecuteNonQuery(sSQL)
                    Else
                        nValidate = oTP.Validate()
                        'FINISH LISTING SESSIONS ERRORS
                        bErrors = bErrors Or (nValidate <> 0)
                    End If
                End If
                ' Only codes 0 and 3 add the period. Codes 1, 2 and 4 only log, so requests for
                ' that exchange later fall back to the prefix or the default pair.
                Select Case nValidate
                    Case 0, 3
                        oTP.Country = sCountry
                        oTP.Exchange = sExchange
                        oTP.TickSize = fTickSize
                        oTP.PriceModifier = fPriceModifier
                        sKey = Key(oTP.Country, oTP.Exchange)
                        ' A filtered reload replaces the existing entry. On a full load the sort
                        ' order makes a key seen twice unlikely; if it does happen, the list's Add
                        ' rejects the duplicate key.
                        If bFilter AndAlso mcolTradePeriods.Contains(sKey) Then
                            mcolTradePeriods.Remove(sKey)
                        End If
                        mcolTradePeriods.Add(sKey, oTP)
                        If nValidate = 3 Then
                            Log("TradeSession Error - " & sCountry & ":" & sExchange & ": number of sessions differs from actual defined sessions.")
                        End If
                    Case 1
                        ' dStartTime & dEndTime are out of sequence
                        Log("TradeSession Error - " & sCountry & ":" & sExchange & " has at least one session with invalid times.")
                    Case 2
                        ' sessions are overlapping
                        Log("TradeSession Error - " & sCountry & ":" & sExchange & " has overlapping sessions.")
                    Case 4
                        ' empty country and exchange names
                        Log("TradeSession Error -  Country and Exchange fields are empty.")
                    Case Else
                        Log("TradeSession Error - " & sCountry & ":" & sExchange & " Unexpected Error.")
                End Select
                ' Seeds the next exchange from the row just read, whose session is then added at
                ' the top of the next pass.
                If Not bEOF Then
                    ' advanced to next Exchange/Country's session
                    sCountry = modDBUtils.StringScreenForNull(rs, nPosCountry, "")
                    sExchange = modDBUtils.StringScreenForNull(rs, nPosExchange, "")
                    fTickSize = modDBUtils.DoubleScreenForNull(rs, nPosTickSize, 0)

                    nPosPriceModifier = rs.GetOrdinal("PriceModifier")
                    fPriceModifier = modDBUtils.DoubleScreenForNull(rs, nPosPriceModifier, 1)

                    nTimeZone = modDBUtils.Int16ScreenForNull(rs, nPosTimeZone, CShort(enuNSTimeZone.enuTZEastern))
                    nState = modDBUtils.Int16ScreenForNull(rs, nPosDailyBarsInWeekend, CShort(enuDailyBarsInWeekend.enuNoDailyBarsInWeekend))
                    nNumSessions = modDBUtils.Int16ScreenForNull(rs, nPosNumberOfSessions, 0)

                    ' Each exchange gets a new object; the previous one now lives only in
                    ' mcolTradePeriods, and only if it passed validation.
                    oTP = New CTradePeriod
                    oTP.PriceModifier = fPriceModifier
                    oTP.TimeZone = goTZManager.TimeZone(nTimeZone)
                    oTP.CalculatedTimeZone = oTP.TimeZone.Id
                    oTP.DailyBarsInWeekend = nState
                End If
            End If

            ' main loop check
        End While

        ' If the default pair did not load, the code first looks up the default exchange name in
        ' any country. Failing that, it takes the ExchangeInfo row with the lowest
        ' IndexOfTradeSession, and failing that too, the first loaded period in key order. This
        ' also runs after filtered loads.
        If Not mcolTradePeriods.Contains(Key(msDefCountry, msDefExchange)) Then
            bErrors = True
            Log("TradeSession Error: Default exchange is invalid (" & msDefCountry & ":" & msDefExchange & ")")

            'Try to locate and set the defaults
            sSQL = "SELECT * FROM ExchangeInfo WHERE Name='" & SQLFixup(msDefExchange) & "'"
            rs1 = gdbExchanges.GetDataReaderEx(sSQL)
            If Not rs1.Read Then
                sSQL = "SELECT * FROM ExchangeInfo ORDER By IndexOfTradeSession ASC"
                rs1.Close()

                rs1 = gdbExchanges.GetDataReaderEx(sSQL)
                If rs1.Read Then
                    msDefCountry = rs1.GetString(rs1.GetOrdinal("Country"))
                    msDefExchange = rs1.GetString(rs1.GetOrdinal("Name"))
                End If

                rs1.Close()
            Else
                ' Only the country is adopted; the exchange name the query matched is kept.
                msDefCountry = rs1.GetString(rs1.GetOrdinal("Country"))
                rs1.Close()
            End If

            ' Either database fallback can name a pair that failed validation and is not loaded,
            ' so the first loaded period in key order is the last resort.
            If Not mcolTradePeriods.Contains(Key(msDefCountry, msDefExchange)) Then
                oTP = mcolTradePeriods.GetByIndex(0)
                msDefCountry = oTP.Country
                msDefExchange = oTP.Exchange
            End If

            Log("TradeSession Error: Default exchange set too: " & msDefCountry & ", " & msDefExchange)
        End If

        ' Now add holiday info to Trade object
        '---------------------------------
        rs.Close()
        ' Holidays are attached after every period exists, because wildcard rows can apply to
        ' several periods. In a filtered reload, the WHERE clause matches the exchange text
        ' exactly, so rows whose exchange ends in '*' are not read.
        sSQL = "SELECT * FROM Holidays "
        If bFilter Then
            sSQL = sSQL & String.Format(" WHERE Country = '{0}' AND Exchange = '{1}'", _
                SQLFixup(sFilterCountry), SQLFixup(sFilterExchange))
        End If
        sSQL = sSQL & " ORDER BY Country ASC, Exchange ASC, [Start Time] ASC"

        rs = gdbExchanges.GetDataReaderEx(sSQL)
        nPosCountry = rs.GetOrdinal("Country")
        nPosExchange = rs.GetOrdinal("Exchange")
        nPosStartTime = rs.GetOrdinal("Start Time")
        nPosEndTime = rs.GetOrdinal("End Time")

        While rs.Read
            sCountry = modDBUtils.StringScreenForNull(rs, nPosCountry, "")
            sExchange = modDBUtils.StringScreenForNull(rs, nPosExchange, "")
            dStartTime = modDBUtils.DateScreenForNull(rs, nPosStartTime, #1/1/1970#)
            dEndTime = modDBUtils.DateScreenForNull(rs, nPosEndTime, #1/1/1970#)

            ' Holiday rows with either time missing are skipped entirely.
            If dStartTime = #1/1/1970# Or dEndTime = #1/1/1970# Then
                'Invalid holiday.
            Else
                ' A trailing '*' makes the exchange text a prefix within the row's country. For
                ' example, row US/'AB*' gives prefix 'AB', which matches US exchanges 'AB' and
                ' 'ABC-1', compared case-insensitively, but not 'A'.
                If sExchange.Substring(sExchange.Length - 1, 1) = "*" Then
                    'The Exchange value contains the wildcard (*)
                    Dim sExchangeSub As String, sExchangeCheck As String

                    sExchangeSub = sExchange.Substring(0, sExchange.Length - 1)
                    For Each oTP In mcolTradePeriods.Values
                        ' In a filtered reload only the reloaded period takes holidays, because
                        ' the other periods already received theirs during the earlier load.
                        If bFilter AndAlso (String.Compare(oTP.Country, sFilterCountry, True) <> 0 OrElse String.Compare(oTP.Exchange, sFilterExchange, True) <> 0) Then
                            Continue For
                        End If

                        ' An exchange shorter than the prefix cannot match, so an empty check
                        ' string is used and the comparison below fails.
                        If oTP.Exchange.Length >= sExchangeSub.Length Then
                            sExchangeCheck = oTP.Exchange.Substring(0, sExchangeSub.Length)
                        Else
                            'Can't possibility match
                            sExchangeCheck = ""
                        End If

                        If StrComp(oTP.Country, sCountry, CompareMethod.Text) = 0 AndAlso _
                           StrComp(sExchangeSub, sExchangeCheck, CompareMethod.Text) = 0 Then
                            oTP.AddHoliday(dStartTime, dEndTime)
                        End If
                    Next
                Else
                    ' Exact rows attach only to a loaded period; holidays for exchanges that
                    ' failed validation are dropped.
                    sKey = Key(sCountry, sExchange)
                    If mcolTradePeriods.Contains(sKey) Then
                        oTP = mcolTradePeriods.Item(sKey)
                        oTP.AddHoliday(dStartTime, dEndTime)
                    End If
                End If
            End If
        End While
        ' ProcessSessions runs last, once all sessions and holidays are attached, with Greenwich
        ' as its zone argument. A filtered reload processes only the reloaded period, so the
        ' others are not processed twice.
        For Each oTP In mcolTradePeriods.Values
            If bFilter AndAlso (String.Compare(oTP.Country, sFilterCountry, True) <> 0 OrElse String.Compare(oTP.Exchange, sFilterExchange, True) <> 0) Then
                Continue For
            End If

            oTP.ProcessSessions(enuNSTimeZone.enuTZGreenwich)
        Next

        rs.Close()

        ' One message box covers all errors of this load; the details are in the log lines written
        ' above.
        If bErrors Then
            MsgBox("Trade Session Error: Errors occured while loading the Exchange's Trading Sessions." & vbCrLf & _
                   "Check the application logfile for specific information.", MsgBoxStyle.Critical, "Exchange Manager")
        End If

        Finally
            ' Closes readers left open by an exception; on the normal path both were already
            ' closed and the IsClosed checks skip them.
            If Not rs Is Nothing AndAlso Not rs.IsClosed Then rs.Close()
            If Not rs1 Is Nothing AndAlso Not rs1.IsClosed Then rs1.Close()
        End Try
    End Sub

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Loads up the CurrencySymbols collection from a ADO database and fill it with values.
    ''' </summary>
    ''' <remarks>
    ''' No Remarks.
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Private Sub LoadCurrencySymbols()
        Dim rs As OleDb.OleDbDataReader, sSQL As String
        Dim sSymbol As String, sName As String
        Dim nPosSymbol As Integer, nPosName As Integer

        ' Each load creates a new collection rather than clearing the old one.
        mcolCurrencySymbols = New VelnoMex.CNSCollection

        ' Get the currency symbol names and collate them to Ctry and Excng Names
        '-----------------------------------------------------------------------
        sSQL = "SELECT * FROM [CurrencySymbols]"
        rs = gdbExchanges.GetDataReaderEx(sSQL)

        nPosSymbol = rs.GetOrdinal("Symbol")
        nPosName = rs.GetOrdinal("Name")
        While rs.Read
            sSymbol = modDBUtils.StringScreenForNull(rs, nPosSymbol, "")
            sName = modDBUtils.StringScreenForNull(rs, nPosName, "")
            ' Rows with an empty or NULL symbol or name are skipped; the symbol goes in as the
            ' first argument of Add and the name as the second.
            If sSymbol <> "" And sName <> "" Then
                mcolCurrencySymbols.Add(sSymbol, sName)
            End If
        End While
        rs.Close()
    End Sub

    ''' <summary>
    ''' Called when UseExchangeTimeZone changes after initialization. Cached objects are kept, not
    ''' recreated: each is terminated, all periods are reloaded, and each object is rebound to the
    ''' new period for its country and exchange. An object whose pair no longer loads stays
    ''' terminated but remains in the cache.
    ''' </summary>
    Private Sub Refresh()
        Dim oTPPC As CTradePeriodPCBase
        Dim sKey As String
        Dim colKeys As New Dictionary(Of CTradePeriodPCBase, String)

        ' Terminate clears an object's trade period, so its country and exchange are read first.
        For Each oTPPC In mcolTradePeriodsPC.Values
            ' The dictionary is keyed by the cached object, and its value uses the same Key format
            ' as mcolTradePeriods, so the lookup after the reload matches the new list's keys.
            colKeys.Add(oTPPC, Key(oTPPC.Country, oTPPC.Exchange))
            oTPPC.Terminate()
        Next

        ' A full reload replaces mcolTradePeriods, so the old CTradePeriod objects are no longer
        ' reachable through the list.
        LoadTradingPeriods(String.Empty, String.Empty)

        For Each oTPPC In mcolTradePeriodsPC.Values
            sKey = colKeys(oTPPC)
            If mcolTradePeriods.Contains(sKey) Then
                ' The period is passed as loaded, without the GetForTimezone conversion that
                ' GetReferenceEx applies when it creates an object.
                oTPPC.Refresh(mcolTradePeriods.Item(sKey))
            End If
        Next

    End Sub
#End Region

#Region "Public Call Backs for Child Forms"
    ''' <summary>
    ''' Shows the exchange editor modally, passing this manager and bEditSymbolsDBCountry to the
    ''' form's Initialize, and disposes the form once the dialog returns.
    ''' </summary>
    Public Sub DoExchangeSettings(ByVal bEditSymbolsDBCountry As Boolean) Implements VelnoMex.ITradePeriodMgr.DoExchangeSettings
        Dim sNativeStack As String = String.Empty
        Try
            Dim oForm As frmEditExchange
            oForm = New frmEditExchange
            oForm.Initialize(Me, bEditSymbolsDBCountry)
            oForm.ShowDialog()
            oForm.Dispose()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same modal pattern for the holiday editor, which also receives this manager.
    ''' </summary>
    Public Sub DoHolidaySettings() Implements VelnoMex.ITradePeriodMgr.DoHolidaySettings
        Dim sNativeStack As String = String.Empty
        Try
            Dim oForm As frmExchangeHolidayEdit
            oForm = New frmExchangeHolidayEdit
            oForm.Initialize(Me)
            oForm.ShowDialog()
            oForm.Dispose()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the dialog closes with OK and both the country and the exchange it
    ''' reports are non-empty. The ByRef arguments are overwritten on OK even when the result is
    ''' False.
    ''' </summary>
    Public Function DoExchangeSelect(ByRef sCountry As String, ByRef sExchange As String) As Boolean Implements VelnoMex.ITradePeriodMgr.DoExchangeSelect
        Dim sNativeStack As String = String.Empty
        Try
            Dim oForm As frmExchangeSelect
            oForm = New frmExchangeSelect
            If oForm.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                sCountry = oForm.Country
                sExchange = oForm.Exchange
                DoExchangeSelect = sCountry <> "" And sExchange <> ""
            Else
                DoExchangeSelect = False
            End If
            oForm.Dispose()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function
#End Region

#Region "Main Top-Level Functions"
    ''' <summary>
    ''' Runs setup in a fixed order: settings file, connection, time zone manager, FixErrors (which
    ''' needs both the connection and goIni), Greenwich zone, object cache, trade periods, then
    ''' currency symbols. nStep records how far setup got, so the failure log shows where it
    ''' stopped. mbInitialized is set only when every step succeeds.
    ''' </summary>
    Private Sub InitializeInternal(ByVal sExchangeFile As String)
        Dim nStep As Short
        Try
            ' goIni is optional; without it, FixErrors cannot record that it ran, so its repairs
            ' run on every initialization.
            If Not String.IsNullOrEmpty(gsSettingsFile) Then
                goIni = New VelnoMex.CIni(gsSettingsFile, "Ini")
            End If

            nStep = 1

            nStep = 2
            msExchageFile = sExchangeFile
            gdbExchanges = New VelnoMex.CADOConnection
            ' The connection is stored in the global gdbExchanges, which every database helper in
            ' this class uses.
            gdbExchanges.Open(VelnoMex.CADOConnection.FormatDSNJET(sExchangeFile))

            nStep = 3
            ' The time zone manager must be ready before LoadTradingPeriods, which asks it for
            ' each exchange's zone.
            goTZManager.InitializeADO(gdbExchanges, sExchangeFile)

            nStep = 4
            ' Repairs run before the load, so the loader reads the corrected rows.
            FixErrors()

            nStep = 5
            goSystemTimeZone = goTZManager.TimeZone(enuNSTimeZone.enuTZGreenwich)

            nStep = 6
            ' Create a case-insensitive sorted list
            nStep = 7
            ' The object cache compares keys case-insensitively under the current culture and
            ' starts with capacity 16. It is created before LoadTradingPeriods and
            ' LoadCurrencySymbols.
            mcolTradePeriodsPC = New SortedList(Of String, CTradePeriodPCBase)(16, StringComparer.CurrentCultureIgnoreCase)
            LoadTradingPeriods(String.Empty, String.Empty)

            nStep = 8
            LoadCurrencySymbols()

            mbInitialized = True
        Catch ex As Exception
            ' Failures are logged with the step number and not rethrown, leaving mbInitialized
            ' False and any globals set up so far in place until Terminate clears them.
            Log("CTradePeriodMgr.InitializeInternal: Step=" & nStep & ", Error=" & ex.Message)
            LogError(ex, Err.Number, Err.Description, False)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' One-time repairs on the exchange database. It copies country and name from ExchangeInfo onto
    ''' session rows by IndexOfTradeSession, fills missing time zone ids, and deletes session and
    ''' holiday rows that have no ExchangeInfo row. With a settings file open, it records the file's
    ''' write time afterwards and skips everything while that time is unchanged.
    ''' </summary>
    Private Sub FixErrors()
        Dim sSQL As String, rs As OleDb.OleDbDataReader, sLast As String, sCurrent As String
        Dim bDuplicates As Boolean, nIndex As Integer
        Dim nPosCountry As Integer, nPoxExchange As Integer
        Dim sError As String
        Dim dtCurrentModify As Date, dtSavedModify As Date, nTimeZone As Short, nPosTimeZone As Integer

        If Not goIni Is Nothing Then
            dtSavedModify = goIni.LoadData("ExchangeInfo", "ErrorsFixed", Date.MinValue)
            dtCurrentModify = New System.IO.FileInfo(msExchageFile).LastWriteTime

            ' Times less than one second apart count as unchanged. For example, a saved 10:00:00.4
            ' against a current 10:00:01.2 differ by 0.8 s, so the repairs are skipped.
            If Math.Abs(dtSavedModify.Subtract(dtCurrentModify).TotalSeconds) < 1.0 Then
                'Fix already applied
                Exit Sub
            End If
        End If

        ' The ORDER BY puts equal values next to each other, so comparing each row with the
        ' previous one is enough. For example, 3, 5, 5 stops at the second 5. nPosCountry holds
        ' the IndexOfTradeSession ordinal here.
        sSQL = "SELECT IndexOfTradeSession FROM ExchangeInfo ORDER BY IndexOfTradeSession ASC"
        rs = gdbExchanges.GetDataReaderEx(sSQL)
        Try
            bDuplicates = False
            If rs.Read Then
                nPosCountry = rs.GetOrdinal("IndexOfTradeSession")
                nIndex = rs.GetInt16(nPosCountry)
                Do While rs.Read
                    If rs.GetInt16(nPosCountry) = nIndex Then
                        bDuplicates = True
                        Exit Do
                    Else
                        nIndex = rs.GetInt16(nPosCountry)
                    End If
                Loop
            End If
        Finally
            rs.Close()
        End Try
        'Only when IndexOfTradeSession in ExchangeInfo has no duplicates
        If Not bDuplicates Then
            'Fix Exchanges: couse country/exchange fields
            sSQL = "UPDATE Exchanges, ExchangeInfo " & _
                   "SET Exchanges.Country = ExchangeInfo.Country, Exchanges.Name = ExchangeInfo.Name " & _
                   "WHERE (Exchanges.IndexOfTradeSession = ExchangeInfo.IndexOfTradeSession)"
            ' The joined update copies country and name onto every session row sharing an
            ' IndexOfTradeSession. It runs only when each index appears once, since a duplicate
            ' index would give a row more than one source.
            gdbExchanges.ExecuteNonQuery(sSQL)
        End If

        ' Rows without a TimeZoneId get one from the old hour offset in [Time Zone], with a
        ' NULL offset read as -5. One UPDATE covers every such row sharing that offset. An offset
        ' outside -12..13 maps to NotDefined, so such rows stay candidates on the next run.
        sSQL = "SELECT * FROM [ExchangeInfo] WHERE TimeZoneId IS NULL OR " & _
               "[TimeZoneId]=" & enuNSTimeZone.enuTZInvalid
        rs = gdbExchanges.GetDataReader(sSQL)
        Try
            nPosTimeZone = rs.GetOrdinal("Time Zone")
            Do While rs.Read
                nTimeZone = modDBUtils.Int16ScreenForNull(rs, nPosTimeZone, CShort(-5))
                ' For example, two rows with [Time Zone] -5 and one with NULL give three UPDATEs
                ' that each set enuTZEastern. The second -5 UPDATE matches nothing, because the
                ' first already filled those rows.
                sSQL = String.Format("UPDATE [ExchangeInfo] SET [TimeZoneId] = {0} WHERE ([TimeZoneId] IS NULL OR [TimeZoneId]={1}) AND {2}", _
                    CInt(DefaultTimeZoneId(nTimeZone)), CInt(enuNSTimeZone.enuTZInvalid), _
                    IIf(rs.IsDBNull(nPosTimeZone), "[Time Zone] IS NULL", "[Time Zone]=" & CInt(nTimeZone)))
                gdbExchanges.ExecuteNonQuery(sSQL)
            Loop
        Finally
            rs.Close()
        End Try

        'Fix exchange that don't have trading sessions
        sSQL = "SELECT DISTINCT Country, Name FROM Exchanges " & _
               "WHERE (Country + Name) NOT IN (SELECT (Country + Name) FROM ExchangeInfo) " & _
               "ORDER BY Country ASC, Name ASC"
        ' Session rows whose Country+Name concatenation is missing from ExchangeInfo are deleted,
        ' one DELETE per distinct pair. sLast starts as Nothing, which StrComp treats as an empty
        ' string, so the first pair always counts as new.
        rs = gdbExchanges.GetDataReader(sSQL)
        Try
            sError = ""
            nPosCountry = rs.GetOrdinal("Country")
            nPoxExchange = rs.GetOrdinal("Name")
            Do While rs.Read
                sCurrent = rs.GetString(nPosCountry) & ":" & rs.GetString(nPoxExchange)
                If StrComp(sCurrent, sLast, CompareMethod.Text) <> 0 Then
                    sError = sError & sCurrent & vbCrLf
                    sLast = sCurrent

                    sSQL = String.Format("DELETE FROM [Exchanges] WHERE [Country]='{0}' AND [Name]='{1}'", _
                                         SQLFixup(rs.GetString(nPosCountry)), SQLFixup(rs.GetString(nPoxExchange)))
                    gdbExchanges.ExecuteNonQuery(sSQL)
                End If
            Loop
        Finally
            rs.Close()
        End Try
        ' The user sees one warning for all deleted pairs, while the log lists each pair.
        If sError.Length <> 0 Then
            Log("Trade Session Error: Found trading session records that doesn't have any corresponding exchange record." & vbCrLf & sError & vbCrLf & "These records will be deleted to ensure the correct functionality of the application.")
            MsgBox("Trade Session Error: Found trading session records that doesn't have any corresponding exchange record." & vbCrLf & _
                   "These records will be deleted to ensure the correct functionality of the application.", MsgBoxStyle.Exclamation, "Exchange Manager")
        End If

        'Fix holidays that do not have any exchange record.
        sSQL = "SELECT DISTINCT Country, Exchange FROM Holidays " & _
               "WHERE Country <> '*' AND Exchange <> '*' AND " & _
                     "(Country + Exchange) NOT IN (SELECT (Country + Name) FROM ExchangeInfo) " & _
               "ORDER BY Country ASC, Exchange ASC"
        ' Same pattern for Holidays. Rows whose country or exchange is exactly '*' are excluded by
        ' the query, and prefix rows such as 'AB*' are skipped by the Contains check, so wildcard
        ' holidays are kept.
        rs = gdbExchanges.GetDataReader(sSQL)
        Try
            sLast = ""
            nPosCountry = rs.GetOrdinal("Country")
            nPoxExchange = rs.GetOrdinal("Exchange")
            Do While rs.Read
                sCurrent = rs.GetString(nPosCountry) & ":" & rs.GetString(nPoxExchange)
                If Not sCurrent.Contains("*") AndAlso StrComp(sCurrent, sLast, CompareMethod.Text) <> 0 Then
                    sLast = sCurrent

                    sSQL = String.Format("DELETE FROM [Holidays] WHERE [Country]='{0}' AND [Exchange]='{1}'", _
                                         SQLFixup(rs.GetString(nPosCountry)), SQLFixup(rs.GetString(nPoxExchange)))
                    gdbExchanges.ExecuteNonQuery(sSQL)
                End If
            Loop
        Finally
            rs.Close()
        End Try

        If Not goIni Is Nothing Then
            ' The write time is read again after the repairs, because the repairs themselves
            ' modify the file. The next start then finds a matching time and skips them.
            dtCurrentModify = New System.IO.FileInfo(msExchageFile).LastWriteTime
            goIni.SaveData("ExchangeInfo", "ErrorsFixed", dtCurrentModify)
        End If
    End Sub

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Calculates maximum tradeBarOffset size for timeSeries chosen.
    ''' </summary>
    ''' <param name="nPeriodicity">The Periodicity.</param>
    ''' <param name="nCompression">The Compression.</param>
    ''' <returns>Returns maximum tradeBarOffset size (as an integer)</returns>
    ''' <remarks>No remarks.</remarks>
    ''' ----------------------------------------------------------------------------
    Public Function MaxTBOSize(ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short) As Integer Implements VelnoMex.ITradePeriodMgr.MaxTBOSize
        Dim sNativeStack As String = String.Empty
        Try
            ' Delegates to the module function of the same name; this wrapper only adds error
            ' logging.
            MaxTBOSize = modTradePeriodUtils.MaxTBOSize(nPeriodicity, nCompression)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function


    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the a list of exchanges.
    '''     In OT this function goes through the trading periods and returns the list of exchanges.
    '''     In VT it makes a connection to the Exchanges table and returns all Exchanges listed there.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>
    ''' No Remarks.
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public ReadOnly Property ExchangesList() As ZenveLor.INSCollection Implements VelnoMex.ITradePeriodMgr.ExchangesList
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Dim oList As VelnoMex.CNSCollection
                Dim oDB As VelnoMex.CADOConnection
                Dim rs As OleDb.OleDbDataReader
                Dim sSQL As String
                Dim oTP As CTradePeriod

                oList = New VelnoMex.CNSCollection

                ' Before initialization, or after Terminate, this opens a temporary connection to
                ' ExchangeInfo.otd in goGlobals.SymbolDir and closes it again here. Otherwise it
                ' lists the loaded periods, which leaves out exchanges that failed validation. In
                ' the database branch one entry is added per row, so a name used in several
                ' countries is added more than once.
                If mcolTradePeriods Is Nothing Then
                    'Tradeperiods haven't been initialized yet. Open a temp connection to fetch the symbols
                    oDB = New VelnoMex.CADOConnection
                    oDB.Open(VelnoMex.CADOConnection.FormatDSNJET(goGlobals.SymbolDir & "\" & "ExchangeInfo.otd"))
                    Try
                        sSQL = "SELECT * FROM [ExchangeInfo] ORDER BY [IndexOfTradeSession] ASC"
                        rs = oDB.GetDataReaderEx(sSQL)
                        Try
                            While rs.Read
                                oList.Add(rs.GetString(rs.GetOrdinal("Name")), rs.GetString(rs.GetOrdinal("Name")))
                            End While
                        Finally
                            rs.Close()
                        End Try
                    Finally
                        oDB.Close()
                    End Try
                Else
                    ' Loaded periods are listed in key order (country;exchange), not by
                    ' IndexOfTradeSession as in the database branch.
                    For Each oTP In mcolTradePeriods.Values
                        oList.Add(oTP.Exchange, oTP.Exchange)
                    Next
                End If

                ExchangesList = oList
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' ----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets the list of countries and exchanges defined in a trade period.
    ''' </summary>
    ''' <value></value>
    ''' <remarks>
    ''' No Remarks.
    ''' </remarks>
    ''' ----------------------------------------------------------------------------
    Public ReadOnly Property CountriesList() As ZenveLor.INSCollection Implements VelnoMex.ITradePeriodMgr.CountriesList
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Dim oList As VelnoMex.CNSCollection
                Dim oDB As VelnoMex.CADOConnection
                Dim rs As OleDb.OleDbDataReader
                Dim sKey As String
                Dim sSQL As String
                Dim oTP As CTradePeriod

                oList = New VelnoMex.CNSCollection

                ' Countries are upper-cased before the duplicate check in both branches, so 'us'
                ' and 'US' produce a single 'US' entry.
                If mcolTradePeriods Is Nothing Then
                    'Tradeperiods haven't been initialized yet. Open a temp connection to fetch the symbols
                    oDB = New VelnoMex.CADOConnection
                    oDB.Open(VelnoMex.CADOConnection.FormatDSNJET(goGlobals.SymbolDir & "\" & "ExchangeInfo.otd"))
                    Try
                        sSQL = "SELECT [Country] FROM [ExchangeInfo] ORDER BY [IndexOfTradeSession] ASC"
                        rs = oDB.GetDataReaderEx(sSQL)
                        Try
                            While rs.Read
                                sKey = rs.GetString(rs.GetOrdinal("Country")).ToUpper
                                If Not oList.Contains(sKey) Then
                                    oList.Add(sKey, sKey)
                                End If
                            End While
                        Finally
                            rs.Close()
                        End Try
                    Finally
                        oDB.Close()
                    End Try
                Else
                    For Each oTP In mcolTradePeriods.Values
                        sKey = oTP.Country.ToUpper
                        If Not oList.Contains(sKey) Then
                            oList.Add(sKey, sKey)
                        End If
                    Next
                End If

                CountriesList = oList
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property ExchangesCountriesList() As System.Collections.Generic.IList(Of String) Implements VelnoMex.ITradePeriodMgr.ExchangesCountriesList
        Get
            Dim sNativeStack As String = String.Empty
            Try
                Dim oList As List(Of String)
                Dim oDB As VelnoMex.CADOConnection
                Dim rs As OleDb.OleDbDataReader
                Dim sSQL As String, sExcDB As String
                Dim oTP As CTradePeriod

                oList = New List(Of String)

                ' Each entry is 'country|exchange'. Without loaded periods, the install copy under
                ' AppPath\Database is used when the user file is missing, and entries are sorted
                ' by name; the loaded branch follows the list's key order.
                If mcolTradePeriods Is Nothing Then
                    'Tradeperiods haven't been initialized yet. Open a temp connection to fetch the symbols
                    oDB = New VelnoMex.CADOConnection
                    sExcDB = goGlobals.SymbolDir & "\" & "ExchangeInfo.otd"
                    If Not IO.File.Exists(sExcDB) Then
                        sExcDB = AppPath & "\" & "Database" & "\" & "ExchangeInfo_Install" & ".otd"
                    End If
                    oDB.Open(VelnoMex.CADOConnection.FormatDSNJET(sExcDB))
                    Try
                        sSQL = "SELECT Country, Name FROM [ExchangeInfo] ORDER BY [Name] ASC"
                        rs = oDB.GetDataReaderEx(sSQL)
                        Try
                            While rs.Read
                                oList.Add(rs.GetString(rs.GetOrdinal("Country")) & "|" & rs.GetString(rs.GetOrdinal("Name")))
                            End While
                        Finally
                            rs.Close()
                        End Try
                    Finally
                        oDB.Close()
                    End Try
                Else
                    For Each oTP In mcolTradePeriods.Values
                        oList.Add(oTP.Country & "|" & oTP.Exchange)
                    Next
                End If

                ExchangesCountriesList = oList
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    Public Function ExchangesForCountry(ByVal sCountry As String) As System.Collections.Generic.IList(Of String) Implements VelnoMex.ITradePeriodMgr.ExchangesForCountry
        Dim sNativeStack As String = String.Empty
        Try
            Dim oList As List(Of String)
            Dim oDB As VelnoMex.CADOConnection
            Dim rs As OleDb.OleDbDataReader
            Dim sSQL As String, sExcDB As String
            Dim oTP As CTradePeriod

            oList = New List(Of String)

            ' Same two-source pattern, filtered to one country. The database branch escapes the
            ' country with SQLFixup and reads column 0, which is Name in its SELECT; the loaded
            ' branch compares countries case-insensitively.
            If mcolTradePeriods Is Nothing Then
                'Tradeperiods haven't been initialized yet. Open a temp connection to fetch the symbols
                oDB = New VelnoMex.CADOConnection
                sExcDB = goGlobals.SymbolDir & "\" & "ExchangeInfo.otd"
                If Not IO.File.Exists(sExcDB) Then
                    sExcDB = AppPath & "\" & "Database" & "\" & "ExchangeInfo_Install" & ".otd"
                End If
                oDB.Open(VelnoMex.CADOConnection.FormatDSNJET(sExcDB))
                Try
                    sSQL = "SELECT Name FROM [ExchangeInfo] WHERE Country='" & SQLFixup(sCountry) & "' ORDER BY [Name] ASC"
                    rs = oDB.GetDataReaderEx(sSQL)
                    Try
                        While rs.Read
                            oList.Add(rs.GetString(0))
                        End While
                    Finally
                        rs.Close()
                    End Try
                Finally
                    oDB.Close()
                End Try
            Else
                For Each oTP In mcolTradePeriods.Values
                    If String.Compare(oTP.Country, sCountry, True) = 0 Then
                        oList.Add(oTP.Exchange)
                    End If
                Next
            End If

            ExchangesForCountry = oList
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    Public ReadOnly Property BASETBOOFFSET() As Integer Implements VelnoMex.ITradePeriodMgr.BASETBOOFFSET
        Get
            Dim sNativeStack As String = String.Empty
            Try
                ' Returns a fixed constant that does not depend on any loaded state.
                BASETBOOFFSET = 500000
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

#Region " Convert Version Function DAO Version "

    ''' <summary>
    ''' Upgrade step from the 2007PR4D layout. It flags an IndexOfTradeSession range with
    ''' FenveLio, then deletes the session rows for that range. The ExchangeInfo rows stay, so
    ''' later steps can still find these exchanges by the flag.
    ''' </summary>
    Public Sub ConvertExchangeInfoDB2007PR4DTo2008PR2D(ByVal db As DAO.Database)
        Dim sNativeStack As String = String.Empty
        Dim sSQL As String
        Try
            sSQL = "UPDATE [ExchangeInfo] SET FenveLio = True WHERE [IndexOfTradeSession] >= 143 AND [IndexOfTradeSession] <= 169"
            ' If one of these statements fails, the remaining statements of this step are skipped.
            ' The failure is logged here and not rethrown, so CheckDatabaseVersion still writes
            ' the next version number.
            db.Execute(sSQL)

            'ODTWVM-295 Delete Bullion Exchanges from displaying on the Exchange List
            sSQL = "DELETE FROM [Exchanges] WHERE [IndexOfTradeSession] >= 143 AND [IndexOfTradeSession] <= 169"
            ' DAOAddFieldPriceModifier, called next, stamps 2008PR2D itself when it adds the
            ' column, and CheckDatabaseVersion then writes that same version again.
            db.Execute(sSQL)

            'ODTWVM-351 Add a Price Modifier column to [ExchangeInfo] table
            DAOAddFieldPriceModifier(db)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' The statements run in this order on purpose. The Holidays delete uses a subquery over
    ''' ExchangeInfo rows flagged FenveLio, so it must run before those ExchangeInfo rows are
    ''' deleted. The last statement then removes the Exchanges session rows left without an
    ''' ExchangeInfo row.
    ''' </summary>
    Public Sub ConvertExchangeInfoDB2008PR2DTo2008PR3C(ByVal db As DAO.Database)
        Dim sNativeStack As String = String.Empty
        Dim sSQL As String
        Try
            ' Deletes holidays whose own FenveLio flag is set, plus US holidays that are either
            ' the '*' wildcard or name a flagged US exchange.
            sSQL = "DELETE FROM [Holidays] WHERE [FenveLio] = True OR ([Country] = 'US' AND ([Exchange] = '*' OR [Exchange] IN (SELECT [Name] As [Exchange] FROM [ExchangeInfo] WHERE [Country]='US' AND [FenveLio]=True)))"
            db.Execute(sSQL)

            ' Only US rows in the listed IndexOfTradeSession ranges are removed; rows of other
            ' countries with the same indexes stay.
            sSQL = "DELETE FROM [ExchangeInfo] WHERE [Country] = 'US' AND (([IndexOfTradeSession] IN (15,16,17,46,47,48)) OR ([IndexOfTradeSession] >= 77 AND [IndexOfTradeSession] <= 103) OR ([IndexOfTradeSession] >= 117 AND [IndexOfTradeSession] <= 139) OR ([IndexOfTradeSession] >= 144 AND [IndexOfTradeSession] <= 169))"
            db.Execute(sSQL)

            sSQL = "DELETE FROM [Exchanges] WHERE [Country]+[Name] NOT IN (SELECT [Country]+[Name] FROM [ExchangeInfo])"
            db.Execute(sSQL)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same three-statement order as the previous step, with other US ranges: holidays first,
    ''' because their subquery needs the flagged ExchangeInfo rows, then ExchangeInfo, then session
    ''' rows left without an ExchangeInfo row.
    ''' </summary>
    Public Sub ConvertExchangeInfoDB2008PR3CTo2008PR3E(ByVal db As DAO.Database)
        Dim sNativeStack As String = String.Empty
        Dim sSQL As String
        Try
            sSQL = "DELETE FROM [Holidays] WHERE [FenveLio] = True OR ([Country] = 'US' AND ([Exchange] = '*' OR [Exchange] IN (SELECT [Name] As [Exchange] FROM [ExchangeInfo] WHERE [Country]='US' AND [FenveLio]=True)))"
            db.Execute(sSQL)

            sSQL = "DELETE FROM [ExchangeInfo] WHERE [Country] = 'US' AND (([IndexOfTradeSession] >= 5 AND [IndexOfTradeSession] <= 54) OR ([IndexOfTradeSession] >= 119 AND [IndexOfTradeSession] <= 152))"
            db.Execute(sSQL)

            sSQL = "DELETE FROM [Exchanges] WHERE [Country]+[Name] NOT IN (SELECT [Country]+[Name] FROM [ExchangeInfo])"
            db.Execute(sSQL)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False without changes when PriceModifier already exists. Otherwise it creates the
    ''' column as a Double with 1 passed to CreateDBField, writes 1 into every existing row, stamps
    ''' the 2008PR2D version and returns True.
    ''' </summary>
    Private Function DAOAddFieldPriceModifier(ByVal oDB As DAO.Database) As Boolean
        Dim oTableDef As DAO.TableDef, oRS As DAO.Recordset

        If VelnoMex.modDBUtils.DAOFieldExists(oDB, "ExchangeInfo", "PriceModifier") Then
            Return False
        Else
            oTableDef = oDB.TableDefs("ExchangeInfo")
            VelnoMex.modDBUtils.CreateDBField(oTableDef, "PriceModifier", DAO.DataTypeEnum.dbDouble, False, 1)
            oTableDef = Nothing

            oRS = oDB.OpenRecordset("ExchangeInfo", DAO.RecordsetTypeEnum.dbOpenTable)
            ' An empty table has both EOF and BOF True, so the loop never runs.
            Do While Not (oRS.EOF Or oRS.BOF)
                oRS.Edit()
                oRS.Fields("PriceModifier").Value = 1
                oRS.Update(, False)
                oRS.MoveNext()
            Loop
            oRS = Nothing

            ' Stamps 2008PR2D whatever version the database had on entry; CheckDatabaseVersion's
            ' chain then continues from that stamp.
            VelnoMex.modDBUtils.SetVersionNumber(oDB, DBExInfoVersion2008PR2D)

            Return True
        End If
    End Function

#End Region
End Class
