Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.CPatternBase

''' <summary>
''' A least-squares trendline on one side (lows or highs) of a price series, with methods to find,
''' thin and extend it and to return drawing points.
''' </summary>
Public Class CTrendline
    ''' <summary>
    ''' Price data and pivot tables for one series, shared by the fitting methods. Arrays are
    ''' indexed by enuDataSelection: 0 for low, 1 for high.
    ''' </summary>
    Public Structure structData
        Public NumRec As Integer
        Public ArrData()() As Single        'Low-High data
        Public ArrClose() As Single         'Closing prices (only necessary to distinguish from high if bar is a down bar)
        Public Pivots As structPivots
        Public nPivotTerm As enuTerm
        Public oDP As CNSDPBase             'required for movav
        Public afATR() As Single            'average true range
        Public bIsIndicator As Boolean
        ''' <summary>
        ''' MM(order) holds the pivot tables of the moving low/high data built by InitMinMaxData.
        ''' Entry 0 is never filled.
        ''' </summary>
        Public MM() As structPivots


        Public Function InitPivotPoints(ByVal nTerm As enuTerm, ByVal oIndicatorLib As CIndicatorLibBase) As Boolean
            ' Fills Pivots from either the pivot calculation of oDP (price data) or indZigZag
            ' (indicator data), then builds the lookup tables. Returns False on any failure,
            ' including a length mismatch found by CalcPivotTables.
            Dim sNativeInfo As String = String.Empty
            Dim oOTDP As COTDPBase
            Dim oDPC As CCalculationsBase
            Dim afCpxLimits() As Single = {1.0!}
            Dim anPivotsHigh(), anPivotsLow() As Integer
            Dim nVTpivotMode As Integer

            Try
                oOTDP = CType(oDP, COTDPBase)

                If Not bIsIndicator Then        'parameters are high, low, close
                    oOTDP.UpdateCalculations(0)
                    ' The calculation output is ordered high then low, the reverse of
                    ' enuDataSelection, hence the swapped indices below.
                    oDPC = oOTDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, nTerm, afCpxLimits)   'complexity
                    ReDim Pivots.PivotFoundAt(1)
                    Pivots.PivotFoundAt(enuDataSelection.Low) = oDPC.ArrayIntegerData(1)
                    Pivots.PivotFoundAt(enuDataSelection.High) = oDPC.ArrayIntegerData(0)
                    nPivotTerm = nTerm
                Else
                    ' The mode numbers are passed to indZigZag as they stand. A term outside these
                    ' three leaves mode 0.
                    Select Case nTerm
                        Case enuTerm.enuTermShort
                            nVTpivotMode = 2
                        Case enuTerm.enuTermMedium
                            nVTpivotMode = 7
                        Case enuTerm.enuTermLong
                            nVTpivotMode = 16
                    End Select
                    oIndicatorLib.indZigZag(0, NumRec, ArrData(enuDataSelection.High), ArrData(enuDataSelection.Low), nVTpivotMode, anPivotsHigh, anPivotsLow)
                    ReDim Pivots.PivotFoundAt(1)
                    Pivots.PivotFoundAt(enuDataSelection.Low) = anPivotsLow
                    Pivots.PivotFoundAt(enuDataSelection.High) = anPivotsHigh
                    nPivotTerm = nTerm
                End If

                InitPivotPoints = CalcPivotTables(Pivots.PivotFoundAt, Pivots.PivotIndex, Pivots.TablePivots, Pivots.TableFoundAt, Pivots.NumPivots)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' The When filter runs before the stack unwinds, which is when exception pointers
                ' can be read; exceptions it rejects propagate. Once caught, the method returns
                ' its default value: False, 0 or Nothing.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function


        Public Function CalcPivotTables(ByVal aPivotFoundAt()() As Integer, ByRef aPivotIndex()() As Integer, ByRef aTablePivots()() As Integer, ByRef aTableFoundAt()() As Integer, ByRef aNumPivots() As Integer) As Boolean
            ' Builds lookup tables for lows (0) and highs (1) from aPivotFoundAt, where entry
            ' [bar] is the record of the latest pivot known at that bar, -1 before the first.
            ' aPivotIndex[record] is the index of the latest pivot at or before that record.
            ' aTablePivots[k] and aTableFoundAt[k] give pivot k's record and the first bar
            ' reporting it. aNumPivots is the pivot count per side. Returns False when a FoundAt
            ' array is not exactly oDP.NumRec long; the outputs are then only partly built.
            Dim sNativeInfo As String = String.Empty
            Dim iType, ndx, iPoint, iPivotFoundAt, iLastPivot, iNdxPivot, iNumPivots, iNumRec As Integer

            Try
                ' The length comes from oDP.NumRec, and both FoundAt arrays must match it.
                iNumRec = oDP.NumRec

                '  allocate Pivot Index array
                ReDim aPivotIndex(1)
                ReDim aTablePivots(1)
                ReDim aTableFoundAt(1)
                ReDim aNumPivots(1)

                ReDim aPivotIndex(0)(iNumRec - 1)
                ReDim aPivotIndex(1)(iNumRec - 1)
                For iType = 0 To 1
                    '  Loop through the FoundAt array and determine how many pivot points there actually are
                    If UBound(aPivotFoundAt(iType)) <> iNumRec - 1 Then
                        CalcPivotTables = False
                        Exit Function
                    End If

                    ' A -1 in FoundAt is never counted as a pivot, since it equals the starting
                    ' iLastPivot.
                    iLastPivot = -1
                    iNdxPivot = -1
                    iPivotFoundAt = 0

                    For ndx = 0 To iNumRec - 1
                        If aPivotFoundAt(iType)(ndx) <> iLastPivot Then
                            iLastPivot = aPivotFoundAt(iType)(ndx)
                            ' Example: FoundAt [-1,-1,1,1,1,4] gives PivotIndex [-1,0,0,0,1,…].
                            ' Records from the previous pivot's record up to just before the new
                            ' one keep the previous index. iPivotFoundAt then jumps back to the
                            ' new pivot's record, so that cell is overwritten.
                            For iPoint = iPivotFoundAt To iLastPivot - 1
                                aPivotIndex(iType)(iPoint) = iNdxPivot
                            Next
                            iNdxPivot += 1
                            iPivotFoundAt = iLastPivot
                        End If
                        aPivotIndex(iType)(iPivotFoundAt) = iNdxPivot
                        iPivotFoundAt += 1
                    Next

                    ' Records after the last written one keep the index of the last pivot.
                    For iPoint = iPivotFoundAt To NumRec - 1
                        aPivotIndex(iType)(iPoint) = CShort(iNdxPivot)
                    Next
                    ' Count of distinct pivots on this side.
                    aNumPivots(iType) = iNdxPivot + 1
                Next

                '  Put the found pivots in an array
                iNumPivots = Math.Max(aNumPivots(0), aNumPivots(1))
                ' Both sides get tables of the same length, the larger count.
                ReDim aTablePivots(0)(iNumPivots - 1)
                ReDim aTablePivots(1)(iNumPivots - 1)
                ReDim aTableFoundAt(0)(iNumPivots - 1)
                ReDim aTableFoundAt(1)(iNumPivots - 1)

                For iType = 0 To 1
                    iLastPivot = -1
                    iNdxPivot = -1
                    iPivotFoundAt = 0

                    For ndx = 0 To iNumRec - 1
                        If aPivotFoundAt(iType)(ndx) <> iLastPivot Then
                            iLastPivot = aPivotFoundAt(iType)(ndx)
                            iNdxPivot += 1
                            ' Pivot k's record and the first bar where it was reported. In the
                            ' example above, TablePivots is [1,4] and TableFoundAt is [2,5].
                            aTablePivots(iType)(iNdxPivot) = iLastPivot
                            aTableFoundAt(iType)(iNdxPivot) = ndx
                            iPivotFoundAt = iLastPivot
                        End If
                        iPivotFoundAt += 1
                    Next
                Next

                '  set all unused pivot points to the last record
                For ndx = aNumPivots(0) To iNumPivots - 1
                    ' Padding entries hold NumRec. Readers should stop at aNumPivots to see only
                    ' real pivots.
                    aTablePivots(0)(ndx) = NumRec
                    aTableFoundAt(0)(ndx) = NumRec
                Next
                For ndx = aNumPivots(1) To iNumPivots - 1
                    aTablePivots(1)(ndx) = NumRec
                    aTableFoundAt(1)(ndx) = NumRec
                Next

                CalcPivotTables = True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function


        Public Sub InitAverageTrueRange(ByVal nPeriod As Integer, ByVal oIndicatorLib As CIndicatorLibBase)
            ' Fills afATR with Wilder's volatility over nPeriod bars. A period below 2 or an empty
            ' series leaves afATR as it was.
            Dim sNativeInfo As String = String.Empty
            Dim afHigh(), afLow(), afClose() As Single
            Dim afDummy() As Single

            Try
                afHigh = ArrData(enuDataSelection.High)
                afLow = ArrData(enuDataSelection.Low)
                ' Without closing prices, the highs stand in for them in the gap terms.
                afClose = CType(IIf(ArrClose Is Nothing, afHigh, ArrClose), Single())
                ReDim afDummy(NumRec - 1)

                If nPeriod < 2 Then Exit Sub
                If NumRec <= 0 Then Exit Sub

                indWildersVolatility(0, NumRec, afHigh, afLow, afClose, nPeriod, afATR)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub


        Public Function indWildersVolatility(ByVal lStartRec As Integer, ByVal lNumRec As Integer, ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, ByVal lPeriods As Integer, ByRef afWVI() As Single) As Boolean
            ' Wilder smoothing of the true range. The first lPeriods true ranges are averaged to
            ' seed afWVI(lPeriods-1), and each later bar gives ((n-1)*previous + TR)/n. For
            ' example, n=14, previous 2.0 and TR 3.4 give (13*2.0+3.4)/14 = 2.1. Cells before the
            ' seed stay 0. Returns True only when the whole series was computed.
            Dim sNativeInfo As String = String.Empty
            Dim afTrueRange() As Single
            Dim fRange, fHighGap, fLowGap, fSum As Single
            Dim ndx, nLastRec As Integer

            Try
                If lNumRec <= 0 Then Exit Function

                ' Indices start at 0 whatever lStartRec is; lStartRec only moves the last bar.
                nLastRec = lStartRec + lNumRec - 1
                If nLastRec < 0 Then Exit Function

                ReDim afTrueRange(nLastRec)
                ' afWVI is reallocated before the checks below, so a failed check leaves it all
                ' zeros.
                ReDim afWVI(nLastRec)

                If nLastRec > UBound(afClose) Or nLastRec > UBound(afHigh) Or nLastRec > UBound(afLow) Then Exit Function
                ' At least one bar beyond the seed window is needed.
                If lPeriods <= 0 Or lPeriods > nLastRec Then Exit Function

                ' Bar 0 has no previous close, so its true range is its high-low range alone.
                afTrueRange(0) = Math.Abs(afHigh(0) - afLow(0))
                fSum = afTrueRange(0)
                For ndx = 1 To lPeriods - 1
                    fRange = Math.Abs(afHigh(ndx) - afLow(ndx))
                    fHighGap = Math.Abs(afClose(ndx - 1) - afHigh(ndx))
                    fLowGap = Math.Abs(afClose(ndx - 1) - afLow(ndx))
                    afTrueRange(ndx) = AverageTrueRange(fRange, fHighGap, fLowGap)
                    fSum += afTrueRange(ndx)
                Next
                afWVI(lPeriods - 1) = fSum / lPeriods

                For ndx = lPeriods To nLastRec
                    fRange = Math.Abs(afHigh(ndx) - afLow(ndx))
                    fHighGap = Math.Abs(afClose(ndx - 1) - afHigh(ndx))
                    fLowGap = Math.Abs(afClose(ndx - 1) - afLow(ndx))
                    afTrueRange(ndx) = AverageTrueRange(fRange, fHighGap, fLowGap)
                    afWVI(ndx) = ((lPeriods - 1) * afWVI(ndx - 1) + afTrueRange(ndx)) / lPeriods
                Next

                indWildersVolatility = True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Function


        Private Shared Function AverageTrueRange(ByVal fDistance1 As Single, ByVal fDistance2 As Single, ByVal fDistance3 As Single) As Single
            ' Largest of the three distances, which is the true range of one bar.
            If fDistance1 >= fDistance2 And fDistance1 >= fDistance3 Then
                Return fDistance1
            End If
            If fDistance2 >= fDistance1 And fDistance2 >= fDistance3 Then
                Return fDistance2
            End If
            Return fDistance3
        End Function


        Public Sub InitMinMaxData(ByVal nOrder As Integer)
            ' Builds nOrder levels of moving lows and highs, with their pivot tables in MM. Level
            ' 0 is the raw data; each higher level is the level below passed through
            ' FindMinimaFirstEq/FindMaximaFirstEq. Cells without a value hold FLT_FLOOR. This runs
            ' only once: when MM already exists nothing is rebuilt, even for a different nOrder.
            Dim sNativeInfo As String = String.Empty
            Dim anFoundAt() As Integer
            Dim afMinMaxData()()() As Single
            Dim iNumRec As Integer
            Dim nType, ndx, iLastFound, iNextPivot, iNextPoint, nStartAt, iFoundAt, nSkipFoundAt, nSkipPivot As Integer
            Dim iPivotSign As Integer
            Dim nFoundAtError, nNextPointError As Integer

            Try
                ' iNumRec here is the last index, not a count.
                iNumRec = UBound(ArrData(0))
                '  allocate array of arrays to hold the raw data for each order.  The first order is the raw data
                If MM Is Nothing Then
                    ReDim afMinMaxData(nOrder)
                    ReDim MM(nOrder)

                    ReDim afMinMaxData(0)(1)
                    ' Level 0 refers to the raw arrays themselves; only the higher levels are
                    ' copies.
                    afMinMaxData(0)(0) = ArrData(0)
                    afMinMaxData(0)(1) = ArrData(1)
                    For ndx = 1 To nOrder
                        ReDim afMinMaxData(ndx)(1)
                        ReDim afMinMaxData(ndx)(0)(iNumRec)
                        ' Each level starts as a copy of the level below and is reduced in place.
                        afMinMaxData(ndx - 1)(0).CopyTo(afMinMaxData(ndx)(0), 0)
                        FindMinimaFirstEq(afMinMaxData(ndx)(0))

                        ReDim afMinMaxData(ndx)(1)(iNumRec)
                        afMinMaxData(ndx - 1)(1).CopyTo(afMinMaxData(ndx)(1), 0)
                        FindMaximaFirstEq(afMinMaxData(ndx)(1))
                    Next

                    ' Levels are done in ascending order because level n uses level n-1's pivot
                    ' tables to skip ahead. MM(0) gets no tables, so level 1 always compares bar
                    ' by bar.
                    For ndx = 1 To nOrder
                        ReDim MM(ndx).PivotFoundAt(1)
                        For nType = 0 To 1      'low, high
                            '  create another array to contains the pivot points for this order
                            ReDim anFoundAt(iNumRec)
                            MM(ndx).PivotFoundAt(nType) = anFoundAt
                            iPivotSign = nType * 2 - 1      'if low, -1 else 1
                            iLastFound = -1
                            ' Each cell is written exactly once. A valued point writes the next
                            ' cell itself and advances iFoundAt, and Next then moves past that
                            ' cell.
                            For iFoundAt = 0 To iNumRec
                                '  initialize the pivot array
                                MM(ndx).PivotFoundAt(nType)(iFoundAt) = CShort(iLastFound)
                                '  don't do anything if there is no value in the data at this point
                                If afMinMaxData(ndx)(nType)(iFoundAt) = FLT_FLOOR Then Continue For
                                ' Candidate pivot; it is confirmed when the level below moves away
                                ' from it.
                                iNextPivot = iFoundAt
                                iFoundAt += 1
                                '  if we're beyond the last record then exit the loop
                                If iFoundAt > iNumRec Then Exit For

                                '  Be efficient and try to detect if there might even be a pivot point.  If the
                                '  next minmax point is higher along the existing trend then it is not possible that 
                                '  there is a pivot there
                                If afMinMaxData(ndx - 1)(nType)(iFoundAt) = FLT_FLOOR And Not MM(ndx - 1).PivotIndex Is Nothing Then
                                    ' The next lower-level pivot after the candidate's record.
                                    iNextPoint = MM(ndx - 1).PivotIndex(nType)(iNextPivot) + 1
                                    If iNextPoint < MM(ndx - 1).NumPivots(nType) Then
                                        '  skip ahead until you find a pivot in the first order that proves that a pivot might exist in this order
                                        nSkipFoundAt = MM(ndx - 1).TableFoundAt(nType)(iNextPoint)
                                        ' Keeps the jump inside the array.
                                        If nSkipFoundAt <= iNumRec Then
                                            nSkipPivot = MM(ndx - 1).TablePivots(nType)(iNextPoint)
                                            '  initialize the skipped pivot array
                                            For nStartAt = iFoundAt To nSkipFoundAt - 1
                                                MM(ndx).PivotFoundAt(nType)(nStartAt) = CShort(iLastFound)
                                            Next
                                            iFoundAt = nSkipFoundAt
                                            '  test to see if we skipped over the lastfound point
                                            If (afMinMaxData(ndx - 1)(nType)(nSkipPivot) - afMinMaxData(ndx)(nType)(iNextPivot)) * iPivotSign < 0 Then
                                                iLastFound = iNextPivot
                                            End If
                                        Else
                                            nFoundAtError = 1    '  error handling
                                        End If
                                    Else
                                        nNextPointError = 1      '  if this happens it is a logical flaw
                                    End If

                                    '  reset the current array to prevent the optimization in the loop below from being used
                                    MM(ndx).PivotFoundAt(nType)(iFoundAt) = CShort(iLastFound)
                                Else
                                    ' For highs: candidate 105 here and 103 one bar later in the
                                    ' level below gives (103-105)*1 < 0, so the candidate becomes
                                    ' the last found pivot. For lows the sign -1 reverses the
                                    ' test.
                                    If (afMinMaxData(ndx - 1)(nType)(iFoundAt) - afMinMaxData(ndx)(nType)(iNextPivot)) * iPivotSign < 0 Then
                                        iLastFound = iNextPivot
                                    End If
                                    '  use the last found pivot
                                    MM(ndx).PivotFoundAt(nType)(iFoundAt) = CShort(iLastFound)
                                End If
                            Next
                        Next

                        ' The result is ignored. The tables are only built when ArrData(0) holds
                        ' exactly oDP.NumRec bars, which CalcPivotTables checks.
                        Call CalcPivotTables(MM(ndx).PivotFoundAt, MM(ndx).PivotIndex, MM(ndx).TablePivots, MM(ndx).TableFoundAt, MM(ndx).NumPivots)
                    Next
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Sub
    End Structure

    ''' <summary>
    ''' Tables built by CalcPivotTables, each indexed first by side (0 low, 1 high).
    ''' </summary>
    Public Structure structPivots
        Public PivotFoundAt()() As Integer
        Public PivotIndex()() As Integer
        Public TablePivots()() As Integer
        Public TableFoundAt()() As Integer
        Public NumPivots() As Integer
    End Structure


    Public Enum enuDataSelection
        Low
        High
        Close
    End Enum

    ''' <summary>
    ''' Bit flags; the combined members are the single terms Or-ed together.
    ''' </summary>
    Public Enum enuPivotTerms
        nShort = &H1                    '01
        nMedium = &H2                   '10
        nLong = &H4                     '100
        nShortMedium = &H3              '011
        nShortLong = &H5                '101
        nMediumLong = &H6               '110
        nAll = &H7                      '111
    End Enum

    Public Enum enuExtendConstraint
        FitTheBreak
        SimpleForwardExtension
        SimpleReverseExtension
    End Enum

    Public Enum enuStopCondition
        StopAtR2Failure
        AllowOneSkippedPivot
    End Enum

    Public Enum enuExtendStop
        StopAtBreak
        StopAtBreakOrBounce
        StopAtBounce
    End Enum

    Public Enum enuConstraint
        FreeFit
    End Enum

    Public Const nATR_PERIOD As Integer = 14
    ''' <summary>
    ''' The most negative Single value. It marks cells of the moving low/high data that hold no
    ''' value.
    ''' </summary>
    Private Const FLT_FLOOR As Single = -3.4028235E+38
    Private Const CONSTRUCTIONLINE1 As Integer = 0
    ''' <summary>
    ''' Largest gap, as a fraction of the line length, across which an isolated end point may still
    ''' be dropped.
    ''' </summary>
    Private Const nMAXSPACE As Single = 0.5

    Private mfReqCorrelation As Single
    Private mnMinPoints As Integer
    Private mnDataSelection As enuDataSelection
    Private mnDataSign As Integer
    Private mbIsValid As Boolean
    Private mbIsRightDir As Boolean
    Private mnStepDir As Integer
    Private mnNdxFirst As Integer
    Private mnNdxLast As Integer
    Private mnNdxFirstFound As Integer
    Private mnNdxLastFound As Integer
    Private mnNdxFoundAt As Integer
    Private mnNdxBreakBounce As Integer
    Private mnNdxLastSearch As Integer
    Private mbFoundBreak As Boolean
    Private mbFoundBounce As Boolean
    Private mbFoundReverseBreak As Boolean
    Private moTLClone As CTrendline
    Private mnType As enuPatternType
    Private mfCoefA As Double
    Private mfCoefB As Double
    Private mfCorrelationCoef As Single
    Private manTouches As List(Of Integer)
    Private mnNumTouches As Integer
    Private mnNumPivots As Integer
    Private mbDataSelectionInitialized As Boolean
    Private mbConstructionLines As Boolean
    Private moConstructionLines As CMultiLines

    '*************************************************************************************************************************
    '  Function:	Dispose - this is not exposed by the interface.  It is used to destroy all references prior to the
    '                setting the objects reference variable to nothing
    '
    '  Returns:
    '	    none
    '
    '*************************************************************************************************************************
    Public Function Dispose() As CTrendline
        ' Releases nothing. It returns Nothing so a caller can write oLine = oLine.Dispose().
        Dim sNativeInfo As String = String.Empty

        Try
            Dispose = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    '*************************************************************************************************************************
    '  Function:   Clone - same as above but relating to specific objecttype
    '
    '  Inputs:     None
    '
    '  Returns:    Copy of the object
    '
    '*************************************************************************************************************************
    Public Function Clone() As CTrendline
        ' MemberwiseClone is shallow. The touches list gets its own copy below, but ExpiredLine
        ' and ConstructionLines stay shared with the original.
        Dim sNativeInfo As String = String.Empty
        Dim ndx As Integer

        Try
            Clone = CType(MemberwiseClone(), CTrendline)
            '  clone the touchingpoints array
            Clone.manTouches = New List(Of Integer)
            For ndx = 0 To manTouches.Count - 1
                Clone.manTouches.Add(manTouches(ndx))
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    '*************************************************************************************************************************
    '  Property:   Dir
    '
    '  Returns:    direction of the trendline, long for a rising or flat line, short for a falling line
    '
    '*************************************************************************************************************************
    Public ReadOnly Property Dir() As enuDirection
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' A flat line counts as Long.
                Dir = CType(IIf(mfCoefB >= 0, enuDirection.enuDirectionUp, enuDirection.enuDirectionDown), enuDirection)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    '*************************************************************************************************************************
    '  Property:   DirSign
    '
    '  Returns:    direction of the trendline up=1 down=-1
    '
    '*************************************************************************************************************************
    Public ReadOnly Property DirSign() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                DirSign = MakeSign(Dir)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    '*************************************************************************************************************************
    '  Property:   DataSelection
    '
    '*************************************************************************************************************************
    Public Property DataSelection() As enuDataSelection
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                DataSelection = mnDataSelection
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As enuDataSelection)
            ' Low gives DataSign -1 and High gives +1. DataSign is 0 until this is set, and the
            ' sign-weighted tests in the fitting methods need ±1.
            mnDataSelection = Value
            mnDataSign = MakeSign(mnDataSelection)
            mbDataSelectionInitialized = True
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   DataSign
    '
    '  Returns:    -1 or 1 depending on the data selection
    '
    '*************************************************************************************************************************
    Public ReadOnly Property DataSign() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                DataSign = mnDataSign
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    '*************************************************************************************************************************
    '  Property:   StepDir
    '
    '  Returns:    1 or -1 depending on the direction of the data
    '
    '*************************************************************************************************************************
    Public Property StepDir() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                StepDir = mnStepDir
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As Integer)
            ' Only ±1 is accepted, and other values raise an error here. StepDir is 0 until set,
            ' and ExtendToBreak does nothing then.
            Select Case Value
                Case -1, 1
                    mnStepDir = Value
                Case Else
                    Err.Raise(vbObjectError + 513, "CTrendline", "StepDir must be 1 or -1.")
            End Select
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   IndexFirstData
    '
    '  Description:   This is the index of the first point used to construct the trendline.  It may not be the first
    '                 index found.
    '
    '*************************************************************************************************************************
    Public Property IndexFirstData() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                IndexFirstData = mnNdxFirst
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' Negative indices are clamped to bar 0.
            If Value < 0 Then Value = 0
            mnNdxFirst = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   IndexFoundAt
    '
    '  Description:   This is the index where the break was found
    '
    '*************************************************************************************************************************
    Public Property IndexFoundAt() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                IndexFoundAt = mnNdxFoundAt
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnNdxFoundAt = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   IndexLastData
    '
    '  Description:   This is the last index used to construct the trendline.  It contains the *first* index where the
    '                 break was found of the most recent reverse break.
    '
    '*************************************************************************************************************************
    Public Property IndexLastData() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                IndexLastData = mnNdxLast
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnNdxLast = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   IndexFirstFound
    '
    '  Description:   This is the first index of the trendline.  It is used for redefing and so forth.  This is the index of the
    '                 first pivot the trendline was defined by when the trendline was originally created.  It is not adjusted due
    '                 to extensions or redefinitions.
    '
    '*************************************************************************************************************************
    Public Property IndexFirstFound() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                IndexFirstFound = mnNdxFirstFound
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnNdxFirstFound = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   IndexLastFound
    '
    '  Description:   This is the final index of the trendline.  It is used for redefing and so forth.  This is the index
    '                 of the last pivot the trendline was redefined by, either when the trendline was originally created or the
    '                 last time the trendline was redefined.  It is different than the IndexLastData because it is not adjusted
    '                 due to extensions.
    '
    '*************************************************************************************************************************
    Public Property IndexLastFound() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                IndexLastFound = mnNdxLastFound
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnNdxLastFound = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   IndexLastSearchBar
    '
    '  Description:   This is the last index at which this trendline was extended to (regardless if a break was actually
    '                 found).
    '
    '*************************************************************************************************************************
    Public Property IndexLastSearchBar() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                IndexLastSearchBar = mnNdxLastSearch
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnNdxLastSearch = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   IndexBreakBounce
    '
    '  Description:   This is where the trendline first broke or bounced.  It is where the trendline was pierced (or at least
    '                 throught the line).
    '
    '*************************************************************************************************************************
    Public Property IndexBreakBounce() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                IndexBreakBounce = mnNdxBreakBounce
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnNdxBreakBounce = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   MinPoints
    '
    '  Description:   This is the minimum points needed to construct a valid trendline.  Used when extending the trendline.
    '
    '*************************************************************************************************************************
    Public Property MinPoints() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                MinPoints = mnMinPoints
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnMinPoints = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   RSquared
    '
    '  Description:   This is the minimum correlation at which this trendline is calculated
    '
    '*************************************************************************************************************************
    Public Property RSquared() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                RSquared = mfReqCorrelation
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            mfReqCorrelation = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   Value
    '
    '  Description:   This returns the trendline value that corresponds to the passed index
    '
    '*************************************************************************************************************************
    Default Public ReadOnly Property Value(ByVal nRec As Integer) As Double
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' An invalid line returns 0.
                If mbIsValid Then Value = CLeastSquares.Value(mfCoefA, mfCoefB, nRec)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    '*************************************************************************************************************************
    '  Property:   CoefA
    '
    '  Description:   This returns the "A" term of the standard "y = ax + b" linear regression curve.
    '
    '*************************************************************************************************************************
    Public Property CoefA() As Double
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                CoefA = mfCoefA
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Double)
            mfCoefA = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   CoefB
    '
    '  Description:   This returns the "B" term of the standard "y = ax + b" linear regression curve.  It is the
    '                 slope of the line.
    '
    '*************************************************************************************************************************
    Public Property CoefB() As Double
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                CoefB = mfCoefB
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Double)
            mfCoefB = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   CorrelationCoef
    '
    '  Description:   This returns the correlation of the trendline.
    '
    '*************************************************************************************************************************
    Public Property CorrelationCoef() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                CorrelationCoef = mfCorrelationCoef
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            mfCorrelationCoef = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   Type
    '
    '  Description:   The type of the trendline.
    '
    '*************************************************************************************************************************
    Public Property Type() As enuPatternType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Type = mnType
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As enuPatternType)
            mnType = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   ExpiredLine
    '
    '  Description:   In extening the line, the line gets expended a certain way then when a 
    '                 break is found it may "bounce" a couple of points beyond it's break.  
    '                 In that case we need to make a copy of the line and set it up to test
    '                 for a break and that it is a valid trendline.  To save memory, the 
    '                 trendline is not expanded, rather, the point it bounced too is computed.
    '                 Therefore, although two lines may be tested for breaking, only one
    '                 trendline is used (the line that did not break...ie. the bounced line 
    '                 just tested to see if it would break, it did not break--so, that line 
    '                 becomes the expired line).
    '
    '*************************************************************************************************************************
    Public ReadOnly Property ExpiredLine() As CTrendline
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ExpiredLine = moTLClone
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    '*************************************************************************************************************************
    '  Property:   FoundBreak
    '
    '  Description:   This is set in the resize method in this class, which reports back to the 
    '                 caller that the curve did not fit all the points, but went further back
    '                 in time and a real break was found.
    '
    '  Note:          If not currently testing to see if a trendline has "broke" or "bounced" 
    '                 then this variable will remain false.
    '
    '*************************************************************************************************************************
    Public Property FoundBreak() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                FoundBreak = mbFoundBreak
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbFoundBreak = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   FoundReverseBreak
    '
    '  Description:   Basically the same as above.  However, instead of extending the line
    '                 a reverseextension is done where the beginning point is moved
    '                 further back in time.
    '
    '  Note:          If not currently testing to see if a trendline has "broke" or "bounced" 
    '                 then this variable will remain false.
    '
    '*************************************************************************************************************************
    Public ReadOnly Property FoundReverseBreak() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                FoundReverseBreak = mbFoundReverseBreak
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    '*************************************************************************************************************************
    '  Property:   FoundBounce
    '
    '  Description:   See above.
    '
    '*************************************************************************************************************************
    Public Property FoundBounce() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                FoundBounce = mbFoundBounce
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbFoundBounce = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   IsValid
    '
    '  Description:   Sometimes a trendline may be invalid due to not enough selected
    '                 points being touched by the trendline.  The IsValid reports back
    '                 the validity of the trendline.  It is set in the UpdateFittedPoints
    '                 and the ExtendLine methods.
    '
    '*************************************************************************************************************************
    Public Property IsValid() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                IsValid = mbIsValid
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbIsValid = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   IsRightSlope
    '
    '  Description:   This determines if the trendline is pointing in the right direction
    '
    '  Note:          Since the data set it returned reversed, the the DataSign tells
    '                 us which direction the slope should be.
    '
    '*************************************************************************************************************************
    Public ReadOnly Property IsRightSlope() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If mbIsValid Then
                    ' A high-side line must fall and a low-side line must rise; a flat line never
                    ' qualifies.
                    IsRightSlope = mfCoefB * mnDataSign < 0
                Else
                    IsRightSlope = False
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    '*************************************************************************************************************************
    '  Property:   PassedR2
    '
    '  Description:   This returns the R2 value of the fit between the real data and the trendline
    '
    '  Note:          Gives an indication of how close the data and the trendline agree
    '
    '*************************************************************************************************************************
    Public ReadOnly Property PassedR2() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Equal to the required value passes.
                PassedR2 = mfCorrelationCoef >= mfReqCorrelation
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    '*************************************************************************************************************************
    '  Property:   NumPivots
    '
    '  Description:   Number of pivot points found in the skyline/subtrendline.
    '
    '*************************************************************************************************************************
    Public Property NumPivots() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                NumPivots = mnNumPivots
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnNumPivots = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   TouchingPivots
    '
    '  Description:   The pivot index of all pivots touching the trendline.  If this pivot is touching the trendline
    '                 then set the array to -1, therefore, uncounting this pivot.
    '
    '*************************************************************************************************************************
    Public Property TouchingPivots() As List(Of Integer)
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Hands out the internal list itself. Changes made through it alter this line's
                ' touches but not the stored touch count.
                TouchingPivots = manTouches
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As List(Of Integer))
            ' Keeps the caller's list, not a copy, and fixes the touch count now.
            manTouches = Value
            mnNumTouches = manTouches.Count
        End Set
    End Property


    '*************************************************************************************************************************
    '  Method:        SetTouchingPivots
    '
    '  Description:   sets the array of pivots that are touching the line, prior to calling this method you 
    '                 must set the NumPivots variable to the number of pivots in the array passed in
    '
    '*************************************************************************************************************************
    Public Sub SetTouchingPivots(ByVal anPivots() As Integer)
        Dim sNativeInfo As String = String.Empty
        Dim ndx As Integer

        Try
            ' manTouches must already exist, from InitReportVars or the TouchingPivots setter.
            manTouches.Clear()
            For ndx = 0 To anPivots.Length - 1
                manTouches.Add(anPivots(ndx))
            Next
            mnNumTouches = manTouches.Count
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    '*************************************************************************************************************************
    '  Property:   LengthFirstFoundLastFound
    '
    '  Description:   Size of the trendline between the first and last found points
    '
    '*************************************************************************************************************************
    Public ReadOnly Property LengthFirstFoundLastFound() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' A first-found index of 0 is treated as unset, and the first data index is used
                ' instead. For example, first 10, last found 20, StepDir 1 gives (20-10+1)*1 = 11
                ' bars; first 20, last 10, StepDir -1 gives (10-20-1)*-1 = 11.
                If mnNdxFirstFound = 0 Then
                    LengthFirstFoundLastFound = (mnNdxLastFound - mnNdxFirst + mnStepDir) * mnStepDir
                Else
                    LengthFirstFoundLastFound = (mnNdxLastFound - mnNdxFirstFound + mnStepDir) * mnStepDir
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    '*************************************************************************************************************************
    '  Property:   LengthFirstFoundFoundAt
    '
    '  Description:   Size of the trendline between the first found and found at points
    '
    '*************************************************************************************************************************
    Public ReadOnly Property LengthFirstFoundFoundAt() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Same rule as LengthFirstFoundLastFound: a first-found index of 0 falls back to
                ' the first data index.
                If mnNdxFirstFound = 0 Then
                    LengthFirstFoundFoundAt = (mnNdxFoundAt - mnNdxFirst + mnStepDir) * mnStepDir
                Else
                    LengthFirstFoundFoundAt = (mnNdxFoundAt - mnNdxFirstFound + mnStepDir) * mnStepDir
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    '*************************************************************************************************************************
    '  Property:   LengthFromFirstFound
    '
    '  Description:   Size of trendline from the first found pivot to the last point used to find the line
    '*************************************************************************************************************************
    Public ReadOnly Property LengthFromFirstFound() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Same fallback for a first-found index of 0.
                If mnNdxFirstFound = 0 Then
                    LengthFromFirstFound = (mnNdxLast - mnNdxFirst + mnStepDir) * mnStepDir
                Else
                    LengthFromFirstFound = (mnNdxLast - mnNdxFirstFound + mnStepDir) * mnStepDir
                End If
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    '*************************************************************************************************************************
    '  Property:   LengthFromFirstData
    '
    '  Description:   Size of trendline from the first found pivot to the last point used to find the line as well as 
    '                 the size of the trendline if both points are touching (the trendline is broken).  This returns the
    '                 length of the entire trendline.
    '
    '*************************************************************************************************************************
    Public ReadOnly Property LengthFromFirstData() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Inclusive bar count along StepDir.
                LengthFromFirstData = (mnNdxLast - mnNdxFirst + mnStepDir) * mnStepDir
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property


    '*************************************************************************************************************************
    '  Property:   DrawConstructionLines
    '
    '  Description:   Set if the upper and lower trendlines should be drawn.  This is only in the base class to make
    '                 it easier so that the child class should only have to set the draw bool to true and the program
    '                 will take care of the rest.
    '
    '*************************************************************************************************************************
    Public Property DrawConstructionLines() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                DrawConstructionLines = mbConstructionLines
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbConstructionLines = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Property:   ConstructionLines
    '
    '  Description:   Object containing the multiple myxline for the upper and lower construction lines
    '
    '*************************************************************************************************************************
    Public Property ConstructionLines() As CMultiLines
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ConstructionLines = moConstructionLines
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As CMultiLines)
            moConstructionLines = Value
        End Set
    End Property


    '*************************************************************************************************************************
    '  Method:   ReverseFitPivots - this function calculates a best fit trendline and R2 value that fits the data by 
    '           working thru the pivot points in reverse time order finding the best fit until the R2 value drops below the 
    '           required value or another rule breaks that caused the reverse pivot search to stop (i.e. skipped a pivot, hit 
    '           another trendline.
    '
    '  Inputs:    lStopCondition   break your slope no more than 1 pivot allow or not
    '            lCurrRec         last trendline record
    '            pData            structure with all the requisite data
    '            bConsolidation   currently in a consolidation or not
    '
    '
    ' Note: Previously stored nFlags variable and uses previous data to determine the next value.  However, this
    '                 method does not do this anymore.  The old method, FreeSelFit still does.
    '
    '*************************************************************************************************************************
    '--vt4--:  VTNSP.bas
    Public Sub ReverseFitPivots(ByVal tStopCondition As enuStopCondition, ByVal nCurrRec As Integer, ByRef oData As structData, ByVal bConsolidation As Boolean)
        ' Starts at the latest pivot on the selected side at or before nCurrRec and adds earlier
        ' pivots one at a time. Each refit whose correlation reaches RSquared is kept. With
        ' AllowOneSkippedPivot one failing pivot may be left out, but every later fit must keep
        ' that pivot on the inner side of the line; a second failure ends the search. The line is
        ' valid when at least MinPoints pivots were kept.
        Dim sNativeInfo As String = String.Empty
        Dim afDataSelection() As Single
        Dim anFitNdx As List(Of Integer)
        Dim bDone As Boolean
        Dim lNdxStart As Integer
        Dim afCoefB, afCoefA As Double
        Dim fCorrelationCoef As Single
        Dim nNdxPivot, nNdxFit, nNdxFitError, ndx As Integer

        Try
            afDataSelection = oData.ArrData(mnDataSelection)   'raw data
            ' anFitNdx has nCurrRec+1 slots; nNdxFit is the last used slot.
            anFitNdx = New List(Of Integer)
            For ndx = 0 To nCurrRec
                anFitNdx.Add(0)
            Next
            InitReportVars()

            nNdxFit = 0
            lNdxStart = nCurrRec
            nNdxPivot = nCurrRec

            ' GetCurPivot turns nNdxPivot into the pivot's record and lNdxStart into the bar where
            ' it was reported.
            bDone = Not GetCurPivot(oData, mnDataSelection, nNdxPivot, lNdxStart, bConsolidation)          'get the most recently found pivot at or before the current record

            '  Keep looking for pivot moving back in time until we have broke the slope, then stop.
            mnNdxLastFound = nNdxPivot
            anFitNdx(nNdxFit) = mnNdxLastFound          'add most recently found pivot to the list of pivots

            While Not bDone
                If GetPrevSSPivot(oData, mnDataSelection, nNdxPivot, lNdxStart) Then                                'previous pivot with the given data selection
                    nNdxFit += 1
                    anFitNdx(nNdxFit) = nNdxPivot
                    ' nNdxFit is the last index, so this fits nNdxFit+1 pivots.
                    CLeastSquares.LinearFit(afDataSelection, anFitNdx, nNdxFit, afCoefA, afCoefB, fCorrelationCoef)

                    If fCorrelationCoef >= mfReqCorrelation Then
                        ' Skipped-pivot test: the new line must lie at or beyond the skipped pivot
                        ' on the outer side, so for highs at or above it.
                        If nNdxFitError = 0 OrElse (CLeastSquares.Value(afCoefA, afCoefB, nNdxFitError) - afDataSelection(nNdxFitError)) * mnDataSign >= 0 Then
                            ' Coefficients are replaced only by a fit that passes.
                            mfCoefB = afCoefB
                            mfCoefA = afCoefA
                            mfCorrelationCoef = fCorrelationCoef
                            Continue While
                        End If
                    End If

                    ' Drops the failed pivot; its slot is overwritten by the next one.
                    nNdxFit -= 1
                    If tStopCondition = enuStopCondition.AllowOneSkippedPivot Then
                        If nNdxFitError = 0 Then
                            ' Remembers the skipped pivot's record for the test above.
                            nNdxFitError = nNdxPivot
                        Else
                            bDone = True
                        End If
                    Else
                        bDone = True
                    End If
                Else
                    bDone = True
                End If
            End While

            mnNumPivots = nNdxFit + 1
            ' anFitNdx runs backward in time, so the last kept slot is the earliest pivot.
            mnNdxFirst = anFitNdx(nNdxFit)
            mnNdxFirstFound = mnNdxFirst
            ' The last data index comes from IndexFoundAt, which the caller sets beforehand.
            mnNdxLast = mnNdxFoundAt

            ' nNdxFit+1 pivots must reach MinPoints.
            If nNdxFit < mnMinPoints - 1 Then
                mbIsValid = False
            Else
                mbIsValid = True
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    '*************************************************************************************************************************
    '  Method:   MMPivot - this function calculates a trendline that connects two moving max or min pivot points which are 
    '                      at or after the starting record of the trendline.
    '
    '
    '  Inputs:  nMMOrder
    '           nPivotRec                  Starting Record
    '           nCurrRec                   Last record of the trendline
    '           pData
    '
    '*************************************************************************************************************************
    '--vt4--:  parameters from COTDPIS.bas
    Public Sub MMPivot(ByVal nMMOrder As Integer, ByVal nPivotRec As Integer, ByVal nCurrRec As Integer, ByRef oData As structData)
        ' Draws a two-point line from a pivot of MM(nMMOrder) to the current bar. The pivot known
        ' at nCurrRec is used unless it lies at or after nPivotRec; then the pivot known at
        ' nPivotRec is taken instead. nMMOrder must be at least 1, because MM(0) has no pivot
        ' arrays. A missing pivot (-1) leaves the line invalid.
        Dim sNativeInfo As String = String.Empty
        Dim afDataSelection() As Single
        Dim nPivot As Integer

        Try
            afDataSelection = oData.ArrData(mnDataSelection)
            InitReportVars()

            nPivot = oData.MM(nMMOrder).PivotFoundAt(mnDataSelection)(nCurrRec)
            '  Find the ending point of the trendline -- either the starting point provided or the next moving max point
            '  Don't make the "current record" the second point
            '  of the line.  Let the line the go out to the left
            '  field.
            If nPivot < 0 Then Exit Sub
            If nPivot >= nPivotRec Then
                nPivot = oData.MM(nMMOrder).PivotFoundAt(mnDataSelection)(nPivotRec)
                If nPivot < 0 Then Exit Sub
            End If

            CLeastSquares.PointSlope(nPivot, afDataSelection(nPivot), nCurrRec, afDataSelection(nCurrRec), mfCoefA, mfCoefB, mfCorrelationCoef)
            mnNumPivots = 2
            mnNdxFirst = nPivot
            mnNdxFirstFound = nPivot
            ' LastFound records nPivotRec, although the line runs to nCurrRec.
            mnNdxLastFound = nPivotRec
            mnNdxLast = mnNdxFoundAt
            mbIsValid = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    '*************************************************************************************************************************
    '  Method:   SimpleFit - Fits every point in the data series

    '            afData     array of the data to fit the trendline to
    '
    '*************************************************************************************************************************
    Public Sub SimpleFit(ByVal afData() As Single)
        ' Fits every bar between the first and last data index, in ascending order. The span
        ' |last-first| must be at least MinPoints.
        Dim sNativeInfo As String = String.Empty
        Dim nStart, nEnd, nStepDir As Integer

        Try
            InitReportVars()

            nStart = IIf(mnNdxLast >= mnNdxFirst, mnNdxFirst, mnNdxLast)
            nEnd = IIf(mnNdxLast >= mnNdxFirst, mnNdxLast, mnNdxFirst)
            nStepDir = 1

            If Math.Abs(mnNdxLast - mnNdxFirst) < mnMinPoints Then
                mbIsValid = False
                Exit Sub
            End If

            mbIsValid = True
            CLeastSquares.LinearFit(afData, nStart, nEnd, mfCoefA, mfCoefB, mfCorrelationCoef)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    '*************************************************************************************************************************
    '  Method:   ReduceDataNBars - creates a best-fit curve for a trendline (also know as R2Value) and touching pivots
    '            pivots that touch a trendline are marked
    '
    '  Outputs:  nNumRec     number of trendline records
    '            nNumPivots  number of pivots that touch
    '            afOutPoints index of pivots that touch
    '
    '  Notes: You need to give this method a type of skyline og subtrendline and the starting and last record of the
    '         trendline.  Also passed the variable pData: High, low and close data for the series
    '
    '*************************************************************************************************************************
    '--vt4--:  basTrendLines.bas
    Public Sub ReduceDataNBars(ByRef oData As structData)
        ' Thins the bars between the first and last data index down to the pivots that touch the
        ' line. Rough passes first remove bars on the inner side of the fitted line. Then removals
        ' are made one at a time, worst first. Finally each remaining run of neighbouring bars
        ' yields one touch: its most outward bar. nNumTouches counts these runs throughout.
        Dim sNativeInfo As String = String.Empty
        Dim afDataSelection() As Single
        Dim fMaxDeviation, fPeakTrough As Double
        Dim nStart, nEnd, nStepDir, nNumPoints, nRec, nCurrentPointIndex, nStartAtRec, nPrevPeakTrough, nMaxPivotIndex As Integer
        Dim nFitError, nNumLoops, nLoopIterator, nNDX, iPreviousNDX, nNumTouches, nNDXDeleted As Integer
        Dim bFlipSign As Boolean
        Dim anFitNdx As List(Of Integer)
        Dim anDirectionalError() As Integer

        Try
            afDataSelection = oData.ArrData(mnDataSelection)   'raw data
            ' True for the low side. It flips the error sign so that a negative error always means
            ' the inner side of the line.
            bFlipSign = SignToXORBool(mnDataSign)

            '  create an array designed to store the index and size of each pivot.  By adding the error, and resorting
            '  the error array each time, we get the "loop error"
            anFitNdx = New List(Of Integer)
            For nRec = 0 To oData.NumRec - 1
                anFitNdx.Add(0)
            Next

            InitReportVars()

            ' The fit runs over ascending bar indices whatever StepDir is.
            nStart = IIf((mnNdxLast >= mnNdxFirst), mnNdxFirst, mnNdxLast)
            nEnd = IIf((mnNdxLast >= mnNdxFirst), mnNdxLast, mnNdxFirst)
            nStepDir = 1

            ' nNumPoints is a last index, not a count: ends 10 bars apart hold 11 bars, indices
            ' 0..10.
            nNumPoints = Math.Abs(mnNdxLast - mnNdxFirst)

            '  If less than the minimum number of points then exit sub
            If nNumPoints < mnMinPoints Then
                ' MinPoints is compared with the index span, so MinPoints 3 needs the ends at
                ' least 3 apart, which is 4 bars.
                mbIsValid = False
                Exit Sub
            End If
            For nNDX = 0 To nNumPoints
                anFitNdx(nNDX) = nStart + nNDX
            Next

            ' All bars start as one contiguous run, hence one touch.
            nNumTouches = 1
            nFitError = 1
            ' Rough passes stop once the last index is no more than this. MinPoints 3 gives max(8,
            ' 7) = 8; MinPoints 5 gives 11.
            nNumLoops = Math.Max(8, 2 * mnMinPoints + 1)
            ' The loop also ends as soon as a pass removes nothing.
            While nNumPoints > nNumLoops AndAlso nFitError > 0
                nFitError = 0
                CLeastSquares.LinearFit(afDataSelection, anFitNdx, nNumPoints, mfCoefA, mfCoefB, mfCorrelationCoef)

                ' iPreviousNDX is the last kept slot, and kept points are copied down in place.
                ' Writes land at or before nNDX while the tests read ahead at nNDX+1, so unread
                ' points are never overwritten. The first point is always kept in these passes
                ' because iPreviousNDX is still -1 there.
                iPreviousNDX = -1
                For nNDX = 0 To nNumPoints
                    nCurrentPointIndex = anFitNdx(nNDX)
                    ' Signed distance from the line, positive on the outer side: above it for
                    ' highs, below it for lows.
                    fMaxDeviation = (afDataSelection(nCurrentPointIndex) - (mfCoefA + mfCoefB * nCurrentPointIndex)) * mnDataSign
                    If fMaxDeviation < 0 And iPreviousNDX <> -1 Then
                        ' An inner-side point is dropped only if QuicklyTestPivots allows it; that
                        ' call also updates the run count.
                        If QuicklyTestPivots(mnMinPoints, nNDX, iPreviousNDX, anFitNdx, nNumPoints, nNumTouches) Then
                            nFitError += 1
                        Else
                            iPreviousNDX += 1
                            anFitNdx(iPreviousNDX) = anFitNdx(nNDX)
                        End If
                    Else
                        iPreviousNDX += 1
                        anFitNdx(iPreviousNDX) = anFitNdx(nNDX)
                    End If
                Next
                ' New last index after compaction. Slots beyond it keep stale values.
                nNumPoints = iPreviousNDX
            End While

            CLeastSquares.LinearFit(afDataSelection, anFitNdx, nNumPoints, mfCoefA, mfCoefB, mfCorrelationCoef)
            ' Skipped when the run count already equals MinPoints.
            If nNumTouches <> mnMinPoints Then
                ' Positions into anFitNdx, ordered from the point furthest on the inner side.
                anDirectionalError = ComputeDirectionalErrors(anFitNdx, nNumPoints, afDataSelection, CSng(mfCoefA), CSng(mfCoefB), bFlipSign)
                ' Bar length of the remaining points. For example, points at bars 10 and 59 with
                ' StepDir 1 give 50.
                nStartAtRec = anFitNdx(nNumPoints) - anFitNdx(0) + mnStepDir
                nNDXDeleted = 0
                ' Keeps removing while there are more runs than MinPoints, or only one run.
                ' nNDXDeleted walks the sorted order once.
                While (nNumTouches > mnMinPoints OrElse nNumTouches = 1) AndAlso nNumPoints > 1
                    nNDX = anDirectionalError(nNDXDeleted)
                    If CarefullyTestPivots(mnMinPoints, nNDX, nStartAtRec, anFitNdx, nNumPoints, nNumTouches) Then
                        ' Shifts the later points down one slot, which deletes position nNDX.
                        For nLoopIterator = 0 To nNumPoints - nNDX - 1
                            anFitNdx(nNDX + nLoopIterator) = anFitNdx(nNDX + nLoopIterator + 1)
                        Next
                        nNumPoints -= 1
                        ' Later sorted entries that point past the deleted slot move down by one,
                        ' so they still name the same bars.
                        For iPreviousNDX = nNDXDeleted + 1 To UBound(anDirectionalError)
                            If anDirectionalError(iPreviousNDX) > nNDX Then
                                anDirectionalError(iPreviousNDX) -= 1
                            End If
                        Next
                    End If
                    nNDXDeleted += 1
                End While
            End If

            nPrevPeakTrough = -1
            ' The lowest Single value, so the first point of every run becomes its provisional
            ' extreme.
            fPeakTrough = -3.40282346638529E+38
            nMaxPivotIndex = -1
            '  computes the errors, find the furthest data point from the extists line for each of these peaks or troughs
            For nNDX = 0 To nNumPoints
                nCurrentPointIndex = anFitNdx(nNDX)
                fMaxDeviation = (afDataSelection(nCurrentPointIndex) - (mfCoefA + mfCoefB * nCurrentPointIndex)) * mnDataSign
                If fPeakTrough < fMaxDeviation Then
                    nPrevPeakTrough = nNDX
                    fPeakTrough = fMaxDeviation
                End If

                ' A run ends at the last point, or where the next kept point is not the very next
                ' bar. OrElse keeps anFitNdx(nNDX+1) from being read at the last point. The run's
                ' most outward bar becomes the next touch.
                If nPrevPeakTrough <> -1 And (nNDX = nNumPoints OrElse anFitNdx(nNDX) + 1 <> anFitNdx(nNDX + 1)) Then
                    nMaxPivotIndex += 1
                    manTouches(nMaxPivotIndex) = anFitNdx(nPrevPeakTrough)
                    nPrevPeakTrough = -1
                    fPeakTrough = -3.40282346638529E+38
                End If
            Next

            ' The final line is fit through the touches only, indices 0..nMaxPivotIndex.
            CLeastSquares.LinearFit(afDataSelection, manTouches, nMaxPivotIndex, mfCoefA, mfCoefB, mfCorrelationCoef)

            If nMaxPivotIndex = -1 Then
                mbIsValid = False
            Else
                mnNumTouches = nMaxPivotIndex + 1
                ' First and last found are the outermost touches, in ascending bar order.
                mnNdxFirstFound = manTouches(0)
                mnNdxLastFound = manTouches(nMaxPivotIndex)
                ' NumPivots is taken from the touches only when nothing set it before.
                If mnNumPivots = 0 Then
                    mnNumPivots = mnNumTouches
                End If
                If mnNumTouches < mnMinPoints Then
                    mbIsValid = False
                Else
                    mbIsValid = True
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    '*************************************************************************************************************************
    '  Method:   ExtendToBreak - this function extends a trendline past a point and marks the record at which the 
    '            trendline was broken by a pivot outside of Least Squares Fit with a certain correlation.
    '
    '  Inputs:   tConstraint  Forward Extension or Reverse extension
    '            tStopCondition  stop at break or bounce or whether to keep going
    '
    '  Notes:   This is the method that is used to "extend" the trendline to where it breaks.
    '--vt4--: extendline.bas
    '*************************************************************************************************************************
    Public Sub ExtendToBreak(ByVal tConstraint As enuExtendConstraint, ByVal tStopCondition As enuExtendStop, ByRef oData As structData)
        ' Walks bar by bar from one end of the line to IndexLastSearchBar and stops at the first
        ' break, or at the first bounce if asked. The walk starts after IndexFoundAt, or for
        ' SimpleReverseExtension before IndexFirstData. DataSelection, StepDir, the touching
        ' pivots and oData.afATR must be set beforehand, and afATR is read at every bar walked.
        ' Where the ATR is still 0 (bars before the seed of the volatility series), the band
        ' collapses onto the line.
        Dim sNativeInfo As String = String.Empty
        Dim fAtr, fRealY, fCorrelationCoef As Single
        Dim fYHi, fYOrigin, fCoefARev, fCoefBRev, fCoefA, fCoefB As Double
        Dim nNdxStart, nPriorBreakBounce, iLastPivot, iStepDir, ndx As Integer
        Dim bFlipSign, bReversed As Boolean
        Dim bFoundPointPassedT1 As Boolean
        Dim anFitNdx As List(Of Integer)
        Dim afDataSelection(), afC() As Single

        Try

            '  Create a list that will be passed to the routine that will do the least squares fit.
            '  It will contain all of the touching pivots again.
            iLastPivot = mnNumTouches - 1

            '  Creates the argument array for the Least-Sqaures fit for 1 set of highs, lows and closes
            bFlipSign = SignToXORBool(mnDataSign)

            ' Without closing prices, the selected low or high series itself is tested against the
            ' line.
            afC = CType(IIf(oData.ArrClose Is Nothing, oData.ArrData(mnDataSelection), oData.ArrClose), Single())

            ' This check comes before InitReportVars, so with StepDir unset the flags and results
            ' of the previous run stay as they were.
            If mnStepDir = 0 Then Exit Sub

            InitReportVars()
            ' Every exit from the walk below replaces this -1: each Exit While sets it first, and
            ' the end block sets it otherwise.
            mnNdxBreakBounce = -1

            ' Holds the touches plus one extra slot, at index mnNumTouches, for the bar under
            ' test. The capacity given is only a starting size.
            anFitNdx = New List(Of Integer)(mnMinPoints + 1)
            For ndx = 0 To manTouches.Count - 1
                anFitNdx.Add(manTouches(ndx))
            Next

            '  Reserve one space for the y value if applicable
            anFitNdx.Add(0)

            '  The point currenly being extended...default to use the found points.
            '  SimpleReverseExtension uses the starting point of the trendline
            If tConstraint = enuExtendConstraint.SimpleReverseExtension Then
                ' Walks against StepDir, starting one bar beyond the first data index.
                iStepDir = -mnStepDir
                nNdxStart = mnNdxFirst + iStepDir

                ' A negative limit is raised to 0.
                If mnNdxLastSearch < 0 Then mnNdxLastSearch = 0

            Else
                iStepDir = mnStepDir
                nNdxStart = mnNdxFoundAt + iStepDir
                ' The forward limit is capped at the last bar.
                If mnNdxLastSearch >= oData.NumRec Then mnNdxLastSearch = oData.NumRec - 1
            End If

            '  bReversed determines if we're going back in time (1) or forward in time (0)
            bReversed = SignToXORBool(iStepDir)
            ' Going against StepDir the slope is negated, so adding fCoefBRev always moves one bar
            ' along the walk.
            fCoefBRev = mfCoefB * iStepDir
            ' fCoefARev starts one step behind nNdxStart, and the loop adds one step of slope
            ' before using it, so inside the loop it is the line value at the current bar.
            ' Example: A=100, B=0.5, start bar 20, step +1 gives 100+0.5*19 = 109.5 here, then
            ' 110.0 at bar 20.
            fCoefARev = mfCoefA + mfCoefB * (nNdxStart - iStepDir)

            '  Loops through the data, starting at the prior end of the trendline and going in the direction
            '  that we want to extend. Comparing #s and the breaking cliterions will determine when the line
            '  broke.
            While nNdxStart <= mnNdxLastSearch Xor bReversed
                ' The While test reads (nNdxStart <= limit) Xor bReversed, because comparisons
                ' bind tighter than Xor. With iStepDir +1 the limit bar is examined; with iStepDir
                ' -1 the walk stops on reaching it, so that bar itself is never examined.
                fCoefARev += fCoefBRev
                fAtr = oData.afATR(nNdxStart)
                fRealY = afC(nNdxStart)
                ' Once FitTheBreak has accepted a candidate bar (nPriorBreakBounce not 0), the
                ' band is measured from the refitted line instead of the current one. The band
                ' lies one ATR inside the line: below it for highs, above it for lows.
                If nPriorBreakBounce <> 0 Then
                    fYOrigin = CLeastSquares.Value(fCoefA, fCoefB, nNdxStart) + fAtr * -mnDataSign
                Else
                    fYOrigin = fCoefARev + fAtr * -mnDataSign
                End If

                ' True while the close is inside the band or past it toward the line. For highs
                ' that is above the line less one ATR; for lows, at or below the line plus one
                ' ATR. bFlipSign inverts the strict comparison for the low side.
                If fRealY > fYOrigin Xor bFlipSign Then
                    bFoundPointPassedT1 = True
                ElseIf bFoundPointPassedT1 Then     '.. BREAK OR BOUNCE
                    ' The price had come near the line and has now fallen back out of the band.
                    ' This pullback is the break or bounce event. Clearing the flag means the
                    ' price must approach again before another pullback counts.
                    bFoundPointPassedT1 = False
                    mnNumPivots += 1
                    ' A pending candidate is confirmed by this pullback.
                    If nPriorBreakBounce <> 0 Then
                        '  this will be the line used.  We've found the point that was next to a break or to the 2nd
                        '  point didn't move far enough away from the first point thus extend to allow a bounce point
                        moTLClone = Clone()
                        ' The clone was taken before the coefficients change below. ExpiredLine
                        ' therefore keeps the line as it was before the candidate, with its
                        ' break/bounce at the bar before the pullback.
                        moTLClone.IndexBreakBounce = nNdxStart - iStepDir
                        moTLClone.Type = enuPatternType.enuPatternExpired
                        moTLClone.IsValid = True
                        ' The refit through the candidate becomes this line. The candidate takes
                        ' the place of the last touch, and the line now runs to the pullback bar.
                        mfCoefA = fCoefA
                        mfCoefB = fCoefB
                        mfCorrelationCoef = fCorrelationCoef
                        '  There was a break or bounce
                        manTouches(iLastPivot) = nPriorBreakBounce
                        mnNdxLastFound = nPriorBreakBounce
                        mnNdxFoundAt = nNdxStart
                        mnNdxLast = nNdxStart
                    End If
                    ' With StopAtBreakOrBounce or StopAtBounce the first pullback ends the walk,
                    ' whether or not a candidate was confirmed. Only StopAtBreak keeps walking
                    ' past it.
                    If tStopCondition <> enuExtendStop.StopAtBreak Then
                        '  Got a bounce do not test the constraint
                        mnNdxBreakBounce = nNdxStart
                        ' The line is kept up to the bar before the bounce.
                        mnNdxLast = nNdxStart - iStepDir
                        mbFoundBounce = True
                        Exit While
                    End If
                End If

                ' Crossing test against the current line: for highs a close at or above it, for
                ' lows a close strictly below it.
                If fRealY >= fCoefARev Xor bFlipSign Then
                    Select Case tConstraint
                        Case enuExtendConstraint.FitTheBreak
                            ' A new candidate is tested only when none is pending, or when the
                            ' close is also beyond the refitted line.
                            If nPriorBreakBounce = 0 OrElse (fRealY > CLeastSquares.Value(fCoefA, fCoefB, nNdxStart) Xor bFlipSign) Then
                                ' fYHi is the line moved one ATR to the outer side. A close
                                ' further out than that fails the test below and counts as a
                                ' break.
                                fYHi = fCoefARev + CDbl(IIf(bFlipSign, -fAtr, fAtr))
                                ' Slot iLastPivot is restored to the real last touch, because an
                                ' accepted candidate may have overwritten it earlier. The
                                ' candidate goes into the spare slot, so the fit covers indices
                                ' 0..mnNumTouches: all touches plus the candidate.
                                anFitNdx(iLastPivot) = manTouches(iLastPivot)
                                anFitNdx(mnNumTouches) = nNdxStart
                                afDataSelection = oData.ArrData(mnDataSelection)   'raw data
                                CLeastSquares.LinearFit(afDataSelection, anFitNdx, mnNumTouches, fCoefA, fCoefB, fCorrelationCoef)

                                '  Determine if the point passed the Fit the break test
                                If fCorrelationCoef >= mfReqCorrelation AndAlso (fRealY <= fYHi Xor bFlipSign) Then
                                    '  Since the fit passed extend the line out to the current record.
                                    '  This means that the line has extended past the new point, so let
                                    '  the current point that the line was fitted too become the last point
                                    anFitNdx(iLastPivot) = nNdxStart
                                    ' Accepted: the candidate replaces the last touch and the line
                                    ' is refit over indices 0..iLastPivot, leaving out the spare
                                    ' slot. The result stays provisional in fCoefA/fCoefB until a
                                    ' pullback confirms it.
                                    CLeastSquares.LinearFit(afDataSelection, anFitNdx, iLastPivot, fCoefA, fCoefB, fCorrelationCoef)
                                    ' A non-zero value marks a pending candidate for the tests
                                    ' above.
                                    nPriorBreakBounce = nNdxStart
                                Else
                                    '  Else the fit wasn't withing the allowed distance.  So, if the fit points were
                                    '  {1,2,3,5}, and the next point, 4, does not fit the points {1,2,3,4,5}, then
                                    '  the fit failed and this trendline cannot be extended anyu further.  Nor can it fit
                                    '  4 points, this would not be a valid trendline
                                    mnNdxBreakBounce = nNdxStart
                                    ' The line ends at the last bar before the break.
                                    mnNdxLast = nNdxStart - iStepDir
                                    mbFoundBreak = True
                                    Exit While
                                End If
                            End If

                        Case enuExtendConstraint.SimpleReverseExtension
                            '  If going backwards, constraint is different
                            '  last found ndx becomes first found index
                            '  this is the reverse search function
                            mnNdxBreakBounce = nNdxStart
                            ' The bar examined just before the crossing becomes the new first data
                            ' index.
                            mnNdxFirst = nNdxStart - iStepDir
                            mbFoundReverseBreak = True
                            Exit While

                        Case enuExtendConstraint.SimpleForwardExtension
                            '  this is the forward search function
                            mnNdxBreakBounce = nNdxStart
                            mnNdxLast = nNdxStart - iStepDir
                            mbFoundBreak = True
                            Exit While
                    End Select
                End If

                nNdxStart += iStepDir
            End While

            ' Still inside the search range means the walk left through Exit While, so an event
            ' was found. This uses the same Xor form as the loop test.
            If nNdxStart <= mnNdxLastSearch Xor bReversed Then
                mnType = enuPatternType.enuPatternFormed
            ElseIf nNdxStart >= oData.NumRec Then
                ' Ran off the end of the data, so the last bar stands as the break/bounce index.
                mnType = enuPatternType.enuPatternForming
                mnNdxBreakBounce = oData.NumRec - 1
            Else
                ' Reached the search limit with no event.
                mnType = enuPatternType.enuPatternExpired
                mnNdxBreakBounce = mnNdxLastSearch
            End If

            ' Marked valid whatever the outcome of the walk.
            mbIsValid = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    '*************************************************************************************************************************
    '  Property:   ATRBands
    '
    '  Description:   This method will create an array of points that draw the atr bands for the trendline.
    '
    '*************************************************************************************************************************
    Public Sub ATRBands(ByVal fMultiplier As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByRef anXHi() As Short, ByRef afYHi() As Single, ByRef anXLo() As Short, ByRef afYLo() As Single, ByRef oData As structData)
        ' nEndRec is inclusive, giving nEndRec-nStartRec+1 points per band. The bands sit
        ' fMultiplier ATRs above and below the line at each bar, so afATR must cover the range.
        ' Bar indices are stored as Short, so they must not exceed 32767.
        Dim sNativeInfo As String = String.Empty
        Dim nCurrX, nCurrRec, nDataSize As Integer

        Try
            nDataSize = nEndRec - nStartRec
            nCurrX = nStartRec
            '  Loop through the data starting from the start record
            ReDim anXHi(nDataSize)
            ReDim afYHi(nDataSize)
            ReDim anXLo(nDataSize)
            ReDim afYLo(nDataSize)
            For nCurrRec = 0 To nDataSize
                anXHi(nCurrRec) = CShort(nCurrX)
                afYHi(nCurrRec) = CLeastSquares.Value(mfCoefA, mfCoefB, nCurrX) + oData.afATR(nCurrX) * fMultiplier
                anXLo(nCurrRec) = CShort(nCurrX)
                afYLo(nCurrRec) = CLeastSquares.Value(mfCoefA, mfCoefB, nCurrX) - oData.afATR(nCurrX) * fMultiplier
                nCurrX += 1
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    '*************************************************************************************************************************
    '  Property:   ToPolyLine
    '
    '  Description:   This method will create an array of points that draw the straight line in the graph.  Mostly used
    '                 to draw the trendline on the chart.
    '
    '*************************************************************************************************************************
    Public Sub ToPolyLine(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByRef anX() As Short, ByRef afY() As Single)
        ' A straight line needs only its two end points. The same Short limit applies to the bar
        ' indices.
        Dim sNativeInfo As String = String.Empty

        Try
            ReDim anX(1)
            ReDim afY(1)
            anX(0) = CShort(nStartRec)
            anX(1) = CShort(nEndRec)
            afY(0) = CLeastSquares.Value(mfCoefA, mfCoefB, nStartRec)
            afY(1) = CLeastSquares.Value(mfCoefA, mfCoefB, nEndRec)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    '*************************************************************************************************************************
    '  Method:   QuicklyTestPivots - this function checks the validity of a line without any rigorous calculations
    '
    '*************************************************************************************************************************
    '--vt4--: reduceDataNBars1.bas
    Private Shared Function QuicklyTestPivots(ByVal nMinPoints As Integer, ByVal nFitNdx As Integer, ByVal nFitPrev As Integer, ByVal anFitPoints As List(Of Integer), ByVal nNumPointsRemaining As Integer, ByRef nNumTouches As Integer) As Boolean
        ' Decides whether the point at nFitNdx may be removed, keeping nNumTouches equal to the
        ' number of runs of neighbouring bars. Removing an isolated point deletes a run (-1).
        ' Removing a point with neighbours on both sides splits its run (+1). Removing the end of
        ' a run leaves the count. nFitPrev is the last kept point, not necessarily nFitNdx-1. The
        ' first branch handles an isolated point at either end of the list.
        If (nFitNdx = 0 AndAlso (anFitPoints(nFitNdx) + 1 <> anFitPoints(nFitNdx + 1))) OrElse (nFitNdx = nNumPointsRemaining AndAlso anFitPoints(nFitPrev) <> anFitPoints(nFitNdx) - 1) Then
            ' A removal that would take the run count below MinPoints is refused; returning False
            ' keeps the point.
            If nNumTouches > nMinPoints Then
                nNumTouches -= 1
            Else
                Return False
            End If
        Else
            ' AndAlso binds tighter than OrElse, so this reads: previous kept point adjacent, or
            ' next point adjacent.
            If nFitPrev >= 0 AndAlso anFitPoints(nFitPrev) = anFitPoints(nFitNdx) - 1 OrElse anFitPoints(nFitNdx) + 1 = anFitPoints(nFitNdx + 1) Then
                If nFitPrev >= 0 AndAlso anFitPoints(nFitPrev) = anFitPoints(nFitNdx) - 1 AndAlso anFitPoints(nFitNdx) + 1 = anFitPoints(nFitNdx + 1) Then
                    nNumTouches += 1
                End If
            Else
                If nNumTouches > nMinPoints Then
                    nNumTouches -= 1
                Else
                    Return False
                End If
            End If
        End If

        Return True
    End Function


    '*************************************************************************************************************************
    '  Method:   CarefullyTestPivots - this function checks the validity of a line 
    '
    '*************************************************************************************************************************
    '--vt4--: reduceDataNBars.bas
    Private Shared Function CarefullyTestPivots(ByVal nMinPoints As Integer, ByVal nFitNdx As Integer, ByVal nLength As Integer, ByVal anFitPoints As List(Of Integer), ByVal nNumPointsRemaining As Integer, ByRef nNumTouches As Integer) As Boolean
        ' Same run bookkeeping as QuicklyTestPivots, with neighbours taken directly at nFitNdx-1
        ' and nFitNdx+1. An isolated end point may go only if its gap to the neighbour is under
        ' nMAXSPACE of nLength. Gap 20 on length 50 is 0.4 and may go; gap 30 is 0.6 and stays. An
        ' end point whose neighbour is the next bar is removable without changing the count.
        If nFitNdx = 0 Then
            If anFitPoints(nFitNdx) + 1 <> anFitPoints(nFitNdx + 1) Then
                If nNumTouches > nMinPoints Then
                    If (CDbl(anFitPoints(nFitNdx + 1) - anFitPoints(nFitNdx)) / nLength) < nMAXSPACE Then
                        nNumTouches -= 1
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
                '  First end point cannot not touch trendline and have neighbour touchning
                '  As long as it is a mimum of 2 away it gets deleted
            End If
        ElseIf nFitNdx = nNumPointsRemaining Then
            If anFitPoints(nFitNdx - 1) <> anFitPoints(nFitNdx) - 1 Then
                If nNumTouches > nMinPoints Then
                    If (CDbl(anFitPoints(nFitNdx) - anFitPoints(nFitNdx - 1)) / nLength) < nMAXSPACE Then
                        nNumTouches -= 1
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
                '  First end point cannot not touch trendline and have neighbour touchning
                '  As long as it is a mimum of 2 away it gets deleted
            End If
        Else
            ' Middle point: an isolated one drops a run, one with both neighbours adjacent splits
            ' a run, and one with a single adjacent neighbour leaves the count.
            If anFitPoints(nFitNdx - 1) <> anFitPoints(nFitNdx) - 1 And anFitPoints(nFitNdx) + 1 <> anFitPoints(nFitNdx + 1) Then
                If nNumTouches > nMinPoints Then
                    nNumTouches -= 1
                Else
                    Return False
                End If
            ElseIf anFitPoints(nFitNdx - 1) = anFitPoints(nFitNdx) - 1 And anFitPoints(nFitNdx) + 1 = anFitPoints(nFitNdx + 1) Then
                nNumTouches += 1
            End If
        End If

        Return True
    End Function


    '*************************************************************************************************************************
    '  Method:   ComputeDirectionalErrors - this function computes the error correlation between a data of fit points 
    '                                       and a trendline and returns the error
    '
    '  Inputs:   anfitPoints()		array of points that make up the trendline
    '            nLastPointIndex    index of the last cell in the array free above
    '            afData()		      returns the linear regression
    '            fCoefA				   the Y intercept of the trendline
    '            fCoefB				   the slope of the trendline
    '            bDataSign			   multiplier for the data
    '
    '  Outputs:  anDirectionalError() array holding where the error is in the anFitPonts array
    '
    '  Note:  The points are put into an array in the least squares structure.  These
    '                 points are sorted in the array.  Then the pivots are once again
    '                 analyzed.  Any pivot touching another one on the same side is
    '                 deleted and the array is regenerated.
    '
    '                 Notice that two arrays are used, ErrorArray and FitPoints.  The two
    '                 arrays are sorted so there must be two arrays...one to contain the
    '                 points (or in this case the footprint of a point) and the other
    '                 to be sorted to assign the footprint to the point.  Since the point
    '                 is too big (2 bytes) to sort, only the footprint, a byte array, is
    '                 used.  (A point is not too big but a footprint is).
    '*************************************************************************************************************************
    '--vt4--: reduceDataNBars1.bas
    Private Shared Function ComputeDirectionalErrors(ByVal anFitPoints As List(Of Integer), ByVal nLastPointIndex As Integer, ByVal afData() As Single, ByVal fCoefA As Single, ByVal fCoefB As Single, ByVal bDataSign As Boolean) As Integer()
        ' Returns the positions 0..nLastPointIndex of anFitPoints ordered by signed error, most
        ' negative first. With bDataSign True the error is negated, so most negative is always
        ' furthest on the inner side. Array.Sort with keys and items reorders both arrays
        ' together; equal errors come out in no fixed order.
        Dim afFitError() As Single = New Single(nLastPointIndex) {}
        Dim anDirectionalError() As Integer = New Integer(nLastPointIndex) {}
        Dim fError As Single
        Dim nFitPoint, Ndx As Integer

        '  Loop through every fit point
        For Ndx = 0 To nLastPointIndex
            nFitPoint = anFitPoints(Ndx)

            '  the fit error is the pivot - the trendline.  Not the trendline - the pivot
            If bDataSign Then
                fError = -(afData(nFitPoint) - (fCoefA + fCoefB * nFitPoint))
            Else
                fError = afData(nFitPoint) - (fCoefA + fCoefB * nFitPoint)
            End If
            afFitError(Ndx) = fError

            anDirectionalError(Ndx) = Ndx
        Next

        '  note that the point array is just placeholders for
        '  indexes into the data.  all this routine does is
        '  sort the data array, based on indexes so that we know
        '  which is upper and lower.
        Array.Sort(afFitError, anDirectionalError, 0, nLastPointIndex + 1)

        Return anDirectionalError
    End Function


    '*************************************************************************************************************************
    '  Method:   GetNextPivot - search thru all pivots of the two data sets happen to be before the current 
    '            record.   Then test if the current pivot is at or after the last trendline start point.
    '            A pivot may occur multiple times in both data sets.   Find the pivot that happens to be 
    '            occur first in time   Then setup return variables to point to the pivot(s) whichever is 
    '            closer in time   If no more pivots then return false else return true
    '
    '  Inputs:
    '    oData                 variable containing the data of the symbol
    '    nStartingRec          viariable containing the starting pivot record of the trendline
    '
    '  Input/Output
    '    nPivotDataSelection   variable must return whether pivot is a high or low pivot
    '    nPivotRec             set at starting pivot and returns next pivot if found
    '    nPivotNdx             set at lower than length of pivot array and is set to index of next pivot if found
    '
    '  Returns:   true if a pivot was found 
    '
    '*************************************************************************************************************************
    '--vt4--: VTTrend.cls
    Public Shared Function GetNextPivot(ByVal oData As structData, ByRef nPivotDataSelection As enuDataSelection, ByRef nPivotRec As Integer, ByRef nPivotNdx As Integer) As Boolean
        ' Scans bars from nPivotNdx forward for the first bar whose known low or high pivot lies
        ' after nPivotRec. If both do, the earlier record wins, and equal records go to High.
        ' nPivotNdx is left at that bar, so a later call with the new nPivotRec resumes there.
        Dim sNativeInfo As String = String.Empty

        Try
            While nPivotNdx < Math.Min(oData.NumRec, oData.Pivots.PivotFoundAt(0).Length)
                '  Highs and Lows are both found at the same point.  Output the point found closest to the last
                '  point in the trendline.
                If oData.Pivots.PivotFoundAt(0)(nPivotNdx) > nPivotRec And oData.Pivots.PivotFoundAt(1)(nPivotNdx) > nPivotRec Then
                    If oData.Pivots.PivotFoundAt(0)(nPivotNdx) < oData.Pivots.PivotFoundAt(1)(nPivotNdx) Then
                        nPivotRec = oData.Pivots.PivotFoundAt(0)(nPivotNdx)
                        nPivotDataSelection = ToData(0)
                        Return True
                    Else
                        nPivotRec = oData.Pivots.PivotFoundAt(1)(nPivotNdx)
                        nPivotDataSelection = ToData(1)
                        Return True
                    End If
                ElseIf oData.Pivots.PivotFoundAt(0)(nPivotNdx) > nPivotRec Then
                    nPivotRec = oData.Pivots.PivotFoundAt(0)(nPivotNdx)
                    nPivotDataSelection = ToData(0)
                    Return True
                ElseIf oData.Pivots.PivotFoundAt(1)(nPivotNdx) > nPivotRec Then
                    nPivotRec = oData.Pivots.PivotFoundAt(1)(nPivotNdx)
                    nPivotDataSelection = ToData(1)
                    Return True
                End If
                nPivotNdx += 1
            End While

            Return False
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    '*************************************************************************************************************************
    '  Method:   GetCurPivot - finds the most current pivot that is at or before the current record 
    '            nCheckConsolidation fromPivot tells us whether to check for the most recent price pivot or the most
    '            recent unconfirmed consolidation pivot
    '
    '  Inputs:
    '    pData                variable containing the data of the symbol
    '    nPivotDataSelection  variable contains whether pivot is a high or low pivot
    '    nCheckConsolidation  variable used to find if the current direction is a consolidation
    '
    '  Input/Output
    '    nPivotRec            Variable is set to current record when method starts and returns the most current pivot
    '    nPivotNdx            variable is set to the end of the range of pivots for this symbol and returns the index 
    '                         of the most current pivot
    ' 
    '  Returns:  false if no pivots are found otherwise returns true.
    '--vt4--: VTTrend.cls
    Public Shared Function GetCurPivot(ByVal oData As structData, ByVal nPivotDataSelection As enuDataSelection, ByRef nPivotRec As Integer, ByRef nPivotNdx As Integer, ByVal bConsolidation As Boolean) As Boolean
        ' Without bConsolidation this takes the pivot reported at bar nPivotNdx. With
        ' bConsolidation it takes the latest pivot whose record is at or before nPivotRec, even if
        ' that pivot was reported later. Returns the pivot's record in nPivotRec and its reporting
        ' bar in nPivotNdx.
        Dim sNativeInfo As String = String.Empty
        Dim nNdxPivot As Integer
        Dim nPivotFoundAt As Integer

        Try
            '.. The UpTrends and DownTrends strings contain a list of record numbers corresponding to 
            '__ the first time the trendlines set by the Pivots string crossed a SMA Line or reached a 
            '__ peak or trough.   Because we are starting to search for a new trendline, the record 
            '__ numbers in the Pivots array up until nPivotNdx will be ignored.

            If nPivotNdx < 0 Then
                Return False
            End If

            nPivotFoundAt = oData.Pivots.PivotFoundAt(nPivotDataSelection)(nPivotNdx)
            If bConsolidation Then
                If nPivotRec < 0 Or nPivotRec >= oData.NumRec Then
                    Return False
                Else
                    nNdxPivot = oData.Pivots.PivotIndex(nPivotDataSelection)(nPivotRec)
                    If nNdxPivot < 0 Then Return False
                End If
            Else
                If nPivotFoundAt < 0 Then
                    Return False
                Else
                    nNdxPivot = oData.Pivots.PivotIndex(nPivotDataSelection)(nPivotFoundAt)
                    If nNdxPivot < 0 Then
                        Return False
                    End If
                End If
            End If

            If oData.Pivots.TablePivots(nPivotDataSelection) Is Nothing Or oData.Pivots.TableFoundAt(nPivotDataSelection) Is Nothing Then
                Return False
            End If

            nPivotRec = oData.Pivots.TablePivots(nPivotDataSelection)(nNdxPivot)
            nPivotNdx = oData.Pivots.TableFoundAt(nPivotDataSelection)(nNdxPivot)
            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    '*************************************************************************************************************************
    '  Method:   GetPrevSSPivot - searches back in time to the last pivot, either a pivot high or a pivot low, whichever is 
    '             closer to the current record  
    '
    '  Inputs:    nPivotDataSelection:  variable used to determine if pivot is search for is high or low      
    '             pData:  the set of high, low and close values for this symbol
    '  Input/output:
    '             nPivotRec:  variable is set to the current record and is returned with the pivot signal or none if no more 
    '                         pivots are found
    '             nPivotNdx:  set to the index of the current pivot and is returned with the pivot signal or none if no
    '                         more pivots are found
    '
    '  Return:  True if signal found
    '--vt4--: VTTrend.cls
    Public Shared Function GetPrevSSPivot(ByVal oData As structData, ByVal nPivotDataSelection As enuDataSelection, ByRef nPivotRec As Integer, ByRef nPivotNdx As Integer) As Boolean
        Dim sNativeInfo As String = String.Empty
        Dim iPivotIndex As Integer

        Try
            '.. The UpTrends and DownTrends strings contain a list of record numbers corresponding to 
            '__ the first time the trendlines set by the Pivots string crossed a SMA Line or reached a 
            '__ peak or trough.   Because we are starting to search for a new trendline, the record 
            '__ numbers in the Pivots array up until nPivotNdx will be ignored.

            If nPivotRec < 0 Then Return False

            ' PivotIndex gives the latest pivot at or before nPivotRec, and one less is the pivot
            ' before it. nPivotRec should itself be a pivot record; otherwise the latest pivot
            ' before it is passed over as well.
            iPivotIndex = oData.Pivots.PivotIndex(nPivotDataSelection)(nPivotRec) - 1
            If iPivotIndex < 0 Then
                Return False
            End If

            nPivotRec = oData.Pivots.TablePivots(nPivotDataSelection)(iPivotIndex)
            nPivotNdx = oData.Pivots.TableFoundAt(nPivotDataSelection)(iPivotIndex)
            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    '*************************************************************************************************************************
    '  Method:   GetPrevSameSidePivot - finds previous pivot on the same side as the last pivot that was used to extend the 
    '             trendline.   If the previous pivot found is before the current record, queue to be processed but don't yet 
    '             update fields of the existing trendline.  Instead, the intermediate variables should be used to 
    '             determine whether the latest trendline satisfies all conditions 
    '
    '  Inputs:
    '            nCurrRec        current record 
    '            nPivotRec       Last Pivot Record Found
    '            nPivotNdx       Last Pivot Index Found
    '            nPivotDataSelection   Last Pivot Data selection used Low or High
    '            pData           Data
    '
    '  Return:   True if next pivot found, false if no more pivots found
    '--vt4--: tl.bas
    Public Shared Function GetPrevSameSidePivot(ByVal nCurrRec As Integer, ByRef nPivotRec As Integer, ByRef nPivotNdx As Integer, ByVal oData As structData, ByVal nPivotDataSelection As enuDataSelection) As Boolean
        ' Repeatedly moves to the previous pivot on the same side, strictly earlier than the
        ' current one, until it is at or before nCurrRec. nPivotNdx serves first as a table index
        ' and then as the reporting bar. Returns False when no earlier pivot remains.
        Dim sNativeInfo As String = String.Empty

        Try
            Do '.. search back for previous pivot of the same type
                If nPivotRec = -1 OrElse nPivotNdx = -1 Then
                    nPivotRec = -1
                Else
                    '  pivot found; find the next pivot on the same side
                    nPivotNdx = oData.Pivots.PivotIndex(nPivotDataSelection)(nPivotRec)           '.. nPivotFoundAt fromPivot to use for next search iteration 
                    While nPivotNdx >= 0
                        ' The table index from PivotIndex may point at the current pivot itself,
                        ' hence the strict < test.
                        If oData.Pivots.TablePivots(nPivotDataSelection)(nPivotNdx) < nPivotRec Then '.. get pivot point rec# from the 
                            nPivotRec = oData.Pivots.TablePivots(nPivotDataSelection)(nPivotNdx)           '.. to use for next search iteration
                            nPivotNdx = oData.Pivots.TableFoundAt(nPivotDataSelection)(nPivotNdx)         '.. found move back a record
                            Exit While
                        End If
                        nPivotNdx -= 1
                    End While
                End If

                If nPivotRec = -1 OrElse nPivotNdx = -1 Then   '.. First pass through, earlier pivot, line not long enough
                    Return False
                End If
            Loop While nPivotRec > nCurrRec

            '......... Found earlier trendline.  Save all trendline data to Queue (do
            '__ not fromPivot this information to the properties of this trendline yet.
            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    '*************************************************************************************************************************
    '  Method:   GetAvgPivotSwing - Get the alternating between high and low pivot swing for the next nNumPivots
    '            starting with the data at nPivotRec
    '
    '*************************************************************************************************************************
    '--vt4--: Avgfunc1.bas
    Public Shared Function GetAvgPivotSwing(ByVal oData As structData, ByVal nPivotRec As Integer, ByVal nPivotDataSelection As enuDataSelection, ByVal nNumPivots As Integer) As Single
        ' Average absolute price difference between alternating high and low pivots, walking back
        ' from nPivotRec for up to nNumPivots swings. Fewer swings are averaged when the tables
        ' run out. nNumPivots must be at least 1; with 0 the result is 0/0, which is NaN.
        Dim sNativeInfo As String = String.Empty
        Dim nNumHits, nNDX, iPivotNFround, iNdx, nNdxFirst As Integer
        Dim fTotal As Single
        Dim nDataSelection, nDataReversed As enuDataSelection

        Try
            If nPivotRec < 0 Then
                Return 0
            Else
                nDataSelection = nPivotDataSelection
                nNumHits = 0
                If nPivotRec = oData.NumRec Then        '.. you cannot do a looking swing back in time at the last record (there is no record to
                    nNdxFirst = UBound(oData.Pivots.TablePivots(0))
                    If oData.Pivots.TablePivots(0)(nNdxFirst) = oData.NumRec Then '.. zone.   If pivot last pivot in the table (last to occur in time) matches the current record number
                        nDataSelection = enuDataSelection.High                                                        '.. then the current point is guaranteed to be the type of pivot you are searching for, due to
                        nDataReversed = enuDataSelection.Low                                         '.. a pivot point has the same record number then do a look-back swing, you know that the
                        iPivotNFround = nNdxFirst - 1
                        While iPivotNFround >= oData.NumRec                       '.. detection algorithm which excludes a pivot from the last record.  But, any other type of
                            iPivotNFround = nNdxFirst - 1              '.. does have the same record number then do the swing all the way back to the beginning ...
                        End While
                    ElseIf oData.Pivots.TablePivots(1)(nNdxFirst) = oData.NumRec Then
                        nDataSelection = enuDataSelection.Low
                        nDataReversed = enuDataSelection.High
                        iPivotNFround = CInt(nNdxFirst - 1)
                        While iPivotNFround >= oData.NumRec
                            iPivotNFround = CInt(nNdxFirst - 1)
                        End While
                    Else
                        iPivotNFround = nNdxFirst
                        If oData.Pivots.TablePivots(0)(nNdxFirst) > oData.Pivots.TablePivots(1)(iPivotNFround) Then
                            nDataSelection = enuDataSelection.Low
                            nDataReversed = enuDataSelection.High
                        Else
                            nDataSelection = enuDataSelection.High
                            nDataReversed = enuDataSelection.Low
                        End If
                    End If
                Else
                    nDataReversed = ReverseData(nDataSelection)
                    nNdxFirst = CInt(oData.Pivots.PivotIndex(nDataSelection)(nPivotRec))
                    If nNdxFirst < 0 Or oData.Pivots.TablePivots(nDataReversed) Is Nothing Then
                        Return 0
                    Else
                        ' The opposite side is read at the same table index, or at the one before
                        ' when that pivot is not earlier than nPivotRec.
                        iPivotNFround = CInt(IIf(oData.Pivots.TablePivots(nDataReversed)(nNdxFirst) < nPivotRec, nNdxFirst, nNdxFirst - 1))
                        If iPivotNFround < 0 Then
                            Return 0
                        End If
                    End If
                End If

                ' Each step pairs the current pivot with the opposite one, then swaps sides and
                ' moves one pivot back. For example, a high of 105 with a low of 100 gives 5, then
                ' that low with the previous high of 110 gives 10, for an average of 7.5 over 2
                ' swings.
                For nNDX = 1 To nNumPivots
                    fTotal += Math.Abs(oData.ArrData(nDataSelection)(oData.Pivots.TablePivots(nDataSelection)(nNdxFirst)) - oData.ArrData(nDataReversed)(oData.Pivots.TablePivots(nDataReversed)(iPivotNFround)))
                    nNumHits += 1
                    nNdxFirst -= 1

                    If nNdxFirst < 0 Then       '.. do while loop (see unit test)
                        Exit For
                    End If

                    iNdx = nNdxFirst
                    nNdxFirst = iPivotNFround
                    iPivotNFround = iNdx
                    nDataSelection = nDataReversed
                    nDataReversed = ReverseData(nDataSelection)
                Next

                Return fTotal / nNumHits
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    '*************************************************************************************************************************
    '  Method:   InitReportVars - initializes the uninvited variables
    '
    Private Sub InitReportVars()
        ' Resets the result flags, validity and ExpiredLine before each fit. It also makes sure
        ' the touches list has at least MinPoints slots, since the fitting code writes to it by
        ' index. An existing list that is big enough is kept with its old values.
        Dim ndx As Integer

        '  Initialize some variables (only the ones that should default to false should be initialized)
        mbFoundBreak = False
        mbFoundBounce = False
        mbFoundReverseBreak = False
        mbIsValid = False
        moTLClone = Nothing

        '  if the prime pivots array is not yet initialized or is not big enough, initialize it here
        If manTouches Is Nothing OrElse manTouches.Count < mnMinPoints Then
            manTouches = New List(Of Integer)
            For ndx = 0 To mnMinPoints - 1
                manTouches.Add(0)
            Next
        End If

    End Sub


    '*************************************************************************************************************************
    '  Function:   ToData - switch back and forth between points and lines
    '
    '*************************************************************************************************************************
    Public Shared Function ToData(ByVal nDir As Integer) As enuDataSelection
        Dim sNativeInfo As String = String.Empty
        Try
            ' Plain numeric cast: 0 is Low, 1 is High.
            Return CType(nDir, enuDataSelection)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Shared Function ToData(ByVal nDir As enuDirection) As enuDataSelection
        Dim sNativeInfo As String = String.Empty
        Try
            Return CType(nDir, enuDataSelection)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Shared Function ToDir(ByVal nDataSelection As Integer) As enuDirection
        Dim sNativeInfo As String = String.Empty
        Try
            Return CType(nDataSelection, enuDirection)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Shared Function ToDir(ByVal nDataSelection As enuDataSelection) As enuDirection
        Dim sNativeInfo As String = String.Empty
        Try
            Return CType(nDataSelection, enuDirection)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    '*************************************************************************************************************************
    '  Function:   ReverseData - switch back and forth data selection.  low to high and high to low
    '
    '*************************************************************************************************************************
    Public Shared Function ReverseData(ByVal nDir As Integer) As enuDataSelection
        Dim sNativeInfo As String = String.Empty
        Try
            ' 1-n swaps 0 and 1. It expects a data index, not a ±1 sign.
            Return CType(-(nDir - 1), enuDataSelection)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Shared Function ReverseData(ByVal nDir As enuDirection) As enuDataSelection
        Dim sNativeInfo As String = String.Empty
        Try
            Return CType(-(nDir - 1), enuDataSelection)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Shared Function ReverseData(ByVal nDir As enuDataSelection) As enuDataSelection
        Dim sNativeInfo As String = String.Empty
        Try
            Return CType(-(nDir - 1), enuDataSelection)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Shared Function ReverseDir(ByVal nDir As Integer) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' Swaps 0 and 1; a ±1 sign would map to 2 or 0.
            Return -(nDir - 1)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Shared Function ReverseDir(ByVal nDir As enuDirection) As enuDirection
        Dim sNativeInfo As String = String.Empty
        Try
            Return CType(-(nDir - 1), enuDirection)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    '*************************************************************************************************************************
    '  Function:   MakeSign - determine if this is a long pivot or a short pivot
    '
    '  Returns:    -1 is short or 1 is long
    '
    '*************************************************************************************************************************
    Public Shared Function MakeSign(ByVal nDir As Integer) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' 0 becomes -1 and 1 becomes +1.
            Return nDir * 2 - 1
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Shared Function MakeSign(ByVal nDir As enuDirection) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            Return nDir * 2 - 1
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Shared Function MakeSign(ByVal nDir As enuDataSelection) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            Return nDir * 2 - 1
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Shared Function SignToData(ByVal nDir As Integer) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            ' Inverse of MakeSign: -1 gives 0 and +1 gives 1, by integer division.
            Return (nDir + 1) \ 2
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Shared Function SignToData(ByVal nDir As enuDirection) As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            Return (nDir + 1) \ 2
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Shared Function SignToXORBool(ByVal nSign As Integer) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ' True for negative signs; used to flip comparisons with Xor.
            Return nSign < 0
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Shared Function ToXORBool(ByVal nDir As enuDirection) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ' True only when the value is 0.
            Return (nDir = enuDirection.enuDirectionDown)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Shared Function ToXORBool(ByVal nData As enuDataSelection) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Return (nData = enuDataSelection.Low)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

End Class
