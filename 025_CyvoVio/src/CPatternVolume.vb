Option Strict Off
Option Explicit On

Imports ZenveLor
Imports System.Math
Imports System.Runtime.InteropServices

Public Class CPatternVolume
    Inherits CPatternBase

    Public Sub New()
        InitializeDescription("Volume", "VOL", "Volume spikes within a band around the average volume, followed by a breakout: climaxes after long point-and-figure columns and trend breaks after shorter ones.")
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        InitializeParameters(9, New String() {"Climax Boxes", "Trend Boxes", "Breakout Offset", "Volume Average Length", "Box Size", "Reversal", "Volume Type", "Minimum Volume Factor", "Maximum Volume Factor"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, _
                             New Single() {5, 3, 1, 20, 1, 3, enuVolumeType.All, 1.5, 10})
        mabParmIsEditable = New Boolean() {True, True, True, True, True, True, True, True, True}
        InitializeParameterEnum(6, GetType(enuVolumeType))
        InitializeSystemMeasurements(3, New String() {"Volume Type", "Bars Since Reversal", "Volume Ratio"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub

    ''' <summary>
    ''' Values 0, 1 and 2 are compared with CInt(mafParamValue(6)). Any other value matches neither
    ''' filter, so both kinds are found, as with All.
    ''' </summary>
    Private Enum enuVolumeType
        All
        ClimaxOnly
        TrendOnly
    End Enum

    Public mabParmIsEditable() As Boolean
    Private mnNumUserEditable As Integer

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            '******************************************************************************
            'Checks that the parameters used are all within range
            '******************************************************************************
            If mafParamValue(0) > 0 And mafParamValue(1) > 0 And mafParamValue(2) > 0 And mafParamValue(3) > 0 And mafParamValue(4) > 0 And mafParamValue(5) > 0 And mafParamValue(7) > 0 And mafParamValue(8) > 0 Then
                ValidParameters = True
            Else
                sErrorDescription = "Not all parameters are set!"
                ValidParameters = False
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    Default Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                '******************************************************************************
                'Calls the local function that returns the description based on the passed
                'key string.
                '******************************************************************************
                PatternDescription = GetDescription(sKey)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try
        End Get
    End Property

    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String
        Dim sNativeInfo As String = String.Empty

        Try
            ' Every code gets the same fixed text.
            PatternDescriptionFromCode = "Dummy Description"

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    Public Overrides Function GetAllPatternCodes() As String()
        Dim sNativeInfo As String = String.Empty

        Try
            '******************************************************************************
            'Returns an array of string keys that relate to the user pattern settings
            '******************************************************************************
            Dim asPatternCodes(0) As String

            ' A single code, "All", covers both climax and trend patterns.
            asPatternCodes(0) = "All"
            GetAllPatternCodes = asPatternCodes

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String
        Dim sNativeInfo As String = String.Empty

        Try
            '******************************************************************************
            'Returns only one string as the full priced based pattern
            '******************************************************************************
            GetPatternCodeFromKey = sKey

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    Public ReadOnly Property NumUserParms() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Dim nCount As Integer
            Dim nTotal As Integer

            Try
                '******************************************************************************
                'Returns the total number of user editable parameters
                '******************************************************************************

                For nCount = 0 To UBound(mabParmIsEditable)
                    ' Counts only the flags set to True. The total depends on how
                    ' mabParmIsEditable was filled.
                    If mabParmIsEditable(nCount) Then nTotal += 1
                Next
                NumUserParms = nTotal

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try
        End Get
    End Property

    Public Overrides Function FindPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal atPrevResults() As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As TypePatternResult()
        Dim nRecCount As Integer
        Dim nNumPatterns As Integer
        Dim atPatternData() As TypePatternData
        Dim atPatternResults() As TypePatternResult
        Dim nBarNumAtStartPrevBox() As Integer
        Dim atDirection() As enuDirection
        Dim anNumBoxes() As Integer
        Dim atColumn() As CPNFColumn
        Dim atBox() As CPNFBox
        Dim oCalcResults As CCalculationsBase
        Dim adVolume() As Single
        Dim afMAAverageVolume() As Single
        Dim afVolumePercentOverAvg() As Single
        Dim afParams() As Single
        Dim nNumBarsToRun As Integer
        Dim vTemp()() As Single
        Dim nNumRev As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            '******************************************************************************
            'First we must get PnF Box array. If return number
            'is 0 then something is wrong.
            '******************************************************************************
            ReDim afParams(3)
            afParams(0) = 1    'start with column 1
            afParams(1) = mafParamValue(4)  'reversal threshold
            ' CInt rounds the HL percent to a whole number before it is passed on.
            afParams(2) = CInt(mafParamValue(5))  'HL percent
            afParams(3) = mnNumBarsToRun 'this is a special bar array (of beginning rev values) so we must send the number of bars to run

            ' The cast needs oDP to be a COTDPBase at run time, otherwise it throws
            ' InvalidCastException.
            oCalcResults = CType(oDP, COTDPBase).GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, afParams)
            oCalcResults.PointAndFigureData(atColumn, nNumBarsToRun, atBox, nNumRev, vTemp)
            ' Nothing is returned only when both the bar count and the reversal count are zero.
            If nNumBarsToRun = 0 And nNumRev = 0 Then
                FindPatterns = Nothing
                Exit Function
            End If

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                FindPatterns = Nothing
                Exit Function
            End If

            '******************************************************************************
            'Ok, we have the Point and Figure array. Now we need to loop and find the buys &
            'sells of this pattern
            '******************************************************************************
            Call PnFToBar(atDirection, anNumBoxes, nBarNumAtStartPrevBox, atColumn, atBox, nStartRec, nEndRec)

            ReDim adVolume(oDP.NumRec - 1)
            adVolume = oDP.ArrVolume

            Call MovingAverageVolume(nStartRec, nEndRec, adVolume, afMAAverageVolume, afVolumePercentOverAvg)

            ' Same start rule as the full scan, raised to nStartRec when that is later.
            For nRecCount = Max(nStartRec, CType(mafParamValue(3), Integer) + CType(mafParamValue(2), Integer) + 3) To nEndRec
                Dim nPrev As Integer
                ' nPrev is the spike bar, set offset + 1 bars before the breakout bar nRecCount.
                ' The volume test below requires three things. Its volume must lie strictly
                ' between parameter 7 and parameter 8 times the average. The two-bar means must
                ' rise over nPrev - 2, nPrev - 1 and nPrev. The mean just after the spike must be
                ' above the mean at nRecCount.
                nPrev = nRecCount - CType(mafParamValue(2), Integer) - 1
                ' The scan stops once the breakout bar plus the offset goes past the last record.
                If nRecCount + CType(mafParamValue(2), Integer) > oDP.NumRec - 1 Then Exit For
                'now find the volume pattern
                If adVolume(nPrev) > mafParamValue(7) * afMAAverageVolume(nPrev) And adVolume(nPrev) < (mafParamValue(8) * afMAAverageVolume(nPrev)) And afVolumePercentOverAvg(nPrev - 2) < afVolumePercentOverAvg(nPrev - 1) And afVolumePercentOverAvg(nPrev - 1) < afVolumePercentOverAvg(nPrev) And afVolumePercentOverAvg(nPrev + 1) > afVolumePercentOverAvg(nRecCount) Then
                    Dim fVolume As Single 'the volume ratio at the point (not the bar) of the pattern
                    fVolume = (adVolume(nPrev) - afMAAverageVolume(nPrev)) / afMAAverageVolume(nPrev)
                    ' Same classification and order as the full scan. Both paths must stay in step
                    ' or single-range and full results differ.
                    If atDirection(nPrev) = enuDirection.enuDirectionUp And anNumBoxes(nPrev) >= mafParamValue(0) And oDP.High(nRecCount) > oDP.High(nPrev) And Not CInt(mafParamValue(6)) = enuVolumeType.TrendOnly Then
                        'Climax Buy
                        AddPattern(atPatternData, atPatternResults, nNumPatterns, oDP, nRecCount, enuSignalSign.enuLong, fVolume, nBarNumAtStartPrevBox, anNumBoxes, True)
                        nNumPatterns += 1
                    ElseIf atDirection(nPrev) = enuDirection.enuDirectionDown And anNumBoxes(nPrev) >= mafParamValue(1) And oDP.High(nRecCount) > oDP.High(nPrev) And Not CInt(mafParamValue(6)) = enuVolumeType.ClimaxOnly Then
                        'Trend Buy
                        AddPattern(atPatternData, atPatternResults, nNumPatterns, oDP, nRecCount, enuSignalSign.enuLong, fVolume, nBarNumAtStartPrevBox, anNumBoxes, False)
                        nNumPatterns += 1
                    ElseIf atDirection(nPrev) = enuDirection.enuDirectionDown And anNumBoxes(nPrev) >= mafParamValue(0) And oDP.Low(nRecCount) < oDP.Low(nPrev) And Not CInt(mafParamValue(6)) = enuVolumeType.TrendOnly Then
                        'Climax Sell
                        AddPattern(atPatternData, atPatternResults, nNumPatterns, oDP, nRecCount, enuSignalSign.enuShort, fVolume, nBarNumAtStartPrevBox, anNumBoxes, True)
                        nNumPatterns += 1
                    ElseIf atDirection(nPrev) = enuDirection.enuDirectionUp And anNumBoxes(nPrev) >= mafParamValue(1) And oDP.Low(nRecCount) < oDP.Low(nPrev) And Not CInt(mafParamValue(6)) = enuVolumeType.ClimaxOnly Then
                        'Trend Sell
                        AddPattern(atPatternData, atPatternResults, nNumPatterns, oDP, nRecCount, enuSignalSign.enuShort, fVolume, nBarNumAtStartPrevBox, anNumBoxes, False)
                        nNumPatterns += 1
                    End If
                End If
            Next

            FindPatterns = atPatternResults

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function


    Public Overrides Function FindAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase) As TypePatternData()
        Dim nRecCount As Integer 'record counter
        Dim nNumPatterns As Integer 'loop counter
        Dim atPatternData() As TypePatternData 'array of pattern data (for all the patterns)
        Dim nBarNumAtStartPrevBox() As Integer 'array of bar numbers equal to the first box in the column of this bar
        Dim atDirection() As enuDirection 'direction of PnF pattern
        Dim anNumBoxes() As Integer 'number of boxes in the current column at this point in the PnF array
        Dim atColumn() As CPNFColumn 'array of PnF Columns
        Dim atBox() As CPNFBox 'array of PnF Boxes
        Dim oCalcResults As CCalculationsBase
        Dim adVolume() As Single
        Dim afMAAverageVolume() As Single
        Dim afVolumePercentOverAvg() As Single
        Dim afParams() As Single
        Dim nNumBarsToRun As Integer
        Dim vTemp()() As Single
        Dim nNumRev As Integer
        Dim sNativeInfo As String = String.Empty

        Try
            '******************************************************************************
            'First we must get PnF Box array. If return number
            'is 0 then something is wrong.
            '******************************************************************************
            ReDim afParams(3)
            afParams(0) = 1    'start with column 1
            afParams(1) = mafParamValue(4)  'reversal threshold
            afParams(2) = CInt(mafParamValue(5))  'HL percent
            afParams(3) = mnNumBarsToRun 'this is a special bar array (of beginning rev values) so we must send the number of bars to run

            oCalcResults = CType(oDP, COTDPBase).GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, afParams)
            oCalcResults.PointAndFigureData(atColumn, nNumBarsToRun, atBox, nNumRev, vTemp)
            If nNumBarsToRun = 0 And nNumRev = 0 Then
                FindAllPatterns = Nothing
                Exit Function
            End If

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then
                FindAllPatterns = Nothing
                Exit Function
            End If

            '******************************************************************************
            'Ok, we have the Point and Figure array. Now we need to loop and find the buys &
            'sells of this pattern
            '******************************************************************************
            Call PnFToBar(atDirection, anNumBoxes, nBarNumAtStartPrevBox, atColumn, atBox, 0, oDP.NumRec - 1)

            ReDim adVolume(oDP.NumRec - 1)
            adVolume = oDP.ArrVolume

            Call MovingAverageVolume(0, oDP.NumRec - 1, adVolume, afMAAverageVolume, afVolumePercentOverAvg)

            ' The first bar is the average period plus the offset plus 3, so nPrev - 2 lands on
            ' the first record MovingAverageVolume fills. For example, period 10 and offset 2
            ' start at bar 15, with nPrev 12 and nPrev - 2 = 10. Starting earlier would read
            ' averages that are still zero.
            For nRecCount = CType(mafParamValue(3), Integer) + CType(mafParamValue(2), Integer) + 3 To oDP.NumRec - 1
                Dim nPrev As Integer
                nPrev = nRecCount - CType(mafParamValue(2), Integer) - 1
                'since we are BROKEN a wall it cannot be the last bar
                If nRecCount + CType(mafParamValue(2), Integer) > oDP.NumRec - 1 Then Exit For
                'now find the volume pattern
                If adVolume(nPrev) > mafParamValue(7) * afMAAverageVolume(nPrev) And adVolume(nPrev) < (mafParamValue(8) * afMAAverageVolume(nPrev)) And afVolumePercentOverAvg(nPrev - 2) < afVolumePercentOverAvg(nPrev - 1) And afVolumePercentOverAvg(nPrev - 1) < afVolumePercentOverAvg(nPrev) And afVolumePercentOverAvg(nPrev + 1) > afVolumePercentOverAvg(nRecCount) Then
                    'Volume spike
                    Dim fVolume As Single 'the volume ratio at the point (not the bar) of the pattern
                    ' Excess of spike volume over its average as a fraction, e.g. volume 300 on an
                    ' average of 200 gives 0.5. The range test above cannot pass on a zero
                    ' average, since volume would have to be both above and below 0, so this never
                    ' divides by zero.
                    fVolume = (adVolume(nPrev) - afMAAverageVolume(nPrev)) / afMAAverageVolume(nPrev)
                    ' At most one pattern per bar, because the branches are ElseIf and tried in
                    ' this order. A climax needs a column running with the break (up column,
                    ' higher high) of at least parameter 0 boxes. A trend needs a column running
                    ' against it of at least parameter 1 boxes. Parameter 6 drops climaxes when
                    ' TrendOnly and trends when ClimaxOnly.
                    If atDirection(nPrev) = enuDirection.enuDirectionUp And anNumBoxes(nPrev) >= mafParamValue(0) And oDP.High(nRecCount) > oDP.High(nPrev) And Not CInt(mafParamValue(6)) = enuVolumeType.TrendOnly Then
                        'Climax Buy
                        AddPattern(atPatternData, Nothing, nNumPatterns, oDP, nRecCount, enuSignalSign.enuLong, fVolume, nBarNumAtStartPrevBox, anNumBoxes, True)
                        nNumPatterns += 1
                    ElseIf atDirection(nPrev) = enuDirection.enuDirectionDown And anNumBoxes(nPrev) >= mafParamValue(1) And oDP.High(nRecCount) > oDP.High(nPrev) And Not CInt(mafParamValue(6)) = enuVolumeType.ClimaxOnly Then
                        AddPattern(atPatternData, Nothing, nNumPatterns, oDP, nRecCount, enuSignalSign.enuLong, fVolume, nBarNumAtStartPrevBox, anNumBoxes, False)
                        nNumPatterns += 1
                        'Trend Buy
                    ElseIf atDirection(nPrev) = enuDirection.enuDirectionDown And anNumBoxes(nPrev) >= mafParamValue(0) And oDP.Low(nRecCount) < oDP.Low(nPrev) And Not CInt(mafParamValue(6)) = enuVolumeType.TrendOnly Then
                        'Climax Sell
                        AddPattern(atPatternData, Nothing, nNumPatterns, oDP, nRecCount, enuSignalSign.enuShort, fVolume, nBarNumAtStartPrevBox, anNumBoxes, True)
                        nNumPatterns += 1
                    ElseIf atDirection(nPrev) = enuDirection.enuDirectionUp And anNumBoxes(nPrev) >= mafParamValue(1) And oDP.Low(nRecCount) < oDP.Low(nPrev) And Not CInt(mafParamValue(6)) = enuVolumeType.ClimaxOnly Then
                        AddPattern(atPatternData, Nothing, nNumPatterns, oDP, nRecCount, enuSignalSign.enuShort, fVolume, nBarNumAtStartPrevBox, anNumBoxes, False)
                        nNumPatterns += 1
                        'Trend Sell
                    End If
                End If
            Next

            FindAllPatterns = atPatternData

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Function

    Public Overrides Sub PlotAllPatterns(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sNativeInfo As String = String.Empty
        Dim nNumTotalPatterns As Integer 'number of patterns in the result of FindAllPatterns
        Dim nNameState As Integer 'state of which pattern type it is
        Dim tResults() As TypePatternData 'array of types that contain data on the patterns
        Dim fHigh As Single 'price high of the pattern
        Dim fLow As Single 'price low of the pattern
        Dim nHi As Integer 'storage
        Dim nLow As Integer 'storage

        Try
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub

            ' Plots rescan the whole series every time rather than reuse earlier results.
            tResults = FindAllPatterns(oDP, oIndicatorLib)
            If tResults Is Nothing OrElse tResults.Length = 0 Then Exit Sub

            For nNumTotalPatterns = 0 To tResults.Length - 1
                ' 1 for bullish and 0 for bearish. The value selects the entry of manLineColor.
                nNameState = IIf(tResults(nNumTotalPatterns).nDirection = enuSignalSign.enuLong, 1, 0)
                'get low & high
                Call GetExtremes(oDP, tResults(nNumTotalPatterns).nStartRec, tResults(nNumTotalPatterns).nEndRec, fHigh, fLow, nHi, nLow)
                'plot everything
                Call oPlot.PlotPriceEngulfRect(tResults(nNumTotalPatterns).nStartRec, tResults(nNumTotalPatterns).nEndRec, fLow, fHigh, manLineColor(nNameState), manLineStyle(0), manLineWidth(0))
                ' The volume line runs through nEndRec - 2. That is the spike bar only when the
                ' offset is 1.
                Call oPlot.PlotVolumeLine(tResults(nNumTotalPatterns).nStartRec, oDP.Volume(tResults(nNumTotalPatterns).nStartRec), tResults(nNumTotalPatterns).nEndRec - 2, oDP.Volume(tResults(nNumTotalPatterns).nEndRec - 2), manLineColor(nNameState), manLineStyle(0), manLineWidth(0))
                Call oPlot.PlotVolumeLine(tResults(nNumTotalPatterns).nEndRec - 2, oDP.Volume(tResults(nNumTotalPatterns).nEndRec - 2), tResults(nNumTotalPatterns).nEndRec, oDP.Volume(tResults(nNumTotalPatterns).nEndRec), manLineColor(nNameState), manLineStyle(0), manLineWidth(0))
            Next nNumTotalPatterns

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub

    Public Overrides Sub PlotSpecificPattern(ByVal oDP As CNSDPBase, ByVal oIndicatorLib As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal tResult As TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer)
        Dim sNativeInfo As String = String.Empty
        Dim fHigh As Single
        Dim fLow As Single
        Dim nHi As Integer
        Dim nLow As Integer
        Dim nColor As Integer

        Try
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub

            ' Colour index 1 for bullish and 0 for bearish, as in PlotAllPatterns.
            nColor = IIf(tResult.nDirection = enuSignalSign.enuLong, 1, 0)
            ' The rectangle and lines use the passed nStartRec and nEndRec, not the records in
            ' tResult. nEndRec - 2 must be a valid record.
            Call GetExtremes(oDP, nStartRec, nEndRec, fHigh, fLow, nHi, nLow)

            Call oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, fLow, fHigh, manLineColor(nColor), manLineStyle(0), manLineWidth(0))
            Call oPlot.PlotVolumeLine(nStartRec, oDP.Volume(nStartRec), nEndRec - 2, oDP.Volume(nEndRec - 2), manLineColor(nColor), manLineStyle(0), manLineWidth(0))
            Call oPlot.PlotVolumeLine(nEndRec - 2, oDP.Volume(nEndRec - 2), nEndRec, oDP.Volume(nEndRec), manLineColor(nColor), manLineStyle(0), manLineWidth(0))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try
    End Sub
    Private Sub AddPattern(ByRef atPatternData() As TypePatternData, _
                           ByRef atResults() As TypePatternResult, _
                           ByVal nNumPatterns As Integer, _
                           ByVal oDP As CNSDPBase, _
                           ByVal nBrokeRec As Integer, _
                           ByVal nDirection As enuSignalSign, _
                           ByVal fVolume As Single, _
                           ByVal anBarsSinceRev() As Integer, _
                           ByVal anNumBoxes() As Integer, _
                           ByVal bClimax As Boolean)

        Dim nBox As Integer 'storage
        Dim nCurRevBar As Integer 'storage
        Dim sKey As String 'key value for the user info

        ' Both arrays grow by one on every call, so nNumPatterns must equal the current count.
        ' Each caller increments it straight after the call.
        ReDim Preserve atPatternData(nNumPatterns), atResults(nNumPatterns)
        ReDim Preserve atResults(nNumPatterns).afMeasurements(NumMeasurements)

        'Note: ALL the following parameters are required!
        With atPatternData(nNumPatterns)
            ' The pattern spans two bars before the spike bar up to the breakout bar. With offset
            ' 2 and breakout 50, nPrev is 47 and the start is 45. That is the first of the three
            ' rising two-bar means.
            .nStartRec = nBrokeRec - CType(mafParamValue(2), Integer) - 3
            .dStartDate = oDP.Date(.nStartRec)
            .nEndRec = nBrokeRec
            .dEndDate = oDP.Date(nBrokeRec)
            .nTerm = enuTerm.enuTermMedium
            .nDirection = nDirection
            .sPatternCode = "V" 'volume
            nCurRevBar = nBrokeRec - CType(mafParamValue(2), Integer) - 1
            ' Boxes beyond the required minimum. This is never negative, because the caller only
            ' gets here when the count met the climax or trend threshold.
            nBox = anNumBoxes(nCurRevBar) - CType(IIf(bClimax, mafParamValue(0), mafParamValue(1)), Integer)
            ' "C" or "T", then two digits each capped at 9. For example, a climax with 7 boxes
            ' against a minimum of 4, and a bar value of 12, gives "C39".
            .sSlopeCode = IIf(bClimax, "C", "T") & Math.Min(nBox, 9) & _
                Math.Min(anBarsSinceRev(nCurRevBar), 9)
            ' 1 marks a climax and 2 a trend. Readers of afMeasurements depend on this numbering.
            atResults(nNumPatterns).afMeasurements(0) = IIf(bClimax, 1, 2)
            atResults(nNumPatterns).afMeasurements(1) = anBarsSinceRev(nCurRevBar)
            ' Option Strict Off turns the capped integer into text. With fVolume 0.5 and parameter
            ' 7 at 1.5, the ratio 0.33 rounds by CInt to 0.
            .sTimeCode = Math.Min(CInt(fVolume / mafParamValue(7)), 9)
            atResults(nNumPatterns).afMeasurements(2) = fVolume
            .nType = enuPatternType.enuPatternFormed
        End With

        'Add the pattern and then retrieve and save the description
        'to the result structure.
        sKey = modPatternUtils.AddResult(atPatternData, nNumPatterns, atResults, False)
        ' The description comes from the key that AddResult returns, so it depends on that key's
        ' fifth character.
        atResults(nNumPatterns).sDescription = GetDescription(sKey)
        atResults(nNumPatterns).sPatternName = msName
    End Sub
    Private Sub MovingAverageVolume(ByVal nStartRec As Integer, _
                                    ByVal nEndRec As Integer, _
                                    ByVal afVolume() As Single, _
                                    ByRef afAvgVol() As Single, _
                                    ByRef afVolMA() As Single)
        Dim nCnt As Integer 'counter for averages
        Dim fDiv As Single 'place to store the volume total
        Dim nRecCount As Integer 'loop counter
        Dim nLoopCount As Integer 'loop counter

        '******************************************************************************
        'This routine calculates the MA of volume.
        '******************************************************************************

        ReDim afAvgVol(nEndRec), afVolMA(nEndRec)

        'now Moving Average VOLUME
        'Note: When MA = 1 then we are using last volume only in denominator.
        '      When MA = 2 then the last 2 volumes are added in the denominator, etc
        For nRecCount = Max(nStartRec, CType(mafParamValue(3), Integer)) To nEndRec
            'now get the total of volume since that moving average is true
            nCnt = 0
            fDiv = 0
            For nLoopCount = nRecCount - CType(mafParamValue(3), Integer) + 1 To nRecCount
                ' Zero or negative volumes are left out of both sum and count. Over a period of 3
                ' with volumes 100, 0 and 200, the average is 150. If every volume is zero the
                ' average stays 0.
                If afVolume(nLoopCount) > 0 Then
                    fDiv += afVolume(nLoopCount)
                    nCnt += 1
                End If
            Next
            'Now create the moving average point between two days.
            afVolMA(nRecCount) = (afVolume(nRecCount) + afVolume(nRecCount - 1)) / 2
            If nCnt > 0 Then
                afAvgVol(nRecCount) = fDiv / nCnt
            End If
        Next
    End Sub
    Private Function GetDescription(ByVal sKey As String) As String
        Dim sType As String

        '******************************************************************************
        'This routine is used in two places. In the local get PatternDescription property
        'and when another module wants the description when passing in the pattern key.
        'All one must do is pass it in and get back the description explaining the pattern
        '******************************************************************************

        sType = Mid(sKey, 5, 1)
        If sType = "T" Then
            GetDescription = "Volume Trend"
        ElseIf sType = "C" Then
            GetDescription = "Volume Climax"
        Else
            GetDescription = "Unknown pattern!"
        End If
    End Function

    Public Overloads Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                '******************************************************************************
                'Return false if somehow the index is out of range
                '******************************************************************************
                If nIndex < 0 Or nIndex >= mabParmIsEditable.Length Then
                    ParameterEditable = False
                    Exit Property
                End If

                ParameterEditable = mabParmIsEditable(nIndex)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

            End Try
        End Get
    End Property


    Public Overrides Function CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            'This is a placeholder function for the log error exit catch call and must
            'exist to prevent a catch being called from an error in a called procedure.
            CalculateSystemMeasurements = Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

End Class
