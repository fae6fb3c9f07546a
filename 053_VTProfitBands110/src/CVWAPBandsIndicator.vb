' Builds VWAP together with three lower and three upper bands offset by one, two and three
' deviations, scaled by a factor. It both plots them and supplies them to other code as
' entry-filter arrays. The shared function indVWAPBands does the calculation: it gets VWAP and
' boundary markers from CVWAPIndicator.indVWAP, turns each close into a distance value chosen by
' Method, takes a rolling deviation through the indicator library, and offsets VWAP by multiples
' of it. Plot and GetEntryFilterData call it over all records and then choose which bands to draw
' or return. Both trading systems call it directly with their own parameter indexes.
Imports ZenveLor

''' <summary>
''' Summary of CVWAPBandsIndicator.
''' </summary>
Public Class CVWAPBandsIndicator
    Inherits ZenveLor.CIndicatorBase

    ''' <summary>
    ''' Six parameters fix the mafParamValue indexes: 0 Boundary, 1 Boundary Periods, 2 Method, 3
    ''' Deviation Periods, 4 Deviation Factor, 5 Bands. Defaults are 1, 1, 1, 20, 1, 0.
    ''' </summary>
    Public Sub New()
        InitializeDescription("VWAP Bands", "VWAPBands", "VWAP with one, two and three standard deviations of the distance from it above and below.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceEnvelope)
        InitializeParameters(6, New String() {"Boundary", "Boundary Periods", "Method", "Deviation Periods", "Deviation Factor", "Bands"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger}, _
                             New Single() {1, 1, 1, 20, 1, 0})
        ' Display indexes 0 to 6 are VWAP, lower 1 to 3 and upper 1 to 3. Plot uses index 1 with
        ' 4, 2 with 5, and 3 with 6 as the lower and upper lines of each pair.
        InitializeDisplaySettings(7, New String() {"VWAP", "Lower Band 1", "Lower Band 2", "Lower Band 3", "Upper Band 1", "Upper Band 2", "Upper Band 3"})
    End Sub

    ''' History:
    '''  10/06/2008, Created
    ''' -----------------------------------------------------------------------------
    ''' <summary>Returns the warmup period for this indicator.</summary>
    ''' <param name="afMaxParam">Not used in this method.</param>
    ''' <returns>Integer - Number of records.</returns>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function WarmupPeriod( _
      ByRef afMaxParam() As Single) As Integer

        Const sSOURCE As String = "WarmupPeriod()"
        ' Receives native stack text from the exception filter. An exception the filter accepts is
        ' logged and swallowed, so the function returns 0. Others propagate.
        Dim sNativeStackTrace As String = String.Empty

        Try

            ' The warmup is the Deviation Periods value, 20 by default.
            Return CInt(Me.mafParamValue(3))

        Catch e As Exception When modOTError.FilterNativeException( _
          System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStackTrace)

            'Log the error.
            Call modOTError.LogError( _
              e, _
              Err.Number, _
              Err.Description, _
              e.StackTrace & _
              mcsNEWLINE & mcsNEWLINE & "NATIVE EXCEPTION INFO/STACK:" & mcsNEWLINE & _
              sNativeStackTrace, False)
        End Try
    End Function


    ''' History:
    '''  10/06/2008, Created
    ''' -----------------------------------------------------------------------------
    ''' <summary>Perform parameter validations.</summary>
    ''' <param name="sErrorDescription">Returns why the parameters value are not valid.</param>
    ''' <returns>Boolean.</returns>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function ValidParameters( _
      ByRef sErrorDescription As String) As Boolean

        Const sSOURCE As String = "ValidParameters()"

        Dim sNativeStackTrace As String = String.Empty

        ' No checks are added beyond the base class. Band and Method values outside their handled
        ' ranges are not rejected here; they fall through to the default branches in Plot,
        ' GetEntryFilterData and indVWAPBands.
        Try

            '----- Do the base class validation.
            Return MyBase.ValidParameters(sErrorDescription)

        Catch e As Exception When modOTError.FilterNativeException( _
          System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStackTrace)

            'Log the error.
            Call modOTError.LogError( _
              e, _
              Err.Number, _
              Err.Description, _
              e.StackTrace & _
              mcsNEWLINE & mcsNEWLINE & "NATIVE EXCEPTION INFO/STACK:" & mcsNEWLINE & _
              sNativeStackTrace, False)
        End Try
    End Function

    ''' History:
    '''  10/06/2008, Created
    ''' -----------------------------------------------------------------------------
    ''' <summary>Create plot data.</summary>
    ''' <param name="oDP">NSDPBase.</param>
    ''' <param name="oIndicators">Indicator library.</param>
    ''' <param name="oPlot">SystemPlotExBase.</param>
    ''' <param name="oSignals">VoteLineBase.</param>
    ''' -----------------------------------------------------------------------------
    Public Overrides Sub Plot( _
      ByVal oDP As CNSDPBase, _
      ByVal oIndicators As CIndicatorLibBase, _
      ByVal oPlot As CSystemPlotExBase, _
      ByVal oSignals As CVoteLineBase)

        Const sSOURCE As String = "Plot()"
        Dim sNativeStackTrace As String = String.Empty
        Try

            Dim afVWAP() As Single
            Dim afStdL3() As Single
            Dim afStdL2() As Single
            Dim afStdL1() As Single
            Dim afStdH1() As Single
            Dim afStdH2() As Single
            Dim afStdH3() As Single

            afVWAP = Nothing
            afStdL3 = Nothing
            afStdL2 = Nothing
            afStdL1 = Nothing
            afStdH1 = Nothing
            afStdH2 = Nothing
            afStdH3 = Nothing

            Dim aanBoundary() As Integer
            Dim nFirstBand As Integer = 0
            Dim nBoundaryPeriod As Integer
            Dim nBoundary As enuPeriodicity

            ' Boundary parameter 1 becomes 2. The same +1 offset is applied by both systems and by
            ' GetEntryFilterData, so they all pass the same boundary for the same setting.
            nBoundaryPeriod = CInt(Me.mafParamValue(0) + 1)
            ' indVWAPBands takes the boundary typed as enuPeriodicity, so the number is cast here.
            ' PlotBand receives the plain integer.
            nBoundary = CType(nBoundaryPeriod, enuPeriodicity)

            ' Start 0 with a count of NumRec covers every record. A False result skips all
            ' drawing.
            If Not indVWAPBands(oDP, oIndicators, 0, oDP.NumRec, nBoundary, _
                     CInt(Me.mafParamValue(1)), CInt(Me.mafParamValue(2)), CInt(Me.mafParamValue(3)), Me.mafParamValue(4), oDP.ArrDate, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, oDP.ArrVolume, _
                     afStdL3, afStdL2, afStdL1, afVWAP, afStdH1, afStdH2, afStdH3, aanBoundary) Then
                Exit Sub
            End If

            'Plot the Volume Weighted Average Price
            CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, nBoundaryPeriod, oDP.NumRec, afVWAP, aanBoundary, Me.manLineColor(0), Me.manLineStyle(0), Me.manLineWidth(0))

            'Plot the First, Second or Third bands
            nFirstBand = Me.mafParamValue(5)
            ' Bands at 0, the default, draws all three pairs. Values 1 to 3 draw one pair, and any
            ' other value draws only VWAP.
            If nFirstBand = 0 OrElse nFirstBand = 1 Then
                CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, nBoundaryPeriod, oDP.NumRec, afStdL1, aanBoundary, Me.manLineColor(1), Me.manLineStyle(1), Me.manLineWidth(1))
                CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, nBoundaryPeriod, oDP.NumRec, afStdH1, aanBoundary, Me.manLineColor(4), Me.manLineStyle(4), Me.manLineWidth(4))
            End If
            If nFirstBand = 0 OrElse nFirstBand = 2 Then
                CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, nBoundaryPeriod, oDP.NumRec, afStdL2, aanBoundary, Me.manLineColor(2), Me.manLineStyle(2), Me.manLineWidth(2))
                CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, nBoundaryPeriod, oDP.NumRec, afStdH2, aanBoundary, Me.manLineColor(5), Me.manLineStyle(5), Me.manLineWidth(5))
            End If
            If nFirstBand = 0 OrElse nFirstBand = 3 Then
                CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, nBoundaryPeriod, oDP.NumRec, afStdL3, aanBoundary, Me.manLineColor(3), Me.manLineStyle(3), Me.manLineWidth(3))
                CVWAPIndicator.PlotBand(oPlot, oDP.Periodicity, nBoundaryPeriod, oDP.NumRec, afStdH3, aanBoundary, Me.manLineColor(6), Me.manLineStyle(6), Me.manLineWidth(6))
            End If

        Catch e As Exception When modOTError.FilterNativeException( _
          System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStackTrace)

            'Log the error.
            Call modOTError.LogError( _
              e, _
              Err.Number, _
              Err.Description, _
              e.StackTrace & _
              mcsNEWLINE & mcsNEWLINE & "NATIVE EXCEPTION INFO/STACK:" & mcsNEWLINE & _
              sNativeStackTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Get indicator data for entry filters.
    ''' </summary>
    ''' <param name="oDP"></param>
    ''' <param name="oIndicators"></param>
    ''' <param name="afLongIndicator"></param>
    ''' <param name="afShortIndicator"></param>
    ''' <param name="bSeperateArrays"></param>
    ''' <returns></returns>
    ''' History:
    ''' 04/22/2008, Created
    ''' 01/27/2014, Plot Volume Weighted Anchored Price
    ''' -----------------------------------------------------------------------------
    ''' <summary>Get Entry Filter(s)</summary>
    ''' <example>Objects
    ''' <list type="bullet">
    ''' <item//> CNSDPBase object containing data to use.
    ''' <item//> CIndicatorBase object to use to create and store the data for this study.
    ''' <item//> 2 Single arrays, one for long entry filter data, one for short entry filter data.
    ''' <item//> True if the indicator is displayed in its own area, false if the indicator is 
    ''' overlayed on the base data.
    '''</list></example>
    ''' <seealso cref="CIndicatorBase"><c>CIndicatorBase</c></seealso>
    ''' <seealso cref="CNSDPBase"><c>CNSDPBase</c></seealso>
    ''' -----------------------------------------------------------------------------
    Public Overrides Function GetEntryFilterData( _
      ByVal oDP As CNSDPBase, _
      ByVal oIndicators As CIndicatorLibBase, _
      ByRef afLongIndicator() As Single, _
      ByRef afShortIndicator() As Single, _
      ByRef bSeperateArrays As Boolean) _
      As Boolean

        Const sSOURCE As String = "GetEntryFilterData()"
        Dim sNativeStackTrace As String = String.Empty

        ' On failure inside the Try, the exception is logged and the function returns False,
        ' leaving the ByRef arrays as they were.
        Try

            Dim afVWAP() As Single
            Dim afStdL3() As Single
            Dim afStdL2() As Single
            Dim afStdL1() As Single
            Dim afStdH1() As Single
            Dim afStdH2() As Single
            Dim afStdH3() As Single

            afVWAP = Nothing
            afStdL3 = Nothing
            afStdL2 = Nothing
            afStdL1 = Nothing
            afStdH1 = Nothing
            afStdH2 = Nothing
            afStdH3 = Nothing

            Dim aanBoundary() As Integer


            ' Runs over all records with the same +1 boundary offset used by Plot. If the
            ' calculation fails, the caller gets False and the output arrays are not set.
            If Not indVWAPBands(oDP, oIndicators, 0, oDP.NumRec, CInt(Me.mafParamValue(0) + 1), _
                CInt(Me.mafParamValue(1)), CInt(Me.mafParamValue(2)), CInt(Me.mafParamValue(3)), Me.mafParamValue(4), oDP.ArrDate, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, oDP.ArrVolume, _
                afStdL3, afStdL2, afStdL1, afVWAP, afStdH1, afStdH2, afStdH3, aanBoundary) Then
                Return False
            End If

            Dim nBands As Integer

            nBands = CInt(Me.mafParamValue(5))

            ' Values 1 to 3 return that band pair: the lower band as the long filter and the upper
            ' band as the short filter, with bSeperateArrays True.
            If nBands = 1 Then
                afLongIndicator = afStdL1
                afShortIndicator = afStdH1
                bSeperateArrays = True
            ElseIf nBands = 2 Then
                afLongIndicator = afStdL2
                afShortIndicator = afStdH2
                bSeperateArrays = True
            ElseIf nBands = 3 Then
                afLongIndicator = afStdL3
                afShortIndicator = afStdH3
                bSeperateArrays = True
            Else
                ' Bands at 0, the default, or any other unhandled value returns the same VWAP
                ' array for both sides, with bSeperateArrays False.
                afLongIndicator = afVWAP
                afShortIndicator = afVWAP
                bSeperateArrays = False
            End If
            Return True

        Catch e As Exception When modOTError.FilterNativeException( _
          System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStackTrace)

            'Log the error.
            Call modOTError.LogError( _
              e, _
              Err.Number, _
              Err.Description, _
              e.StackTrace & _
              mcsNEWLINE & mcsNEWLINE & "NATIVE EXCEPTION INFO/STACK:" & mcsNEWLINE & _
              sNativeStackTrace, False)
        End Try
    End Function

    ''' <summary>
    ''' Fills the six band arrays, afVWAP and anBoundary through ByRef, and returns True on success.
    ''' Only records nStartRec through nStartRec + nNumRec - 1 are computed. The Method value
    ''' chooses the series whose deviation sets the band width. Callers must pass nNumRec as a
    ''' count, not an end index.
    ''' </summary>
    Public Shared Function indVWAPBands(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal nStartRec As Integer, ByVal nNumRec As Integer, ByVal nBoundary As enuPeriodicity, ByVal nBoundaryPeriods As Integer, _
      ByVal nMethod As Integer, ByVal nPeriods As Integer, ByVal fDeviationFactor As Single, ByVal adDate() As Date, ByVal afHigh() As Single, ByVal afLow() As Single, ByVal afClose() As Single, ByVal afVolume() As Single, ByRef afStdL3() As Single, _
      ByRef afStdL2() As Single, ByRef afStdL1() As Single, ByRef afVWAP() As Single, ByRef afStdH1() As Single, ByRef afStdH2() As Single, ByRef afStdH3() As Single, ByRef anBoundary() As Integer) As Boolean

        Const sSOURCE As String = "indVWAP()"
        Dim sNativeStackTrace As String = String.Empty

        Try

            ' The deviation window must be positive and no longer than the last index + 1. For
            ' example, start 0 with 15 records and 20 periods fails. Exit Function returns the
            ' default False, and the outputs stay untouched.
            If (nPeriods > nStartRec + nNumRec Or nPeriods <= 0) Then
                Exit Function
            End If

            ' The close array must reach the last requested record before any indexing happens.
            If (afClose Is Nothing OrElse afClose.Length < nStartRec + nNumRec) Then
                Return False
            End If

            '----- Volume Weighted Average Price
            If Not CVWAPIndicator.indVWAP(oDP, nStartRec, nNumRec, adDate, afHigh, afLow, afClose, afVolume, _
                        nBoundary, nBoundaryPeriods, afVWAP, anBoundary) Then
                Return False
            End If

            '----- Volume Weighted Average Price Distance
            Dim afVWAPDist() As Single
            Dim i As Integer
            ' Sized to the end of the range. Entries before nStartRec remain 0.
            ReDim afVWAPDist(nStartRec + nNumRec - 1)

            For i = nStartRec To nStartRec + nNumRec - 1
                ' Method 2 keeps the signed gap, VWAP minus close. Method 3 uses the close itself.
                ' Method 1, and any other value, uses the absolute gap. Example: VWAP 100, close
                ' 97 gives 3 under methods 2 and 1, and 97 under method 3.
                If nMethod = 2 Then
                    afVWAPDist(i) = afVWAP(i) - afClose(i)
                ElseIf nMethod = 3 Then
                    afVWAPDist(i) = afClose(i)
                Else
                    afVWAPDist(i) = Math.Abs(afVWAP(i) - afClose(i))
                End If
            Next

            Dim afSD() As Single
            Dim x As Integer
            ' Sized to match afVWAP, so every later index x and k lines up with the VWAP array.
            ReDim afSD(afVWAP.Length - 1)

            '----- Calculate Standard Deviation
            If Not oIndicators.indStdDev(nStartRec, nNumRec, afVWAPDist, _
                    nPeriods, afSD) Then
                Return False
            End If

            For x = 0 To afSD.Length - 1
                ' Any entry left at Single.MinValue is zeroed. At those records all six bands
                ' therefore coincide with VWAP instead of sitting at huge offsets.
                If afSD(x) = Single.MinValue Then
                    afSD(x) = 0
                End If
            Next


            ' The band arrays are freshly allocated at VWAP length. Records outside the requested
            ' range stay 0, which is why callers must only read inside the range.
            ReDim afStdL1(afVWAP.Length - 1)
            ReDim afStdL2(afVWAP.Length - 1)
            ReDim afStdL3(afVWAP.Length - 1)
            ReDim afStdH1(afVWAP.Length - 1)
            ReDim afStdH2(afVWAP.Length - 1)
            ReDim afStdH3(afVWAP.Length - 1)

            '----- Find Standard Deviation Channels

            For k As Integer = nStartRec To nStartRec + nNumRec - 1

                ' Each band is VWAP minus (or, for the upper bands, plus) the deviation times its
                ' multiple times the factor. Example: VWAP 100, deviation 2, factor 1 gives 98, 96
                ' and 94 below, and 102, 104 and 106 above.
                afStdL1(k) = afVWAP(k) - (afSD(k) * 1 * fDeviationFactor)
                afStdL2(k) = afVWAP(k) - (afSD(k) * 2 * fDeviationFactor)
                afStdL3(k) = afVWAP(k) - (afSD(k) * 3 * fDeviationFactor)
                afStdH1(k) = afVWAP(k) + (afSD(k) * 1 * fDeviationFactor)
                afStdH2(k) = afVWAP(k) + (afSD(k) * 2 * fDeviationFactor)
                afStdH3(k) = afVWAP(k) + (afSD(k) * 3 * fDeviationFactor)
            Next

            ' True is reached only after every stage has succeeded. An exception the filter
            ' accepts is logged and makes the function return False.
            Return True

        Catch e As Exception When modOTError.FilterNativeException( _
          System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStackTrace)

            'Log the error.
            Call modOTError.LogError( _
              e, _
              Err.Number, _
              Err.Description, _
              e.StackTrace & _
              mcsNEWLINE & mcsNEWLINE & "NATIVE EXCEPTION INFO/STACK:" & mcsNEWLINE & _
              sNativeStackTrace, False)
        End Try

    End Function
End Class
