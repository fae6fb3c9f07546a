' Computes, for each bar, how far price has moved relative to one leg of a backward chain of
' alternating peak and valley pivots, and serves the result both as a plotted oscillator and as
' entry-filter data. indRetracement fetches per-term peak and valley index arrays through
' GetPivotArrays and GetPivotArray. For every bar it then has ARM2_PivotPoint build the pivot
' chain, where slot 0 is the bar itself, and passes that chain to GetValueOfRetracement. SeekPivot
' seeds the two most recent pivots, possibly replacing one with the bar of largest move since the
' other, and GetPivotPionts extends the chain from the pivot arrays. A single ARM2_PivotPoint
' instance is reused for all bars, so its arrays carry state from one bar to the next.
Option Strict On

Imports System.Math
Imports System.Runtime.InteropServices

Imports ZenveLor

''' <summary>
''' Oscillator with two integer parameters: Term picks short, medium or long pivots (0 to 2), and
''' Point picks which leg of the pivot chain is measured (2 to 6).
''' </summary>
Public Class CRetracement
    Inherits CIndicatorBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("Retracement", "RET", "Percent of the last pivot leg that the price has retraced, for the chosen term and pivot point.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        ' Defaults are the medium term and Point 2, which measures the current bar's close against
        ' the leg between the two most recent pivots.
        InitializeParameters(2, New String() {"Term", "Point"}, New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger}, New Single() {enuTerm.enuTermMedium, POINT_MIN})
        InitializeParameterDisplaySettings(New Single() {TERM_MIN, POINT_MIN}, New Single() {TERM_MAX, POINT_MAX})
        InitializeDisplaySettings(1, New String() {"Retracement"})
    End Sub
    ''' <summary>
    ''' Values double as indices into the pivot calculation's integer data (0 peaks, 1 valleys) and
    ''' must match ARM2_PivotPoint.enuPivotType, whose codes end up in anType.
    ''' </summary>
    Public Enum enuPivotType As Short
        enuPivotTypePeak = 0
        enuPivotTypeValley
    End Enum

    ''' <summary>
    ''' Equals the negative of Single.MaxValue; returned for bars where no retracement can be
    ''' computed, so those bars are not reported as zero.
    ''' </summary>
    Private Const FLT_FLOOR As Single = -3.4028235E+38!
    Private Const TERM_MIN As Integer = 0
    Private Const TERM_MAX As Integer = 2
    Private Const POINT_MIN As Integer = 2
    ''' <summary>
    ''' Point 6 stays below ARM2_PivotPoint's ten-pivot limit, so the slot it asks for can exist in
    ''' anPoint.
    ''' </summary>
    Private Const POINT_MAX As Integer = 6

    Public Overloads Overrides Sub Plot(oDP As CNSDPBase, oIndicators As CIndicatorLibBase, oPlot As CSystemPlotExBase, oSignals As CVoteLineBase)
        Dim sErr As String = String.Empty
        Dim afDummy() As Single
        Dim aaRet() As Single

        Try
            If (oDP.NumRec <= 0) Then Exit Sub

            If indRetracement(oDP, aaRet) = True Then
                afDummy = aaRet
                oPlot.PlotFullScaleAuto(afDummy, afDummy)
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afDummy, manLineColor(0), manLineStyle(0), manLineWidth(0), afDummy, afDummy)
            End If
        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    ''' <summary>
    ''' Rejects an out-of-range Term or Point with a message; indRetracement repeats the same
    ''' checks, so it also refuses bad values when called from other routes.
    ''' </summary>
    Public Overloads Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sErr As String = String.Empty

        Try
            If (Me.mafParamValue(0) < TERM_MIN) Or (Me.mafParamValue(0) > TERM_MAX) Then
                sErrorDescription = "Term can be 0, 1 or 2."
                Return False
            End If

            If (Me.mafParamValue(1) < POINT_MIN) Or (Me.mafParamValue(1) > POINT_MAX) Then
                sErrorDescription = "Point must be between 2 and 6."
                Return False
            End If

            Return True
        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    ''' <summary>
    ''' The long and short outputs hold the same values, but the short array is a separate copy, so
    ''' changing one does not change the other. When there are no records the function returns False
    ''' without touching bSeperateArrays.
    ''' </summary>
    Public Overloads Overrides Function GetEntryFilterData(oDP As CNSDPBase, oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sErr As String = String.Empty

        Try
            If (oDP.NumRec <= 0) Then Return False

            GetEntryFilterData = indRetracement(oDP, afLongIndicator)
            If GetEntryFilterData Then
                afShortIndicator = DirectCast(afLongIndicator.Clone(), Single())
            End If
            bSeperateArrays = False
        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    ''' <summary>
    ''' Fills afIndicator with one value per record. It returns False, leaving the array untouched,
    ''' when there are no records, a parameter is out of range, or no pivot array could be obtained.
    ''' </summary>
    Private Function indRetracement(oDP As CNSDPBase, ByRef afIndicator() As Single) As Boolean
        Dim afOpen() As Single
        Dim afClose() As Single
        Dim afHigh() As Single
        Dim afLow() As Single
        Dim afVolume() As Single
        Dim anShortPPivots() As Integer
        Dim anShortVPivots() As Integer
        Dim anMediumPPivots() As Integer
        Dim anMediumVPivots() As Integer
        Dim anLongPPivots() As Integer
        Dim anLongVPivots() As Integer
        Dim oPivotPoint As New ARM2_PivotPoint
        Dim nDataPointer As Integer
        Dim nTerm As enuTerm
        Dim nPPoint As Integer

        If (oDP.NumRec <= 0) Then Return False
        If (Me.mafParamValue(0) < TERM_MIN) Or (Me.mafParamValue(0) > TERM_MAX) Then Return False
        If (Me.mafParamValue(1) < POINT_MIN) Or (Me.mafParamValue(1) > POINT_MAX) Then Return False

        afOpen = oDP.ArrOpen
        afClose = oDP.ArrClose
        afHigh = oDP.ArrHigh
        afLow = oDP.ArrLow
        afVolume = oDP.ArrVolume

        ' Succeeds if even one of the six arrays exists; for a term with a missing array SeekPivot
        ' returns 0, so that term gets no fresh chain.
        If GetPivotArrays(oDP, anShortPPivots, anMediumPPivots, anLongPPivots, anShortVPivots, anMediumVPivots, anLongVPivots) = True Then

            ReDim afIndicator(0 To oDP.NumRec - 1)
            For nDataPointer = 0 To oDP.NumRec - 1

                ' All three terms are rebuilt for each bar, although only the term chosen by the
                ' Term parameter is read afterwards. Each call overwrites that term's row in the
                ' shared oPivotPoint.
                oPivotPoint.GetPivotPionts(nDataPointer, oDP.NumRec - 1, afClose, afHigh, afLow, anShortPPivots, anShortVPivots, enuTerm.enuTermShort)
                oPivotPoint.GetPivotPionts(nDataPointer, oDP.NumRec - 1, afClose, afHigh, afLow, anMediumPPivots, anMediumVPivots, enuTerm.enuTermMedium)
                oPivotPoint.GetPivotPionts(nDataPointer, oDP.NumRec - 1, afClose, afHigh, afLow, anLongPPivots, anLongVPivots, enuTerm.enuTermLong)

                ' The Term value is cast straight to enuTerm and used as the first index into
                ' oPivotPoint's arrays.
                nTerm = CType(Me.mafParamValue(0), enuTerm)
                nPPoint = CInt(Me.mafParamValue(1))

                afIndicator(nDataPointer) = GetValueOfRetracement(afHigh, afLow, afClose, nTerm, oPivotPoint, nPPoint)
            Next

            Return True
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Returns True when any one of the six arrays is non-Nothing; the non-short-circuit Or still
    ''' evaluates every test.
    ''' </summary>
    Private Function GetPivotArrays(oDP As CNSDPBase, _
                                ByRef anShortPPivots() As Integer, _
                                ByRef anMediumPPivots() As Integer, _
                                ByRef anLongPPivots() As Integer, _
                                ByRef anShortVPivots() As Integer, _
                                ByRef anMediumVPivots() As Integer, _
                                ByRef anLongVPivots() As Integer) As Boolean

        anShortPPivots = GetPivotArray(DirectCast(oDP, IOTDP), enuTerm.enuTermShort, enuPivotType.enuPivotTypePeak)
        anMediumPPivots = GetPivotArray(DirectCast(oDP, IOTDP), enuTerm.enuTermMedium, enuPivotType.enuPivotTypePeak)
        anLongPPivots = GetPivotArray(DirectCast(oDP, IOTDP), enuTerm.enuTermLong, enuPivotType.enuPivotTypePeak)
        anShortVPivots = GetPivotArray(DirectCast(oDP, IOTDP), enuTerm.enuTermShort, enuPivotType.enuPivotTypeValley)
        anMediumVPivots = GetPivotArray(DirectCast(oDP, IOTDP), enuTerm.enuTermMedium, enuPivotType.enuPivotTypeValley)
        anLongVPivots = GetPivotArray(DirectCast(oDP, IOTDP), enuTerm.enuTermLong, enuPivotType.enuPivotTypeValley)

        Return (anShortPPivots IsNot Nothing) Or _
               (anMediumPPivots IsNot Nothing) Or _
               (anLongPPivots IsNot Nothing) Or _
               (anShortVPivots IsNot Nothing) Or _
               (anMediumVPivots IsNot Nothing) Or _
               (anLongVPivots IsNot Nothing)
    End Function

    ''' <summary>
    ''' Reads the pivot-point calculation for one term, passing a one-element parameter array
    ''' holding 1, and selects its integer table by pivot type. The table is copied into a new
    ''' Integer array; Nothing is returned when the calculation has no such table.
    ''' </summary>
    Private Function GetPivotArray(oIOTDP As IOTDP, nSystemTerm As enuTerm, nPivotType As enuPivotType) As Integer()
        Dim anRet() As Integer = Nothing
        Dim aoArr As System.Array
        Dim afDummy() As Single
        Dim afDummy1() As Single = New Single(0 To 0) {1}

        afDummy = afDummy1

        aoArr = oIOTDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, nSystemTerm, afDummy).ArrayIntegerData(CShort(nPivotType))

        If aoArr IsNot Nothing Then
            ReDim anRet(aoArr.GetLength(0) - 1)
            aoArr.CopyTo(anRet, 0)
        End If

        Return anRet
    End Function

    ''' <summary>
    ''' Uses slots Point-2, Point-1 and Point of the chosen term: nP1 supplies the close, nP2 is the
    ''' pivot the leg ends at, and nP3 is the older pivot the leg starts from. With Point 2, nP1 is
    ''' slot 0, the bar itself.
    ''' </summary>
    Private Function GetValueOfRetracement(ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal nTerm As enuTerm, ByVal oPivotPoint As ARM2_PivotPoint, ByVal nPPoint As Integer) As Single
        Dim afRet As Single = 0
        Dim nP1 As Integer
        Dim nP2 As Integer
        Dim nP3 As Integer
        Dim nType As Integer

        If (nPPoint - 2) < 0 Then Return FLT_FLOOR

        ' Needs slots 1 through Point to be filled; with Point 4 and anFound 3 the bar gets
        ' FLT_FLOOR.
        If oPivotPoint.anFound(nTerm) < nPPoint Then Return FLT_FLOOR


        nP1 = oPivotPoint.anPoint(nTerm, nPPoint - 2)
        nP2 = oPivotPoint.anPoint(nTerm, nPPoint - 1)
        nP3 = oPivotPoint.anPoint(nTerm, nPPoint)
        nType = oPivotPoint.anType(nTerm, nPPoint - 1)

        ' A valley at nP2 (code 1) gives the close's distance above that low as a percent of the
        ' leg from it up to the older high at nP3. For example, low 90, high 110 and close 100
        ' give 100*(100-90)/(110-90) = 50. A zero-height leg returns FLT_FLOOR rather than
        ' dividing by zero.
        If nType = 1 Then
            'bottom
            If (afHigh(nP3) <> afLow(nP2)) Then
                afRet = 100 * (afClose(nP1) - afLow(nP2)) / (afHigh(nP3) - afLow(nP2))
            Else
                Return FLT_FLOOR
            End If
        Else
            'peak
            If (afHigh(nP2) <> afLow(nP3)) Then
                ' A peak at nP2 gives the close's distance below that high over the leg down to
                ' the older low, so the result is negative. For example, high 110, low 90 and
                ' close 100 give (100-110)/(110-90)*100 = -50.
                afRet = (afClose(nP1) - afHigh(nP2)) / (afHigh(nP2) - afLow(nP3)) * 100
            Else
                Return FLT_FLOOR
            End If
        End If

        Return afRet

    End Function
End Class

''' <summary>
''' Holds, per term, a chain of bar indices running backward from the current bar through
''' alternating peaks and valleys.
''' </summary>
Public Class ARM2_PivotPoint
    ''' <summary>
    ''' anFound is the last filled slot per term; anPoint holds bar indices and anType pivot codes
    ''' per slot, and slot 0 is always the current bar.
    ''' </summary>
    Public anFound(enuTerm.enuTermLong) As Integer
    Public anPoint(enuTerm.enuTermLong, MAXNUM_PIVOTPOINT) As Integer
    Public anType(enuTerm.enuTermLong, MAXNUM_PIVOTPOINT) As Integer

    ''' <summary>
    ''' Each term row has 11 slots. The limit check runs before each append, so anFound never
    ''' exceeds 10.
    ''' </summary>
    Private Const MAXNUM_PIVOTPOINT As Integer = 10
    Public Sub GetPivotPionts(ByVal nToday As Integer, _
                              ByVal nEnd As Integer, _
                              ByVal afClose() As Single, _
                              ByVal afHigh() As Single, _
                              ByVal afLow() As Single, _
                              ByRef anPPivots() As Integer, _
                              ByRef anVPivots() As Integer, _
                              ByVal enuTerm As enuTerm)
        Dim sErr As String = String.Empty

        Dim nCurrPivot As Integer = 0
        Dim nPDummy As Integer = 0
        Dim nVDummy As Integer = 0
        Dim bTypeChanged As Boolean = False

        Try
            ' Code 999 marks slot 0 as neither a peak nor a valley.
            anType(enuTerm, 0) = 999
            anPoint(enuTerm, 0) = nToday

            nPDummy = SeekPivot(enuPivotType.enuPivotTypePeak, _
                                enuDirection.enuDirectionBackward, _
                                afClose, afHigh, afLow, nToday, nEnd, _
                                anPPivots, anVPivots, enuTerm)

            nVDummy = SeekPivot(enuPivotType.enuPivotTypeValley, _
                                enuDirection.enuDirectionBackward, _
                                afClose, afHigh, afLow, nToday, nEnd, _
                                anPPivots, anVPivots, enuTerm)

            ' Gives up when a seed is missing (0) or both seeds fall on the same bar. In that case
            ' anFound and the slots above 0 keep whatever the previous call for this term left.
            If nPDummy = 0 Or nVDummy = 0 Or nPDummy = nVDummy Then
                Exit Sub
            End If

            ' The more recent seed, the one with the larger bar index, takes slot 1, so slot order
            ' runs backward in time.
            If nPDummy > nVDummy Then
                anType(enuTerm, 1) = enuPivotType.enuPivotTypePeak
                anPoint(enuTerm, 1) = nPDummy
                anType(enuTerm, 2) = enuPivotType.enuPivotTypeValley
                anPoint(enuTerm, 2) = nVDummy
            Else
                anType(enuTerm, 1) = enuPivotType.enuPivotTypeValley
                anPoint(enuTerm, 1) = nVDummy
                anType(enuTerm, 2) = enuPivotType.enuPivotTypePeak
                anPoint(enuTerm, 2) = nPDummy
            End If

            anFound(enuTerm) = 2

            ' Walks from today back to bar 0, reading the peak and valley each bar's arrays
            ' record. A pivot is appended only if it is older than the last slot and of the
            ' opposite type, so bar indices strictly decrease and types alternate.
            For nCurrPivot = nToday To 0 Step -1

                nPDummy = anPPivots(nCurrPivot)
                nVDummy = anVPivots(nCurrPivot)
                bTypeChanged = False

                If anFound(enuTerm) >= MAXNUM_PIVOTPOINT Then Exit For
                ' A negative entry means no earlier pivot is recorded, which ends the chain.
                If nPDummy < 0 Or nVDummy < 0 Then Exit For


                If anType(enuTerm, anFound(enuTerm)) = enuPivotType.enuPivotTypePeak Then
                    If nVDummy < anPoint(enuTerm, anFound(enuTerm)) Then
                        anFound(enuTerm) += 1
                        anType(enuTerm, anFound(enuTerm)) = enuPivotType.enuPivotTypeValley
                        anPoint(enuTerm, anFound(enuTerm)) = nVDummy
                        ' Keeps the same bar's peak from also being appended right after the new
                        ' valley, so at most one pivot is added per bar.
                        bTypeChanged = True
                    End If
                End If

                If Not bTypeChanged Then
                    If anType(enuTerm, anFound(enuTerm)) = enuPivotType.enuPivotTypeValley Then
                        If nPDummy < anPoint(enuTerm, anFound(enuTerm)) Then
                            anFound(enuTerm) += 1
                            anType(enuTerm, anFound(enuTerm)) = enuPivotType.enuPivotTypePeak
                            anPoint(enuTerm, anFound(enuTerm)) = nPDummy
                        End If
                    End If
                End If
            Next nCurrPivot

            Exit Sub

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a bar index for the requested pivot type, or 0 when none is found, so a pivot at bar
    ''' 0 is treated as not found.
    ''' </summary>
    Private Function SeekPivot(ByVal PivoType As enuPivotType, _
                               ByVal enuDir As enuDirection, _
                               ByVal afClose() As Single, _
                               ByVal afhigh() As Single, _
                               ByVal afLow() As Single, _
                               ByVal nStart As Integer, _
                               ByVal nEnd As Integer, _
                               ByVal anPPivots() As Integer, _
                               ByVal anVPivots() As Integer, _
                               ByVal nTerm As enuTerm) As Integer
        Dim nDataPointer As Integer = 0
        Dim nRetracement As Integer = 0
        Dim nRidx As Integer = 0
        Dim nPDummy As Integer = 0
        Dim nVDummy As Integer = 0
        Dim nPivot As Integer = 0
        Dim nT1 As Integer = 0
        Dim nT2 As Integer = 0
        Dim nDummy As Integer = 0

        If anPPivots Is Nothing Or anVPivots Is Nothing Then
            ' Exit Function returns the default 0 here.
            Exit Function
        End If

        If nTerm < enuTerm.enuTermShort Or nTerm > enuTerm.enuTermLong Then
            Return 0
        End If

        If enuDir = enuDirection.enuDirectionForward Then

            If PivoType = enuPivotType.enuPivotTypePeak Then
                nPDummy = nStart + 1
            ElseIf PivoType = enuPivotType.enuPivotTypeValley Then
                nVDummy = nStart + 1
            End If

            ' Returns the first recorded pivot that lies after nStart and no later than nEnd.
            For nDataPointer = nStart + 1 To nEnd
                If PivoType = enuPivotType.enuPivotTypePeak Then
                    nPivot = anPPivots(nDataPointer)
                Else
                    nPivot = anVPivots(nDataPointer)
                End If

                If nPivot > nStart And nPivot <= nEnd Then
                    SeekPivot = nPivot
                    Exit Function
                End If
            Next nDataPointer

            Return 0

        ElseIf enuDir = enuDirection.enuDirectionBackward Then

            nPDummy = anPPivots(nStart)
            nVDummy = anVPivots(nStart)

            If nPDummy <= 0 Or nVDummy <= 0 Then
                Return 0
            End If

            ' Minimum move, in whole percent of the current close, that a bar needs to replace a
            ' seed: 3 for short, 5 for medium and 8 for long.
            Select Case (nTerm)
                Case enuTerm.enuTermShort
                    nRidx = 3
                Case enuTerm.enuTermMedium
                    nRidx = 5
                Case enuTerm.enuTermLong
                    nRidx = 8
            End Select

            ' When the latest peak is newer than the latest valley, a peak request gets that peak,
            ' while a valley request searches the bars between the peak and nStart.
            If nPDummy > nVDummy Then
                If PivoType = enuPivotType.enuPivotTypePeak Then
                    SeekPivot = nPDummy
                    Exit Function
                Else

                    nDummy = nStart - 1
                    nT1 = nPDummy + 1

                    ' Scans back from nStart-1 to just after the peak. Any bar whose low is at
                    ' least nRidx percent below the current close becomes the candidate and raises
                    ' nRidx to its own percent, so the deepest bar wins and, on a tie, the earlier
                    ' bar. For example, on the short term with close 100, a low of 96 gives 4 and
                    ' is taken, then a low of 95 gives 5 and replaces it. If no bar qualifies, the
                    ' older valley from the array is returned.
                    For nDataPointer = nDummy To nT1 Step -1
                        If afClose(nStart) <> 0 Then
                            ' CInt rounds to the nearest whole percent, with halves going to the
                            ' even number.
                            nRetracement = CInt(100 * (afClose(nStart) - afLow(nDataPointer)) / afClose(nStart))
                            If nRetracement >= nRidx Then
                                nVDummy = nDataPointer
                                nRidx = nRetracement
                            End If
                        End If
                    Next nDataPointer

                    SeekPivot = nVDummy
                    Exit Function
                End If
            Else
                If PivoType = enuPivotType.enuPivotTypeValley Then
                    SeekPivot = nVDummy
                    Exit Function
                Else

                    nDummy = nStart - 1
                    nT2 = nVDummy + 1

                    ' Mirror of the valley search: highs at least the threshold above the current
                    ' close, scanning back to just after the latest valley.
                    For nDataPointer = nDummy To nT2 Step -1
                        If afClose(nStart) <> 0 Then
                            nRetracement = CInt(100.0 * (afhigh(nDataPointer) - afClose(nStart)) / afClose(nStart))
                            If nRetracement >= nRidx Then
                                nPDummy = nDataPointer
                                nRidx = nRetracement
                            End If
                        End If
                    Next nDataPointer

                    SeekPivot = nPDummy
                    Exit Function
                End If
            End If

        End If
    End Function

    Private Enum enuDirection
        enuDirectionForward = 0
        enuDirectionBackward
        enuDirectionUndefined = 999
    End Enum

    ''' <summary>
    ''' These codes are what anType stores; GetValueOfRetracement tests for 1 to detect a valley, so
    ''' the values must stay in step with CRetracement.enuPivotType.
    ''' </summary>
    Public Enum enuPivotType As Short
        enuPivotTypePeak = 0
        enuPivotTypeValley
    End Enum

End Class
