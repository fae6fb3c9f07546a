' Computes, for each bar, an autoregressive power spectrum of a weighted-average close over a
' range of cycle periods, then either paints it as a heat map or returns each bar's peak period as
' an entry filter. Plot and GetEntryFilterData both go through CreatePlot. CreatePlot smooths the
' closes and builds one read-only parameter object shared by all bars. It queues one CalculateBar
' work item per bar that has enough history on the thread pool, then polls the done flags in bar
' order. Each work item fits lag coefficients by least squares over a sliding window, evaluates
' and normalizes the spectrum, and records its peak period. Results may only be read once that
' polling loop has finished.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Threading
Imports ZenveLor

Public Class CSpectrumIndicator
        Inherits CIndicatorBase

        Public Sub New()
            InitializeDescription("Spectrum", "SPECTRUM", "Autoregressive power spectrum of the close over cycle periods, drawn as a heat map; the entry filter is the dominant period.")
            InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
            ' Parameter 0 is the regression window length. Parameter 1 is used both as the number
            ' of lags and as the longest period scanned (see CreatePlot).
            InitializeParameters(2, New String() {"Periods", "Max Cycles"}, New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger}, New Single() {20, 40})
            ' These three colors are read in CreatePlot as manLineColor(0), (1) and (2) and
            ' blended into the heat map.
            InitializeDisplaySettings(3, New String() {"Low Power", "Middle Power", "High Power"})
        End Sub

    ''' <summary>
    ''' Inputs shared by every work item of one calculation; workers only read these fields and the
    ''' smoothed close array.
    ''' </summary>
    Private Class CSpectrumParam
        Public ReadOnly mafClose() As Single
        Public ReadOnly mnWindow As Integer
        Public ReadOnly mnParamCount As Integer
        Public ReadOnly mnLines As Integer
        Public ReadOnly mnMinPeriod As Integer
        Public ReadOnly mnMaxPeriod As Integer

        Public Sub New(ByVal afClose() As Single, ByVal nWindow As Integer, ByVal nParamCount As Integer, ByVal nLines As Integer, ByVal nMinPeriod As Integer, ByVal nMaxPeriod As Integer)
            mafClose = afClose
            mnWindow = nWindow
            mnParamCount = nParamCount
            mnLines = nLines
            mnMinPeriod = nMinPeriod
            mnMaxPeriod = nMaxPeriod
        End Sub
    End Class

    ''' <summary>
    ''' Per-bar work item: CreatePlot sets nRec and oParam and sizes afPower before queuing; the
    ''' worker fills afPower and fMaxPeriod and sets bRecordDone last, which the polling loop waits
    ''' on.
    ''' </summary>
    Private Class CSpectrumThread
        Public nRec As Integer
        Public afPower() As Single
        Public fMaxPeriod As Single
        Public bRecordDone As Boolean
        Public oParam As CSpectrumParam
    End Class

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const zsFUNCTION_NAME As String = "ValidParameters"

        Dim sNativeError As String = String.Empty

        Try
            If Me.ParameterValue(0) >= 2 Then
                ValidParameters = True
            Else
                sErrorDescription = "Periods cannot be less than two."
                ValidParameters = False
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            ' When the filter accepts the exception, it is logged and the function returns False
            ' because its result was never assigned.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeError, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sNativeError As String = String.Empty
        Dim afSpectrum() As Single

        Try
            ' The heat map is drawn inside CreatePlot; the afSpectrum array it fills is not used
            ' here.
            CreatePlot(oDP, afSpectrum, True, oPlot)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeError, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const zsFUNCTION_NAME As String = "GetEntryFilterData"
        Dim sNativeError As String = String.Empty

        Try
            If Not CreatePlot(oDP, afLongIndicator, False, Nothing) Then Return False
            ' Arrays are references, so the long and short outputs are the same array of dominant
            ' periods.
            afShortIndicator = afLongIndicator

            Return True

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Shared, with an Object argument, to match the thread-pool callback signature; it runs once
    ''' per queued bar.
    ''' </summary>
    Public Shared Sub CalculateBar(ByVal oObject As Object)
        Const zsFUNCTION_NAME As String = "CalculateBar"
        Dim sNativeError As String = String.Empty

        Try
            Dim oThread As CSpectrumThread = CType(oObject, CSpectrumThread)
            Dim oParam As CSpectrumParam = oThread.oParam

            ' REGRESSION LINE OF THE "WINDOW LAST PRICES" IS DESCRIBED 
            ' AS A FUNCTION OF THE PREVIOUS "PARAMCOUNT" PRICES:
            ' CLOSE(NREC) = A*CLOSE(NREC-1)+B*CLOSE(NREC-2)+...
            '
            ' WHICH IS EQUIVALENT TO AVEC = MATPROJ'ARGY:

            ' THE DIMENSIONS OF THE MATRICES INVOLVED ARE;
            ' CLOSEAR = [P0,P1,...,PWINDOW-1]'
            ' MATPROJ = [PWINDOW-1,PWINDOW-2,...,PWINDOW-PARAMCOUNT] (SIZE=WINDOW*PARAMCOUNT)
            ' MATPROJ'MATPROJ (SIZE=PARAMCOUNT*PARAMCOUNT)

            Dim nWindow As Integer = 0
            Dim nParamCount As Integer = 0
            Dim nLine As Integer = 0
            Dim afShort() As Double
            Dim adLongTraining(,) As Double
            Dim adShortTraining() As Double
            Dim adTrainingTemp(,) As Double
            Dim dDeter As Double
            Dim dCrCircular As Double
            Dim dCiCircular As Double
            Dim dPeriod As Double
            Dim dPower As Double
            Dim fPower As Single
            Dim dMaxPower As Double
            Dim fMaxPeriod As Single
            Dim dCholeskyFactor(,) As Double
            Dim adProjMat() As Double
            Dim lRec As Integer
            Dim nIndex As Integer

            ' INITIALIZE
            adLongTraining = New Double(oParam.mnWindow - 1, oParam.mnParamCount - 1) {}
            adShortTraining = New Double(oParam.mnWindow - 1) {}
            afShort = New Double(oParam.mnLines - 1) {}

            Try
                ' LOAD DATA FOR PROJECTION MATRIX
                For nWindow = 0 To oParam.mnWindow - 1
                    For nParamCount = 0 To oParam.mnParamCount - 1
                        ' Column k of row nWindow is the value k bars before index nRec-W+nWindow.
                        ' With W=20, P=40 and nRec=61, row 0, column 39 reads index 2, the
                        ' earliest index touched, which is why queuing starts at bar P+W+1.
                        adLongTraining(nWindow, nParamCount) = oParam.mafClose(oThread.nRec - oParam.mnWindow + nWindow - nParamCount)
                    Next
                    ' The target is one bar after column 0, and the last row's target is nRec
                    ' itself, so no bar after the current one is used.
                    adShortTraining(nWindow) = oParam.mafClose(oThread.nRec - oParam.mnWindow + 1 + nWindow)
                Next

                ' CALCULATE (TRAIN)
                ' PROJTEMP =  MATPROJ* MATPROJ
                adTrainingTemp = Matrix.SpecialMultiply(Matrix.Transpose(adLongTraining), CType(adLongTraining.Clone, Double(,)))

                ' CHECK FOR COLINEARITY
                dDeter = Matrix.Det(adTrainingTemp)
                ' For a near-singular matrix, scaling the diagonal by 1.00001 makes it slightly
                ' more dominant before the Cholesky step.
                If (dDeter < 0.00000001) Then
                    Dim nIndex1 As Integer
                    For nIndex1 = 0 To oParam.mnParamCount - 1
                        adTrainingTemp(nIndex1, nIndex1) = adTrainingTemp(nIndex1, nIndex1) * 1.00001
                    Next
                End If

                ' PROJINVMAT = CHOINV (CHOL(PROJTEMP))
                dCholeskyFactor = Matrix.CholeskyDecomp(adTrainingTemp)

                ' ADPROJMAT = CHOLINV
                adProjMat = Matrix.UpperSolve(Matrix.Transpose(dCholeskyFactor), Matrix.LowerSolve(dCholeskyFactor, Matrix.Multiply(Matrix.Transpose(adLongTraining), adShortTraining)))

                ' RESULT
                dMaxPower = 0
                ' These defaults are kept if no line's power exceeds zero.
                fMaxPeriod = oParam.mnMinPeriod

                For nLine = 0 To oParam.mnLines - 1
                    dCrCircular = 0
                    dCiCircular = 0

                    ' CONVERT i-th PERIOD IN i-th LINE IN SPECTRUM GRAPH TO CIRCULAR FREQUENCY
                    dPeriod = 1 / (oParam.mnMinPeriod + nLine * (oParam.mnMaxPeriod - oParam.mnMinPeriod) / oParam.mnLines)

                    ' CALCULATE SPECTRUM POWER
                    For nParamCount = 1 To oParam.mnParamCount
                        ' 6.28 approximates 2π; these sums are the real and imaginary parts of Σ
                        ' a(k)·e^(iωk).
                        dCrCircular += adProjMat(nParamCount - 1) * Math.Cos(6.28 * dPeriod * nParamCount)
                        dCiCircular += adProjMat(nParamCount - 1) * Math.Sin(6.28 * dPeriod * nParamCount)
                    Next

                    dCrCircular = 1 - dCrCircular
                    ' Power is 1/|1-Σ a(k)e^(iωk)|², which grows where the lag polynomial nearly
                    ' vanishes, i.e. at a strong cycle.
                    fPower = CType(1 / (dCrCircular * dCrCircular + dCiCircular * dCiCircular), Single)

                    ' FIND DOMINANT CYCLE
                    If fPower > dMaxPower Then
                        dMaxPower = fPower

                        fMaxPeriod = CType(oParam.mnMinPeriod + nLine * (oParam.mnMaxPeriod - oParam.mnMinPeriod) / oParam.mnLines, Single)
                    End If

                    dMaxPower = Math.Max(dMaxPower, fPower)

                    afShort(nLine) = fPower
                Next

                oThread.fMaxPeriod = fMaxPeriod

                ' NORMALIZE AND STORE RESULT
                For nIndex = 0 To oParam.mnLines - 1
                    ' Dividing by the peak scales each bar's spectrum so its strongest line equals
                    ' 1.
                    oThread.afPower(nIndex) = CType(Math.Max(afShort(nIndex) / dMaxPower, 0), Single)
                Next
            Finally
                ' Set in Finally so the bar is marked done even if the fit throws; otherwise the
                ' polling loop in CreatePlot would never end. afPower then keeps its zeros.
                oThread.bRecordDone = True
            End Try

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeError)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeError, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the per-bar spectrum work and then either builds the heat map or fills afSpectrum with
    ''' each bar's peak period.
    ''' </summary>
    Private Function CreatePlot(ByRef oDP As CNSDPBase, ByRef afSpectrum() As Single, ByVal bPlot As Boolean, ByRef oPlot As CSystemPlotExBase) As Boolean
        Dim afPlusDM() As Single
        Dim afMinusDM() As Single
        Dim afSmoothPlusDM() As Single
        Dim afSmoothMinusDM() As Single
        Dim afPeriod(oDP.NumRec - 1) As Single
        Dim acPower(oDP.NumRec - 1) As Integer
        Dim afMinPeriod(oDP.NumRec - 1) As Single
        Dim afMaxPeriod(oDP.NumRec - 1) As Single

        Dim oThread() As CSpectrumThread
        Dim fPeriod As Single
        Dim fValue As Single
        Dim colorLow As Color = Color.FromArgb(manLineColor(0))
        Dim colorMiddle As Color = Color.FromArgb(manLineColor(1))
        Dim colorHigh As Color = Color.FromArgb(manLineColor(2))

        Dim nLine As Integer
        Dim nSpectrumLine As Integer
        Dim nR As Integer
        Dim nG As Integer
        Dim nB As Integer
        Dim oParam As CSpectrumParam

        ReDim afSpectrum(oDP.NumRec - 1)
        ReDim afPlusDM(oDP.NumRec - 1)
        For nLine = 3 To oDP.NumRec - 1
            ' 4-3-2-1 weighted average of four closes, weights summing to 10; entries 0 to 2 stay
            ' 0.
            afPlusDM(nLine) = (4 * oDP.ArrClose()(nLine) + 3 * oDP.ArrClose()(nLine - 1) + 2 * oDP.ArrClose()(nLine - 2) + oDP.ArrClose()(nLine - 3)) / (10)
        Next

        ' Fixed at 100 spectrum lines and a minimum period of 6, with the maximum period taken
        ' from the same parameter as the lag count.
        oParam = New CSpectrumParam(afPlusDM, CInt(ParameterValue(0)), CInt(ParameterValue(1)), 100, 6, CInt(ParameterValue(1)))

        ReDim oThread(oDP.NumRec - 1)
        For nLine = 0 To oDP.NumRec - 1
            oThread(nLine) = New CSpectrumThread
            oThread(nLine).nRec = nLine
            oThread(nLine).oParam = oParam
            ReDim oThread(nLine).afPower(oParam.mnLines - 1)
            ' Earlier bars are never queued, so their power stays zero and their fMaxPeriod stays
            ' 0.
            If nLine >= oParam.mnParamCount + oParam.mnWindow + 1 Then
                ThreadPool.QueueUserWorkItem(AddressOf CalculateBar, oThread(nLine))
            End If
        Next

        nLine = oParam.mnParamCount + oParam.mnWindow + 1
        ' Walks bars in order, sleeping 5 ms while the current one is unfinished; bars that
        ' finished early are passed at once.
        While nLine <= oDP.NumRec - 1
            If oThread(nLine).bRecordDone Then
                nLine += 1
            Else
                Thread.Sleep(5)
            End If
        End While

        For nSpectrumLine = 0 To oParam.mnLines - 1
            fPeriod = CType(oParam.mnMinPeriod + CDbl(nSpectrumLine) * (oParam.mnMaxPeriod - oParam.mnMinPeriod) / oParam.mnLines, Single)
            For nLine = 0 To oDP.NumRec - 1
                afMaxPeriod(nLine) = oParam.mnMaxPeriod
                afMinPeriod(nLine) = oParam.mnMinPeriod
                afPeriod(nLine) = fPeriod
                ' Normalized power 0..1 is doubled into 0..2 to choose one of two blends.
                fValue = 2 * oThread(nLine).afPower(nSpectrumLine)

                If bPlot Then
                    ' Below 1 (power under 0.5) the color moves from the Middle slot at 0 to the
                    ' High slot at 0.5. Above that it moves from High toward Low: power 0.75 gives
                    ' fValue 1.5, then 0.5, halfway between the High and Low colors.
                    If fValue < 1 Then
                        nR = CType(fValue * colorHigh.R + (1 - fValue) * colorMiddle.R, Integer)
                        nG = CType(fValue * colorHigh.G + (1 - fValue) * colorMiddle.G, Integer)
                        nB = CType(fValue * colorHigh.B + (1 - fValue) * colorMiddle.B, Integer)
                    Else
                        fValue -= 1
                        nR = CType(fValue * colorLow.R + (1 - fValue) * colorHigh.R, Integer)
                        nG = CType(fValue * colorLow.G + (1 - fValue) * colorHigh.G, Integer)
                        nB = CType(fValue * colorLow.B + (1 - fValue) * colorHigh.B, Integer)
                    End If

                    ' Packs the channels as 0xRRGGBB, e.g. (255,128,0) gives 16744448.
                    acPower(nLine) = 65536 * nR + 256 * nG + nB
                Else
                    ' The value depends only on the bar, not on the spectrum line.
                    afSpectrum(nLine) = oThread(nLine).fMaxPeriod
                End If
            Next

            If bPlot Then
                ' Draws one row per period; acPower is overwritten on the next pass.
                oPlot.PlotFullHeatmap(fPeriod, oParam.mnMinPeriod, oParam.mnMaxPeriod, oParam.mnLines, 0, oDP.NumRec - 1, acPower)
            End If
        Next

        If bPlot Then
            ' Constant arrays give the scale the full period range on every bar.
            oPlot.PlotFullScaleAuto(afMinPeriod, afMaxPeriod)
        End If

        Return True
    End Function
End Class
