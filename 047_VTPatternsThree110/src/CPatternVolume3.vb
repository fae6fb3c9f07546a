' Detects a volume chart pattern: a bar whose volume falls inside a band of multiples of its
' recent average, followed a few bars later by a break above or below that bar's high or low. The
' signal is classed as "climax" or "trend" by the sign and run length of a MACD histogram at the
' spike bar. FindPatterns scans a requested record range and FindAllPatterns scans the whole
' series; both share MovingAverageVolume for the volume series and AddPattern for building
' records. The plotting routines draw the found records over price and volume. The public
' parameter values are read by index throughout, so their order set in the constructor must be
' kept.
Imports ZenveLor
Imports ZenveLor.CPatternBase
Imports ZenveLor.CIndicatorLibBase
Public Class CPatternVolume3
    Inherits ZenveLor.CPatternBase

    ''' <summary>
    ''' Parameter order is fixed by index: 0 volume type, 1 climax run, 2 trend run, 3 breakout
    ''' offset, 4 average length, 5 minimum factor, 6 maximum factor. Every scan and AddPattern read
    ''' mafParamValue by these positions.
    ''' </summary>
    Public Sub New()
        InitializeDescription("Volume", "VOL3", "Volume spikes within a band around the average volume, followed by a breakout, after long (climax) or short (trend) MACD histogram runs.")
        ' Display slot 0 is bearish and slot 1 bullish; the plot routines pick manLineColor(1) for
        ' long signals and manLineColor(0) for short ones.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' Defaults are: all volume types, climax run 10, trend run 3, breakout one bar after the
        ' spike, 20-bar average, and volume between 1.5 and 10 times that average.
        InitializeParameters(7, New String() {"Volume Type", "Climax Run", "Trend Run", "Breakout Offset", "Volume Average Length", "Minimum Volume Factor", "Maximum Volume Factor"}, _
                             New enuParamType() {enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, _
                             New Single() {enuVolumeType.All, 10, 3, 1, 20, 1.5, 10})
        mabParmIsEditable = New Boolean() {True, True, True, True, True, True, True}
        ' Binds parameter 0 to enuVolumeType, so its stored value 0, 1 or 2 selects All,
        ' ClimaxOnly or TrendOnly.
        InitializeParameterEnum(0, GetType(enuVolumeType))
        ' The three measurement names match afMeasurements slots 0 to 2 as filled in AddPattern:
        ' type code, histogram value and volume excess ratio.
        InitializeSystemMeasurements(3, New String() {"Volume Type", "MACD Histogram", "Volume Ratio"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
        CPRM3 = True
    End Sub
    ''' <summary>
    ''' Filters the scans: ClimaxOnly suppresses the trend branches and TrendOnly suppresses the
    ''' climax branches, while All lets every branch fire.
    ''' </summary>
    Private Enum enuVolumeType
        All = 0
        ClimaxOnly = 1
        TrendOnly = 2
    End Enum
    ''' <summary>
    ''' Index-aligned with the seven parameters; NumUserParms and ParameterEditable read it.
    ''' </summary>
    Public mabParmIsEditable() As Boolean
    Private mnNumUserEditable As Integer
    ''' <summary>
    ''' Text returned by PatternDescriptionFromCode for codes "C" and "T".
    ''' </summary>
    Private Const CLIMAX As String = "Volume Climax"
    Private Const TREND As String = "Volume Trend"
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sErrorString As String = String.Empty
        Try
            ' The volume type may be 0 (All), but every other parameter must be positive; a zero
            ' run, offset, length or factor fails the check.
            If mafParamValue(0) >= 0 And mafParamValue(1) > 0 And mafParamValue(2) > 0 And mafParamValue(3) > 0 And mafParamValue(4) > 0 And mafParamValue(5) > 0 And mafParamValue(6) > 0 Then
                ValidParameters = True
                Exit Function
            End If
            sErrorDescription = "Not all parameters are set!"
            ValidParameters = False
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorString, False)
        End Try
    End Function
    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Dim sErrorString As String = String.Empty
        Try
            Dim sDescription As String
            ' Any code other than "C" or "T" leaves sDescription unset, so Nothing is returned.
            Select Case sCode
                Case "C" : sDescription = CLIMAX
                Case "T" : sDescription = TREND
            End Select
            PatternDescriptionFromCode = sDescription
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorString, False)
        End Try
    End Function
    ''' <summary>
    ''' Lists exactly two codes, matching the values that AddPattern writes into sPatternCode.
    ''' </summary>
    Public Overrides Function GetAllPatternCodes() As String()
        Dim sErrorString As String = String.Empty
        Try
            Dim aCodes(1) As String
            aCodes(0) = "C" 'Climax
            aCodes(1) = "T" 'Trend
            GetAllPatternCodes = aCodes
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorString, False)
        End Try
    End Function
    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Dim sErrorString As String = String.Empty
        Try
            Dim sParsedCode As String
            Dim sTerm As String
            Dim sDirection As String
            Dim nPatternID As String
            ' Only the parsed code is used; the pattern ID, term and direction outputs are
            ' discarded.
            ParseThePatternKey(sKey, nPatternID, sParsedCode, sTerm, sDirection)
            GetPatternCodeFromKey = sParsedCode
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorString, False)
        End Try
    End Function
    ''' <summary>
    ''' Counts the True entries of mabParmIsEditable; with the constructor's array this gives 7.
    ''' </summary>
    Public ReadOnly Property NumUserParms() As Integer
        Get
            Dim sErrorString As String = String.Empty
            Try
                Dim i As Integer
                Dim n As Integer
                For i = 0 To UBound(mabParmIsEditable)
                    If mabParmIsEditable(i) Then n += 1
                Next
                NumUserParms = n
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorString)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorString, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Scans bars up to nEndRec and returns only the result records that AddPattern builds, or
    ''' Nothing when no data, no histogram or no match.
    ''' </summary>
    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal atPrevResults() As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As TypePatternResult()
        Dim sErrorString As String = String.Empty
        Try
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                FindPatterns = Nothing
                Exit Function
            End If
            Dim afMACDHist() As Single
            Dim anNumBars() As Integer
            Dim anCounter() As enuDirection
            Dim afVolume() As Single
            Dim atPatternData() As TypePatternData
            Dim atResults() As TypePatternResult
            Dim nNumPatterns As Integer
            ' The histogram uses fixed settings 8, 24 and 5 rather than user parameters; if it
            ' cannot be computed, the scan returns Nothing.
            If Not oIndicatorLib.indMACDHistogram(0, nEndRec + 1, oDP.ArrClose, 8, 24, 5, afMACDHist) Then
                FindPatterns = Nothing
                Exit Function
            End If
            ReDim anCounter(nEndRec)
            ReDim anNumBars(nEndRec)
            ReDim afVolume(oDP.NumRec - 1)
            afVolume = oDP.ArrVolume
            Dim arrMeasurement() As Single
            Dim arrMovingAverageVolume() As Single
            ' Starts offset + 3 bars before nStartRec so that the two-bar volume mean exists at
            ' nAvgVol - 2, the earliest index the band test reads. The outputs are named the other
            ' way round: arrMeasurement receives the N-bar average volume and
            ' arrMovingAverageVolume the two-bar mean.
            MovingAverageVolume(nStartRec - CInt(mafParamValue(3)) - 3, nEndRec, afVolume, arrMeasurement, arrMovingAverageVolume)
            Dim avgVol As Single
            Dim i As Integer
            ' The lower bound length + offset + 3 keeps nAvgVol - 2 at or above the average
            ' length, so every average the test reads has been computed. With defaults the first
            ' bar is 24.
            For i = Math.Max(nStartRec, CInt(mafParamValue(4)) + CInt(mafParamValue(3)) + 3) To nEndRec
                ' Marks each bar as up or down by the histogram sign; a value of exactly zero
                ' counts as down.
                anCounter(i) = IIf(afMACDHist(i) > 0, enuDirection.enuDirectionUp, enuDirection.enuDirectionDown)
                If i > 0 Then
                    ' anNumBars holds how many bars the current sign has lasted minus one: it
                    ' resets to 0 on a sign change and grows by one otherwise. Counting begins at
                    ' the loop start, since earlier entries keep their default zeros.
                    anNumBars(i) = anNumBars(i - 1) + 1
                    If anCounter(i - 1) <> anCounter(i) Then anNumBars(i) = 0
                End If
                ' nAvgVol is the spike bar, offset + 1 bars before the breakout bar i; with offset
                ' 1 and i = 50 the spike is bar 48.
                Dim nAvgVol As Integer = i - CInt(mafParamValue(3)) - 1
                ' Stops the scan when bar i plus the offset would pass the record count.
                If i + CInt(mafParamValue(3)) > oDP.NumRec Then
                    Exit For
                End If
                ' Spike test: volume strictly inside the band between the minimum and maximum
                ' multiples of the average, the two-bar mean rising over the three bars ending at
                ' the spike, and the two-bar mean just after the spike above the one at bar i.
                ' When the average is 0 (no positive volume in the window), the band cannot hold,
                ' so the division below is never reached.
                If afVolume(nAvgVol) > mafParamValue(5) * arrMeasurement(nAvgVol) And afVolume(nAvgVol) < mafParamValue(6) * arrMeasurement(nAvgVol) And _
                   arrMovingAverageVolume(nAvgVol - 2) < arrMovingAverageVolume(nAvgVol - 1) And arrMovingAverageVolume(nAvgVol - 1) < arrMovingAverageVolume(nAvgVol) And arrMovingAverageVolume(nAvgVol + 1) > arrMovingAverageVolume(i) Then
                    ' Excess of spike volume over its average as a fraction: volume 300 against an
                    ' average of 100 gives 2.0.
                    avgVol = (afVolume(nAvgVol) - arrMeasurement(nAvgVol)) / arrMeasurement(nAvgVol)
                    ' Only the first matching branch fires, so each bar yields at most one
                    ' pattern. A down run at least the climax length with a break above the spike
                    ' high is a long climax. An up run of at least the trend length with the same
                    ' break is a long trend. The two short cases mirror these using lows. Example
                    ' with defaults: a down run of 12 bars and a higher high gives a long climax
                    ' before the short-trend test is reached.
                    If anCounter(nAvgVol) = enuDirection.enuDirectionDown And anNumBars(nAvgVol) >= mafParamValue(1) And oDP.High(i) > oDP.High(nAvgVol) And CInt(mafParamValue(0)) <> enuVolumeType.TrendOnly Then
                        'Выявляем Climax
                        AddPattern(atPatternData, atResults, nNumPatterns, oDP, i, enuSignalSign.enuLong, avgVol, afMACDHist, anNumBars, True)
                        nNumPatterns += 1
                    ElseIf anCounter(nAvgVol) = enuDirection.enuDirectionUp And anNumBars(nAvgVol) >= mafParamValue(2) And oDP.High(i) > oDP.High(nAvgVol) And CInt(mafParamValue(0)) <> enuVolumeType.ClimaxOnly Then
                        'Выявляем Trend
                        AddPattern(atPatternData, atResults, nNumPatterns, oDP, i, enuSignalSign.enuLong, avgVol, afMACDHist, anNumBars, False)
                        nNumPatterns += 1
                    ElseIf anCounter(nAvgVol) = enuDirection.enuDirectionUp And anNumBars(nAvgVol) >= mafParamValue(1) And oDP.Low(i) < oDP.Low(nAvgVol) And CInt(mafParamValue(0)) <> enuVolumeType.TrendOnly Then
                        'Выявляем Climax
                        AddPattern(atPatternData, atResults, nNumPatterns, oDP, i, enuSignalSign.enuShort, avgVol, afMACDHist, anNumBars, True)
                        nNumPatterns += 1
                    ElseIf anCounter(nAvgVol) = enuDirection.enuDirectionDown And anNumBars(nAvgVol) >= mafParamValue(2) And oDP.Low(i) < oDP.Low(nAvgVol) And CInt(mafParamValue(0)) <> enuVolumeType.ClimaxOnly Then
                        'Выявляем Trend
                        AddPattern(atPatternData, atResults, nNumPatterns, oDP, i, enuSignalSign.enuShort, avgVol, afMACDHist, anNumBars, False)
                        nNumPatterns += 1
                    End If
                End If
            Next
            ' atResults stays Nothing when no bar matched.
            FindPatterns = atResults
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorString, False)
        End Try
    End Function
    ''' <summary>
    ''' Same detection as FindPatterns over every record, returning the pattern data records instead
    ''' of results.
    ''' </summary>
    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()
        Dim sErrorString As String = String.Empty
        Try
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                FindAllPatterns = Nothing
                Exit Function
            End If
            Dim afMACDHist() As Single
            Dim anNumBars() As Integer
            Dim anCounter() As enuDirection
            Dim afVolume() As Single
            Dim atPatternData() As TypePatternData
            Dim nNumPatterns As Integer
            ' Computes the histogram over all NumRec records.
            If Not oIndicatorLib.indMACDHistogram(0, oDP.NumRec, oDP.ArrClose, 8, 24, 5, afMACDHist) Then
                FindAllPatterns = Nothing
                Exit Function
            End If
            ReDim anCounter(oDP.NumRec - 1)
            ReDim anNumBars(oDP.NumRec - 1)
            ReDim afVolume(oDP.NumRec - 1)
            afVolume = oDP.ArrVolume
            Dim arrMeasurement() As Single
            Dim arrMovingAverageVolume() As Single
            ' Computes averages from record 0; MovingAverageVolume itself raises the start to the
            ' average length.
            MovingAverageVolume(0, oDP.NumRec - 1, afVolume, arrMeasurement, arrMovingAverageVolume)
            Dim avgVol As Single
            Dim i As Integer
            ' Same bounds as FindPatterns, so with defaults scanning begins at bar 24.
            For i = CInt(mafParamValue(4)) + CInt(mafParamValue(3)) + 3 To oDP.NumRec - 1
                anCounter(i) = IIf(afMACDHist(i) > 0, enuDirection.enuDirectionUp, enuDirection.enuDirectionDown)
                If i > 0 Then
                    anNumBars(i) = anNumBars(i - 1) + 1
                    If anCounter(i - 1) <> anCounter(i) Then anNumBars(i) = 0
                End If
                Dim nAvgVol As Integer = i - CInt(mafParamValue(3)) - 1
                ' The stop test uses NumRec - 1 here, so bar i plus the offset must stay within
                ' the last record.
                If i + CInt(mafParamValue(3)) > oDP.NumRec - 1 Then
                    Exit For
                End If
                If afVolume(nAvgVol) > mafParamValue(5) * arrMeasurement(nAvgVol) And afVolume(nAvgVol) < mafParamValue(6) * arrMeasurement(nAvgVol) And _
                   arrMovingAverageVolume(nAvgVol - 2) < arrMovingAverageVolume(nAvgVol - 1) And arrMovingAverageVolume(nAvgVol - 1) < arrMovingAverageVolume(nAvgVol) And arrMovingAverageVolume(nAvgVol + 1) > arrMovingAverageVolume(i) Then
                    avgVol = (afVolume(nAvgVol) - arrMeasurement(nAvgVol)) / arrMeasurement(nAvgVol)
                    If anCounter(nAvgVol) = enuDirection.enuDirectionDown And anNumBars(nAvgVol) >= mafParamValue(1) And oDP.High(i) > oDP.High(nAvgVol) And CInt(mafParamValue(0)) <> enuVolumeType.TrendOnly Then
                        'Выявляем Climax
                        AddPattern(atPatternData, Nothing, nNumPatterns, oDP, i, enuSignalSign.enuLong, avgVol, afMACDHist, anNumBars, True)
                        nNumPatterns += 1
                    ElseIf anCounter(nAvgVol) = enuDirection.enuDirectionUp And anNumBars(nAvgVol) >= mafParamValue(2) And oDP.High(i) > oDP.High(nAvgVol) And CInt(mafParamValue(0)) <> enuVolumeType.ClimaxOnly Then
                        'Выявляем Trend
                        AddPattern(atPatternData, Nothing, nNumPatterns, oDP, i, enuSignalSign.enuLong, avgVol, afMACDHist, anNumBars, False)
                        nNumPatterns += 1
                    ElseIf anCounter(nAvgVol) = enuDirection.enuDirectionUp And anNumBars(nAvgVol) >= mafParamValue(1) And oDP.Low(i) < oDP.Low(nAvgVol) And CInt(mafParamValue(0)) <> enuVolumeType.TrendOnly Then
                        'Выявляем Climax
                        AddPattern(atPatternData, Nothing, nNumPatterns, oDP, i, enuSignalSign.enuShort, avgVol, afMACDHist, anNumBars, True)
                        nNumPatterns += 1
                    ElseIf anCounter(nAvgVol) = enuDirection.enuDirectionDown And anNumBars(nAvgVol) >= mafParamValue(2) And oDP.Low(i) < oDP.Low(nAvgVol) And CInt(mafParamValue(0)) <> enuVolumeType.ClimaxOnly Then
                        'Выявляем Trend
                        AddPattern(atPatternData, Nothing, nNumPatterns, oDP, i, enuSignalSign.enuShort, avgVol, afMACDHist, anNumBars, False)
                        nNumPatterns += 1
                    End If
                End If
            Next
            FindAllPatterns = atPatternData
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorString, False)
        End Try
    End Function
    ''' <summary>
    ''' Re-runs FindAllPatterns and draws each pattern as a price rectangle plus two volume
    ''' segments.
    ''' </summary>
    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sErrorString As String = String.Empty
        Dim O() As TypePatternData
        Dim fMinPrice As Single
        Dim fMaxPrice As Single
        Dim lDirection As Integer 'enuDirection
        Dim lStartIndex As Integer
        Dim lEndIndex As Integer
        Try
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                Exit Sub
            End If
            ' Patterns are recomputed on every call with the current parameters.
            O = FindAllPatterns(oDP, oIndicatorLib)
            If O Is Nothing OrElse O.Length = 0 Then Exit Sub
            Dim n As Integer
            For n = 0 To O.Length - 1
                With O(n)
                    ' Maps a long signal to colour slot 1 (bullish) and anything else to slot 0
                    ' (bearish).
                    lDirection = IIf(.nDirection = enuSignalSign.enuLong, 1, 0)
                    GetExtremes(oDP, .nStartRec, .nEndRec, fMaxPrice, fMinPrice, lEndIndex, lStartIndex)
                    oPlot.PlotPriceEngulfRect(.nStartRec, .nEndRec, fMinPrice, fMaxPrice, manLineColor(lDirection), manLineStyle(0), manLineWidth(0))
                    ' Volume is drawn from the start bar to nEndRec - 2 and then on to the
                    ' breakout bar; with the default offset of 1, nEndRec - 2 is the spike bar.
                    oPlot.PlotVolumeLine(.nStartRec, oDP.Volume(.nStartRec), .nEndRec - 2, oDP.Volume(.nEndRec - 2), manLineColor(lDirection), manLineStyle(0), manLineWidth(0))
                    oPlot.PlotVolumeLine(.nEndRec - 2, oDP.Volume(.nEndRec - 2), .nEndRec, oDP.Volume(.nEndRec), manLineColor(lDirection), manLineStyle(0), manLineWidth(0))
                End With
            Next n
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorString, False)
        End Try
    End Sub
    ''' <summary>
    ''' Draws one pattern; the bar range comes from nStartRec and nEndRec, and tResult supplies only
    ''' the direction.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal tResult As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sErrorString As String = String.Empty
        Dim fMinPrice As Single
        Dim fMaxPrice As Single
        Dim lDirection As Integer
        Dim lStartIndex As Integer
        Dim lEndIndex As Integer
        Try
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                Exit Sub
            End If
            lDirection = IIf(tResult.nDirection = enuSignalSign.enuLong, 1, 0)
            ' Gets the highest and lowest prices over the range to size the rectangle.
            GetExtremes(oDP, nStartRec, nEndRec, fMaxPrice, fMinPrice, lEndIndex, lStartIndex)
            oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, fMinPrice, fMaxPrice, manLineColor(lDirection), manLineStyle(0), manLineWidth(0))
            oPlot.PlotVolumeLine(nStartRec, oDP.Volume(nStartRec), nEndRec - 2, oDP.Volume(nEndRec - 2), manLineColor(lDirection), manLineStyle(0), manLineWidth(0))
            oPlot.PlotVolumeLine(nEndRec - 2, oDP.Volume(nEndRec - 2), nEndRec, oDP.Volume(nEndRec), manLineColor(lDirection), manLineStyle(0), manLineWidth(0))
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorString, False)
        End Try
    End Sub
    ''' <summary>
    ''' Appends one pattern at index nNumPatterns to both arrays, growing them by one; the caller
    ''' increments the count afterward. nBrokeRec is the breakout bar.
    ''' </summary>
    Private Sub AddPattern(ByRef atPatternData() As TypePatternData, ByRef atResults() As TypePatternResult, ByVal nNumPatterns As Integer, ByVal oDP As CNSDPBase, ByVal nBrokeRec As Integer, ByVal nDirection As enuSignalSign, ByVal fVolume As Single, ByVal afMACDHist() As Single, ByVal anNumBars() As Integer, ByVal bClimax As Boolean)
        ReDim Preserve atPatternData(nNumPatterns)
        ReDim Preserve atResults(nNumPatterns)
        ' Sizes the measurement array to NumMeasurements; slots 0 to 2 are filled below.
        ReDim Preserve atResults(nNumPatterns).afMeasurements(NumMeasurements)
        Dim nNumCurrentBars As Integer
        Dim nIndex As Integer
        Dim sKey As String
        With atPatternData(nNumPatterns)
            ' The pattern spans from two bars before the spike to the breakout: with offset 1 and
            ' breakout at 50, it runs from 46 to 50.
            .nStartRec = nBrokeRec - CInt(mafParamValue(3)) - 3
            .dStartDate = oDP.Date(.nStartRec)
            .nEndRec = nBrokeRec
            .dEndDate = oDP.Date(nBrokeRec)
            .nTerm = enuTerm.enuTermMedium
            .nDirection = nDirection
            .sPatternCode = IIf(bClimax = True, "C", "T")
            nIndex = nBrokeRec - CInt(mafParamValue(3)) - 1
            ' Bars by which the run exceeds the threshold for the chosen type; never negative,
            ' since the branch required the run to reach it. A run value of 13 against climax
            ' length 10 gives 3.
            nNumCurrentBars = anNumBars(nIndex) - CInt(IIf(bClimax = True, mafParamValue(1), mafParamValue(2)))
            ' Slope code joins the capped run excess with the histogram times ten, clamped to
            ' -9..9 and rounded. Excess 3 with histogram 0.42 gives "34", and with -0.42 it gives
            ' "3-4".
            .sSlopeCode = CStr(Math.Min(nNumCurrentBars, 9)) & CStr(CInt(Math.Max(Math.Min(afMACDHist(nIndex) * 10, 9), -9)))
            atResults(nNumPatterns).afMeasurements(0) = CInt(IIf(bClimax = True, 1, 2))
            atResults(nNumPatterns).afMeasurements(1) = afMACDHist(nIndex)
            ' Time code is the excess ratio divided by the minimum factor, rounded and capped at
            ' 9. A ratio of 2.0 with factor 1.5 gives 1.33, so "1".
            .sTimeCode = CStr(Math.Min(CInt(fVolume / mafParamValue(5)), 9))
            atResults(nNumPatterns).afMeasurements(2) = (fVolume)
            .nType = enuPatternType.enuPatternFormed
            ' AddResult registers the record and returns its key; the description is then looked
            ' up from the code parsed back out of that key.
            sKey = AddResult(atPatternData, nNumPatterns, atResults, True)
            atResults(nNumPatterns).sDescription = PatternDescriptionFromCode(GetPatternCodeFromKey(sKey))
            atResults(nNumPatterns).sPatternName = msName
        End With
    End Sub
    ''' <summary>
    ''' Fills afAvgVol with the average of positive volumes over the last length bars, and afVolMA
    ''' with the mean of each bar's volume and the previous bar's volume. Both arrays are sized to
    ''' nEndRec, and entries outside the computed range stay 0.
    ''' </summary>
    Private Sub MovingAverageVolume(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal afVolume() As Single, ByRef afAvgVol() As Single, ByRef afVolMA() As Single)
        ReDim afAvgVol(nEndRec)
        ReDim afVolMA(nEndRec)
        Dim fSumVol As Single
        Dim nNumPeriodsWithVolume As Integer
        Dim n As Integer
        Dim i As Integer
        ' Starting no earlier than the average length keeps the window start i - length + 1 and i
        ' - 1 at index 1 or above.
        For i = Math.Max(nStartRec, CInt(mafParamValue(4))) To nEndRec
            nNumPeriodsWithVolume = 0
            fSumVol = 0
            ' Bars with zero volume are left out of both sum and count: volumes 100, 0 and 200
            ' average to 150, not 100.
            For n = i - CInt(mafParamValue(4)) + 1 To i
                If afVolume(n) > 0 Then
                    fSumVol += afVolume(n)
                    nNumPeriodsWithVolume += 1
                End If
            Next n
            ' Two-bar mean, e.g. volumes 80 and 120 give 100; the caller uses it for the
            ' rising-volume test.
            afVolMA(i) = (afVolume(i) + afVolume(i - 1)) / 2
            ' With no positive volume in the window, the average stays 0.
            If nNumPeriodsWithVolume > 0 Then
                afAvgVol(i) = fSumVol / nNumPeriodsWithVolume
            End If
        Next i
    End Sub
    ''' <summary>
    ''' Indices outside the parameter array report not editable instead of raising an error.
    ''' </summary>
    Default Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sErrorString As String = String.Empty
            Try
                If nIndex < 0 Or nIndex >= mabParmIsEditable.Length Then
                    ParameterEditable = False
                    Exit Property
                End If
                ParameterEditable = mabParmIsEditable(nIndex)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorString)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorString, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Provides no system measurements and always returns Nothing.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As System.Single()
        Dim sErrorString As String = String.Empty
        Try
            CalculateSystemMeasurements = Nothing
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorString)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorString, False)
        End Try
    End Function
    ''' <summary>
    ''' Reports that the pattern does not use a term, even though AddPattern stamps each record with
    ''' the medium term.
    ''' </summary>
    Public Overrides ReadOnly Property UsesTerm() As Boolean
        Get
            Dim sErrorString As String = String.Empty
            Try
                UsesTerm = False
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorString)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorString, False)
            End Try
        End Get
    End Property
End Class
