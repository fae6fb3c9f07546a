' Exposes a profile's settings. Backtest and forward-test values are read from the mtSettings
' structure; analysis flags, signal colours and market-date options are cached in member fields
' and written through to the profile ini held in moIni; group and ETF trader options are read from
' the ini on every call. Every getter's Try/Catch uses a native-exception filter: when the filter
' accepts an exception, it is logged and the getter returns the default of its type. Setters save
' to the ini first and then update the cached field, so the two stay in step. Initialize creates
' moIni, reads the profile's type and mode and loads the other setting groups.
' UniqueProfileShortName builds an uppercase short name and recurses with a bumped last character
' whenever another profile already uses it.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <exclude/>
Partial Public Class CProfile
    Implements IDisposable
    Implements IWorld

    ''' <summary>
    ''' Reads the backtest length from mtSettings, not from the ini, so it returns whatever value
    ''' was last stored in that structure; if the filter accepts an exception, it returns 0.
    ''' </summary>
    Public ReadOnly Property BTLength() As Integer Implements IWorld.BTLength
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                BTLength = mtSettings.nLenBT
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' The When filter runs before the stack unwinds, which is why it can still take
                ' native exception pointers. Its info string is appended to the managed stack
                ' trace for the log. If the filter returns False, the exception passes to the
                ' caller uncaught.
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' This property is not part of IWorld. If a logged exception occurs, it returns the default
    ''' Date value, not a real end date.
    ''' </summary>
    Public ReadOnly Property BTEndDate() As DateTime
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                BTEndDate = mtSettings.dBTEndDate
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gives an upper bound on one update period in calendar days for time-based periodicities, or
    ''' the compression value otherwise. The result is 0 when the periodicity is unknown and the
    ''' raised error is logged.
    ''' </summary>
    Public ReadOnly Property BTMaxPeriodLength() As Integer
        Get
            Dim sMsg As String
            Dim sNativeInfo As String = String.Empty

            Try
                ' For non-time-based periodicities, the compression is passed through unchanged,
                ' so the unit is not days.
                If CPeriod.IsNonTimeBased(mnUpdatePeriodicity) Then
                    'NON TIME BASED
                    'return the compression
                    BTMaxPeriodLength = mnUpdateCompression
                Else
                    Select Case mnUpdatePeriodicity

                        Case enuPeriodicity.enuPeriodDaily
                            'daily - just return a day
                            BTMaxPeriodLength = 1

                        Case enuPeriodicity.enuPeriodWeekly
                            'weekly - just return a week
                            BTMaxPeriodLength = 7

                        ' A month is bounded by its longest length, 31 days, so every month fits.
                        Case enuPeriodicity.enuPeriodMonthly
                            BTMaxPeriodLength = 31

                        ' Three consecutive months can reach 31+31+30 = 92 days, for example July
                        ' through September.
                        Case enuPeriodicity.enuPeriodQuarterly
                            BTMaxPeriodLength = 92

                        ' 366 covers a leap year.
                        Case enuPeriodicity.enuPeriodYearly
                            BTMaxPeriodLength = 366

                        ' Minute bars also return the raw compression, so this value is in minutes
                        ' rather than days.
                        Case enuPeriodicity.enuPeriodMinutes
                            'minute trading uses compression
                            BTMaxPeriodLength = mnUpdateCompression

                        Case Else
                            sMsg = "Invalid backtest update periodicity " & mnUpdatePeriodicity
                            ' Err.Raise throws inside the Try, so this error is logged only if the
                            ' native filter accepts it; in that case the property returns 0.
                            Err.Raise(vbObjectError, , sMsg)

                    End Select
                End If
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as BTLength: the forward-test length comes from mtSettings and is 0 after a
    ''' logged exception.
    ''' </summary>
    Public ReadOnly Property FTLength() As Integer Implements IWorld.FTLength
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                FTLength = mtSettings.nLenFT
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property FloatingBTPeriod() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' A flag read straight from mtSettings; this partial never writes it.
                FloatingBTPeriod = mtSettings.bFloatingBacktest
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    'Backtest specific
    Public Property AnalyzeGroupComponents() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' When the global GroupTrader flag is off, the ini is not read at all, so a saved
                ' True is ignored.
                If Not goGlobals.GroupTrader Then
                    AnalyzeGroupComponents = False
                Else
                    ' Uses goProfileIni, not this profile's moIni. The default passed is
                    ' GroupTrader itself, which is True on this branch, so a missing key means
                    ' True.
                    AnalyzeGroupComponents = goProfileIni.LoadData(INI_SECT_TASK_LIST, "AnalyzeGroups", goGlobals.GroupTrader)
                End If
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bValue As Boolean)
            ' The setter saves even when GroupTrader is off; the getter still reports False until
            ' GroupTrader is turned on.
            goProfileIni.SaveData(INI_SECT_TASK_LIST, "AnalyzeGroups", bValue)
        End Set
    End Property

    Public Property RunPortfolioSimulation() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' A missing key yields True, so the portfolio simulation runs unless it has been
                ' saved as False.
                RunPortfolioSimulation = goProfileIni.LoadData(INI_SECT_TASK_LIST, "RunPortfolioSimulation", True)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bValue As Boolean)
            goProfileIni.SaveData(INI_SECT_TASK_LIST, "RunPortfolioSimulation", bValue)
        End Set
    End Property

    Public ReadOnly Property PlotGroupChart(ByVal bETF As Boolean) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' bETF only chooses between the ETF trader and group trader ini sections; the item
                ' key is the same for both.
                If bETF Then
                    PlotGroupChart = moIni.LoadData(PROFILE_SECT_ETFTRADER, PROFILE_ITEM_PLOTGROUPCHART, True)
                Else
                    PlotGroupChart = moIni.LoadData(PROFILE_SECT_GROUPTRADER, PROFILE_ITEM_PLOTGROUPCHART, True)
                End If
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property FastGroupCharts(ByVal bETF As Boolean) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If bETF Then
                    ' Fast plotting defaults to False in both sections.
                    FastGroupCharts = moIni.LoadData(PROFILE_SECT_ETFTRADER, PROFILE_ITEM_FASTPLOT, False)
                Else
                    FastGroupCharts = moIni.LoadData(PROFILE_SECT_GROUPTRADER, PROFILE_ITEM_FASTPLOT, False)
                End If
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property PlotMainSymbolOnly(ByVal bETF As Boolean) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If bETF Then
                    ' Defaults to True for both ETF and group sections.
                    PlotMainSymbolOnly = moIni.LoadData(PROFILE_SECT_ETFTRADER, PROFILE_ITEM_PLOTMAINSYMBOLONLY, True)
                Else
                    PlotMainSymbolOnly = moIni.LoadData(PROFILE_SECT_GROUPTRADER, PROFILE_ITEM_PLOTMAINSYMBOLONLY, True)
                End If
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property RunStrategiesOnGroups(ByVal bETF As Boolean) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If bETF Then
                    ' The defaults differ by section: an absent key gives True for ETF traders but
                    ' False for group traders.
                    RunStrategiesOnGroups = moIni.LoadData(PROFILE_SECT_ETFTRADER, PROFILE_ITEM_RUNSTRATEGIESONGROUPS, True)
                Else
                    RunStrategiesOnGroups = moIni.LoadData(PROFILE_SECT_GROUPTRADER, PROFILE_ITEM_RUNSTRATEGIESONGROUPS, False)
                End If
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    '*** COMMON PROPERTIES ***
    Public Property ChartBookPage() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' "Main" is returned when the global section has no chart book page saved.
                ChartBookPage = moIni.LoadData(PROFILE_SECT_GLOBAL, PROFILE_ITEM_CHARTBOOKPAGE, "Main")
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sPage As String)
            moIni.SaveData(PROFILE_SECT_GLOBAL, PROFILE_ITEM_CHARTBOOKPAGE, sPage)
        End Set
    End Property

    'Fixed Market date property
    Public Property FixedMarketDate() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' The getter returns the cached value in mtSettings. The setter below saves this
                ' flag to the "Time Periods" ini section before updating that cache.
                FixedMarketDate = mtSettings.bFixedMarketDate
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bFixedMarketDate As Boolean)
            'Save/set the value
            moIni.SaveData("Time Periods", "FixedMarketDate", bFixedMarketDate)
            ' The cache is updated after the ini write. If SaveData throws, mtSettings keeps its
            ' old value.
            mtSettings.bFixedMarketDate = bFixedMarketDate
        End Set
    End Property

    Public Property MarketDate() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' The stored market date is used only while the fixed flag is set. Otherwise every
                ' read returns the current clock, including the time of day.
                If mtSettings.bFixedMarketDate Then
                    MarketDate = mtSettings.dMarketDate
                Else
                    MarketDate = Now()
                End If
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dMarketDate As Date)
            'Save/set the value
            moIni.SaveData("Time Periods", "MarketDate", dMarketDate)
            ' Saving a date does not turn on FixedMarketDate, so it has no effect on the getter
            ' until that flag is set True.
            mtSettings.dMarketDate = dMarketDate
        End Set
    End Property

    Public Property AnalyzeFormingBars() As Boolean Implements IWorld.AnalyzeFormingBars
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Returns the cached field, so this value is only meaningful after the field has
                ' been loaded or set. The setter keeps the "Analysis" ini key and the field in
                ' step.
                AnalyzeFormingBars = mbAnalyzeFormingBars
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bAnalyze As Boolean)
            moIni.SaveData("Analysis", "AnalyzeFormingBars", bAnalyze)
            mbAnalyzeFormingBars = bAnalyze
        End Set
    End Property

    ''' <summary>
    ''' The class name AnalyzePriorBarCompletion implements the interface member
    ''' AnalyzePriorToCompletion.
    ''' </summary>
    Public Property AnalyzePriorBarCompletion() As Boolean Implements IWorld.AnalyzePriorToCompletion
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                AnalyzePriorBarCompletion = mbAnalyzePriorBarCompletion
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bAnalyze As Boolean)
            moIni.SaveData("Analysis", "AnalyzePriorBarCompletion", bAnalyze)
            mbAnalyzePriorBarCompletion = bAnalyze
        End Set
    End Property

    Public Property LongSignalColor() As Integer Implements IWorld.LongSignalColor
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Colours are plain Integers. The setter stores them under the "Options" section
                ' of the ini, not "Analysis".
                LongSignalColor = mnLongSignalColor
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nLongSignalColor As Integer)
            moIni.SaveData("Options", "LongSignalColor", nLongSignalColor)
            mnLongSignalColor = nLongSignalColor
        End Set
    End Property
    Public Property ShortSignalColor() As Integer Implements IWorld.ShortSignalColor
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' The short-signal colour mirrors LongSignalColor: a cached field with a
                ' write-through to "Options".
                ShortSignalColor = mnShortSignalColor
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nShortSignalColor As Integer)
            moIni.SaveData("Options", "ShortSignalColor", nShortSignalColor)
            mnShortSignalColor = nShortSignalColor
        End Set
    End Property

    Public Property SecondsPriorBarCompletion() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' A count of seconds kept in an Integer. The setter saves it under "Analysis"
                ' without any range check, so zero or negative values are stored as given.
                SecondsPriorBarCompletion = mnSecondsPriorBarCompletion
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nSeconds As Integer)
            moIni.SaveData("Analysis", "SecondsPriorBarCompletion", nSeconds)
            mnSecondsPriorBarCompletion = nSeconds
        End Set
    End Property

    Public Property EnableDataForReports() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' The cached flag is returned. The setter writes the ini key before changing the
                ' field.
                EnableDataForReports = mbEnableDataForReports
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal bEnable As Boolean)
            moIni.SaveData("Analysis", "EnableDataForReports", bEnable)
            mbEnableDataForReports = bEnable
        End Set
    End Property

    ''' <summary>
    ''' Builds profile state from the ini. moIni is created only when it is Nothing and either
    ''' bSetIni is True or the profile is not yet initialized. After a successful run, mbInitialized
    ''' stops later calls at the early exit, so settings are not reloaded.
    ''' </summary>
    Private Sub Initialize(ByVal bSetIni As Boolean)

        Dim sProfileMode As String

        Try

            ' If moIni is Nothing while mbInitialized is already True and bSetIni is False, no ini
            ' object is created. The early exit below then returns without touching moIni.
            If moIni Is Nothing AndAlso (bSetIni Or Not mbInitialized) Then

                'Instantiate the ini object
                moIni = New CIni(msProfileDatabase, "Ini")

            End If

            'If already initialized, break out
            If mbInitialized Then
                ' mbInitialized is set only at the very end of the Try. A failure or an invalid
                ' type part-way through therefore leaves it False, and the next call runs the
                ' whole sequence again.
                Exit Sub
            End If

            'Set profile type
            msSymbolType = moIni.LoadData(PROFILE_SECT_DESC, PROFILE_ITEM_TYPE, "Stocks")
            ' The stored type text must match "Stocks", "Futures" or "Funds" exactly. Each value
            ' sets both the profile type and the symbol type.
            Select Case msSymbolType
                Case "Stocks"
                    mnProfileType = enuProfileType.enuStocks
                    mnSymbolType = enuSymbolType.enuSymbolTypeStock
                Case "Futures"
                    mnProfileType = enuProfileType.enuFutures
                    mnSymbolType = enuSymbolType.enuSymbolTypeFuture
                Case "Funds"
                    mnProfileType = enuProfileType.enuFunds
                    mnSymbolType = enuSymbolType.enuSymbolTypeFund
                ' An unknown type shows a message box, clears the names and database path, falls
                ' back to stocks and leaves without loading any further settings or marking the
                ' profile initialized.
                Case Else
                    MsgBox("Invalid profile type", MsgBoxStyle.Critical, "Open Profile")
                    msSymbolType = ""
                    msProfileName = ""
                    msProfileDatabase = ""
                    mnProfileType = enuProfileType.enuStocks
                    mnSymbolType = enuSymbolType.enuSymbolTypeStock
                    Exit Sub
            End Select

            'Grab the intraday status from the profile
            sProfileMode = moIni.LoadData(PROFILE_SECT_DESC, PROFILE_ITEM_MODE, "EOD")
            ' UCase$ makes the mode comparison case-insensitive, so "rt" and "RT" both select
            ' real-time. Any other text falls back to EOD.
            Select Case UCase$(sProfileMode)
                Case "RT"
                    mnProfileMode = enuProfileMode.enuRT
                Case "EOD"
                    mnProfileMode = enuProfileMode.enuEOD
                Case "TEST"
                    mnProfileMode = enuProfileMode.enuTest
                Case Else
                    'shouldn't get here!
                    'But it does. This only comes up when the user
                    'clicks the Demo buttons, not for any other account type....
                    mnProfileMode = enuProfileMode.enuEOD
            End Select

            'Determine if the profile is for a global account
            mbGlobalScope = moIni.LoadData(PROFILE_SECT_DESC, PROFILE_GLOBAL, False)

            'Read notes
            msDescription = moIni.LoadData(PROFILE_SECT_DESC, PROFILE_ITEM_DESC, "")

            'Read Mechanical file menu item only mode
            mbMechanical = moIni.LoadData(PROFILE_SECT_GLOBAL, "Mechanical", True)

            'Pull in test settings
            LoadTestSettings()

            'Pull in analysis settings
            LoadAnalysisSettings()

            'Pull in non trading bar time period settings
            LoadNTBPeriodSettings()

            'Initialize has been called
            mbInitialized = True

        Catch ex As Exception

            ' On any exception, the names are cleared and the type is reset to stocks before the
            ' error is wrapped in a CException, so callers see one error type with the cause kept
            ' as the inner exception.
            msSymbolType = ""
            msProfileName = ""
            msProfileDatabase = ""

            mnProfileType = enuProfileType.enuStocks

            Throw New CException("Profile Initialization Error", ex)

        End Try

    End Sub

    ''' <summary>
    ''' Returns an uppercase short name of up to three characters that no loaded profile uses yet.
    ''' sChar is the current suffix character and must be non-empty, because Asc is applied to it.
    ''' </summary>
    Private Function UniqueProfileShortName(ByVal sName As String, ByVal sChar As String) As String

        'if the incoming character is already a number, stop here
        If Asc(sChar) >= 57 Then
            'ASCII 9
            Return UCase(sName)
        End If

        ' The early return above treats any sChar with a code of 57 ("9") or more as the end of
        ' the search. It returns the whole uppercased name unchecked, so the suffix never goes
        ' past "9".
        Dim sNewName As String
        Dim profiles As CProfile
        Dim sShort As String

        'clean the string
        sName = sName.Replace("'", "")
        ' Apostrophes and square brackets are stripped from the name. If nothing is left, "p" is
        ' used instead.
        sName = sName.Replace("[", "")
        sName = sName.Replace("]", "")

        'demand a valid name
        If Len(sName) = 0 Then sName = "p"

        'grab the short name from the identifier
        If Len(sName) <= 3 Then
            sShort = UCase(sName)
        Else
            ' Only the first three characters are kept; for example, "Alpha" gives "ALP".
            sShort = UCase(Left$(sName, 3))
        End If

        'loop through each profile and see if the short name is unique
        For Each profiles In goGlobals.gcolProfiles.Values

            'Check if this profiles shortname is == the passed incoming short name
            If sShort = profiles.Shortname Then

                'oh noes... characters 1-3 are the same.
                'No worries. Increment the last character until it's unique
                sNewName = Chr(Asc(sChar) + 1)

                ' Names shorter than three characters get the new character appended. Longer names
                ' keep their first two characters and replace the third. For example, "Alpha" with
                ' sChar "0" colliding on "ALP" recurses with "Al1", giving "AL1"; if that is taken
                ' too, "Al2" is tried next.
                If Len(sName) < 3 Then
                    'short profile name under 3 chars

                    'increment the last character
                    sShort = UniqueProfileShortName(sName & sNewName, sNewName)
                Else
                    'increment the last character
                    sShort = UniqueProfileShortName(Left$(sName, 2) & sNewName, sNewName)
                End If


                ' The recursive call has already checked the new candidate against every profile,
                ' so the loop stops at the first collision.
                Exit For

            End If

        Next

        ' Holds either the original three characters, when nothing collided, or the name chosen by
        ' the recursive call.
        Return sShort

    End Function

End Class
