' Turns bar data for each symbol into drawing parameters for that symbol's geometry: a height, a
' trail height, a radius, and body and roof color bytes. It also builds aggregated clock values
' from leading and trend measurements. Measurement objects are created by ProgID from ini settings
' (LoadTransform, LoadClocks, AddNewClock), and the class disposes them when they are replaced or
' reloaded. Each raw reading is normalized by a factor cached per timeframe and measurement across
' all symbols, kept in mcolMultiplier and mcolSumMultiplier. TransformAsync runs group work on the
' thread pool: it calls Transform and TransformClock for each member, then
' CalculateFLGroupClockValues, while moSyncLock and SyncLock blocks guard the shared caches. Clock
' sums grow per symbol until CalculateClockValues turns them into bounded values, keeping the
' previous results so the Ex methods can interpolate, and ResetClock clears the sums.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Threading
Imports dao
Imports VelnoMex
Imports ZenveLor
Imports VTVBA110
Imports QuariVex
Imports VTVotingEngine110

<Microsoft.VisualBasic.ComClass("70BFE89C-35F4-421A-8467-1F3EE4B1BDD9", "24A1FEBC-8821-43C7-8624-05480DF44B68")> _
Partial Public Class CTransform
    Implements ZenveLor.IOTVBAScriptNotify

    ''' <summary>
    ''' Releases the six measurement objects held directly by this instance: the four visual
    ''' channels used by Transform, plus the main leading and trend clocks. Each field is set to
    ''' Nothing after disposal. A repeated call, or the Nothing checks in CalculateHeight and its
    ''' siblings, then find no object rather than a disposed one. Keyed clocks in mcolClocks are
    ''' left alone here; DisposeClocks and RemoveClock handle those.
    ''' </summary>
    Public Sub Dispose()
        Dim sNativeInfo As String = String.Empty
        Try
            If (Not moTransformHeight Is Nothing) Then moTransformHeight.Dispose()
            moTransformHeight = Nothing
            If (Not moTransformRadius Is Nothing) Then moTransformRadius.Dispose()
            moTransformRadius = Nothing
            If (Not moTransformBodyColor Is Nothing) Then moTransformBodyColor.Dispose()
            moTransformBodyColor = Nothing
            If (Not moTransformRoofColor Is Nothing) Then moTransformRoofColor.Dispose()
            moTransformRoofColor = Nothing
            If (Not moTransformClockTrend Is Nothing) Then moTransformClockTrend.Dispose()
            moTransformClockTrend = Nothing
            If (Not moTransformClockLeading Is Nothing) Then moTransformClockLeading.Dispose()
            moTransformClockLeading = Nothing
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' The When filter runs before the stack unwinds, while Marshal.GetExceptionPointers
            ' can still reach the exception record. FilterNativeException fills sNativeInfo from
            ' that record, and its Boolean result decides whether this Catch handles the exception
            ' or lets it propagate to the caller. The same pattern appears in many members below.
            ' Err.Number and Err.Description come from the Err object, which VB fills when a Catch
            ' block is entered.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Has three modes. With bMainClockOnly True, only the main leading and trend clocks are
    ''' released and the keyed clocks are untouched. With bAll True, every keyed clock is disposed.
    ''' Otherwise only the keyed clock named sKey is disposed. LoadClocks and LoadMultipleClocks
    ''' call this before building replacements.
    ''' </summary>
    Public Sub DisposeClocks(ByVal sKey As String, ByVal bMainClockOnly As Boolean, ByVal bAll As Boolean)
        Dim sNativeInfo As String = String.Empty
        Try
            If (bMainClockOnly = True) Then
                If (Not moTransformClockTrend Is Nothing) Then moTransformClockTrend.Dispose()
                moTransformClockTrend = Nothing
                If (Not moTransformClockLeading Is Nothing) Then moTransformClockLeading.Dispose()
                moTransformClockLeading = Nothing
                Exit Sub
            End If

            ' Keyed clocks disposed here stay in mcolClocks. When AddNewClock later adds the same
            ' key, it calls RemoveClock, which disposes that entry and removes it before the new
            ' clock is stored.
            If (bAll = True) Then
                If (mcolClocks.Count > 0) Then
                    Dim i As Integer
                    For i = 0 To mcolClocks.Count - 1
                        mcolClocks.Values(i).Dispose()
                    Next
                End If
            Else
                ' In single-key mode, sKey must be present whenever the collection holds any
                ' clock. An empty collection skips the lookup entirely.
                If (mcolClocks.Count > 0) Then
                    mcolClocks(sKey).Dispose()
                End If
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Unregisters this instance from goIDE, so the IOTVBAScriptNotify members near the end of the
    ''' class receive no further calls.
    ''' </summary>
    Public Sub Terminate()
        'Called when a client no longer reference us
        Dim sNativeInfo As String = String.Empty
        Try
            goIDE.RemoveVBAScriptNotification(Me)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub LoadUserPreferences(ByVal bRTAuthorized As Boolean)
        'Description: Load User Preferences
        Dim sNativeInfo As String = String.Empty
        Try
            ' Defaults depend on real-time authorization: minutes with compression 5 when
            ' authorized, daily with compression 1 otherwise. IIf evaluates both branches, which
            ' costs nothing here because both are constants.
            mnPeriodicity = goGlobals.goIni.LoadData(INI_SECT_TRANSFORM, "Periodicity", IIf(bRTAuthorized = True, enuPeriodicity.enuPeriodMinutes, enuPeriodicity.enuPeriodDaily))
            mnCompression = goGlobals.goIni.LoadData(INI_SECT_TRANSFORM, "Compression", IIf(bRTAuthorized = True, 5, 1))
            ' Without real-time authorization a stored minute periodicity is not kept. It is
            ' replaced by daily with compression 1, and both values are written back so the ini
            ' stops holding the minute setting. Example: stored minutes with compression 15 and no
            ' authorization become daily with compression 1.
            If (bRTAuthorized = False) Then
                If (mnPeriodicity = enuPeriodicity.enuPeriodMinutes) Then
                    mnPeriodicity = enuPeriodicity.enuPeriodDaily
                    mnCompression = 1
                    goGlobals.goIni.SaveData(INI_SECT_TRANSFORM, "Periodicity", mnPeriodicity)
                    goGlobals.goIni.SaveData(INI_SECT_TRANSFORM, "Compression", mnCompression)
                End If
            End If
            ' Saturations enter Float2ColorByte as 0.6 × saturation, so the default 100 gives a
            ' color swing of ±60 around the median byte 128.
            mnBodySaturation = goGlobals.goIni.LoadData(INI_SECT_TRANSFORM, "BodySaturation", 100)
            mnRoofSaturation = goGlobals.goIni.LoadData(INI_SECT_TRANSFORM, "RoofSaturation", 100)
            ' Colors are assigned through the Color* properties. These split the packed Integer
            ' into the separate byte fields that TranslateToColor blends.
            ColorUp = goGlobals.goIni.LoadData(INI_SECT_TRANSFORM, "UpColor", 49152)
            ColorMedian = goGlobals.goIni.LoadData(INI_SECT_TRANSFORM, "MedianColor", 8421504)
            ColorDown = goGlobals.goIni.LoadData(INI_SECT_TRANSFORM, "DownColor", MAXHEIGHT)
            ColorHighLight = goGlobals.goIni.LoadData(INI_SECT_TRANSFORM, "HighLightColor", 16711680)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Writes TransformName plus the same keys LoadUserPreferences reads, all to the global ini. In
    ''' server game mode LoadTransform reads TransformName from goProfileIni instead, so the name
    ''' saved here is not the one loaded in that mode.
    ''' </summary>
    Public Sub SaveUserPreferences()
        'Description: Save User Prferences
        Dim sNativeInfo As String = String.Empty
        Try
            goGlobals.goIni.SaveData(INI_SECT_TRANSFORM, "TransformName", msName)
            goGlobals.goIni.SaveData(INI_SECT_TRANSFORM, "Periodicity", mnPeriodicity)
            goGlobals.goIni.SaveData(INI_SECT_TRANSFORM, "Compression", mnCompression)
            goGlobals.goIni.SaveData(INI_SECT_TRANSFORM, "BodySaturation", mnBodySaturation)
            goGlobals.goIni.SaveData(INI_SECT_TRANSFORM, "RoofSaturation", mnRoofSaturation)
            goGlobals.goIni.SaveData(INI_SECT_TRANSFORM, "UpColor", ColorUp)
            goGlobals.goIni.SaveData(INI_SECT_TRANSFORM, "MedianColor", ColorMedian)
            goGlobals.goIni.SaveData(INI_SECT_TRANSFORM, "DownColor", ColorDown)
            goGlobals.goIni.SaveData(INI_SECT_TRANSFORM, "HighLightColor", ColorHighLight)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub LoadTransform()
        'Description: Load Transformations
        Dim sNativeInfo As String = String.Empty
        Dim sPath As String

        Try
            ' In server game mode the name comes from the profile ini, and a stored blank falls
            ' back to the default name. The global-ini branch keeps whatever it reads, blank
            ' included.
            If goGlobals.ServerGameMode Then
                msName = goProfileIni.LoadData(INI_SECT_TRANSFORM, "TransformName", "Trend with Changes in Trend")
                If (msName = String.Empty) Then msName = "Trend with Changes in Trend"
            Else
                msName = goGlobals.goIni.LoadData(INI_SECT_TRANSFORM, "TransformName", "Trend with Changes in Trend")
            End If

            ' The transformation file lives under AppPath in the Transformations folder and is
            ' named after the transformation. Example: the default name gives
            ' ...\Transformations\Trend with Changes in Trend.ini.
            sPath = AppPath & "\Transformations\" & msName & ".ini"

            ' CalculateMaximum is read from the transformation file. Among the measurement calls,
            ' only CalculateHeight passes it on to its Transform.
            mbCalculateMaxValue = CIni.LoadStringBooleanFromIni(sPath, INI_SECT_TRANSFORM, "CalculateMaximum", False)

            ' The old measurement objects must be released before the fields are overwritten
            ' below, or they would never be disposed. Dispose also releases the main clocks, which
            ' LoadClocks then recreates.
            Call Dispose()

            ' Each visual channel gets its measurement by ProgID from the file, defaulting to
            ' CMeasureVolatilityBreak when the item is absent. A stored blank yields Nothing, and
            ' the matching Calculate function then returns its constant fallback.
            moTransformHeight = LoadSpecificSetting(sPath, "Height", "CMeasureVolatilityBreak")
            moTransformRadius = LoadSpecificSetting(sPath, "Radius", "CMeasureVolatilityBreak")
            moTransformBodyColor = LoadSpecificSetting(sPath, "BodyColor", "CMeasureVolatilityBreak")
            moTransformRoofColor = LoadSpecificSetting(sPath, "RoofColor", "CMeasureVolatilityBreak")
            ' Rebuilds the main clocks only. The keyed clocks in mcolClocks are left as they are.
            Call LoadClocks("", True, False)

            ' Runs last because it reads ProgID from all six measurements, so every one of them
            ' must be set by now.
            Call SetGeometryScansTransform()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The flag combination decides what is rebuilt. bMainClockOnly True rebuilds only the main
    ''' clocks. bAll True with bMainClockOnly False rebuilds the main clocks and every keyed clock.
    ''' Both False only disposes the keyed clock sKey and creates nothing.
    ''' </summary>
    Public Sub LoadClocks(ByVal sKey As String, ByVal bMainClockOnly As Boolean, ByVal bAll As Boolean)
        Dim sNativeInfo As String = String.Empty
        Try
            Call DisposeClocks(sKey, bMainClockOnly, bAll)
            ' For a full reload the main clocks are disposed as well, because the first call with
            ' bMainClockOnly False leaves them untouched.
            If (bAll = True And bMainClockOnly = False) Then Call DisposeClocks(sKey, True, False)

            ' The main leading and trend clocks are recreated by ProgID. In server game mode the
            ' ProgIDs come from the profile ini, and a stored blank falls back to
            ' CMeasureVolatilityBreak or CMeasureTrend.
            If (bAll = True Or bMainClockOnly = True) Then
                If goGlobals.ServerGameMode Then
                    Dim sProgId As String
                    sProgId = goProfileIni.LoadData(INI_SECT_TRANSFORM, "LeadingIndicator", "CMeasureVolatilityBreak")
                    If (sProgId = String.Empty) Then
                        sProgId = "CMeasureVolatilityBreak"
                    End If

                    moTransformClockLeading = CreateMeasurement(sProgId)

                    sProgId = goProfileIni.LoadData(INI_SECT_TRANSFORM, "LeadingIndicatorTrend", "CMeasureTrend")
                    If (sProgId = String.Empty) Then
                        sProgId = "CMeasureTrend"
                    End If

                    moTransformClockTrend = CreateMeasurement(sProgId)

                Else
                    ' This branch has no blank fallback: a stored blank ProgID goes straight to
                    ' CreateMeasurement.
                    moTransformClockLeading = CreateMeasurement(goGlobals.goIni.LoadData(INI_SECT_TRANSFORM, "LeadingIndicator", "CMeasureVolatilityBreak"))
                    moTransformClockTrend = CreateMeasurement(goGlobals.goIni.LoadData(INI_SECT_TRANSFORM, "LeadingIndicatorTrend", "CMeasureTrend"))
                End If
            End If

            ' Only a full reload rebuilds the keyed clocks, and it passes bAll on so
            ' LoadMultipleClocks reads every enabled key from the profile database.
            If (bAll = True And bMainClockOnly = False) Then
                LoadMultipleClocks(sKey, bAll)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Fills mcolClocks from the profile database, or adds the single clock sKey. It disposes the
    ''' affected clocks first, then relies on AddNewClock to replace any entry with the same key.
    ''' </summary>
    Public Sub LoadMultipleClocks(ByVal sKey As String, ByVal bAll As Boolean)
        Dim sNativeInfo As String = String.Empty
        Dim oRS As Recordset
        Dim sKey1 As String

        Try
            Call DisposeClocks(sKey, False, bAll)

            If (bAll = True) Then
                ' Snapshot query on the profile database's Ini table. Each row in section
                ' MultiLeadingIndicator whose DataBoolean is True names one keyed clock in its
                ' Item column.
                oRS = goGlobals.gdbProfile.OpenRecordset("SELECT [Item] FROM Ini WHERE [Section] = 'MultiLeadingIndicator' AND [DataBoolean] = True", RecordsetTypeEnum.dbOpenSnapshot)
                Do While (Not oRS.EOF)
                    sKey1 = modDBUtils.ScreenForNull(oRS.Fields(0).Value, "")
                    ' Blank or whitespace-only items are skipped. MoveNext must run before
                    ' Continue Do, or the loop would revisit the same row forever.
                    If (sKey1.Trim.Length = 0) Then
                        oRS.MoveNext()
                        Continue Do
                    End If

                    ' Passing True makes AddNewClock read this clock's measurements from the
                    ' profile-ini section named after the key.
                    AddNewClock(sKey1, True)
                    oRS.MoveNext()
                Loop

                oRS.Close()
                oRS = Nothing

            Else
                ' In single-key mode an empty key adds nothing.
                If (sKey.Length = 0) Then
                    Exit Sub
                End If

                AddNewClock(sKey, True)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the ProgID for one channel from the transformation file and creates the measurement.
    ''' If a non-blank name produced no object, the user is warned and the item is blanked in the
    ''' file. The next load then reads a blank and quietly uses the channel's constant fallback:
    ''' height 10, radius mnMAXRADIUS, or color 128.
    ''' </summary>
    Private Function LoadSpecificSetting( _
                    ByVal sPath As String, _
                    ByVal sItem As String, _
                    ByVal sDefaultMeasurement As String _
                    ) As ZenveLor.CMeasurementBase

        Dim oMeasurement As ZenveLor.CMeasurementBase, sMeasure As String

        sMeasure = CIni.LoadStringFromIni(sPath, INI_SECT_TRANSFORM, sItem, sDefaultMeasurement)
        oMeasurement = CreateMeasurement(sMeasure)
        If (oMeasurement Is Nothing) And (Len(Trim(sMeasure)) > 0) Then
            MsgBox(TL("The transform measurement '%1' does no longer exist, and will be set to a constant value.", sMeasure), MsgBoxStyle.Exclamation, TL("Invalid measurement"))
            CIni.SaveStringToIni(sPath, INI_SECT_TRANSFORM, sItem, "")
        End If
        LoadSpecificSetting = oMeasurement

    End Function

    ''' <summary>
    ''' Writes the current channel ProgIDs and the CalculateMaximum flag back to the transformation
    ''' file named by msName.
    ''' </summary>
    Public Sub SaveTransform()
        'Description: Save Transformations
        Dim sNativeInfo As String = String.Empty
        Dim sPath As String

        Try
            sPath = AppPath & "\Transformations\" & msName & ".ini"

            ' A file flagged ReadOnly=True is never written by this method, though the in-memory
            ' measurements may already differ from it.
            If CIni.LoadStringBooleanFromIni(sPath, INI_SECT_TRANSFORM, "ReadOnly", False) = True Then Exit Sub

            'Save Specific Measurements
            If (moTransformHeight Is Nothing) Then
                ' A missing measurement is saved as an empty name, which LoadSpecificSetting reads
                ' back as Nothing without showing a warning.
                CIni.SaveStringToIni(sPath, INI_SECT_TRANSFORM, "Height", "")
            Else
                CIni.SaveStringToIni(sPath, INI_SECT_TRANSFORM, "Height", moTransformHeight.ProgID)
            End If

            If (moTransformRadius Is Nothing) Then
                CIni.SaveStringToIni(sPath, INI_SECT_TRANSFORM, "Radius", "")
            Else
                CIni.SaveStringToIni(sPath, INI_SECT_TRANSFORM, "Radius", moTransformRadius.ProgID)
            End If

            If (moTransformBodyColor Is Nothing) Then
                CIni.SaveStringToIni(sPath, INI_SECT_TRANSFORM, "BodyColor", "")
            Else
                CIni.SaveStringToIni(sPath, INI_SECT_TRANSFORM, "BodyColor", moTransformBodyColor.ProgID)
            End If

            If (moTransformRoofColor Is Nothing) Then
                CIni.SaveStringToIni(sPath, INI_SECT_TRANSFORM, "RoofColor", "")
            Else
                CIni.SaveStringToIni(sPath, INI_SECT_TRANSFORM, "RoofColor", moTransformRoofColor.ProgID)
            End If

            CIni.SaveStringBooleanToIni(sPath, INI_SECT_TRANSFORM, "CalculateMaximum", mbCalculateMaxValue)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Zeros the main clock's accumulators: the raw sums and the symbol counts that
    ''' RunTransformClock adds to. The derived *Value fields and their *Old copies are kept, so
    ''' ClockLeading and the Ex methods return the last results until CalculateClockValues runs
    ''' again.
    ''' </summary>
    Public Sub ResetClock()
        Dim sNativeInfo As String = String.Empty
        Try
            mfClockTrend = 0
            mfClockLeading = 0
            mfClockLeadingPositive = 0
            mfClockLeadingNegative = 0
            mnClockNumSymbolsTrend = 0
            mnClockNumSymbolsLeading = 0
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same reset to each keyed clock in mcolClocks. The main clock is not included;
    ''' ResetClock covers it.
    ''' </summary>
    Public Sub ResetClocks()
        Dim sNativeInfo As String = String.Empty
        Try
            Dim i As Integer

            For i = 0 To mcolClocks.Count - 1
                mcolClocks.Values(i).ResetClock()
            Next
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the accumulated sums into bounded clock values for the main clock, then asks each
    ''' keyed clock to do the same with its own sums.
    ''' </summary>
    Public Sub CalculateClockValues()
        Dim sNativeInfo As String = String.Empty
        Dim oLeadingClock As CLeadingIndicator

        Try
            ' The current results become the Old values before recomputing, which gives
            ' ClockTrendEx and the other Ex methods a start point to interpolate from. Two calls
            ' in a row with no new data leave Old equal to the new values.
            mfClockTrendValueOld = mfClockTrendValue
            mfClockLeadingValueOld = mfClockLeadingValue
            mfClockLeadingPositiveValueOld = mfClockLeadingPositiveValue
            mfClockLeadingNegativeValueOld = mfClockLeadingNegativeValue

            CalcClockValues(mfClockLeading, _
                            mfClockTrend, _
                            mnClockNumSymbolsLeading, _
                            mnClockNumSymbolsTrend, _
                            mfClockLeadingPositive, _
                            mfClockLeadingNegative, _
                            mfClockLeadingPositiveValue, _
                            mfClockLeadingNegativeValue, _
                            mfClockTrendValue, _
                            mfClockLeadingValue _
                            )

            For Each oLeadingClock In mcolClocks.Values
                oLeadingClock.CalculateClockValues()
            Next
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Pure conversion from sums and counts to clock values, shared by the main clock and the FL
    ''' group clocks. Inputs are passed ByVal and results come back through the four ByRef
    ''' parameters.
    ''' </summary>
    Public Shared Sub CalcClockValues(ByVal fClockLeading As Single, _
                                      ByVal fClockTrend As Single, _
                                      ByVal nClockNumSymbolsLeading As Integer, _
                                      ByVal nClockNumSymbolsTrend As Integer, _
                                      ByVal fClockLeadingPositive As Single, _
                                      ByVal fClockLeadingNegative As Single, _
                                      ByRef fClockLeadingPositiveValue As Single, _
                                      ByRef fClockLeadingNegativeValue As Single, _
                                      ByRef fClockTrendvalue As Single, _
                                      ByRef fClockLeadingValue As Single _
                                      )
        Dim sNativeInfo As String = String.Empty
        Try
            ' Trend value = sum × 2/3 ÷ trend count, with no clamp. Example: a trend sum of 1.5
            ' from 3 symbols gives 1.5 × 2 / 3 / 3 ≈ 0.333. A zero count gives 0 instead of a
            ' division.
            If (nClockNumSymbolsTrend > 0) Then
                fClockTrendvalue = fClockTrend * 2 / 3 / nClockNumSymbolsTrend
            Else
                fClockTrendvalue = 0
            End If

            ' Leading values need both a nonzero leading count and a nonzero trend count. Each is
            ' sum × 2 ÷ leading count, clamped to [-1, 1]. Example: a leading sum of 0.9 over 3
            ' symbols gives 0.6, and 2.0 over 3 gives 1.33, clamped to 1. The positive and
            ' negative sums are divided by the same leading count, so a negative sum of -0.3 over
            ' 3 symbols gives -0.2.
            If (nClockNumSymbolsLeading > 0) And (nClockNumSymbolsTrend > 0) Then
                fClockLeadingValue = fClockLeading * 2 / nClockNumSymbolsLeading
                fClockLeadingPositiveValue = fClockLeadingPositive * 2 / nClockNumSymbolsLeading
                fClockLeadingNegativeValue = fClockLeadingNegative * 2 / nClockNumSymbolsLeading
                fClockLeadingValue = IIf(fClockLeadingValue > 1, 1, IIf(fClockLeadingValue < -1, -1, fClockLeadingValue))
                fClockLeadingPositiveValue = IIf(fClockLeadingPositiveValue > 1, 1, IIf(fClockLeadingPositiveValue < -1, -1, fClockLeadingPositiveValue))
                fClockLeadingNegativeValue = IIf(fClockLeadingNegativeValue > 1, 1, IIf(fClockLeadingNegativeValue < -1, -1, fClockLeadingNegativeValue))
            Else
                fClockLeadingValue = 0
                fClockLeadingPositiveValue = 0
                fClockLeadingNegativeValue = 0
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one clock per loaded timeframe from the group sums that
    ''' RunTransformClockForFLOnGroups collected, and sends it to the group geometry. It then sets
    ''' the group's composite clock to their average and empties the groups for the next round.
    ''' </summary>
    Public Sub CalculateFLGroupClockValues( _
                           ByVal oGeometry As CGeometry)

        Dim sNativeInfo As String = String.Empty
        Dim fClockLeading As Single
        Dim fClockTrend As Single
        Dim fAvgTrend As Single
        Dim fAvgLeading As Single
        Dim lClockColor As Integer
        Dim oFLGroupClock As FLGroupClock

        Try
            ' mbCalculateFLClock is refreshed by each RunTransformClock call, so this check
            ' reflects the most recent symbol processed.
            If (mbCalculateFLClock = False) Then Exit Sub

            ' The write lock is held for the whole enumeration because
            ' RunTransformClockForFLOnGroups, possibly on another thread, changes moFLGroupClocks
            ' under the same lock. Changing a dictionary during For Each would throw.
            moSyncLock.EnterWriteLock()

            Try
                For Each oFLGroupClock In moFLGroupClocks.Values
                    Dim fFLGroupLeading As Single = oFLGroupClock.fFLGroupLeading
                    Dim fFLGroupTrend As Single = oFLGroupClock.fFLGroupTrend
                    Dim nFLGroupLeadingNum As Integer = oFLGroupClock.nFLGroupLeadingNum
                    Dim nFLGroupTrendNum As Integer = oFLGroupClock.nFLGroupTrendNum
                    ' The positive and negative sums are passed as 0, so only the trend and
                    ' leading outputs matter here. fLeadingValue and fLeadingNegativeValue merely
                    ' receive the positive and negative results.
                    Dim fLeadingPositive As Single = 0
                    Dim fLeadingNegative As Single = 0
                    Dim fLeadingValue As Single = 0
                    Dim fLeadingNegativeValue As Single = 0

                    ' Working from sums gives trend = mean × 2/3 and leading = mean × 2, clamped
                    ' to ±1, which are the scales ScaleClockValueForSymbol applies to single
                    ' symbols. Example: leading readings 0.2 and 0.4 for one period give 0.6 × 2 /
                    ' 2 = 0.6.
                    CalcClockValues(fFLGroupLeading, _
                                    fFLGroupTrend, _
                                    nFLGroupLeadingNum, _
                                    nFLGroupTrendNum, _
                                    fLeadingPositive, _
                                    fLeadingNegative, _
                                    fLeadingValue, _
                                    fLeadingNegativeValue, _
                                    fClockTrend, _
                                    fClockLeading _
                                    )

                    oFLGroupClock.nFLGroupClocklColor = ClockColor(fClockLeading)
                    oGeometry.SetGroupClockDataPC(oFLGroupClock.oPeriod.Periodicity, _
                                                  oFLGroupClock.oPeriod.Compression, _
                                                  fClockLeading, fClockTrend, _
                                                  oFLGroupClock.nFLGroupClocklColor)
                    fAvgLeading += fClockLeading
                    fAvgTrend += fClockTrend
                Next
                ' The average is taken over timeframes, not symbols. Example: two timeframes with
                ' leading 0.6 and -0.2 give a composite leading of 0.2.
                fAvgLeading /= moFLGroupClocks.Count
                fAvgTrend /= moFLGroupClocks.Count
            Finally
                moSyncLock.ExitWriteLock()
            End Try

            lClockColor = ClockColor(fAvgLeading)
            oGeometry.SetCompClockData(fAvgLeading, fAvgTrend, lClockColor)

            ' Clearing starts the next round from empty sums. Without it, the sums and counts from
            ' earlier rounds would keep growing.
            ResetFLGroupClock()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Empties the per-timeframe group sums under the same write lock that guards additions to
    ''' them.
    ''' </summary>
    Private Sub ResetFLGroupClock()

        moSyncLock.EnterWriteLock()
        Try
            moFLGroupClocks.Clear()
        Finally
            moSyncLock.ExitWriteLock()
        End Try

    End Sub

    ''' <summary>
    ''' Applies to a single symbol's readings the scales that CalcClockValues applies to sums: trend
    ''' × 2/3 with no clamp, and leading × 2 clamped to [-1, 1]. Example: trend 0.9 and leading 0.3
    ''' become 0.6 and 0.6, while leading 0.7 becomes 1.4 and is clamped to 1.
    ''' </summary>
    Private Sub ScaleClockValueForSymbol(ByRef fTrend As Single,
                                             ByRef fLeading As Single)

        fTrend = fTrend * 2 / 3
        fLeading = fLeading * 2
        fLeading = IIf(fLeading > 1, 1, IIf(fLeading < -1, -1, fLeading))

    End Sub

    ''' <summary>
    ''' Replaces both multiplier caches with new empty lists rather than clearing them. A
    ''' CalculateMultiplier call still holding an old inner list then sees that the table changed
    ''' and does not write its sum into the new one.
    ''' </summary>
    Public Sub ResetMultiplierData()
        Dim sNativeInfo As String = String.Empty
        Try
            moSyncLock.EnterWriteLock()
            Try
                mcolMultiplier = New SortedList(Of String, SortedList(Of String, Single))
                mcolSumMultiplier = New SortedList(Of String, Single)
            Finally
                moSyncLock.ExitWriteLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Drops the cached levels and sums for one measurement across every timeframe. Keys have the
    ''' form &lt;timeframe prefix&gt;;_&lt;ProgID&gt;, so a suffix match on ";_" + ProgID finds all
    ''' timeframes. The separator keeps a ProgID that only shares an ending, such as Trend versus
    ''' CMeasureTrend, from matching.
    ''' </summary>
    Private Sub ResetMultiplierDataByMeasurement(ByVal oMeasurement As ZenveLor.CMeasurementBase)
        Dim sKey As String
        Dim nIndex As Integer

        sKey = ";_" & oMeasurement.ProgID
        moSyncLock.EnterWriteLock()

        Try
            ' Iterating backward keeps RemoveAt from shifting the indexes that are still to be
            ' visited.
            For nIndex = mcolMultiplier.Count - 1 To 0 Step -1
                If (mcolMultiplier.Keys(nIndex).EndsWith(sKey) = True) Then
                    mcolMultiplier.RemoveAt(nIndex)
                End If
            Next

            For nIndex = mcolSumMultiplier.Count - 1 To 0 Step -1
                If (mcolSumMultiplier.Keys(nIndex).EndsWith(sKey) = True) Then
                    mcolSumMultiplier.RemoveAt(nIndex)
                End If
            Next

        Finally
            moSyncLock.ExitWriteLock()
        End Try
    End Sub

    ''' <summary>
    ''' Adds one symbol's main-timeframe leading and trend readings to the main clock's
    ''' accumulators. The fields are passed ByRef, so RunTransformClock updates them in place. With
    ''' a geometry and the FL flag on, the symbol's own clock data is also written.
    ''' </summary>
    Public Sub TransformClock(ByVal oData As CRTData, ByVal oGeometry As CGeometry)

        Dim sNativeInfo As String = String.Empty
        Try
            RunTransformClock(oData, moTransformClockLeading, moTransformClockTrend, _
                              mnPeriodicity, mnCompression, _
                              mfClockLeading, mfClockTrend, _
                              mfClockLeadingPositive, mfClockLeadingNegative, _
                              mnClockNumSymbolsTrend, mnClockNumSymbolsLeading, oGeometry)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Performs the same accumulation for keyed clock sKey, using that clock's own measurements and
    ''' timeframe; unknown keys are ignored. The clock's properties go to ByRef parameters, and VB
    ''' copies the updated values back through their setters after the call. Nothing is passed as
    ''' geometry, so no per-symbol display or composite averaging happens on this path.
    ''' </summary>
    Public Sub TransformClocks(ByVal sKey As String, ByVal oData As CRTData)
        Dim sNativeInfo As String = String.Empty
        Dim oLeadingClock As CLeadingIndicator

        Try
            If (mcolClocks.ContainsKey(sKey) = False) Then Exit Sub

            oLeadingClock = mcolClocks(sKey)

            With oLeadingClock
                RunTransformClock(oData, .TransformClockLeading, .TransformClockTrend, _
                                  .Periodicity, .Compression, _
                                  .ClockLeading, .ClockTrend, _
                                  .ClockLeadingPositive, .ClockLeadingNegative, _
                                  .ClockNumSymbolTrend, .ClockNumSymbolLeading, Nothing)

            End With
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Measures one symbol for one clock: it adds the nonzero leading and trend readings to the
    ''' ByRef sums and counts, and splits the leading reading into positive and negative sums. In FL
    ''' mode it also feeds the group sums and, when a geometry is given, writes per-timeframe and
    ''' composite clock data for the symbol.
    ''' </summary>
    Private Sub RunTransformClock(ByVal oData As CRTData, _
                                  ByVal oTransformClockLeading As ZenveLor.CMeasurementBase, _
                                  ByVal oTransformTrend As ZenveLor.CMeasurementBase, _
                                  ByVal nPeriod As enuPeriodicity, _
                                  ByVal nCompression As Int16, _
                                  ByRef fClockLeading As Single, _
                                  ByRef fClockTrend As Single, _
                                  ByRef fClockLeadingPositive As Single, _
                                  ByRef fClockLeadingNegative As Single, _
                                  ByRef nClockNumSymbolsTrend As Integer, _
                                  ByRef nClockNumSymbolsLeading As Integer, _
                                  ByVal oGeometry As CGeometry)

        Dim fLeading As Single, bDataLoadDone As Boolean
        Dim fTrend As Single
        Dim fAvgTrend As Single
        Dim fAvgLeading As Single

        ' Nothing is accumulated until the data server reports this periodicity and compression as
        ' loaded.
        bDataLoadDone = goDataServer.PCLoadedEx(nPeriod, nCompression)

        If (bDataLoadDone = False) Then Exit Sub

        fLeading = 0
        fTrend = 0

        ' Composite symbols add to no clock.
        If (oData.SymbolType = enuSymbolType.enuSymbolTypeComposite) Then
            Exit Sub
        End If

        bDataLoadDone = goDataServer.PCLoadedEx(nPeriod, nCompression)

        If (bDataLoadDone = False) Then Exit Sub

        ' Zero readings are not counted, and that includes the 0 that CalculateLeading returns
        ' when it cannot measure. They add nothing to the sum and do not raise the symbol count.
        ' Example: readings 0.4, 0 and -0.2 give sum 0.2 over 2 symbols, positive sum 0.4 and
        ' negative sum -0.2.
        fLeading = CalculateLeading(oTransformClockLeading, nPeriod, nCompression, oData)

        If (fLeading <> 0) Then
            fClockLeading = fClockLeading + fLeading
            If (fLeading > 0) Then
                fClockLeadingPositive = fClockLeadingPositive + fLeading
            Else
                fClockLeadingNegative = fClockLeadingNegative + fLeading
            End If
            nClockNumSymbolsLeading = nClockNumSymbolsLeading + 1
        End If

        fTrend = CalculateTrend(oTransformTrend, nPeriod, nCompression, oData)
        If (fTrend <> 0) Then
            fClockTrend = fClockTrend + fTrend
            nClockNumSymbolsTrend = nClockNumSymbolsTrend + 1
        End If

        ' The FL path follows whether the global leading-indicator column is present. The flag is
        ' stored so CalculateFLGroupClockValues can skip its work when the column is absent.
        mbCalculateFLClock = goGlobals.LeadingIndicatorColumnPresent

        If (mbCalculateFLClock = False) Then Exit Sub

        ' The group sums receive the raw, unscaled readings; CalcClockValues scales them later.
        RunTransformClockForFLOnGroups(fLeading, fTrend, New CPeriod(nPeriod, nCompression))

        If (oGeometry IsNot Nothing) Then
            'Setting the clock value for the Symbol
            ScaleClockValueForSymbol(fTrend, fLeading)
            ' The averages start from 0 and first collect the main timeframe's scaled values.
            ' RunTransformClockForFL then adds those of the other loaded timeframes through its
            ' ByRef parameters.
            fAvgLeading += fLeading
            fAvgTrend += fTrend

            Dim lClockColor As Integer = ClockColor(fLeading)
            oGeometry.SetClockDataPC(nPeriod, nCompression, fLeading, fTrend, lClockColor)

            'Setting the values for the Composite (in FL mode)
            Call RunTransformClockForFL(oData, oTransformClockLeading, oTransformTrend, _
                                        oGeometry, fAvgLeading, fAvgTrend)

            ' The divisor is the number of timeframes GetPCLoad returns, including the main one.
            ' Timeframes that RunTransformClockForFL skipped still count. Example: three
            ' timeframes with scaled leading 0.6, 1 and -0.4 give a composite leading of 0.4.
            fAvgLeading /= (oData.GetPCLoad.Length)
            fAvgTrend /= (oData.GetPCLoad.Length)
            lClockColor = ClockColor(fAvgLeading)
            oGeometry.SetCompClockData(fAvgLeading, fAvgTrend, lClockColor)

        End If


    End Sub

    ''' <summary>
    ''' Adds one symbol's raw readings to the sums for one timeframe. Zero readings are neither
    ''' added nor counted, which matches RunTransformClock.
    ''' </summary>
    Private Sub RunTransformClockForFLOnGroups( _
                           ByVal fLeading As Single, _
                           ByVal fTrend As Single, _
                           ByVal oPeriod As CPeriod)
        ' A fresh entry is prepared first, and it is replaced by the stored one if this timeframe
        ' already has a group.
        Dim oFLGroupClock As New FLGroupClock

        moSyncLock.EnterWriteLock()

        Try
            ' Matching depends on how CPeriod compares, because RunTransformClock passes a newly
            ' built CPeriod on each call.
            If (moFLGroupClocks.ContainsKey(oPeriod)) Then
                oFLGroupClock = moFLGroupClocks(oPeriod)
            End If
            If (fLeading <> 0) Then
                oFLGroupClock.fFLGroupLeading += fLeading
                oFLGroupClock.nFLGroupLeadingNum += 1
            End If
            If (fTrend <> 0) Then
                oFLGroupClock.fFLGroupTrend += fTrend
                oFLGroupClock.nFLGroupTrendNum += 1
            End If

            oFLGroupClock.oPeriod = oPeriod

            ' Writing the entry back keeps the updated sums in the dictionary even when the value
            ' read out was a copy.
            If (moFLGroupClocks.ContainsKey(oPeriod) = False) Then
                moFLGroupClocks.Add(oPeriod, oFLGroupClock)
            Else
                moFLGroupClocks(oPeriod) = oFLGroupClock
            End If
        Finally
            moSyncLock.ExitWriteLock()
        End Try


    End Sub

    ''' <summary>
    ''' Measures the symbol for each loaded timeframe other than the main one. It feeds those
    ''' readings to the group sums, shows each timeframe's scaled clock on the symbol's geometry,
    ''' and adds them to the caller's averages.
    ''' </summary>
    Private Sub RunTransformClockForFL(ByVal oData As CRTData, _
                       ByVal oTransformClockLeading As ZenveLor.CMeasurementBase, _
                       ByVal oTransformTrend As ZenveLor.CMeasurementBase, _
                       ByVal oGeometry As CGeometry, _
                       ByRef fAvgLeading As Single, _
                       ByRef fAvgTrend As Single)
        Dim oPeriods() As CPeriod

        oPeriods = oData.GetPCLoad

        If (oPeriods IsNot Nothing) Then
            If (oGeometry Is Nothing) Then Exit Sub

            For i As Integer = 0 To oPeriods.Length - 1
                ' The main timeframe is skipped because RunTransformClock has already measured and
                ' displayed it.
                If ((oPeriods(i).Periodicity <> mnPeriodicity) OrElse _
                    (oPeriods(i).Compression <> mnCompression)) Then
                    Dim fLeading As Single
                    Dim fTrend As Single
                    Dim lClockColor As Integer
                    Dim bDataLoadDone As Boolean

                    If (oData.SymbolType = enuSymbolType.enuSymbolTypeComposite) Then
                        Continue For
                    End If

                    bDataLoadDone = goDataServer.PCLoadedEx(oPeriods(i).Periodicity, oPeriods(i).Compression)

                    If (bDataLoadDone = False) Then
                        Continue For
                    End If

                    ' Unlike in RunTransformClock, zero readings still reach the group call, which
                    ' ignores them. They also still add 0 to the averages while counting in the
                    ' caller's divisor.
                    fLeading = CalculateLeading(oTransformClockLeading, _
                                                oPeriods(i).Periodicity, oPeriods(i).Compression, oData)
                    fTrend = CalculateTrend(oTransformTrend, oPeriods(i).Periodicity, oPeriods(i).Compression, oData)
                    RunTransformClockForFLOnGroups(fLeading, fTrend, oPeriods(i))

                    ScaleClockValueForSymbol(fTrend, fLeading)
                    fAvgLeading += fLeading
                    fAvgTrend += fTrend

                    lClockColor = ClockColor(fLeading)
                    oGeometry.SetClockDataPC(oPeriods(i).Periodicity, oPeriods(i).Compression, fLeading, fTrend, lClockColor)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Queues one group for background transformation. It passes the group's own data and geometry,
    ''' plus collections holding the members' data and geometries.
    ''' </summary>
    Public Sub TransformAsync(ByVal oGroupData As CRTData, _
                              ByVal oGroupGeometry As CGeometry, _
                              ByVal colData As ZenveLor.INSCollection, _
                              ByVal colGeometry As ZenveLor.INSCollection, _
                              ByVal bTranformClock As Boolean)

        Dim sNativeInfo As String = String.Empty
        Try
            Dim oHandle As New ManualResetEvent(False)
            ' The order of this array is the contract with TransformThread, which unpacks it by
            ' index, so the two must change together.
            Dim aoParams() As Object = New Object() {oHandle, _
                                                     oGroupData, oGroupGeometry, _
                                                      colData, colGeometry, bTranformClock}
            ' Only one queued or running job is allowed per group symbol. A second request for the
            ' same symbol is dropped until the worker's Finally removes the symbol, and the event
            ' created above is closed without use.
            SyncLock mcolQueuedTransforms
                If (mcolQueuedTransforms.Contains(oGroupData.Symbol)) Then
                    oHandle.Close()
                    Exit Sub
                Else
                    mcolQueuedTransforms.Add(oGroupData.Symbol)
                End If
            End SyncLock

            'Queue the work to a different thread
            ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf TransformThread), _
                                         CObj(aoParams))
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Worker run on a thread-pool thread. It transforms every member that is not disposed, then
    ''' the group itself, and always releases the group's queue slot and the event.
    ''' </summary>
    Private Sub TransformThread(ByVal aoParams As Object)
        Dim aoArgs() As Object
        Dim bTranformClock As Boolean

        aoArgs = CType(aoParams, Object())
        Dim oHandle As ManualResetEvent = aoArgs(0)
        Dim oGroupData As CRTData = aoArgs(1)
        Dim oGroupGeometry As CGeometry = aoArgs(2)
        Dim colData As ZenveLor.INSCollection = aoArgs(3)
        Dim colGeometry As ZenveLor.INSCollection = aoArgs(4)
        bTranformClock = CType(aoArgs(5), Boolean)

        Try
            ' Each member first gets its geometry from Transform and then has its readings added
            ' to the main clock by TransformClock.
            For Each oData As CRTData In colData.Values
                If oData.IsDisposed Then Continue For
                ' The member geometry is looked up in colGeometry by the
                ' Symbol;Country;Exchange;Type key that Key builds.
                Dim sKey As String = KeyRTData(oData)

                'Setting Individual Geometries
                Dim oGeometry As CGeometry = colGeometry(sKey)
                Transform(oData, oGeometry)
                TransformClock(oData, oGeometry)
            Next

            'Setting Group Geometry
            If (Not oGroupData.IsDisposed) Then
                ' The group comes after all members, so its FL group clocks are built from the
                ' sums the members have just added.
                Transform(oGroupData, oGroupGeometry)
                CalculateFLGroupClockValues(oGroupGeometry)
            End If
        Catch ex As Exception
            ' Every exception is logged here, without the native filter used elsewhere, so nothing
            ' escapes to the thread pool.
            LogException(ex, False)
        Finally
            'Wrap the queue operation in a tread safe block
            SyncLock mcolQueuedTransforms
                ' Removing the symbol lets TransformAsync accept this group again. It runs even
                ' after an exception.
                If (mcolQueuedTransforms.Contains(oGroupData.Symbol)) Then
                    mcolQueuedTransforms.Remove(oGroupData.Symbol)
                End If
            End SyncLock

            oHandle.Set()
            oHandle.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Sets a symbol's height, trail height, radius and body and roof colors on its geometry,
    ''' measured on the main timeframe's bar chosen by GetDPRecord.
    ''' </summary>
    Public Sub Transform(ByVal oData As CRTData, ByVal oGeometry As CGeometry)
        'Inputs: RT data.
        'outputs: Height, radius, color and saturation.
        Dim sNativeInfo As String = String.Empty
        Dim oDP As COTDPBase
        Dim bDataLoadDone As Boolean
        Dim bRecentBar As Boolean
        Dim nRec As Integer
        Dim nHeight As Integer
        Dim nTrailHeight As Integer
        Dim nRadius As Byte
        Dim nBodyColor As Byte
        Dim nRoofColor As Byte

        Try
            If (oData Is Nothing) Then Exit Sub
            ' Nothing is changed while the main timeframe is not loaded.
            If (goDataServer.PCLoadedEx(mnPeriodicity, mnCompression) = False) Then Exit Sub

            oDP = oData.DPObject(mnPeriodicity, mnCompression)

            nRec = GetDPRecord(oDP, bRecentBar)

            ' Time-based and tick periodicities check the load state of the same timeframe. Other
            ' periodicities are built on a base timeframe, so the base's load state is used.
            If (CPeriod.IsTimeBased(mnPeriodicity) = True) OrElse (mnPeriodicity = enuPeriodicity.enuPeriodTicks) Then
                bDataLoadDone = oData.DataLoadDonePC(mnPeriodicity, mnCompression)
            Else
                Dim oPeriod As IPeriod
                oPeriod = goDataServer.Period(mnPeriodicity, mnCompression)
                bDataLoadDone = oData.DataLoadDonePC(oPeriod.BasePeriodicity, oPeriod.BaseCompression)
            End If
            ' A missing or stale bar gets fixed values instead of measurements: height 0, radius
            ' 10, median color 128, and nTrailHeight left at 0.
            If (bRecentBar = True) AndAlso (nRec >= 0) Then

                nHeight = CalculateHeight(oDP, bDataLoadDone, nRec, oData, nTrailHeight)
                nRadius = CalculateRadius(oDP, bDataLoadDone, nRec, oData)
                nBodyColor = CalculateBodyColor(oDP, bDataLoadDone, nRec, oData)
                nRoofColor = CalculateRoofColor(oDP, bDataLoadDone, nRec, oData)

            Else
                nHeight = 0
                nRadius = 10
                nBodyColor = 128
                nRoofColor = 128
            End If

            ' Integer division by 8 followed by × 8 rounds colors down to multiples of 8. Example:
            ' 158 becomes 19 and then 152, and 255 becomes 248.
            nBodyColor = nBodyColor \ 8
            nRoofColor = nRoofColor \ 8
            oGeometry.SetGeometryData(nHeight, nTrailHeight, nRadius, nBodyColor * 8, nRoofColor * 8, bDataLoadDone)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a normalization factor shared by all symbols for one measurement and timeframe: the
    ''' number of cached per-symbol levels divided by the sum of the lowest nine-tenths of them. A
    ''' symbol's level is cached once its data finish loading. Before that, a provisional level
    ''' under a TempCalculation_ key is stored once the series has at least 300 records, and the
    ''' final level replaces it later. A sum of 0 yields a factor of 1.
    ''' </summary>
    Private Function CalculateMultiplier(ByVal oMeasurement As ZenveLor.CMeasurementBase, _
                                         ByVal oDP As COTDPBase, _
                                         ByVal bDataLoadDone As Boolean _
                                         ) As Single
        Dim fMultiplier As Single
        Dim values1() As Single
        Dim bCalculateMultiplier As Boolean
        Dim colMaxHeight As SortedList(Of String, Single)
        Dim fSumHace As Single
        Dim sKey0 As String
        Dim sKey1 As String
        Dim sTempkey As String

        ' Example: ProgID CMeasureTrend gives <prefix>;_CMeasureTrend, where <prefix> comes from
        ' CPeriod.FieldPrefix for the series' timeframe. ResetMultiplierDataByMeasurement relies
        ' on this ";_" form.
        sKey0 = CPeriod.FieldPrefix(oDP.Periodicity, oDP.Compression) &
                        ";_" & oMeasurement.ProgID

        ' The outer lock is held only long enough to find or create this key's inner list and read
        ' its last sum. The per-symbol work below locks the inner list instead, so other
        ' measurements and timeframes are not blocked.
        moSyncLock.EnterWriteLock()
        Try
            If (mcolMultiplier.ContainsKey(sKey0) = False) Then
                mcolMultiplier.Add(sKey0, New SortedList(Of String, Single))
            End If
            colMaxHeight = mcolMultiplier(sKey0)

            If (mcolSumMultiplier.ContainsKey(sKey0) = False) Then
                mcolSumMultiplier.Add(sKey0, 0)
            End If
            fSumHace = mcolSumMultiplier(sKey0)
        Finally
            moSyncLock.ExitWriteLock()
        End Try

        sKey1 = CProcessUtils.Key(oDP.Symbol, oDP.Country, oDP.Exchange, oDP.SymbolType)
        sTempkey = "TempCalculation_" & sKey1

        SyncLock colMaxHeight
            ' A level is computed for a loaded symbol with no final entry, or for an unloaded
            ' symbol with no provisional entry and at least 300 records. Otherwise the cached sum
            ' is reused.
            If (bDataLoadDone AndAlso colMaxHeight.ContainsKey(sKey1) = False) _
            OrElse (bDataLoadDone = False AndAlso colMaxHeight.ContainsKey(sTempkey) = False AndAlso oDP.NumRec >= 300) Then
                bCalculateMultiplier = True
            Else
                bCalculateMultiplier = False
            End If

            ' The argument 2 makes the level |mean| + 2 × standard deviation. If the calculation
            ' fails, nothing is cached and the sum read earlier is used.
            If bCalculateMultiplier AndAlso CalculateAvgHighLevel(oMeasurement, oDP, 2, fMultiplier) Then
                If bDataLoadDone Then
                    ' Once the data are loaded, the provisional entry is dropped so the symbol is
                    ' counted only once.
                    If colMaxHeight.ContainsKey(sTempkey) Then colMaxHeight.Remove(sTempkey)
                    colMaxHeight.Add(sKey1, fMultiplier)
                Else
                    colMaxHeight.Add(sTempkey, fMultiplier)
                End If
                fSumHace = 0
                ' The largest tenth of the levels, by integer division of the count, is left out
                ' of the sum. Example: 25 sorted levels drop 25 \ 10 = 2 values and sum the lowest
                ' 23. With fewer than 10 levels, nothing is dropped.
                ReDim values1(colMaxHeight.Count - 1)

                colMaxHeight.Values.CopyTo(values1, 0)
                Array.Sort(values1)

                For x As Integer = 0 To values1.Length - 1 - values1.Length \ 10
                    fSumHace += values1(x)
                Next

                moSyncLock.EnterWriteLock()
                Try
                    ' The sum is written back only if this inner list is still the table's current
                    ' one. ResetMultiplierData or ResetMultiplierDataByMeasurement may have
                    ' replaced or removed it in the meantime.
                    If (mcolMultiplier.ContainsKey(sKey0) AndAlso mcolMultiplier(sKey0) Is colMaxHeight) Then
                        mcolSumMultiplier(sKey0) = fSumHace
                    End If
                Finally
                    moSyncLock.ExitWriteLock()
                End Try
            End If

            ' The count still includes the dropped top values. Example: 25 levels whose lowest 23
            ' sum to 11.5 give 25 / 11.5 ≈ 2.17, and a single symbol with level 0.5 gives 1 / 0.5
            ' = 2.
            If fSumHace <> 0 Then
                CalculateMultiplier = colMaxHeight.Count / fSumHace
            Else
                CalculateMultiplier = 1
            End If
        End SyncLock
    End Function


    ''' <summary>
    ''' Computes one level for a symbol's whole series. The moving average and standard deviation
    ''' both use a period equal to the series length, so their last elements cover the entire
    ''' series. Example: mean -0.1, deviation 0.2 and multiplier 2 give 0.1 + 0.4 = 0.5. It returns
    ''' False and leaves flevel unchanged when the measurement yields no values or either indicator
    ''' call fails; a NaN level becomes 0.
    ''' </summary>
    Private Function CalculateAvgHighLevel(ByVal oMeasure As CMeasurementBase,
                                     ByVal oDP As COTDPBase,
                                     ByVal fStdDevMultiplier As Single,
                                     ByRef flevel As Single) As Boolean

        Dim values1() As Single
        Dim values2() As Single
        Dim values3() As Single
        Dim nSize As Integer

        If oMeasure.TransformAll(oDP, goIndiLib, values3) = False Then
            Exit Function
        End If


        If values3 Is Nothing OrElse values3.Length <= 0 Then
            Exit Function
        End If

        nSize = values3.Length

        If goIndiLib.indSimpleMovAvg(0, nSize, values3, nSize, values1) = False Then
            Exit Function
        End If

        If goIndiLib.indStdDev(0, nSize, values3, nSize, values2) = False Then
            Exit Function
        End If

        flevel = Math.Abs(values1(nSize - 1)) + fStdDevMultiplier * values2(nSize - 1)
        If Single.IsNaN(flevel) Then
            flevel = 0
        End If

        Return True
    End Function


    ''' <summary>
    ''' Without a height measurement the height is the constant 10, and nTrailHeight keeps the 0 set
    ''' by Transform.
    ''' </summary>
    Private Function CalculateHeight(ByVal oDP As COTDPBase, _
                                     ByVal bDataLoadDone As Boolean, _
                                     ByVal nRec As Integer, _
                                     ByVal oRTData As CRTData, _
                                     ByRef nTrailHeight As Integer) As Integer
        Dim fTrailMeasure As Single
        Dim fDataMeasure As Single
        Dim fMultiplier As Single
        Dim dLastTick As Date

        If (moTransformHeight Is Nothing) Then
            CalculateHeight = 10
            Exit Function
        End If

        dLastTick = CalculateLastTradeTick(oRTData)

        ' Of the four channels, only height passes mbCalculateMaxValue to its measurement.
        If moTransformHeight.Transform(oDP, goIndiLib, nRec, mbCalculateMaxValue, dLastTick, fDataMeasure, fTrailMeasure) Then
            ' The user's mfHeightMultiplier stacks on top of the shared normalization factor.
            fMultiplier = mfHeightMultiplier * CalculateMultiplier(moTransformHeight, oDP, bDataLoadDone)

            fDataMeasure *= fMultiplier
            fTrailMeasure *= fMultiplier
            ' Height is 255 × the scaled measurement and is not limited to ±255; only ScaleValue's
            ' ±32000 stop applies. The trail height is clamped to [-255, 255]. Example: a measure
            ' of 0.4 and a combined multiplier of 1.5 give 0.6 × 255 = 153.
            CalculateHeight = ScaleValue(0, 255, fDataMeasure, False, -255, 255)
            nTrailHeight = ScaleValue(0, 255, fTrailMeasure, True, -255, 255)
        Else
            CalculateHeight = 0
            nTrailHeight = 0
        End If

    End Function

    ''' <summary>
    ''' Without a radius measurement the radius is mnMAXRADIUS. A failed measurement gives the
    ''' minimum of 4.
    ''' </summary>
    Private Function CalculateRadius(ByVal oDP As COTDPBase, _
                                     ByVal bDataLoadDone As Boolean, _
                                     ByVal nRec As Integer, _
                                     ByVal oData As CRTData) As Byte
        Dim fMeasure As Single
        Dim fTrailMeasure As Single
        Dim fMultiplier As Single
        Dim dLastTick As Date

        If (moTransformRadius Is Nothing) Then
            CalculateRadius = mnMAXRADIUS
            Exit Function
        End If

        dLastTick = CalculateLastTradeTick(oData)

        If moTransformRadius.Transform(oDP, goIndiLib, nRec, False, dLastTick, fMeasure, fTrailMeasure) Then
            fMultiplier = mfRadiusMultiplier * CalculateMultiplier(moTransformRadius, oDP, bDataLoadDone)

            fMeasure = fMeasure * fMultiplier
            ' The radius uses the magnitude of the measurement: 4 + (MaxRadius − 4) × |measure|,
            ' clamped to [4, MaxRadius]. Example: MaxRadius 40 and a measure of -0.5 give 4 + 36 ×
            ' 0.5 = 22, while a measure of 2 gives 76, clamped to 40.
            CalculateRadius = ScaleValue(4, MaxRadius - 4, Math.Abs(fMeasure), True, 4, MaxRadius)
        Else
            CalculateRadius = 4
        End If
    End Function

    ''' <summary>
    ''' Maps a signed value to a color byte around the median 128, with a swing of 0.6 × the body or
    ''' roof saturation, clamped to [0, 255]. Example: saturation 100 and value 0.5 give 128 + 60 ×
    ''' 0.5 = 158, value -1 gives 68, and value 3 gives 308, clamped to 255.
    ''' </summary>
    Public Function Float2ColorByte(ByVal bBody As Boolean, ByVal fValue As Single) As Byte
        Dim sNativeInfo As String = String.Empty
        Try
            ' value(-1 to 1)

            If (bBody = True) Then
                Float2ColorByte = ScaleValue(128, 0.6F * mnBodySaturation, fValue, True, 0, 255)
            Else
                Float2ColorByte = ScaleValue(128, 0.6F * mnRoofSaturation, fValue, True, 0, 255)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Re-expresses a color byte made under an older saturation using the current one. It undoes
    ''' Float2ColorByte with nOldSaturation, then reapplies it with the current body or roof
    ''' saturation. Example: byte 158 made with saturation 100 gives (158 − 128) / 60 = 0.5, which
    ''' becomes 128 + 30 × 0.5 = 143 with a current body saturation of 50.
    ''' </summary>
    Public Function AdjustSaturation(ByVal bBody As Boolean, ByVal byColor As Byte, ByVal nOldSaturation As Integer) As Byte
        Dim sNativeInfo As String = String.Empty
        Dim fValue As Single   'Normailized value between -1 and 1

        Try
            ' An old saturation of 0 would make the division below meaningless, so 0 is returned
            ' before it.
            If (nOldSaturation = 0) Then
                AdjustSaturation = 0
                Exit Function
            End If

            fValue = (byColor - 128.0F) / (nOldSaturation * 0.6F)

            ' value(-1 to 1)
            If (bBody = True) Then
                AdjustSaturation = ScaleValue(128, 0.6F * mnBodySaturation, fValue, True, 0, 255)
            Else
                AdjustSaturation = ScaleValue(128, 0.6F * mnRoofSaturation, fValue, True, 0, 255)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' With no body measurement, or a failed one, the result is the median byte 128. Otherwise the
    ''' measure is scaled by the user body multiplier and the shared factor, then mapped through
    ''' Float2ColorByte with the body saturation.
    ''' </summary>
    Private Function CalculateBodyColor(ByVal oDP As COTDPBase, _
                                        ByVal bDataLoadDone As Boolean, _
                                        ByVal nRec As Integer, _
                                        ByVal oData As CRTData) As Byte
        Dim fMeasure As Single
        Dim fTrailMeasure As Single
        Dim fMultiplier As Single
        Dim dLastTick As Date

        If (moTransformBodyColor Is Nothing) Then
            CalculateBodyColor = 128
            Exit Function
        End If

        dLastTick = CalculateLastTradeTick(oData)

        If moTransformBodyColor.Transform(oDP, goIndiLib, nRec, False, dLastTick, fMeasure, fTrailMeasure) Then
            fMultiplier = mfBodyColorMultiplier * CalculateMultiplier(moTransformBodyColor, oDP, bDataLoadDone)

            fMeasure *= fMultiplier

            CalculateBodyColor = Float2ColorByte(True, fMeasure)
        Else
            CalculateBodyColor = 128
        End If
    End Function

    ''' <summary>
    ''' Same as CalculateBodyColor, but with the roof measurement, the roof multiplier and the roof
    ''' saturation.
    ''' </summary>
    Private Function CalculateRoofColor(ByVal oDP As COTDPBase, _
                                        ByVal bDataLoadDone As Boolean, _
                                        ByVal nRec As Integer, _
                                        ByVal oData As CRTData) As Byte
        Dim fMeasure As Single
        Dim fTrailMeasure As Single
        Dim fMultiplier As Single
        Dim dLastTick As Date

        If (moTransformRoofColor Is Nothing) Then
            CalculateRoofColor = 128
            Exit Function
        End If

        dLastTick = CalculateLastTradeTick(oData)

        If moTransformRoofColor.Transform(oDP, goIndiLib, nRec, False, dLastTick, fMeasure, fTrailMeasure) Then
            fMultiplier = mfRoofColorMultiplier * CalculateMultiplier(moTransformRoofColor, oDP, bDataLoadDone)

            fMeasure *= fMultiplier
            CalculateRoofColor = Float2ColorByte(False, fMeasure)
        Else
            CalculateRoofColor = 128
        End If


    End Function

    ''' <summary>
    ''' Returns 0, the function's default, when there is no measurement, no recent bar, a failed
    ''' Transform or a NaN, and RunTransformClock does not count a 0. Otherwise the reading is
    ''' doubled and clamped to [-1, 1] with no normalization factor. Example: 0.3 gives 0.6, and 0.8
    ''' gives 1.
    ''' </summary>
    Private Function CalculateTrend(ByVal oMeasureTrend As ZenveLor.CMeasurementBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Int16, ByVal oData As CRTData) As Single
        Dim fTrailTrend As Single
        Dim fDataTrend As Single
        Dim oDP As COTDPBase
        Dim nRec As Integer
        Dim dLastTick As Date
        Dim bRecentBar As Boolean

        If (oMeasureTrend Is Nothing) Then Exit Function

        oDP = oData.DPObject(nPeriodicity, nCompression)

        nRec = GetDPRecord(oDP, bRecentBar)

        If (bRecentBar = False) Or (nRec < 0) Then Exit Function

        dLastTick = CalculateLastTradeTick(oData)

        If oMeasureTrend.Transform(oDP, goIndiLib, nRec, False, dLastTick, fDataTrend, fTrailTrend) Then
            If (Single.IsNaN(fDataTrend)) Then Exit Function

            fDataTrend = fDataTrend * 2
            fDataTrend = IIf(fDataTrend > 1, 1, IIf(fDataTrend < -1, -1, fDataTrend))
            CalculateTrend = fDataTrend
        End If
    End Function

    ''' <summary>
    ''' Returns 0 for a missing measurement, an unknown timeframe, data that are not loaded, no
    ''' recent bar, a failed Transform or a NaN.
    ''' </summary>
    Private Function CalculateLeading(ByVal oMeasureLeading As ZenveLor.CMeasurementBase, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Int16, ByVal oData As CRTData) As Single
        Dim fDataLeading As Single
        Dim fTrailLeading As Single
        Dim nRec As Integer
        Dim bDataLoadDone As Boolean
        Dim fMultiplier As Single
        Dim oDP As COTDPBase
        Dim dLastTick As Date
        Dim bRecentBar As Boolean

        If (oMeasureLeading Is Nothing) Then Exit Function

        If (CPeriod.IsTimeBased(nPeriodicity) = True) OrElse (nPeriodicity = enuPeriodicity.enuPeriodTicks) Then
            bDataLoadDone = oData.DataLoadDonePC(nPeriodicity, nCompression)
        Else
            Dim oPeriod As IPeriod
            oPeriod = goDataServer.Period(nPeriodicity, nCompression)
            If (oPeriod Is Nothing) Then Exit Function
            bDataLoadDone = oData.DataLoadDonePC(oPeriod.BasePeriodicity, oPeriod.BaseCompression)
        End If
        ' Data that are not loaded still go ahead in lab mode or when the offset date is enabled;
        ' otherwise no reading is taken.
        If bDataLoadDone = False And goGlobals.LabModeBegin = False And OffsetEnabled = False Then Exit Function

        oDP = oData.DPObject(nPeriodicity, nCompression)

        nRec = GetDPRecord(oDP, bRecentBar)

        If (bRecentBar = False) Or (nRec < 0) Then Exit Function

        dLastTick = CalculateLastTradeTick(oData)

        ' The first output slot, which the other Calculate functions treat as the data value,
        ' lands here in fTrailLeading, and that is the value used.
        If oMeasureLeading.Transform(oDP, goIndiLib, nRec, False, dLastTick, fTrailLeading, fDataLeading) Then
            If (Single.IsNaN(fTrailLeading)) Then Exit Function

            ' bDataLoadDone is passed as True whatever the check above found, so the level is
            ' cached under the symbol's final key on first use. Example: a reading of 0.3 gives
            ' 0.6 with factor 2, and 1.2 clamped to 1 with factor 4.
            fMultiplier = CalculateMultiplier(oMeasureLeading, oDP, True)

            fTrailLeading *= fMultiplier
            fTrailLeading = IIf(fTrailLeading > 1, 1, IIf(fTrailLeading < -1, -1, fTrailLeading))
            CalculateLeading = fTrailLeading
        End If
    End Function

    ''' <summary>
    ''' Returns the bar index to measure and, through bRecentBar, whether that bar may be used.
    ''' </summary>
    Private Function GetDPRecord(ByVal oDP As IOTDP, ByRef bRecentBar As Boolean) As Integer
        Dim dLastRec As Date

        bRecentBar = True

        ' With an offset date, the record is found by that date, or by close date for periods that
        ' are not time based, and bRecentBar stays True whatever the bar's age. The cast to
        ' CNSDPBase provides these lookups.
        If mbOffsetEnabled Then
            Dim oTNSDP As ZenveLor.CNSDPBase = oDP
            If Not oTNSDP.Period.TimeBased Then
                GetDPRecord = oTNSDP.FindRecordByCloseDate(mdOffsetDate)
            Else
                GetDPRecord = oTNSDP.FindRecordByDate(mdOffsetDate)
            End If


        Else
            ' Without an offset the last bar is used. Minute and daily bars count as recent when
            ' newer than 7 days and weekly bars when newer than 60 days; other periodicities pass
            ' regardless of age. Example: a daily series whose last bar is 10 days old is stale,
            ' so Transform draws its fixed defaults. An empty series returns -1 with bRecentBar
            ' False.
            GetDPRecord = oDP.NumRec - 1

            If (oDP.NumRec <= 0) Then
                bRecentBar = False
            ElseIf (oDP.Periodicity = enuPeriodicity.enuPeriodMinutes) Or (oDP.Periodicity = enuPeriodicity.enuPeriodDaily) Then
                dLastRec = oDP.Date(oDP.NumRec - 1)
                bRecentBar = dLastRec > Now().AddDays(-7)
            ElseIf (oDP.Periodicity = enuPeriodicity.enuPeriodWeekly) Then
                dLastRec = oDP.Date(oDP.NumRec - 1)
                bRecentBar = dLastRec > Now().AddDays(-60)
            End If
        End If

    End Function

    ''' <summary>
    ''' Computes fOffset + fMultiplier × fData, clamps to [fMin, fMax] when asked, then to ±32000,
    ''' and rounds with CInt, which sends halves to the even neighbor: 152.5 gives 152 and 153.5
    ''' gives 154. A NaN or infinite input makes the result fOffset, clamped the same way.
    ''' </summary>
    Private Function ScaleValue(ByVal fOffset As Single, _
                                ByVal fMultiplier As Single, _
                                ByVal fData As Single, _
                                ByVal bLimitValues As Boolean, _
                                ByVal fMin As Single, _
                                ByVal fMax As Single) As Integer
        Dim fValue As Single

        'NaN and Infinity Safety Net
        If Single.IsNaN(fData) OrElse Single.IsInfinity(fData) Then fData = 0

        fValue = fOffset + (fMultiplier * fData)
        If (bLimitValues = True) Then
            If (fValue < fMin) Then fValue = fMin
            If (fValue > fMax) Then fValue = fMax
        End If

        ' The ±32000 stop applies even when bLimitValues is False, and it is the only bound on
        ' unlimited heights.
        If (fValue > 32000) Then
            fValue = 32000
        ElseIf (fValue < -32000) Then
            fValue = -32000
        End If

        ScaleValue = CInt(fValue)
    End Function

    ''' <summary>
    ''' Blends a color byte into RGB components. 128 gives the median color; higher bytes move
    ''' linearly toward the up color and lower bytes toward the down color. With bHighLight set, the
    ''' highlight color is returned as it is.
    ''' </summary>
    Public Sub TranslateToColor(ByVal nValue As Byte, _
                                ByVal bHighLight As Boolean, _
                                ByRef nColorR As Byte, _
                                ByRef nColorG As Byte, _
                                ByRef nColorB As Byte)
        Dim sNativeInfo As String = String.Empty
        Dim fValue As Single   'Normailized value between -1 and 1

        Try
            If (bHighLight = True) Then
                nColorR = mnHighlightColorR
                nColorG = mnHighlightColorG
                nColorB = mnHighlightColorB
                Exit Sub
            End If

            ' Example: 192 gives (192 − 128) / 128 = 0.5, so with median red 100 and up red 200
            ' the red result is 100 + 100 × 0.5 = 150.
            fValue = (nValue - 128.0F) / 128.0F

            If (fValue < -1) Then fValue = -1
            If (fValue > 1) Then fValue = 1

            If (fValue > 0) Then
                nColorR = mnMedianColorR + (CInt(mnUpColorR) - mnMedianColorR) * fValue
                nColorG = mnMedianColorG + (CInt(mnUpColorG) - mnMedianColorG) * fValue
                nColorB = mnMedianColorB + (CInt(mnUpColorB) - mnMedianColorB) * fValue
            Else
                ' Below the median the factor is negative, so this form moves from the median
                ' toward the down color. Example: median red 100, down red 20 and value -0.5 give
                ' 100 + 80 × (-0.5) = 60.
                nColorR = mnMedianColorR + (CInt(mnMedianColorR) - mnDownColorR) * fValue
                nColorG = mnMedianColorG + (CInt(mnMedianColorG) - mnDownColorG) * fValue
                nColorB = mnMedianColorB + (CInt(mnMedianColorB) - mnDownColorB) * fValue
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a 301-entry ARGB color legend from the same scaling and blend used for geometry
    ''' colors. ReDim with bound 300 gives indexes 0 to 300.
    ''' </summary>
    Public Sub CalculateContinuousColorBar(ByVal bUseBodySaturation As Boolean, ByRef alColors() As Integer)
        Dim sNativeInfo As String = String.Empty
        Dim i As Integer, nSaturation As Integer
        Dim nValue As Byte
        Dim nColorR As Byte, nColorG As Byte, nColorB As Byte

        Try
            ReDim alColors(300)

            nSaturation = IIf(bUseBodySaturation = True, mnBodySaturation, mnRoofSaturation)

            For i = 0 To 300
                ' Entry i stands for 2 × (i − 150) / 100, a range of -3 to 3, spread by 0.1 ×
                ' saturation around 128. Example with saturation 100: entry 0 gives 98, entry 150
                ' the median 128, and entry 300 gives 158.
                nValue = ScaleValue(128, 0.1F * nSaturation, 2.0F * (i - 150) / 100.0F, True, 0, 255)
                Call TranslateToColor(nValue, False, nColorB, nColorG, nColorR)
                alColors(i) = System.Drawing.Color.FromArgb(MAXHEIGHT, nColorR, nColorG, nColorB).ToArgb
            Next
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>The geometry scan servers measure what the transform measures.</summary>
    Private Sub SetGeometryScansTransform()
        ' Nothing is sent when no scan server exists.
        If goServerScans Is Nothing Then Exit Sub
        ' Reads ProgID from all six measurements, so every one must be set when this runs.
        goServerScans.SetTransfrom(moTransformHeight.ProgID, moTransformRadius.ProgID, moTransformBodyColor.ProgID, moTransformRoofColor.ProgID, moTransformClockLeading.ProgID, moTransformClockTrend.ProgID)
    End Sub

    ''' <summary>
    ''' Copies the values of gcolAllMeasurements in index order into a new array. An empty
    ''' collection gives a zero-length array, with upper bound -1.
    ''' </summary>
    Public Function GetAllProgIDs() As String()
        'Description: Return all available ProgID's in a list
        Dim sNativeInfo As String = String.Empty
        Dim nIndex As Integer

        Try
            Dim sResults(gcolAllMeasurements.Count - 1) As String

            For nIndex = 0 To gcolAllMeasurements.Count - 1
                sResults(nIndex) = CStr(gcolAllMeasurements.GetByIndex(nIndex))
            Next

            GetAllProgIDs = sResults
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Same copy as GetAllProgIDs, taken from gcolAllPrivoTraMethods.
    ''' </summary>
    Public Function GetAllPrivoTraMethodsProgIDs() As String()
        'Description: Return all available ProgID's in a list
        Dim sNativeInfo As String = String.Empty
        Dim nIndex As Integer

        Try
            Dim sResults(gcolAllPrivoTraMethods.Count - 1) As String

            For nIndex = 0 To gcolAllPrivoTraMethods.Count - 1
                sResults(nIndex) = CStr(gcolAllPrivoTraMethods.GetByIndex(nIndex))
            Next

            GetAllPrivoTraMethodsProgIDs = sResults
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Delegates creation to CVotingEngineLib. If the filter catches an exception, the function
    ''' returns Nothing.
    ''' </summary>
    Public Function CreatePrivoTraMethod(ByVal sProgID As String) As CPrivoTraMethodBase
        Dim sNativeInfo As String = String.Empty
        Try
            CreatePrivoTraMethod = CVotingEngineLib.CreatePrivoTraMethodObject(sProgID)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Delegates creation to CVotingEngineLib. A caught exception leaves the result Nothing, which
    ''' LoadSpecificSetting checks for.
    ''' </summary>
    Public Function CreateMeasurement(ByVal sProgID As String) As ZenveLor.CMeasurementBase
        'Description: Create measurement object
        Dim sNativeInfo As String = String.Empty
        Try
            CreateMeasurement = CVotingEngineLib.CreateMeasurementObject(sProgID)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Stores the user multipliers, then re-runs the world transform and a render so the change
    ''' shows at once. The roof multiplier is the third argument and the body multiplier the fourth.
    ''' </summary>
    Public Sub MultiplierChanged(ByVal fHeightMultiplier As Single, _
                                 ByVal fRadiusMultiplier As Single, _
                                 ByVal fRoofColorMultiplier As Single, _
                                 ByVal fBodyColorMultiplier As Single)
        Dim sNativeInfo As String = String.Empty
        Try
            mfHeightMultiplier = fHeightMultiplier
            mfRadiusMultiplier = fRadiusMultiplier
            mfBodyColorMultiplier = fBodyColorMultiplier
            mfRoofColorMultiplier = fRoofColorMultiplier

            goWorld.Transform()

            goUserInterface.Render()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Gives the reference time passed to each measurement's Transform. It is Now when there is no
    ''' world or IsEODProfile is set. When IsRTProfile is set, it is the symbol's trade-time field,
    ''' falling back to Now when that field has zero ticks. If neither flag is set, Date's default
    ''' value is returned.
    ''' </summary>
    Private Function CalculateLastTradeTick(ByVal oRTData As CRTData) As Date
        If (goWorld Is Nothing) Then Return Now

        If (goWorld.IsEODProfile = True) Then
            CalculateLastTradeTick = Now
        ElseIf goWorld.IsRTProfile = True Then
            CalculateLastTradeTick = oRTData.GetRTFieldDate(enuField.enuFieldTradeTime)
            If CalculateLastTradeTick.Ticks = 0 Then CalculateLastTradeTick = Now
        End If

    End Function

    ''' <summary>
    ''' Saves under a profile-ini section built from "TRANSFORM_ " (space included), the main
    ''' timeframe's field prefix and the transform name. A reader must build exactly the same
    ''' string. Example: prefix P and name N give section "TRANSFORM_ PN".
    ''' </summary>
    Public Sub SaveHeightMultiplier(ByVal sTransform As String, _
                                    ByVal fTransformHeight As Single)
        Dim sNativeInfo As String = String.Empty
        Dim sSection As String

        Try
            sSection = CPeriod.FieldPrefix(goGlobals.MainPeriodicity, goGlobals.MainCompression)
            goProfileIni.SaveData("TRANSFORM_ " & sSection & sTransform, "HEIGHT_MULTIPLIER", fTransformHeight)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Upper bound for CalculateRadius, and also its result when no radius measurement exists.
    ''' </summary>
    Public Property MaxRadius() As Short
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                MaxRadius = mnMAXRADIUS
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nMaxRadius As Short)
            mnMAXRADIUS = nMaxRadius
        End Set
    End Property

    ''' <summary>
    ''' Returns the derived trend value from CalcClockValues, not the raw accumulated sum.
    ''' </summary>
    Public Property ClockTrend() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ClockTrend = mfClockTrendValue
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal fClockTrendValue As Single)
            mfClockTrendValue = fClockTrendValue
        End Set
    End Property

    Public Function ClockTrendEx(ByVal nStep As Integer, ByVal nNumSteps As Integer) As Single
        Dim sNativeInfo As String = String.Empty
        Try
            ClockTrendEx = GetValueEx(mfClockTrendValueOld, mfClockTrendValue, nStep, nNumSteps)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Interpolates linearly from the previous value to the current one: step 0 gives the old value
    ''' and step nNumSteps the new one. Example: old 0.2, new 0.6 and step 1 of 4 give 0.2 + 0.4 ×
    ''' 0.25 = 0.3. The / operator works in Double here, so nNumSteps 0 raises no exception but
    ''' gives an infinite or NaN result.
    ''' </summary>
    Public Shared Function GetValueEx(ByVal fValueOld As Single, ByVal fValue As Single, ByVal nStep As Integer, ByVal nNumSteps As Integer) As Single
        Dim sNativeInfo As String = String.Empty
        Try
            GetValueEx = fValueOld + (fValue - fValueOld) * CSng(nStep / nNumSteps)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Property ClockLeading() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ClockLeading = mfClockLeadingValue
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal fClockLeadingValue As Single)
            mfClockLeadingValue = fClockLeadingValue
        End Set
    End Property

    ''' <summary>
    ''' Get reads the keyed clock's derived leading value and needs the key to exist. Set ignores
    ''' unknown keys.
    ''' </summary>
    Public Property ClockLeading(ByVal sKey As String) As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Dim oClock As CLeadingIndicator

            Try
                oClock = mcolClocks(sKey)
                ClockLeading = oClock.ClockLeadingValue
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal fClockLeadingValue As Single)
            If mcolClocks.ContainsKey(sKey) Then
                mcolClocks(sKey).ClockLeadingValue = fClockLeadingValue
            End If
        End Set
    End Property

    Public Function ClockLeadingEx(ByVal nStep As Integer, ByVal nNumSteps As Integer) As Single
        Dim sNativeInfo As String = String.Empty
        Try
            ClockLeadingEx = GetValueEx(mfClockLeadingValueOld, mfClockLeadingValue, nStep, nNumSteps)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Property ClockLeadingPositive() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ClockLeadingPositive = mfClockLeadingPositiveValue
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal fClockLeadingPositive As Single)
            mfClockLeadingPositiveValue = fClockLeadingPositive
        End Set
    End Property

    Public Function ClockLeadingPositiveEx(ByVal nStep As Integer, ByVal nNumSteps As Integer) As Single
        Dim sNativeInfo As String = String.Empty
        Try
            ClockLeadingPositiveEx = GetValueEx(mfClockLeadingPositiveValueOld, mfClockLeadingPositiveValue, nStep, nNumSteps)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Property ClockLeadingNegative() As Single

        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ClockLeadingNegative = mfClockLeadingNegativeValue
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal fClockLeadingNegative As Single)
            mfClockLeadingNegativeValue = fClockLeadingNegative
        End Set
    End Property

    Public Function ClockLeadingNegativeEx(ByVal nStep As Integer, ByVal nNumSteps As Integer) As Single
        Dim sNativeInfo As String = String.Empty
        Try
            ClockLeadingNegativeEx = GetValueEx(mfClockLeadingNegativeValueOld, mfClockLeadingNegativeValue, nStep, nNumSteps)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Color for the main leading value. The value is doubled, spread by 0.256 × body saturation
    ''' around 128, and blended by TranslateToColor. Example: saturation 100 and leading 0.5 give
    ''' 128 + 25.6 × 1 = 153.6, rounded to 154, which is 26/128 ≈ 0.2 of the way from the median
    ''' color to the up color.
    ''' </summary>
    Public Function ClockColor() As Integer
        Dim sNativeInfo As String = String.Empty
        Dim nValue As Single
        Dim byR As Byte
        Dim byG As Byte
        Dim byB As Byte

        Try
            nValue = ClockLeading * 2

            Dim byColor As Byte = ScaleValue(128, mnBodySaturation * 0.256F, nValue, True, 0, 255)
            Call TranslateToColor(byColor, False, byB, byG, byR)
            ' MAXHEIGHT is the alpha argument here, and ToArgb packs the four channels into one
            ' Integer.
            ClockColor = System.Drawing.Color.FromArgb(MAXHEIGHT, byR, byG, byB).ToArgb()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Same mapping as ClockColor() applied to the keyed clock sKey, reached through
    ''' ClockLeading(sKey).
    ''' </summary>
    Public Function ClockColor(ByVal sKey As String) As Integer
        Dim sNativeInfo As String = String.Empty
        Dim nValue As Single
        Dim byR As Byte
        Dim byG As Byte
        Dim byB As Byte

        Try
            nValue = ClockLeading(sKey) * 2

            Dim byColor As Byte = ScaleValue(128, mnBodySaturation * 0.256F, nValue, True, 0, 255)
            Call TranslateToColor(byColor, False, byB, byG, byR)
            ClockColor = System.Drawing.Color.FromArgb(MAXHEIGHT, byR, byG, byB).ToArgb()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Same mapping for a value supplied by the caller. It is used for the per-symbol, per-group
    ''' and composite FL clocks.
    ''' </summary>
    Public Function ClockColor(ByVal nClockLeading As Single) As Integer
        Dim sNativeInfo As String = String.Empty
        Dim nValue As Single
        Dim byR As Byte
        Dim byG As Byte
        Dim byB As Byte

        Try
            nValue = nClockLeading * 2

            Dim byColor As Byte = ScaleValue(128, mnBodySaturation * 0.256F, nValue, True, 0, 255)
            Call TranslateToColor(byColor, False, byB, byG, byR)
            ClockColor = System.Drawing.Color.FromArgb(MAXHEIGHT, byR, byG, byB).ToArgb()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Same mapping applied to the main leading value interpolated at step nStep of nNumSteps.
    ''' </summary>
    Public Function ClockColorEx(ByVal nStep As Integer, ByVal nNumSteps As Integer) As Integer
        Dim sNativeInfo As String = String.Empty
        Dim nValue As Single
        Dim byR As Byte
        Dim byG As Byte
        Dim byB As Byte

        Try
            nValue = ClockLeadingEx(nStep, nNumSteps) * 2

            Dim byColor As Byte = ScaleValue(128, mnBodySaturation * 0.256F, nValue, True, 0, 255)
            Call TranslateToColor(byColor, False, byB, byG, byR)
            ClockColorEx = System.Drawing.Color.FromArgb(MAXHEIGHT, byR, byG, byB).ToArgb()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Same mapping applied to the keyed clock's interpolated leading value; sKey must exist.
    ''' </summary>
    Public Function ClockColorEx(ByVal sKey As String, ByVal nStep As Integer, ByVal nNumSteps As Integer) As Integer
        Dim sNativeInfo As String = String.Empty
        Dim nValue As Single
        Dim byR As Byte
        Dim byG As Byte
        Dim byB As Byte

        Try
            nValue = mcolClocks(sKey).ClockLeadingEx(nStep, nNumSteps) * 2

            Dim byColor As Byte = ScaleValue(128, mnBodySaturation * 0.256F, nValue, True, 0, 255)
            Call TranslateToColor(byColor, False, byB, byG, byR)
            ClockColorEx = System.Drawing.Color.FromArgb(MAXHEIGHT, byR, byG, byB).ToArgb()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' The read goes through the write lock, so it is exclusive with every other user of
    ''' moSyncLock.
    ''' </summary>
    Public Function ClockLeadingDataCollectionContainsKey(ByVal dDate As Date) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            moSyncLock.EnterWriteLock()
            Try
                Return mcolClockData.ContainsKey(dDate)
            Finally
                moSyncLock.ExitWriteLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function ClockLeadingDataCollectionContainsKey(ByVal sKey As String, ByVal dDate As Date) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Return mcolClocks(sKey).ClockLeadingDataCollectionContainsKey(dDate)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Function ClockLeadingDataCollectionValue(ByVal sKey As String, ByVal dDate As Date) As Single
        Dim sNativeInfo As String = String.Empty
        Try
            Return mcolClocks(sKey).ClockLeadingDataCollectionValue(dDate)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Item throws for a date missing from mcolClockData; ClockLeadingDataCollectionContainsKey can
    ''' test for the date first.
    ''' </summary>
    Public Function ClockLeadingDataCollectionValue(ByVal dDate As Date) As Single
        Dim sNativeInfo As String = String.Empty
        Try
            moSyncLock.EnterWriteLock()
            Try
                Return mcolClockData.Item(dDate)
            Finally
                moSyncLock.ExitWriteLock()
            End Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public ReadOnly Property Periodicity() As enuPeriodicity
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Periodicity = mnPeriodicity
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property Compression() As Int16
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Compression = mnCompression
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Changes the main timeframe and passes it to keyed clocks flagged CurrentTimeframe, which are
    ''' those whose key began with c; other keyed clocks keep their fixed timeframe. Measurements
    ''' are not reloaded. The multiplier cache is keyed by timeframe, so new entries are built for
    ''' the new one.
    ''' </summary>
    Public Sub PeriodicityCompression(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Int16)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim i As Integer

            mnPeriodicity = nPeriodicity
            mnCompression = nCompression

            For i = 0 To mcolClocks.Count - 1
                If (mcolClocks.Values(i).CurrentTimeframe = True) Then
                    mcolClocks.Values(i).PeriodicityCompression(nPeriodicity, nCompression)
                End If
            Next
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Property TransformationName() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                TransformationName = msName
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sName As String)
            msName = sName
        End Set
    End Property

    ''' <summary>
    ''' Setting transfers ownership: the previous measurement is disposed unless it is the same
    ''' object, and the scan server is then given the new ProgIDs. An assigned object is therefore
    ''' disposed when it is later replaced.
    ''' </summary>
    Public Property TransformationHeight() As ZenveLor.CMeasurementBase
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                TransformationHeight = moTransformHeight
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal oMeasurement As ZenveLor.CMeasurementBase)
            If ((moTransformHeight IsNot Nothing) AndAlso _
                (moTransformHeight IsNot oMeasurement)) Then moTransformHeight.Dispose()
            moTransformHeight = oMeasurement
            SetGeometryScansTransform()
        End Set
    End Property

    ''' <summary>
    ''' Same ownership rule as TransformationHeight.
    ''' </summary>
    Public Property TransformationRadius() As ZenveLor.CMeasurementBase
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                TransformationRadius = moTransformRadius
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal oMeasurement As ZenveLor.CMeasurementBase)
            If ((moTransformRadius IsNot Nothing) AndAlso _
                (moTransformRadius IsNot oMeasurement)) Then moTransformRadius.Dispose()
            moTransformRadius = oMeasurement
            SetGeometryScansTransform()
        End Set
    End Property

    ''' <summary>
    ''' Same ownership rule as TransformationHeight.
    ''' </summary>
    Public Property TransformationBodyColor() As ZenveLor.CMeasurementBase
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                TransformationBodyColor = moTransformBodyColor
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal oMeasurement As ZenveLor.CMeasurementBase)
            If ((moTransformBodyColor IsNot Nothing) AndAlso _
                (moTransformBodyColor IsNot oMeasurement)) Then moTransformBodyColor.Dispose()


            moTransformBodyColor = oMeasurement
            SetGeometryScansTransform()
        End Set
    End Property

    ''' <summary>
    ''' Same ownership rule as TransformationHeight.
    ''' </summary>
    Public Property TransformationRoofColor() As ZenveLor.CMeasurementBase
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                TransformationRoofColor = moTransformRoofColor
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal oMeasurement As ZenveLor.CMeasurementBase)
            If ((moTransformRoofColor IsNot Nothing) AndAlso _
                (moTransformRoofColor IsNot oMeasurement)) Then moTransformRoofColor.Dispose()
            moTransformRoofColor = oMeasurement
            SetGeometryScansTransform()
        End Set
    End Property

    ''' <summary>
    ''' Same ownership rule as TransformationHeight, applied to the main leading clock.
    ''' </summary>
    Public Property TransformationClockLeading() As ZenveLor.CMeasurementBase
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                TransformationClockLeading = moTransformClockLeading
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal oMeasurement As ZenveLor.CMeasurementBase)
            If ((moTransformClockLeading IsNot Nothing) AndAlso _
                (moTransformClockLeading IsNot oMeasurement)) Then moTransformClockLeading.Dispose()
            moTransformClockLeading = oMeasurement
            SetGeometryScansTransform()
        End Set
    End Property

    ''' <summary>
    ''' Keyed form: both Get and Set need sKey to exist, and the scan server is not notified.
    ''' </summary>
    Public Property TransformationClockLeading(ByVal sKey As String) As ZenveLor.CMeasurementBase
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                TransformationClockLeading = mcolClocks(sKey).TransformClockLeading
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal oMeasurement As ZenveLor.CMeasurementBase)
            If ((mcolClocks(sKey).TransformClockLeading IsNot Nothing) AndAlso _
                (mcolClocks(sKey).TransformClockLeading IsNot oMeasurement)) Then mcolClocks(sKey).TransformClockLeading.Dispose()

            mcolClocks(sKey).TransformClockLeading = oMeasurement
        End Set
    End Property

    ''' <summary>
    ''' Unlike the keyed leading property, an unknown key returns Nothing on Get, and Set does
    ''' nothing for it.
    ''' </summary>
    Public Property TransformationClockLeadingTrend(ByVal sKey As String) As ZenveLor.CMeasurementBase
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If (mcolClocks.ContainsKey(sKey) = True) Then
                    TransformationClockLeadingTrend = mcolClocks(sKey).TransformClockTrend
                Else
                    TransformationClockLeadingTrend = Nothing
                End If
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal oMeasurement As ZenveLor.CMeasurementBase)
            If mcolClocks.ContainsKey(sKey) Then
                If ((mcolClocks(sKey).TransformClockTrend IsNot Nothing) AndAlso _
                    (mcolClocks(sKey).TransformClockTrend IsNot oMeasurement)) Then mcolClocks(sKey).TransformClockTrend.Dispose()

                mcolClocks(sKey).TransformClockTrend = oMeasurement
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same ownership rule as TransformationHeight, applied to the main trend clock.
    ''' </summary>
    Public Property TransformationClockLeadingTrend() As ZenveLor.CMeasurementBase
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                TransformationClockLeadingTrend = moTransformClockTrend
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal oMeasurement As ZenveLor.CMeasurementBase)
            If ((moTransformClockTrend IsNot Nothing) AndAlso _
                (moTransformClockTrend IsNot oMeasurement)) Then moTransformClockTrend.Dispose()
            moTransformClockTrend = oMeasurement
            SetGeometryScansTransform()
        End Set
    End Property

    Public Sub GetSaturation(ByRef nBodySaturation As Integer, ByRef nRoofSaturation As Integer)
        Dim sNativeInfo As String = String.Empty
        Try
            nBodySaturation = mnBodySaturation
            nRoofSaturation = mnRoofSaturation
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' New saturations affect only colors computed afterward. Color bytes made earlier can be
    ''' converted with AdjustSaturation, given the old value.
    ''' </summary>
    Public Sub SetSaturation(ByVal nBodySaturation As Integer, ByVal nRoofSaturation As Integer)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nBodySaturation0 As Integer, nRoofSaturation0 As Integer

            nBodySaturation0 = mnBodySaturation
            nRoofSaturation0 = mnRoofSaturation

            mnBodySaturation = nBodySaturation
            mnRoofSaturation = nRoofSaturation
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Property HighlightSymbol() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                HighlightSymbol = msHighlightSymbol
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal sHighlightSymbol As String)
            msHighlightSymbol = sHighlightSymbol
        End Set
    End Property

    ''' <summary>
    ''' Saved to the transformation file by SaveTransform and read back by LoadTransform.
    ''' </summary>
    Public Property CalculateMaxValue() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                CalculateMaxValue = mbCalculateMaxValue
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal bCalculateMaxValue As Boolean)
            mbCalculateMaxValue = bCalculateMaxValue
        End Set
    End Property

    ''' <summary>
    ''' When True, GetDPRecord measures the bar at OffsetDate instead of the last bar, and
    ''' CalculateLeading goes ahead even before the data finish loading.
    ''' </summary>
    Public Property OffsetEnabled() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                OffsetEnabled = mbOffsetEnabled
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal bOffsetEnabled As Boolean)
            mbOffsetEnabled = bOffsetEnabled
        End Set
    End Property

    Public Property OffsetDate() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                OffsetDate = mdOffsetDate
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal dOffsetDate As Date)
            mdOffsetDate = dOffsetDate
        End Set
    End Property

    ''' <summary>
    ''' Packs the three byte fields with blue in bits 16–23, green in bits 8–15 and red in bits 0–7.
    ''' Example: setting &amp;H123456 stores blue &amp;H12, green &amp;H34 and red &amp;H56, and Get
    ''' returns &amp;H12 × 65536 + &amp;H34 × 256 + &amp;H56 = &amp;H123456. Bits above 23 are
    ''' dropped.
    ''' </summary>
    Public Property ColorUp() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ColorUp = CInt(mnUpColorB) * 65536 + CInt(mnUpColorG) * 256 + CInt(mnUpColorR)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nColorUp As Integer)
            mnUpColorB = CByte((nColorUp And &HFF0000) \ 65536)
            mnUpColorG = CByte((nColorUp And &HFF00&) \ &H100&)
            mnUpColorR = CByte((nColorUp And &HFF&) \ &H1&)
        End Set
    End Property

    ''' <summary>
    ''' Same packing as ColorUp.
    ''' </summary>
    Public Property ColorDown() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ColorDown = CInt(mnDownColorB) * 65536 + CInt(mnDownColorG) * 256 + CInt(mnDownColorR)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nColorDown As Integer)
            mnDownColorB = CByte((nColorDown And &HFF0000) \ 65536)
            mnDownColorG = CByte((nColorDown And &HFF00&) \ &H100&)
            mnDownColorR = CByte((nColorDown And &HFF&) \ &H1&)
        End Set
    End Property

    ''' <summary>
    ''' Same packing as ColorUp.
    ''' </summary>
    Public Property ColorMedian() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ColorMedian = CInt(mnMedianColorB) * 65536 + CInt(mnMedianColorG) * 256 + CInt(mnMedianColorR)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nColorMedian As Integer)
            mnMedianColorB = CByte((nColorMedian And &HFF0000) \ 65536)
            mnMedianColorG = CByte((nColorMedian And &HFF00&) \ &H100&)
            mnMedianColorR = CByte((nColorMedian And &HFF&) \ &H1&)
        End Set
    End Property

    ''' <summary>
    ''' Same packing as ColorUp.
    ''' </summary>
    Public Property ColorHighLight() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ColorHighLight = CInt(mnHighlightColorB) * 65536 + CInt(mnHighlightColorG) * 256 + CInt(mnHighlightColorR)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nColorHighlight As Integer)
            mnHighlightColorB = CByte((nColorHighlight And &HFF0000) \ 65536)
            mnHighlightColorG = CByte((nColorHighlight And &HFF00&) \ &H100&)
            mnHighlightColorR = CByte((nColorHighlight And &HFF&) \ &H1&)
        End Set
    End Property

    ''' <summary>
    ''' User factor applied on top of the shared normalization in CalculateHeight. MultiplierChanged
    ''' sets it and re-renders; this setter does neither transform nor render.
    ''' </summary>
    Public Property HeightMultiplier() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                HeightMultiplier = mfHeightMultiplier
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal fValue As Single)
            mfHeightMultiplier = fValue
        End Set
    End Property

    Public Property RadiusMultiplier() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                RadiusMultiplier = mfRadiusMultiplier
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal fValue As Single)
            mfRadiusMultiplier = fValue
        End Set
    End Property

    Public Property RoofColorMultiplier() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                RoofColorMultiplier = mfRoofColorMultiplier
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal fValue As Single)
            mfRoofColorMultiplier = fValue
        End Set
    End Property

    Public Property BodyColorMultiplier() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                BodyColorMultiplier = mfBodyColorMultiplier
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal fValue As Single)
            mfBodyColorMultiplier = fValue
        End Set
    End Property

    ''' <summary>
    ''' An unknown key returns without touching the ByRef outputs, so the caller keeps whatever it
    ''' passed in. Leading and color go through ClockLeading(sKey) and ClockColor(sKey), which look
    ''' the key up again.
    ''' </summary>
    Public Sub GetClockValuaeByKey( _
                                   ByVal sKey As String, _
                                   ByRef fLeading As Single, _
                                   ByRef fTrend As Single, _
                                   ByRef fLeadingPos As Single, _
                                   ByRef fLeadingNeg As Single, _
                                   ByRef lClockColor As Integer _
                                   )
        Dim sNativeInfo As String = String.Empty
        Dim oClock As CLeadingIndicator

        Try
            If (mcolClocks.ContainsKey(sKey) = False) Then Exit Sub

            oClock = mcolClocks(sKey)
            With oClock
                fLeading = ClockLeading(sKey)
                fTrend = .ClockTrendValue
                fLeadingPos = .ClockLeadingPositiveValue
                fLeadingNeg = .ClockLeadingNegativeValue
                lClockColor = ClockColor(sKey)
            End With
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Interpolated counterpart of GetClockValuaeByKey: each output sits at step nStep of nNumSteps
    ''' between the keyed clock's previous and current values.
    ''' </summary>
    Public Sub GetClockValuaeEXByKey( _
                                   ByVal sKey As String, _
                                   ByVal nStep As Integer, _
                                   ByVal nNumSteps As Integer, _
                                   ByRef fLeading As Single, _
                                   ByRef fTrend As Single, _
                                   ByRef fLeadingPos As Single, _
                                   ByRef fLeadingNeg As Single, _
                                   ByRef lClockColor As Integer _
                                   )
        Dim sNativeInfo As String = String.Empty
        Dim oClock As CLeadingIndicator

        Try
            If (mcolClocks.ContainsKey(sKey) = False) Then Exit Sub

            oClock = mcolClocks(sKey)
            With oClock
                fLeading = .ClockLeadingEx(nStep, nNumSteps)
                fTrend = .ClockTrendEx(nStep, nNumSteps)
                fLeadingPos = .ClockLeadingPositiveEx(nStep, nNumSteps)
                fLeadingNeg = .ClockLeadingNegativeEx(nStep, nNumSteps)
                lClockColor = ClockColorEx(sKey, nStep, nNumSteps)
            End With
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Disposes the clock before removing it, so its measurements are released. Unknown keys are
    ''' ignored.
    ''' </summary>
    Public Sub RemoveClock(ByVal sKey As String)
        Dim sNativeInfo As String = String.Empty
        Try
            If (mcolClocks.ContainsKey(sKey) = False) Then Return

            mcolClocks(sKey).Dispose()
            mcolClocks.Remove(sKey)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a keyed clock whose timeframe comes from its key, takes its measurements either from
    ''' the main clocks or from the profile ini, and stores it in mcolClocks.
    ''' </summary>
    Public Sub AddNewClock(ByVal sKey As String, ByVal bLoadFromIni As Boolean)
        Dim sNativeInfo As String = String.Empty
        Dim nPeriod As enuPeriodicity
        Dim nCompression As Int16

        Try
            Dim oLeadingClock As New CLeadingIndicator

            ' An existing clock with the same key is disposed and replaced.
            If (mcolClocks.ContainsKey(sKey)) Then
                Call RemoveClock(sKey)
            End If


            ' Keys starting with c in either case follow the main timeframe, and the flag lets
            ' PeriodicityCompression keep them in step.
            If (sKey.StartsWith("c", StringComparison.CurrentCultureIgnoreCase) = True) Then
                nPeriod = mnPeriodicity
                nCompression = mnCompression
                oLeadingClock.CurrentTimeframe = True

            Else
                Dim sPeriod As String
                Dim nAsDescrpition As CPeriod.enuCPeriodDescription = CPeriod.enuCPeriodDescription.enuRegular
                ' Other keys carry their timeframe text before the first underscore, which
                ' CPeriod.GetTimeframe parses. Such a key must contain "_", since Substring cannot
                ' take a length of -1.
                sPeriod = sKey.Substring(0, sKey.IndexOf("_"))
                Dim nBasePeriod As enuPeriodicity, nBaseCompression As Short, sParameters As String = String.Empty
                CPeriod.GetTimeframe(sPeriod, nAsDescrpition, nPeriod, nCompression, nBasePeriod, nBaseCompression, sParameters)

            End If

            oLeadingClock.PeriodicityCompression(nPeriod, nCompression)
            oLeadingClock.Key = sKey

            ' Here the main clock measurements must already be set. Their ProgIDs are saved under
            ' the key's own section for the next load, and the trend measurement is a new object
            ' of the main clock's trend type.
            If (bLoadFromIni = False) Then
                oLeadingClock.SetTransformClockLeading(moTransformClockLeading.ProgID)
                oLeadingClock.SetTransformClockTrend(moTransformClockLeading.ProgID)
                oLeadingClock.TransformClockTrend = Me.CreateMeasurement(moTransformClockTrend.ProgID)
                ' These saves are what a later AddNewClock(sKey, True) reads back.
                goProfileIni.SaveData(sKey, "LeadingIndicator", moTransformClockLeading.ProgID)
                goProfileIni.SaveData(sKey, "LeadingIndicatorTrend", moTransformClockTrend.ProgID)
            Else
                ' The defaults match the main clocks' defaults for when the key's section lacks an
                ' item.
                oLeadingClock.TransformClockLeading = Me.CreateMeasurement _
                (goProfileIni.LoadData(sKey, "LeadingIndicator", "CMeasureVolatilityBreak"))

                oLeadingClock.TransformClockTrend = Me.CreateMeasurement _
                    (goProfileIni.LoadData(sKey, "LeadingIndicatorTrend", "CMeasureTrend"))
            End If

            mcolClocks.Add(sKey, oLeadingClock)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Fixed name by which this listener is identified to the script notifier.
    ''' </summary>
    Public Overridable ReadOnly Property VBAScriptNotifyName() As String Implements ZenveLor.IOTVBAScriptNotify.VBAScriptNotifyName
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                VBAScriptNotifyName = "CTransform"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Property VBAScriptNotifyUniqueID() As Integer Implements ZenveLor.IOTVBAScriptNotify.VBAScriptNotifyUniqueID
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                VBAScriptNotifyUniqueID = mnVBAScriptUniqueID
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nVBAScriptUniqueID As Integer)
            mnVBAScriptUniqueID = nVBAScriptUniqueID
        End Set
    End Property

    ''' <summary>
    ''' Reports enuHighest1 as this listener's notification priority.
    ''' </summary>
    Public Overridable ReadOnly Property VBAScriptNotifyPriority() As ZenveLor.enumNotifyPriority Implements ZenveLor.IOTVBAScriptNotify.VBAScriptNotifyPriority
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                VBAScriptNotifyPriority = enumNotifyPriority.enuHighest1
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' No action is taken when a script is deleted; only the error handler is present.
    ''' </summary>
    Public Overridable Sub VBAScriptDeleted(ByVal nType As ZenveLor.enumVBAScriptType, ByVal sProgID As String) Implements ZenveLor.IOTVBAScriptNotify.VBAScriptDeleted
        Dim sNativeInfo As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overridable Sub VBAScriptChanged(ByRef anType() As ZenveLor.enumVBAScriptType, ByRef asProgID() As String) Implements ZenveLor.IOTVBAScriptNotify.VBAScriptChanged
        Dim sNativeInfo As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overridable Sub VBAScriptChangedFinalCall() Implements ZenveLor.IOTVBAScriptNotify.VBAScriptChangedFinalCall
        'Description: Script changed, reset the multiplier data of script measurements
        Dim sNativeInfo As String = String.Empty
        Try
            Dim asProgID() As String
            Dim oMeasurement As CMeasurementBase
            Dim nIndex As Integer


            ' Measurements
            asProgID = GetAllProgIDs()
            ' A temporary object is created for each ProgID only to test its type and pass it to
            ' the purge, and it is disposed straight after.
            For nIndex = 0 To asProgID.Length - 1
                oMeasurement = Me.CreateMeasurement(asProgID(nIndex))
                ' Only CVBAMeasurement instances lose their cached levels and sums, across all
                ' timeframes. CalculateMultiplier then rebuilds them from fresh readings.
                If (TypeOf oMeasurement Is CVBAMeasurement) Then
                    Call ResetMultiplierDataByMeasurement(oMeasurement)
                End If
                oMeasurement.Dispose()
            Next
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub DelegatesUpdated(ByVal nType As ZenveLor.enuVBACompileProject) Implements ZenveLor.IOTVBAScriptNotify.DelegatesUpdated
        'Nothing to do here
        Dim sNativeInfo As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Key for a data item in colGeometry. Example: symbol SYM, country CC and exchange EX for a
    ''' stock give "SYM;CC;EX;Stock".
    ''' </summary>
    Private Function KeyRTData(ByVal oRTData As CRTData) As String
        KeyRTData = Key(oRTData.Symbol, oRTData.Country, oRTData.Exchange, oRTData.SymbolType)
    End Function

    Private Function Key(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
        Dim sKey As String

        sKey = sSymbol & ";" & sCountry & ";" & sExchange & ";"

        Select Case nSymbolType
            Case enuSymbolType.enuSymbolTypeCommodity
                sKey &= "Commodity"
            Case enuSymbolType.enuSymbolTypeFund
                sKey &= "Fund"
            Case enuSymbolType.enuSymbolTypeFuture
                sKey &= "Future"
            Case enuSymbolType.enuSymbolTypeFutureSpread
                sKey &= "FutureSpread"
            Case enuSymbolType.enuSymbolTypeGroup
                sKey &= "Group"
            Case enuSymbolType.enuSymbolTypeIndex
                sKey &= "Index"
            Case enuSymbolType.enuSymbolTypeInvalid
                sKey &= "Invalid"
            Case enuSymbolType.enuSymbolTypeStock
                sKey &= "Stock"
            Case enuSymbolType.enuSymbolTypeStockSpread
                sKey &= "StockSpread"
            Case enuSymbolType.enuSymbolTypeComposite
                sKey &= "Composite"
            ' Symbol types not listed above get the Format of the enum value in place of a name.
            Case Else
                sKey &= Format(nSymbolType)
        End Select

        Key = sKey

    End Function
End Class
