Imports System.Runtime.InteropServices
Imports ZenveLor
Imports CyvoVio.modPatternUtils

''' <summary>
''' Kicking candlestick pattern finder. It looks at two-bar bullish and bearish patterns, filtered
''' through point-and-figure bar directions.
''' </summary>
Public Class CPatternCandleKCK
    Inherits CPatternBase

    Public Sub New()
        InitializeDescription("Kicking", "KCK", "Bullish and bearish kicking. Bars are tested against the direction of a point-and-figure chart of the given box size and reversal.")
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        InitializeParameters(2, New String() {"Box Size", "Reversal"}, New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, New Single() {1, 3})
        InitializeSystemMeasurements(4, New String() {"Candle Pattern", "Candle Class", "Shadow Ranks", "Bar Increment"})
        InitializeDefaultStrengthSettings(New Integer() {5, 5, 5, 5, 5}, New Single() {0, 2, 4, 6, 8})
    End Sub

    'You can access these arrays to enumerate the data/spec for the specific calculation.
    '    However, do not alter them since doing it could screw up the normal processing of the calculation.
    'You can change the values in mafParamValue() to change the parameters for the specific calculation.
    '    Again, it is best not to mess with mafParamValue(0) (which is the calculation TYPE value), but
    '    positions 1 to NumParameters can be set to whatever, as long as you do not call
    '    SignalFunctionsBase::CalculateSystemSignals to have it recalculate the system and all its
    '    subsequent calculations and plots.

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        ' This is passed to FilterNativeException and appended to the logged stack text.
        Dim sMsg As String = ""

        ' The When filter decides whether the exception is caught, and
        ' Marshal.GetExceptionPointers only has data while a filter runs. If it is caught, this
        ' returns False and leaves sErrorDescription unchanged.
        Try

            ' Both parameters must be strictly positive. A zero or negative value in either one
            ' fails the check.
            If mafParamValue(0) > 0 And mafParamValue(1) > 0 Then
                ValidParameters = True
                Exit Function
            Else
                sErrorDescription = "Not all parameters are set!"
                ValidParameters = False
                Exit Function
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            'Do not add error handler code - this will break the entire error logging paradigm.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" _
                & vbCrLf & sMsg, False)
            'Do not call SetAbortNeeded or raise error.
        End Try

    End Function

    Default Public Overrides ReadOnly Property PatternDescription(ByVal sKey As String) As String
        Get

            Dim sMsg As String = ""

            Try

                ' GetDescription supplies the text for the given key.
                PatternDescription = GetDescription(sKey)

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
                'Do not add error handler code - this will break the entire error logging paradigm.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" _
                    & vbCrLf & sMsg, False)
                'Do not call SetAbortNeeded or raise error.
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Every code gets the same fixed text.
    ''' </summary>
    Public Overrides Function PatternDescriptionFromCode(ByVal sCode As String) As String

        Dim sMsg As String = ""

        Try

            PatternDescriptionFromCode = "Dummy Description"

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            'Do not add error handler code - this will break the entire error logging paradigm.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" _
                & vbCrLf & sMsg, False)
            'Do not call SetAbortNeeded or raise error.
        End Try

    End Function

    ''' <summary>
    ''' Only the single code "All" is reported.
    ''' </summary>
    Public Overrides Function GetAllPatternCodes() As String()

        Dim sMsg As String = ""

        Try

            Dim astrRet(0) As String
            astrRet(0) = "All"
            GetAllPatternCodes = astrRet

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            'Do not add error handler code - this will break the entire error logging paradigm.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" _
                & vbCrLf & sMsg, False)
            'Do not call SetAbortNeeded or raise error.
        End Try

    End Function

    ''' <summary>
    ''' A key and its code are identical.
    ''' </summary>
    Public Overrides Function GetPatternCodeFromKey(ByVal sKey As String) As String

        Dim sMsg As String = ""

        Try

            GetPatternCodeFromKey = sKey

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            'Do not add error handler code - this will break the entire error logging paradigm.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" _
                & vbCrLf & sMsg, False)
            'Do not call SetAbortNeeded or raise error.
        End Try

    End Function

    Public Overrides Function FindPatterns( _
            ByVal oDP As CNSDPBase, _
            ByVal oIndicatorLib As CIndicatorLibBase, _
            ByVal atPrevResults() As TypePatternResult, _
            ByVal nStartRec As Integer, _
            ByVal nEndRec As Integer _
            ) As TypePatternResult()

        Dim sMsg As String = ""
        Dim atPatternData() As TypePatternData
        Dim atPatternResults() As TypePatternResult
        Dim nPatternCount As Integer

        Try

            ' Index 1 takes parameter 0 and index 2 takes parameter 1, so both must pass
            ' ValidParameters first.
            Dim afParamsDP(3) As Single  'These are the 4 parameters that the MBS DP calculation uses.
            afParamsDP(0) = 2
            afParamsDP(1) = mafParamValue(0)
            ' CInt rounds to the nearest integer with ties to even, so 2.5 becomes 2 and 3.5
            ' becomes 4. The rounded value is stored back as a Single.
            afParamsDP(2) = CInt(mafParamValue(1))
            afParamsDP(3) = mnNumBarsToRun
            ' CType throws if oDP is not a COTDPBase. The P&F calculation and ArrTBO both come
            ' from this cast object.
            Dim oOTDP As COTDPBase = CType(oDP, COTDPBase)
            Dim oCalc As CCalculationsBase = oOTDP.GetDPCalculation( _
                ZenveLor.enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, afParamsDP)

            Dim optLines() As CPNFBox
            Dim anBoxSize As Integer
            Dim aPnCols() As CPNFColumn
            Dim anReversal As Integer
            Dim afBoxLevels()() As Single
            Dim anType() As enuDirection
            Dim anStart() As Integer
            Dim anEnd() As Integer
            ' The point-and-figure columns, reversal, box lines, box size and box levels all come
            ' from this one call. Every pattern test below depends on the bar form built from
            ' them.
            oCalc.PointAndFigureData(aPnCols, anReversal, optLines, anBoxSize, afBoxLevels)
            ' This uses And, so it exits only when box size and reversal are both zero. In that
            ' case the function returns Nothing, not an empty array, and callers must check for
            ' Nothing.
            If anBoxSize = 0 And anReversal = 0 Then Exit Function
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Function

            'Get the P&F in bar form.
            PnFToBar(anType, anStart, anEnd, aPnCols, optLines, 0, nEndRec)

            'This calculation works dirctionally with the CL system.
            For nx As Integer = Math.Max(nStartRec, 5) To nEndRec
                ' The loop starts at Math.Max(nStartRec, 5), so nx - 5 is never below zero. A bar
                ' is skipped only when ArrTBO rose by more than 5 over the last five bars. For
                ' example, 20 - 14 = 6 is skipped, while 19 - 14 = 5 is kept. A fall of any size
                ' gives a negative difference and is never skipped.
                If oOTDP.ArrTBO(nx) - oOTDP.ArrTBO(nx - 5) > 5 Then
                    Continue For 'skip this bar.  this avoids a lot of confusion and costly processing, because of the PNF dir problem.
                End If

                'two bar candle bases
                'Change the Kicker definition to redefine the pattern to your specifications.
                Dim fO As Single() = oDP.ArrOpen
                Dim fC As Single() = oDP.ArrClose
                Dim fH As Single() = oDP.ArrHigh
                Dim fL As Single() = oDP.ArrLow

                'First Candle

                Dim fF_OLL As Single
                Dim fF_OLH As Single
                Dim fF_OLO As Single
                Dim fF_RBO As Single
                Dim fF_OLBS As Single

                Dim fF_BBPC As Single
                Dim fF_BBHC As Single
                Dim fF_BBLC As Single
                Dim fF_BBCC As Single
                Dim fF_BGC As Single

                Dim fF_BFH As Single

                ' The measurements are taken at bar nx from the open, close, high and low series.
                CandleMeasurements(
                        fO,
                        fC,
                        fH,
                        fL,
                        fF_OLL,
                        fF_OLH,
                        fF_OLO,
                        fF_RBO,
                        fF_OLBS,
                        fF_BBPC,
                        fF_BBHC,
                        fF_BBLC,
                        fF_BBCC,
                        fF_BGC,
                        fF_BFH,
                        nx)

                '========================================================================================
                '==============================BULISH CASES and BEARISH CASES============================

                TwoBarBullishPatterns(nx, oDP, anType, fF_OLL, fF_BBCC, fF_BBPC, fF_OLH, fF_BGC, fF_BBHC, _
                    Me.msName, NumMeasurements, enuCandleType.KickingBull, _
                    atPatternData, atPatternResults, nPatternCount, False)

                ' The bullish test runs before the bearish one on the same bar. Both get the same
                ' pattern data, result arrays and count, so one bar can yield both directions.
                TwoBarBearishPatterns(nx, oDP, anType, fF_OLL, fF_BBCC, fF_BBPC, fF_OLH, fF_BGC, fF_BBHC, _
                    Me.msName, NumMeasurements, enuCandleType.KickingBear, _
                    atPatternData, atPatternResults, nPatternCount, False)

            Next nx

            ' atPatternResults is never initialised here. It stays Nothing unless the pattern
            ' helpers set it.
            FindPatterns = atPatternResults

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            'Do not add error handler code - this will break the entire error logging paradigm.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" _
                & vbCrLf & sMsg, False)
            'Do not call SetAbortNeeded or raise error.
        End Try

    End Function

    ''' <summary>
    ''' This works like FindPatterns but always scans every record from 5 to NumRec - 1. It returns
    ''' pattern data instead of pattern results.
    ''' </summary>
    Public Overrides Function FindAllPatterns( _
            ByVal oDP As CNSDPBase, _
            ByVal oIndicatorLib As CIndicatorLibBase _
            ) As TypePatternData()

        Dim sMsg As String = ""
        Dim atPatternData() As TypePatternData
        Dim atPatternResults() As TypePatternResult
        Dim nPatternCount As Integer

        Try

            Dim afParamsDP(3) As Single  'These are the 4 parameters that the MBS DP calculation uses.
            afParamsDP(0) = 2
            afParamsDP(1) = mafParamValue(0)
            ' This is the same rounding as in FindPatterns, so both searches build identical P&F
            ' parameters.
            afParamsDP(2) = CInt(mafParamValue(1))
            afParamsDP(3) = mnNumBarsToRun
            Dim oOTDP As COTDPBase = CType(oDP, COTDPBase)
            Dim oCalc As CCalculationsBase = oOTDP.GetDPCalculation( _
                ZenveLor.enuDPCalculationType.enuDPCalculationTypePointAndFigure, enuTerm.enuTermShort, afParamsDP)

            Dim optLines() As CPNFBox
            Dim anBoxSize As Integer
            Dim aPnCols() As CPNFColumn
            Dim anReversal As Integer
            Dim afBoxLevels()() As Single
            Dim anType() As enuDirection
            Dim anStart() As Integer
            Dim anEnd() As Integer
            oCalc.PointAndFigureData(aPnCols, anReversal, optLines, anBoxSize, afBoxLevels)
            If anBoxSize = 0 And anReversal = 0 Then Exit Function
            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Function

            'Get the P&F in bar form.
            PnFToBar(anType, anStart, anEnd, aPnCols, optLines, 0, oDP.NumRec - 1)

            'This calculation works dirctionally with the CL system.
            For nx As Integer = 5 To oDP.NumRec - 1
                If oOTDP.ArrTBO(nx) - oOTDP.ArrTBO(nx - 5) > 5 Then
                    Continue For 'skip this bar.  this avoids a lot of confusion and costly processing, because of the PNF dir problem.
                End If

                'two bar candle bases
                'Change the Kicker definition to redefine the pattern to your specifications.
                Dim fO As Single() = oDP.ArrOpen
                Dim fC As Single() = oDP.ArrClose
                Dim fH As Single() = oDP.ArrHigh
                Dim fL As Single() = oDP.ArrLow

                'First Candle

                Dim fF_OLL As Single
                Dim fF_OLH As Single
                Dim fF_OLO As Single
                Dim fF_RBO As Single
                Dim fF_OLBS As Single

                Dim fF_BBPC As Single
                Dim fF_BBHC As Single
                Dim fF_BBLC As Single
                Dim fF_BBCC As Single
                Dim fF_BGC As Single

                Dim fF_BFH As Single

                CandleMeasurements(
                        fO,
                        fC,
                        fH,
                        fL,
                        fF_OLL,
                        fF_OLH,
                        fF_OLO,
                        fF_RBO,
                        fF_OLBS,
                        fF_BBPC,
                        fF_BBHC,
                        fF_BBLC,
                        fF_BBCC,
                        fF_BGC,
                        fF_BFH,
                        nx)

                '========================================================================================
                '==============================BULISH CASES and BEARISH CASES============================

                TwoBarBullishPatterns(nx, oDP, anType, fF_OLL, fF_BBCC, fF_BBPC, fF_OLH, fF_BGC, fF_BBHC, _
                    Me.msName, NumMeasurements, enuCandleType.KickingBull, _
                    atPatternData, atPatternResults, nPatternCount, False)

                TwoBarBearishPatterns(nx, oDP, anType, fF_OLL, fF_BBCC, fF_BBPC, fF_OLH, fF_BGC, fF_BBHC, _
                    Me.msName, NumMeasurements, enuCandleType.KickingBear, _
                    atPatternData, atPatternResults, nPatternCount, False)

            Next nx

            ' This stays Nothing unless the pattern helpers fill it. PlotAllPatterns treats
            ' Nothing as no patterns.
            FindAllPatterns = atPatternData

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            'Do not add error handler code - this will break the entire error logging paradigm.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" _
                & vbCrLf & sMsg, False)
            'Do not call SetAbortNeeded or raise error.
        End Try

    End Function

    Public Overrides Sub PlotAllPatterns( _
            ByVal oDP As CNSDPBase, _
            ByVal oIndicatorLib As CIndicatorLibBase, _
            ByVal oPlot As CSystemPlotBase _
            )

        Dim sMsg As String = ""
        Dim nx As Integer, nDirection As Integer
        Dim fTopPrice As Single, fBottomPrice As Single, nBottomBar As Integer, nTopBar As Integer
        Dim patterns() As TypePatternData

        Try

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub

            ' The full pattern search runs again on every call to this method.
            patterns = FindAllPatterns(oDP, oIndicatorLib)
            ' A Nothing or empty result draws nothing.
            If patterns Is Nothing OrElse patterns.Length = 0 Then Exit Sub

            For nx = 0 To patterns.Length - 1
                With patterns(nx)
                    ' IIf returns an Object that is converted to Integer. Any direction other than
                    ' Positive, including neutral, maps to 0.
                    nDirection = IIf(.nDirection = enuSignalSign.enuLong, 1, 0)
                    Call GetExtremes(oDP, .nStartRec, .nEndRec, fTopPrice, fBottomPrice, nBottomBar, nTopBar)
                    ' Colour, line style and line width all follow direction.
                    oPlot.PlotPriceEngulfRect(.nStartRec, .nEndRec, fBottomPrice, fTopPrice, manLineColor(nDirection), manLineStyle(nDirection), manLineWidth(nDirection))
                End With
            Next nx

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            'Do not add error handler code - this will break the entire error logging paradigm.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" _
                & vbCrLf & sMsg, False)
            'Do not call SetAbortNeeded or raise error.
        End Try

    End Sub

    ''' <summary>
    ''' The box spans the nStartRec and nEndRec passed in, not the records stored in tResult. Only
    ''' the direction is taken from tResult.
    ''' </summary>
    Public Overrides Sub PlotSpecificPattern( _
            ByVal oDP As CNSDPBase, _
            ByVal oIndicatorLib As CIndicatorLibBase, _
            ByVal oPlot As CSystemPlotBase, _
            ByVal tResult As CPatternBase.TypePatternResult, _
            ByVal nStartRec As Integer, _
            ByVal nEndRec As Integer _
            )

        Dim sMsg As String = ""
        Dim nDirection As Integer
        Dim fTopPrice As Single, fBottomPrice As Single, nBottomBar As Integer, nTopBar As Integer

        Try

            If oDP Is Nothing OrElse oDP.NumRec = 0 Then Exit Sub

            With tResult

                nDirection = IIf(.nDirection = enuSignalSign.enuLong, 1, 0)
                Call GetExtremes(oDP, nStartRec, nEndRec, fTopPrice, fBottomPrice, nBottomBar, nTopBar)
                ' Colour, line style and line width are all indexed by direction here: 1 for
                ' positive, 0 otherwise.
                oPlot.PlotPriceEngulfRect(nStartRec, nEndRec, fBottomPrice, fTopPrice, manLineColor(nDirection), manLineStyle(nDirection), manLineWidth(nDirection))

            End With

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            'Do not add error handler code - this will break the entire error logging paradigm.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" _
                & vbCrLf & sMsg, False)
            'Do not call SetAbortNeeded or raise error.
        End Try

    End Sub

    ''' <summary>
    ''' No parameter is editable, whatever the index.
    ''' </summary>
    Public Overrides ReadOnly Property ParameterEditable(ByVal nIndex As Integer) As Boolean
        Get

            Dim sMsg As String = ""

            Try

                ParameterEditable = False

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
                'Do not add error handler code - this will break the entire error logging paradigm.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" _
                    & vbCrLf & sMsg, False)
                'Do not call SetAbortNeeded or raise error.
            End Try

        End Get

    End Property


    ''' <summary>
    ''' This always returns Nothing.
    ''' </summary>
    Public Overrides Function CalculateSystemMeasurements(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer) As Single()

        Dim sMsg As String = ""

        Try

            Return Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            'Do not add error handler code - this will break the entire error logging paradigm.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" _
                & vbCrLf & sMsg, False)
            'Do not call SetAbortNeeded or raise error.
        End Try

    End Function

End Class
