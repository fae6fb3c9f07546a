' Finds candlestick patterns of one, two, three and five bars in price records, then reports,
' names, filters and plots them for the host pattern framework. FindPatterns and FindAllPatterns
' run the same scan. They compute a MACD histogram once. Each bar from record 5 on that passes the
' ArrTBO test gets an up or down direction from the histogram's sign and fresh candle
' measurements, and then eight pattern helpers are called with shared result variables.
' FindPatterns then narrows its results to the one pattern chosen in parameter 0 through
' FilterSubpattern, which reads each result's code with GetPatternCodeFromKey.
' PatternDescriptionFromCode, GetAllPatternCodes, FilterSubpattern and enuCandle all list the same
' 24 short codes in step, so adding a pattern means touching all four.
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Holds no scan state between calls; apart from the constructor's settings, each override
''' recomputes what it needs from the data passed in.
''' </summary>
Public Class CPatternCandle3
    Inherits ZenveLor.CPatternBase

    ''' <summary>
    ''' Setup runs in a fixed order: description, two display series, the single parameter and its
    ''' enum binding, four measurement names, then default strength settings.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Candlesticks", "CAN3", "One-, two-, three- and five-bar candlestick patterns, their trend read from the MACD histogram, optionally narrowed to one candle pattern.")
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' One enum parameter whose default is stored as a Single, so enuCandle.All becomes 0, the
        ' value FilterSubpattern treats as keep every pattern.
        InitializeParameters(1, New String() {"Candle Pattern"}, _
                             New enuParamType() {enuParamType.enuParamTypeEnum}, _
                             New Single() {enuCandle.All})
        mabParmIsEditable = New Boolean() {True}
        ' Binds parameter 0 to enuCandle, so the choices offered are the enum members in
        ' declaration order.
        InitializeParameterEnum(0, GetType(enuCandle))
        ' The leading count, 4, matches the number of names in the array.
        InitializeSystemMeasurements(4, New String() {"Candle Pattern", "Candle Class", "Shadow Ranks", "Bar Increment"})
        ' Both default strength arrays hold five entries each and are passed as a pair.
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
        CPRM3 = True
    End Sub

    ''' <summary>
    ''' Choices for parameter 0. All (0) turns filtering off, and each later member selects exactly
    ''' one pattern code in FilterSubpattern; for example Harami, the eighth member with value 7,
    ''' keeps only code R. The parameter stores the member's numeric value, so inserting or
    ''' reordering members changes which pattern a saved value selects.
    ''' </summary>
    Private Enum enuCandle
        All
        Hammer
        HangingMan
        BeltHold
        PiercingLines
        DarkCloudCover
        EngulfingLines
        Harami
        InvertedHammer
        ShootingStar
        Counterattack
        Kicking
        DojiStar
        MorningStar
        EveningStar
        ThreeInsideUp
        ThreeInsideDown
        ThreeOutsideUp
        ThreeOutsideDown
        ThreeWhiteSoldiers
        ThreeBlackCrows
        StickSandwich
        SideBySideWhiteLines
        Tasuki
        ThreeMethods
    End Enum

    ''' <summary>
    ''' One editable flag per parameter, in the same order as the names given to
    ''' InitializeParameters; the constructor fills it with a single True.
    ''' </summary>
    Private mabParmIsEditable() As Boolean

    ''' <summary>
    ''' Accepts any parameter setting: the result is set to True and sErrorDescription is left as
    ''' the caller passed it.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        ' *************************************************************
        ' COMMENTS: Validates the parameters. Returns False if the params
        '   are invalid and sets the error description.
        ' *************************************************************
        Const sPROCEDURE As String = "ValidParameters"

        ' FilterNativeException fills this while the Catch filter runs, so the logged text can
        ' include the native stack.
        Dim sNativeStack As String = String.Empty

        Try

            ValidParameters = True

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            ' Only exceptions for which FilterNativeException returns True are caught and logged;
            ' any other exception propagates to the caller. The same handler shape recurs in the
            ' members below, and after a caught exception each of them returns its default, False
            ' or Nothing.
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & _
                vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Takes a bare code, not a full pattern key; a key that still carries its other fields, or any
    ''' string outside the 24 codes, falls to Case Else.
    ''' </summary>
    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String

        ' *************************************************************
        ' COMMENTS: Returns the pattern name, given sCode
        ' *************************************************************
        Const sPROCEDURE As String = "PatternDescriptionFromCode"

        Dim sNativeStack As String = String.Empty

        Try

            Dim sDescription As String

            ' Each code here must match the code GetAllPatternCodes lists and the one
            ' FilterSubpattern tests for the same pattern.
            Select Case sCode
                Case "HL"
                    sDescription = "Hammer"
                Case "HS"
                    sDescription = "Hanging Man"
                Case "B"
                    sDescription = "Belt Hold"
                Case "PL"
                    sDescription = "Piercing Lines"
                Case "PS"
                    sDescription = "Dark Cloud Cover"
                Case "E"
                    sDescription = "Engulfing Lines"
                Case "R"
                    sDescription = "Harami"
                Case "IL"
                    sDescription = "Inverted Hammer"
                Case "IS"
                    sDescription = "Shooting Star"
                Case "C"
                    sDescription = "Counterattack"
                Case "K"
                    sDescription = "Kicking"
                Case "J"
                    sDescription = "Doji Star"
                Case "ML"
                    sDescription = "Morning Star"
                Case "MS"
                    sDescription = "Evening Star"
                Case "UL"
                    sDescription = "Three Inside Up"
                Case "US"
                    sDescription = "Three Inside Down"
                Case "OL"
                    sDescription = "Three Outside Up"
                Case "OS"
                    sDescription = "Three Outside Down"
                Case "3L"
                    sDescription = "Three White Soldiers"
                Case "3S"
                    sDescription = "Three Black Crows"
                Case "SL"
                    sDescription = "Stick Sandwich"
                Case "SS"
                    sDescription = "Side By Side White Lines"
                Case "T"
                    sDescription = "Tasuki"
                Case "D"
                    sDescription = "Three Methods"
                Case Else
                    ' Returned as text rather than raised as an error, so callers always get a
                    ' displayable string for an unlisted code.
                    sDescription = "Unknown pattern!"
            End Select

            ' return code value
            PatternDescriptionFromCode = sDescription

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & _
                vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Builds a new array of 24 codes on every call. The order matches enuCandle members 1 to 24,
    ''' from HL for Hammer to D for Three Methods.
    ''' </summary>
    Public Overrides Function GetAllPatternCodes() As String()

        ' *************************************************************
        ' COMMENTS: Override function to return all pattern codes for
        '   this library
        ' *************************************************************
        Const sPROCEDURE As String = "GetAllPatternCodes"

        Dim sNativeStack As String = String.Empty

        Try

            ' Twenty-four entries, one per enuCandle member after All; a code added here also
            ' needs a case in PatternDescriptionFromCode and one in FilterSubpattern.
            GetAllPatternCodes = New String() {"HL", "HS", "B", "PL",
                "PS", "E", "R", "IL", "IS", "C", "K", "J", "ML", "MS",
                "UL", "US", "OL", "OS", "3L", "3S", "SL", "SS", "T", "D"}

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & _
                vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Separates the key into pattern number, code, candle index and parameter ID with
    ''' ParseThePatternKey and returns only the code; FilterSubpattern calls this once for each
    ''' result it checks.
    ''' </summary>
    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String

        ' *************************************************************
        ' COMMENTS: Override that returns the pattern code for the
        '   given Key. This will be called from a specific indicator's
        '   object so it will know what code it is dealing with, and it
        '   needs to be able to parse those results from the whole
        '   string returned from the FindPatterns function.
        ' PARAMETERS: sKey - The string containing the pattern code
        '   to parse
        ' RETURNS: String containing code
        ' *************************************************************
        Const sPROCEDURE As String = "GetPatternCodeFromKey"

        Dim sNativeStack As String = String.Empty

        Try

            Dim sPatternCode As String
            Dim nPatternNum As String
            Dim nCandleIndex As String
            Dim nParameterID As String

            ' ParseThePatternKey fills all four locals, but only sPatternCode is read afterwards.
            ParseThePatternKey(sKey, nPatternNum, sPatternCode,
                nCandleIndex, nParameterID)

            GetPatternCodeFromKey = sPatternCode

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & _
                vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Scans records from the larger of nStartRec and 5 up to nEndRec. When parameter 0 is not All,
    ''' it passes the collected results through FilterSubpattern before returning them. Returns
    ''' Nothing when oDP is missing or empty, when the MACD histogram fails, when no pattern is
    ''' found, or when the filter keeps none.
    ''' </summary>
    Public Overrides Function FindPatterns( _
        ByVal oDP As CNSDPBase, _
        ByVal oIndicatorLib As CIndicatorLibBase, _
        ByVal atPrevResults() As TypePatternResult, _
        ByVal nStartRec As Integer, _
        ByVal nEndRec As Integer) _
        As ZenveLor.CPatternBase.TypePatternResult()
        ' *************************************************************
        ' COMMENTS: Return all found occurrences in given range.
        '   For chart engines to determine appropriate "context sensitive
        '   help", a string array can be optionally passed in of the type
        '   "<Indicator description> <Situation Description>". For
        '   example, "30 Week Moving Average Parallel".
        ' PARAMETERS: oDP - Historical price data, only pass the base
        '   class of the object in case the chart engine expects to have
        '   one COTDPBase to give all indicators access to OHLCV ticks
        ' *************************************************************
        Const sPROCEDURE As String = "FindPatterns"

        Dim sNativeStack As String = String.Empty

        Try

            ' Direction per record, indexed by record number; only bars that pass the trend filter
            ' are set, and every other slot keeps the array's default value.
            Dim anCandleDirection() As enuDirection
            Dim afMACDHist() As Single
            Dim lCurrentCandleCount As Integer
            Dim j As Integer
            Dim oDPOT As COTDPBase
            Dim fRangeAvg As Single
            Dim fCandleAvg As Single
            Dim fCandleRange As Single
            Dim fCandleBody As Single
            Dim fUpperShadow As Single
            Dim fBullishCandleRange As Single
            Dim fBullishCandleBody As Single
            Dim fBullishUpperShadow As Single
            Dim fBearishCandleRange As Single
            Dim fBearishCandleBody As Single
            Dim fBearishUpperShadow As Single
            ' tPatternData, tPatternResult and lPatternCount start empty and the same three
            ' variables go to every helper call on every bar; tPatternResult is what the method
            ' returns afterwards.
            Dim tPatternData() As TypePatternData
            Dim tPatternResult() As TypePatternResult
            Dim lPatternCount As Integer
            Dim lLoop1 As Integer

            ' oDPOT views the same data object as COTDPBase so the trend filter can read ArrTBO;
            ' the assignment comes before the Nothing check, which still catches missing data.
            oDPOT = oDP

            ' Missing or empty data ends the method with Nothing before any indicator work.
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Function

            ' for speed, calculate indicator arrays once
            If Not oIndicatorLib.indMACDHistogram(0, nEndRec + 1,
                oDP.ArrClose, 8, 24, 5, afMACDHist) Then
                ' If the histogram cannot be computed no bar can get a direction, so the method
                ' returns Nothing.
                Exit Function
            End If

            ' Sized so indexes 0 to nEndRec are valid, and the helpers receive the whole array
            ' together with the current index j.
            ReDim anCandleDirection(nEndRec)
            ' Starting at 5 keeps j - 5 in the trend filter at record 0 or later: nStartRec of 2
            ' still begins at 5, nStartRec of 40 begins at 40, and an nEndRec below the start runs
            ' the loop zero times.
            For j = Math.Max(nStartRec, 5) To nEndRec

                ' trend filter the patterns
                If oDPOT.ArrTBO(j) - oDPOT.ArrTBO(j - 5) <= 5 Then
                    ' Only bars whose ArrTBO value rose by at most 5 over the previous five
                    ' records reach this point. For example, 105 against 100 passes, 106 against
                    ' 100 skips the bar and all its checks, and a fall always passes. A histogram
                    ' value above zero marks the bar Up, so 0.3 gives Up while 0 or -0.3 gives
                    ' Down.
                    anCandleDirection(j) = IIf(afMACDHist(j) > 0, enuDirection.enuDirectionUp,
                        enuDirection.enuDirectionDown)

                    ' Called with bar index j ahead of the helpers, which take these measurement
                    ' variables as input. The argument order differs from the declaration order,
                    ' so keep each variable in its slot when editing.
                    CandleMeasurements(oDP.ArrOpen, oDP.ArrClose, oDP.ArrHigh, oDP.ArrLow,
                        fCandleRange, fBullishCandleBody, fBullishUpperShadow, fBearishCandleRange, fRangeAvg, fUpperShadow,
                        fBearishUpperShadow, fBullishCandleRange, fCandleBody, fBearishCandleBody, fCandleAvg, j)

                    ' The helpers run in a fixed order for each bar: one-bar, two-bar, three-bar
                    ' and then five-bar, with bullish before bearish at each size.
                    Call OneBarBullishPatterns(j, oDP, anCandleDirection, fCandleRange,
                        fCandleBody, fUpperShadow, msName, NumMeasurements, tPatternData,
                        tPatternResult, lPatternCount, True)
                    Call OneBarBearishPatterns(j, oDP, anCandleDirection, fCandleRange,
                        fCandleBody, fUpperShadow, msName, NumMeasurements, tPatternData,
                        tPatternResult, lPatternCount, True)
                    Call TwoBarBullishPatterns(j, oDP, anCandleDirection, fCandleRange,
                        fCandleBody, fUpperShadow, fBullishCandleBody, fBearishCandleBody,
                        fBearishUpperShadow, msName, NumMeasurements, enuCandleType.All,
                        tPatternData, tPatternResult, lPatternCount, True)
                    Call TwoBarBearishPatterns(j, oDP, anCandleDirection, fCandleRange,
                        fCandleBody, fUpperShadow, fBullishCandleBody, fBearishCandleBody,
                        fBearishUpperShadow, msName, NumMeasurements, enuCandleType.All,
                        tPatternData, tPatternResult, lPatternCount, True)
                    Call ThreeBarBullishPatterns(j, oDP, anCandleDirection, fCandleRange,
                        fCandleBody, fUpperShadow, fBullishCandleBody, fBearishUpperShadow,
                        fBullishUpperShadow, fBullishCandleRange, msName, NumMeasurements,
                        enuCandleType.All, tPatternData, tPatternResult, lPatternCount, True)
                    Call ThreeBarBearishPatterns(j, oDP, anCandleDirection, fCandleRange,
                        fCandleBody, fUpperShadow, fBullishCandleBody, fBearishUpperShadow,
                        fBullishUpperShadow, fBullishCandleRange, msName, NumMeasurements,
                        enuCandleType.All, tPatternData, tPatternResult, lPatternCount, True)
                    Call FiveBarBullishPatterns(j, oDP, anCandleDirection, fCandleRange,
                        fBullishCandleBody, fBullishUpperShadow, fBearishCandleRange,
                        fRangeAvg, msName, NumMeasurements, enuCandleType.All,
                        tPatternData, tPatternResult, lPatternCount, True)
                    Call FiveBarBearishPatterns(j, oDP, anCandleDirection, fCandleRange,
                        fBullishCandleBody, fBullishUpperShadow, fBearishCandleRange,
                        fRangeAvg, msName, NumMeasurements,
                        tPatternData, tPatternResult, lPatternCount, True)

                End If 'trend filter
            Next j

            ' now we have enough data to finish the pattern specific logic, such
            '   as the various trend filters, which need a prior move, or ones that
            '   are a composite of other patterns below...

            If Not tPatternResult Is Nothing Then

                ' prune the results based on user's choice for patterns to group together
                tPatternResult = FilterSubpattern(tPatternResult)

            End If

            ' return the type as an array
            FindPatterns = tPatternResult

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            ' A caught exception leaves the function returning Nothing, even if patterns were
            ' already found on earlier bars.
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & _
                vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' The same scan as FindPatterns, but over every record from 5 to NumRec - 1. It returns the
    ''' pattern data array rather than results and skips FilterSubpattern, so PlotAllPatterns draws
    ''' every pattern type whatever parameter 0 holds.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase,
            ByVal oIndicatorLib As CIndicatorLibBase) _
                As CPatternBase.TypePatternData()
        ' *************************************************************
        ' COMMENTS: Return array of all signals for the given OHLCV data
        ' *************************************************************
        Const sPROCEDURE As String = "FindAllPatterns"

        Dim sNativeStack As String = String.Empty

        Try

            Dim anCandleDirection() As enuDirection
            Dim afMACDHist() As Single
            Dim j As Integer
            Dim oDPOT As COTDPBase
            Dim afCandleRange() As Single
            Dim fRangeAvg As Single
            Dim fCandleAvg As Single
            Dim fCandleRange As Single
            Dim fCandleBody As Single
            Dim fUpperShadow As Single
            Dim fBullishCandleRange As Single
            Dim fBullishCandleBody As Single
            Dim fBullishUpperShadow As Single
            Dim fBearishCandleRange As Single
            Dim fBearishCandleBody As Single
            Dim fBearishUpperShadow As Single
            Dim tPatternData() As TypePatternData
            Dim tPatternResult() As TypePatternResult
            Dim lPatternCount As Integer

            oDPOT = oDP
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Function

            ' for speed, calculate indicator arrays once
            If Not oIndicatorLib.indMACDHistogram(0, oDP.NumRec,
                oDP.ArrClose, 8, 24, 5, afMACDHist) Then
                ' A failed histogram returns Nothing, which PlotAllPatterns treats as no patterns.
                Exit Function
            End If

            ' Sized to the last record index. With NumRec of 5 or fewer, the loop below does not
            ' run and the method returns Nothing.
            ReDim anCandleDirection(oDP.NumRec - 1)
            For j = 5 To oDP.NumRec - 1

                ' trend filter the patterns
                If oDPOT.ArrTBO(j) - oDPOT.ArrTBO(j - 5) <= 5 Then
                    ' Same ArrTBO filter and histogram-sign rule as in FindPatterns, applied to
                    ' each record.
                    anCandleDirection(j) = IIf(afMACDHist(j) > 0, enuDirection.enuDirectionUp,
                        enuDirection.enuDirectionDown)

                    CandleMeasurements(oDP.ArrOpen, oDP.ArrClose, oDP.ArrHigh, oDP.ArrLow,
                        fCandleRange, fBullishCandleBody, fBullishUpperShadow, fBearishCandleRange, fRangeAvg, fUpperShadow,
                        fBearishUpperShadow, fBullishCandleRange, fCandleBody, fBearishCandleBody, fCandleAvg, j)

                    Call OneBarBullishPatterns(j, oDP, anCandleDirection, fCandleRange,
                        fCandleBody, fUpperShadow, msName, NumMeasurements, tPatternData,
                        tPatternResult, lPatternCount, True)
                    Call OneBarBearishPatterns(j, oDP, anCandleDirection, fCandleRange,
                        fCandleBody, fUpperShadow, msName, NumMeasurements, tPatternData,
                        tPatternResult, lPatternCount, True)
                    Call TwoBarBullishPatterns(j, oDP, anCandleDirection, fCandleRange,
                        fCandleBody, fUpperShadow, fBullishCandleBody, fBearishCandleBody,
                        fBearishUpperShadow, msName, NumMeasurements, enuCandleType.All,
                        tPatternData, tPatternResult, lPatternCount, True)
                    Call TwoBarBearishPatterns(j, oDP, anCandleDirection, fCandleRange,
                        fCandleBody, fUpperShadow, fBullishCandleBody, fBearishCandleBody,
                        fBearishUpperShadow, msName, NumMeasurements, enuCandleType.All,
                        tPatternData, tPatternResult, lPatternCount, True)
                    Call ThreeBarBullishPatterns(j, oDP, anCandleDirection, fCandleRange,
                        fCandleBody, fUpperShadow, fBullishCandleBody, fBearishUpperShadow,
                        fBullishUpperShadow, fBullishCandleRange, msName, NumMeasurements,
                        enuCandleType.All, tPatternData, tPatternResult, lPatternCount, True)
                    Call ThreeBarBearishPatterns(j, oDP, anCandleDirection, fCandleRange,
                        fCandleBody, fUpperShadow, fBullishCandleBody, fBearishUpperShadow,
                        fBullishUpperShadow, fBullishCandleRange, msName, NumMeasurements,
                        enuCandleType.All, tPatternData, tPatternResult, lPatternCount, True)
                    Call FiveBarBullishPatterns(j, oDP, anCandleDirection, fCandleRange,
                        fBullishCandleBody, fBullishUpperShadow, fBearishCandleRange,
                        fRangeAvg, msName, NumMeasurements, enuCandleType.All,
                        tPatternData, tPatternResult, lPatternCount, True)
                    Call FiveBarBearishPatterns(j, oDP, anCandleDirection, fCandleRange,
                        fBullishCandleBody, fBullishUpperShadow, fBearishCandleRange,
                        fRangeAvg, msName, NumMeasurements,
                        tPatternData, tPatternResult, lPatternCount, True)

                End If 'trend filter
            Next j

            ' now we have enough data to finish the pattern specific logic, such
            '   as the various trend filters, which need a prior move, or ones that
            '   are a composite of other patterns below...

            ' return the type as an array
            FindAllPatterns = tPatternData

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            ' After a caught exception the function returns Nothing, so the caller draws nothing.
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & _
                vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Recomputes all patterns through FindAllPatterns on each call, then draws one rectangle per
    ''' pattern covering its record span and the lowest to highest price in it, whether or not that
    ''' span is visible.
    ''' </summary>
    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase,
                                         ByVal oIndicatorLib As CIndicatorLibBase,
                                         ByVal oPlot As CSystemPlotBase)
        ' *************************************************************
        ' COMMENTS: Plot all occurrences of this pattern. oPlot will normally
        '   be a Graph object for desktop apps, or a Canvas object for web
        '   apps, but can be anything that exposes the methods needed
        '   to render the patterns
        ' *************************************************************
        Const sPROCEDURE As String = "PlotAllPatterns"

        Dim sNativeStack As String = String.Empty

        Try

            Dim tPatternData() As TypePatternData
            Dim nIndex As Integer
            Dim nDir As Integer
            Dim lLoop1 As Integer
            Dim nEndRec As Integer
            Dim nHighRec As Integer
            Dim nLowRec As Integer
            Dim fHigh As Single
            Dim fLow As Single

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub

            ' get complete array of all patterns in all records
            tPatternData = FindAllPatterns(oDP, oIndicatorLib)

            ' if we have none, then leave
            If tPatternData Is Nothing OrElse tPatternData.Length = 0 Then Exit Sub

            ' loop thru all patterns found and plot each in current date range
            For lLoop1 = 0 To tPatternData.Length - 1
                ' The With block's .nStartRec and .nEndRec, not the local nEndRec of the same
                ' name, set each rectangle's span.
                With tPatternData(lLoop1)
                    ' enuLong maps to the up styling and every other direction to the down
                    ' styling; nDir then picks colour, style and width from the line setting
                    ' arrays.
                    nDir = IIf(.nDirection = enuSignalSign.enuLong,
                            enuDirection.enuDirectionUp, enuDirection.enuDirectionDown)

                    ' get the high/low over the range of the detected pattern
                    Call GetExtremes(oDP, .nStartRec, .nEndRec, fHigh, fLow,
                           nHighRec, nLowRec)

                    ' plot the rect, we'll do this if it's in visible date range or not
                    Call oPlot.PlotPriceEngulfRect(.nStartRec, .nEndRec,
                            fLow, fHigh,
                            manLineColor(nDir), manLineStyle(nDir), manLineWidth(nDir))
                End With
            Next lLoop1

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & _
                vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Draws a single rectangle over the span the caller passes in nStartRec and nEndRec; the only
    ''' field read from tResult is its direction.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase,
                                             ByVal oIndicatorLib As CIndicatorLibBase,
                                             ByVal oPlot As CSystemPlotBase,
                                             ByVal tResult As TypePatternResult,
                                             ByVal nStartRec As Integer,
                                             ByVal nEndRec As Integer)
        ' *************************************************************
        ' COMMENTS: Plot a specific occurrence of this pattern within the
        '   specific date range. oPlot will normally be a Graph object
        '   for desktop apps, or a Canvas object for web applications,
        '   but can be anything that exposes the methods needed to render
        '   the pattern
        ' *************************************************************
        Const sPROCEDURE As String = "PlotSpecificPattern"

        Dim sNativeStack As String = String.Empty

        Try

            Dim nIndex As Integer
            Dim nHighRec As Integer
            Dim nLowRec As Integer
            Dim nDir As Integer
            Dim fHigh As Single
            Dim fLow As Single

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub

            ' Same direction rule as in PlotAllPatterns: enuLong gives up styling, anything else
            ' down.
            nDir = IIf(tResult.nDirection = enuSignalSign.enuLong, enuDirection.enuDirectionUp, enuDirection.enuDirectionDown)

            ' get the high/low over the range of the detected pattern
            Call GetExtremes(oDP, nStartRec, nEndRec, fHigh, fLow, nHighRec, nLowRec)

            ' plot the rect, we'll do this if it's in visible date range or not
            Call oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, fLow, fHigh,
                    manLineColor(nDir), manLineStyle(nDir), manLineWidth(nDir))

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & _
                vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Keeps, in their original order, only the results whose code matches the enuCandle member in
    ''' parameter 0. For example, with the parameter at 13 (MorningStar) and results coded J, ML, E,
    ''' ML, the two ML entries come back. If nothing matches, the result is Nothing. Unlike the
    ''' other members it has no error handler, so a failure reaches the Catch in FindPatterns.
    ''' </summary>
    Private Function FilterSubpattern(ByRef atResults() As TypePatternResult) As TypePatternResult()
        ' *************************************************************
        ' COMMENTS: Remove the types of patterns that do not match the
        '   desired single specified pattern.
        ' *************************************************************
        Const sPROCEDURE As String = "FilterSubpattern"

        ' All (0) returns the caller's array itself unchanged; any non-zero value goes on to the
        ' per-code loop.
        If mafParamValue(0) = 0 Then Return atResults

        Dim lLoop1 As Integer
        Dim sPatternCode As String
        Dim bAddItem As Boolean
        Dim alPatternCount As Integer

        ' Starts as Nothing, so a run with no match returns Nothing rather than an empty array.
        Dim atReturn() As TypePatternResult = Nothing

        For lLoop1 = 0 To atResults.Length - 1

            ' get the pattern code only
            sPatternCode = GetPatternCodeFromKey(atResults(lLoop1).sPatternKey)

            ' this filters the x percent that we want
            Select Case CInt(mafParamValue(0))
                ' CInt turns the stored Single into a member number, and each case compares
                ' against the code that GetAllPatternCodes lists for that member.
                Case enuCandle.Hammer
                    bAddItem = (sPatternCode = "HL")
                Case enuCandle.HangingMan
                    bAddItem = (sPatternCode = "HS")
                Case enuCandle.BeltHold
                    bAddItem = (sPatternCode = "B")
                Case enuCandle.PiercingLines
                    bAddItem = (sPatternCode = "PL")
                Case enuCandle.DarkCloudCover
                    bAddItem = (sPatternCode = "PS")
                Case enuCandle.EngulfingLines
                    bAddItem = (sPatternCode = "E")
                Case enuCandle.Harami
                    bAddItem = (sPatternCode = "R")
                Case enuCandle.InvertedHammer
                    bAddItem = (sPatternCode = "IL")
                Case enuCandle.ShootingStar
                    bAddItem = (sPatternCode = "IS")
                Case enuCandle.Counterattack
                    bAddItem = (sPatternCode = "C")
                Case enuCandle.Kicking
                    bAddItem = (sPatternCode = "K")
                Case enuCandle.DojiStar
                    bAddItem = (sPatternCode = "J")
                Case enuCandle.MorningStar
                    bAddItem = (sPatternCode = "ML")
                Case enuCandle.EveningStar
                    bAddItem = (sPatternCode = "MS")
                Case enuCandle.ThreeInsideUp
                    bAddItem = (sPatternCode = "UL")
                Case enuCandle.ThreeInsideDown
                    bAddItem = (sPatternCode = "US")
                Case enuCandle.ThreeOutsideUp
                    bAddItem = (sPatternCode = "OL")
                Case enuCandle.ThreeOutsideDown
                    bAddItem = (sPatternCode = "OS")
                Case enuCandle.ThreeWhiteSoldiers
                    bAddItem = (sPatternCode = "3L")
                Case enuCandle.ThreeBlackCrows
                    bAddItem = (sPatternCode = "3S")
                Case enuCandle.StickSandwich
                    bAddItem = (sPatternCode = "SL")
                Case enuCandle.SideBySideWhiteLines
                    bAddItem = (sPatternCode = "SS")
                Case enuCandle.Tasuki
                    bAddItem = (sPatternCode = "T")
                Case enuCandle.ThreeMethods
                    bAddItem = (sPatternCode = "D")
            End Select

            ' Kept results are appended one slot at a time with ReDim Preserve. alPatternCount is
            ' both the next free index and the running count, so after three kept items the array
            ' has indexes 0 to 2 and the count is 3.
            If bAddItem Then

                ' increase the found counter
                ReDim Preserve atReturn(alPatternCount)

                atReturn(alPatternCount) = atResults(lLoop1)

                alPatternCount += 1

            End If
        Next lLoop1

        Return atReturn

    End Function

    ''' <summary>
    ''' Reports every parameter index as editable; nIndex does not affect the answer.
    ''' </summary>
    Default Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            ' *************************************************************
            ' COMMENTS: Some param inputs should be disabled since they are
            '   a constant representing a choice from a set of available
            '   choices
            ' *************************************************************
            Const sPROCEDURE As String = "ParameterEditable"

            Dim sNativeStack As String = String.Empty

            Try

                ParameterEditable = True

            Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & _
                    vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for any range, data and index, so callers get no measurement array from this
    ''' class.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements(
                    ByVal nStartRec As Integer,
                    ByVal nEndRec As Integer,
                    ByVal oDP As CNSDPBase,
                    ByVal oSignals As CSignalsBase,
                    ByVal oIndicators As CIndicatorLibBase,
                    ByVal nIndex As Integer) As Single()
        ' *************************************************************
        ' COMMENTS: If any pattern measurements are calculated, override
        '   this function to calc and return them
        ' *************************************************************
        Const sPROCEDURE As String = "CalculateSystemMeasurements"

        Dim sNativeStack As String = String.Empty

        Try

            Return Nothing

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & _
                vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns False on every call.
    ''' </summary>
    Public Overrides ReadOnly Property UsesTerm() As Boolean
        Get
            ' *************************************************************
            ' COMMENTS: If the object does not implement an article, then set
            '   this to false so UI does not display it
            ' *************************************************************
            Const sPROCEDURE As String = "UsesTerm"

            Dim sNativeStack As String = String.Empty

            Try

                Return False

            Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeStack)
                modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & _
                    vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
            End Try
        End Get
    End Property

End Class
