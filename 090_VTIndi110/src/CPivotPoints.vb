Imports ZenveLor

''' <summary>
''' Draws a zigzag through alternating peaks and valleys from the data provider's pivot point
''' calculation. It does not take part in entry filtering.
''' </summary>
Public NotInheritable Class CPivotPoints
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Pivot Points", "PIVOTS", "A zigzag through the peaks and valleys of the pivot point calculation.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {7})
        InitializeDisplaySettings(1, New String() {"Pivots"})
    End Sub

#Region "DEFECT TRACKING"
    '***********************************************************
    '           Defect #      Date      Notes
    '***********************************************************
    '            096-026    08/20/03    Mnemonics need to be consistant across entry eval and normal plots (plotting fails in vote line)
    '***********************************************************
#End Region

    ''' <summary>
    ''' Nothing is drawn when GetPivotPoints finds no points. The line is one polyline in bar order,
    ''' using style slot 0.
    ''' </summary>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, _
                         ByVal oPlot As CSystemPlotExBase, _
                         ByVal oSignals As CVoteLineBase)
        ' ** --------------------------------------------------------------------------------------
        ' ** Method:    Plot
        ' ** What: This routine gets the data to plot and calls the plot routine.
        ' ** --------------------------------------------------------------------------------------
        ' ** Perameters
        '       oDP - (In) Data Provider
        '       oIndicators - (In) Indicator Library
        '       oPlot - (In) plot system to plot to
        'Declare locals.
        Dim sTrace As String = String.Empty
        Dim afY() As Single         ' ** Array param that holds the result of a calculation 
        Dim anX() As Integer       ' ** Array param that holds the result of a calculation 
        Dim nNumPoints As Integer
        Try
            'Go get the pivot point data.
            If Not GetPivotPoints(oDP, anX, afY, nNumPoints) Then Exit Sub
            'Plot the pivot points.
            oPlot.PlotPricePolyLine(anX, afY, CShort(nNumPoints), _
                                manLineColor(0), manLineStyle(0), _
                                manLineWidth(0))
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)

            ' Reached only when FilterNativeException accepts the exception. Any other exception
            ' is not caught here and goes on to the caller.
            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)

        End Try
    End Sub


    ''' <summary>
    ''' Only parameter 0 is checked, and it must be greater than zero. An exception caught below
    ''' leaves the result at its default of False.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        ' ** --------------------------------------------------------------------------------------
        ' ** Method: ValidParameters
        ' ** What:   Perameter validation routine
        ' ** Declaration:
        ' **     Public Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        ' ** --------------------------------------------------------------------------------------
        ' ** Perameters
        '       sErrorDescription - (Out) Error message to tell user of wrong perameter value
        ' ** Returns
        '       True - Perameters are valid
        '       False - Perameters are not valid
        Dim sTrace As String = String.Empty
        Try
            'Validate Threshold value
            If mafParamValue(0) <= 0 Then
                sErrorDescription = "Invalid periods value: " & mafParamValue(0)
                ValidParameters = False
                Exit Function
            End If
            ValidParameters = True
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)

            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)

        End Try
    End Function

    ''' <summary>
    ''' Always False, so this indicator never feeds entry filtering.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sTrace As String = String.Empty
        Try
            ' ** This indicator is simply a plot of the peaks and valleys. It does not
            ' ** participate in entry analysis
            GetEntryFilterData = False
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)

            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)

        End Try
    End Function

    
    'This function "gets the data".  It will calculate the pivot points if necessary.
    Private Function GetPivotPoints(ByVal oDP As COTDPBase, ByRef anX() As Integer, ByRef afY() As Single, ByRef nNumPoints As Integer) As Boolean
        ' ** --------------------------------------------------------------------------------------
        ' ** Method:    GetPivotPoints()
        ' ** What: This routine validates the data is available and calls the calculation method
        ' **       of the Data Provider to calculate the pivot points.  This returns the X (time)
        ' **       axis array and the Y (price) axis array.  The Y axis array contains the price
        ' **       and the X axis array contains the bar number of the associated price.
        ' ** --------------------------------------------------------------------------------------
        ' ** Parameters:
        ' **       oDP - (In) Data Provider
        ' **       anX - (Out) Bar number array
        ' **       afY - (Out) Price axis array
        ' **       nNumPoints - (Out) Number of points returned in the arrays.
        ' ** Returns:
        ' **       True - Solution found and matches were returned.
        ' **       False - Solution not found.  No matches were returned.
        Dim nNumPeaks As Integer    ' ** Number of peaks found in calculation
        Dim nNumValleys As Integer    ' ** Number of valleys found in calculation
        Dim anPeaks() As Integer    ' ** Peak (bar numbers) array from calculation
        Dim anValleys() As Integer    ' ** Valley (bar numbers) array from calculation
        Dim oCalc As CCalculationsBase
        'Get the calculation values.
        oCalc = oDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, _
                enuTerm.enuTermShort, New Single() {ParameterValue(0)})
        'Get the peaks and valleys data from the calculation
        anPeaks = oCalc.ArrayIntegerData(0)
        nNumPeaks = oCalc.ArrayNumRec(0)
        anValleys = oCalc.ArrayIntegerData(1)
        nNumValleys = oCalc.ArrayNumRec(1)
        'Make sure there is data to plot.
        If nNumPeaks = 0 And nNumValleys = 0 Then Return False
        'Scale the pivot points
        ScalePivotPoints(oDP, anPeaks, anValleys, nNumValleys, anX, afY, nNumPoints)
        ' The calculation can return pivots and still yield no points once scaling drops the ones
        ' that do not alternate.
        Return nNumPoints > 0

    End Function


    ''' <summary>
    ''' Walks the peak and valley arrays from their last entry back toward the first. At each step
    ''' it emits whichever pivot has the later bar, so the output alternates peak, valley, peak. The
    ''' arrays hold runs of repeated bar numbers, and a negative bar number means no pivot. Every
    ''' skip loop stops only on an entry that differs from the current one, with no bounds check.
    ''' The earliest entries must therefore differ from the pivots before them, such as being
    ''' negative, or the index passes zero. Points are collected latest-first and reversed at the
    ''' end.
    ''' </summary>
    Private Shared Sub ScalePivotPoints(ByVal oDP As CNSDPBase, ByRef anPeaks() As Integer, ByRef anValleys() As Integer, ByVal nNumZZ As Integer, ByRef anX() As Integer, ByRef afY() As Single, ByRef nNumPoints As Long)
        Dim bPeak As Boolean    ' True if last point was a peak.
        Dim fPeak As Single        ' ** Last peak value
        Dim fValley As Single        ' ** Last valley value
        Dim nZZNdx As Integer    ' ** Input array index.
        Dim nPeakNdx As Integer    ' ** Peak index in anPeaks.
        Dim nValleyNdx As Integer    ' ** Valley index in anValleys.
        Dim nOutNdx As Integer    ' ** Bar index written to anX.
        'Declare local variables
        Dim nPeak As Integer
        Dim nValley As Integer

        ' Cleared before the early exit so the caller sees zero points when nNumZZ is zero.
        nNumPoints = 0
        If nNumZZ = 0 Then Exit Sub

        ' ** =========================================================
        ' ** Dimension local arrays.
        ' ** =========================================================
        ReDim anX(nNumZZ - 1), afY(nNumZZ - 1)
        '
        'Start at end of array.
        nPeakNdx = nNumZZ - 1       ' ** Start with last index in anPeaks.
        nValleyNdx = nNumZZ - 1       ' ** Start with last index in anValleys.
        nPeak = anPeaks(nPeakNdx)
        nValley = anValleys(nValleyNdx)
        ' A negative bar number on both sides means there are no pivots. The first point is seeded
        ' only when at least one side has data.
        If nPeak >= 0 Or nValley >= 0 Then
            ' ** If either is > -1 (has data)
            If nPeak > nValley Then
                ' ** Start the first inserted segment with the peak segment
                fPeak = oDP.High(nPeak)
                ' Gives the opposite bound a value before any real valley is read. For example, a
                ' first peak high of 50 seeds fValley at 49, so a following peak is kept only if
                ' its high is above 49.
                fValley = fPeak - 1
                nOutNdx = nPeak
                anX(nNumPoints) = nOutNdx
                afY(nNumPoints) = fPeak
                nNumPoints += 1
                Do : nPeakNdx -= 1
                Loop While nPeak = anPeaks(nPeakNdx)
                nPeak = anPeaks(nPeakNdx) ' ** Previous Peak
                bPeak = True                ' ** New fPeak at bar
            Else
                ' ** Start the first inserted segment with the valley segment
                fValley = oDP.Low(nValley)
                ' Mirror of the peak seed. A first valley low of 20 seeds fPeak at 21.
                fPeak = fValley + 1
                nOutNdx = nValley
                anX(nNumPoints) = nOutNdx
                afY(nNumPoints) = fValley
                nNumPoints += 1
                Do : nValleyNdx -= 1
                Loop While nValley = anValleys(nValleyNdx)
                nValley = anValleys(nValleyNdx) ' ** Previous Valley
                bPeak = False                ' ** New fValley at nValley
            End If
        End If
        'Loop through peaks and add to the collection
        Do While nPeak >= 0 Or nValley >= 0
            ' When one bar is both a peak and a valley, the side opposite the last point wins, so
            ' the zigzag still alternates.
            If nPeak > nValley Or (nPeak = nValley And Not bPeak) Then
                fPeak = oDP.High(nPeak)
                nOutNdx = nPeak
                bPeak = True
                ' The peak is written only when it is above the last valley. fPeak is updated
                ' either way, so a skipped peak still bounds the next valley.
                If fPeak > fValley Then
                    'Add item to collection
                    anX(nNumPoints) = nOutNdx
                    afY(nNumPoints) = fPeak
                    nNumPoints += 1
                End If
                ' ** Go to the next Peak segment
                Do : nPeakNdx -= 1
                Loop While nPeak = anPeaks(nPeakNdx)
                nPeak = anPeaks(nPeakNdx)    ' ** Previous Peak
            Else
                fValley = oDP.Low(nValley)
                nOutNdx = nValley
                bPeak = False
                ' The valley is written only when it is below the last peak. fValley is updated
                ' even when the point is skipped.
                If fValley < fPeak Then
                    'Add item to collection
                    anX(nNumPoints) = nOutNdx
                    afY(nNumPoints) = fValley
                    nNumPoints += 1
                End If
                ' ** Go to the next Valley segment
                Do : nValleyNdx -= 1
                Loop While nValley = anValleys(nValleyNdx)
                nValley = anValleys(nValleyNdx)    ' ** Previous Valley
            End If
        Loop

        ' ** =========================================================
        ' ** If data exists, resize the arrays and reverse them.
        ' ** =========================================================
        If nNumPoints > 0 Then
            ' Trims the arrays to the points actually written. The reversal then puts anX in
            ' rising bar order for plotting.
            ReDim Preserve anX(nNumPoints - 1), afY(nNumPoints - 1)
            System.Array.Reverse(anX) ' ** Turn around the time array 
            System.Array.Reverse(afY) ' ** Turn around the data (price) array
        Else
            ' ** There's no data, so erase the arrays.
            anX = Nothing
            afY = Nothing
        End If

    End Sub
End Class
