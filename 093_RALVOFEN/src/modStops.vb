Option Strict Off
Option Explicit On

Imports ZenveLor

Module modStops
    
    ' hardcoded system values for this project ONLY
    Public gofrmPictures As New frmPictures
    
    ' some common color definitions
    Public Const DARKGREY As Integer = &H808080
    Public Const BRIGHTRED As Integer = &H80FF
    Public Const BRIGHTPURPLE As Integer = &HFF60E0
    Public Const GREEN As Integer = &HC000&
    Public Const WHITE As Integer = &HFFFFFF
    
    ''' <summary>
    ''' Draws a zigzag through price peaks (at the bar's High) and troughs (at the bar's Low) taken
    ''' from the data provider's zigzag calculation.
    ''' </summary>
    Sub PlotPriceZigZag(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, _
            ByVal oPlot As CSystemPlotBase, ByVal nTerm As enuTerm, ByVal fParam As Single, _
            ByVal lStartRecord As Integer, ByVal lEndRecord As Integer, ByVal lLineColor As Integer, _
            ByVal nLineStyle As enuLineStyle, ByVal nLineWidth As Short)
        
        ' plots a price zigzag
        ' fParam is the ATR minimum swing length
        ' does not ever step between bars that have existed for a single day
        ' only steps between opposite extrema.
        
        Dim afSwing(0) As Single
        ' The calculation takes its parameters as an array. Here the array holds only the swing
        ' size.
        afSwing(0) = fParam
    
        ' get indexes of buy and sell stops using a GAP parameter
        Dim oOTDP As COTDPBase = oDP
        Dim oCalculations As CCalculationsBase = oOTDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, nTerm, afSwing)
        ' Each entry is the bar index of the latest peak (anBuy, read with High) or trough
        ' (anSell, read with Low) known at that record. The loop below reads both by record
        ' number, so each must hold at least NumRec entries.
        Dim anBuy() As Integer = oCalculations.ArrayIntegerData(0)
        Dim anSell() As Integer = oCalculations.ArrayIntegerData(1)
        
        ' The coordinate arrays get one slot more than the larger upper bound. The real count is
        ' kept in nNumCoordinates from here on.
        Dim nNumCoordinates As Integer = CInt(IIf(UBound(anBuy) > UBound(anSell), UBound(anBuy), UBound(anSell)))
        
        Dim anStepIndex(nNumCoordinates) As Integer
        Dim afStepValue(nNumCoordinates) As Single
        
        ' step up the array
        Dim lRec As Integer
        nNumCoordinates = 0
        Dim nLastBuy As Integer = -1
        Dim nLastSell As Integer = -1
        For lRec = 0 To oDP.NumRec - 1
            ' If a peak and a trough both move on the same bar, the kind that is not the most
            ' recent extreme is added first, so highs and lows keep alternating. Example: last
            ' peak at bar 40, last trough at bar 35, then a new trough at 47 and a new peak at 52
            ' arrive together: the trough at 47 goes in before the peak at 52.
            If anBuy(lRec) > nLastBuy And anSell(lRec) > nLastSell Then
                ' both markers change
                ' check for two new stops in a day
                If nLastBuy > nLastSell Then
                    ' buy stop is current, sell stop must change.
                    nLastSell = anSell(lRec)
                    ' A point is only added once both a peak and a trough index are known (-1
                    ' means none yet), so the first extreme found on its own never becomes a
                    ' point. The line starts at the second extreme.
                    If nLastBuy > -1 And nLastSell > -1 Then
                        anStepIndex(nNumCoordinates) = nLastSell
                        afStepValue(nNumCoordinates) = oDP.Low(nLastSell)
                        nNumCoordinates = nNumCoordinates + 1
                    End If
                    ' then change buy stop
                    nLastBuy = anBuy(lRec)
                    If nLastBuy > -1 And nLastSell > -1 Then
                        anStepIndex(nNumCoordinates) = nLastBuy
                        afStepValue(nNumCoordinates) = oDP.High(nLastBuy)
                        nNumCoordinates = nNumCoordinates + 1
                    End If
                Else
                    ' sell stops before buy stops
                    nLastBuy = anBuy(lRec)
                    If nLastBuy > -1 And nLastSell > -1 Then
                        anStepIndex(nNumCoordinates) = nLastBuy
                        afStepValue(nNumCoordinates) = oDP.High(nLastBuy)
                        nNumCoordinates = nNumCoordinates + 1
                    End If
                    nLastSell = anSell(lRec)
                    If nLastBuy > -1 And nLastSell > -1 Then
                        anStepIndex(nNumCoordinates) = nLastSell
                        afStepValue(nNumCoordinates) = oDP.Low(nLastSell)
                        nNumCoordinates = nNumCoordinates + 1
                    End If
                End If
            Else
                ' only one changed.
                If anBuy(lRec) > nLastBuy Then
                    nLastBuy = anBuy(lRec)
                    If nLastBuy > -1 And nLastSell > -1 Then
                        anStepIndex(nNumCoordinates) = nLastBuy
                        afStepValue(nNumCoordinates) = oDP.High(nLastBuy)
                        nNumCoordinates = nNumCoordinates + 1
                    End If
                ElseIf anSell(lRec) > nLastSell Then
                    nLastSell = anSell(lRec)
                    If nLastBuy > -1 And nLastSell > -1 Then
                        anStepIndex(nNumCoordinates) = nLastSell
                        afStepValue(nNumCoordinates) = oDP.Low(nLastSell)
                        nNumCoordinates = nNumCoordinates + 1
                    End If
                End If
            End If
        Next
        
        ' Only the first nNumCoordinates entries are passed as the point count. Any slots after
        ' them stay zero.
        Call oPlot.PlotPricePolyLine(anStepIndex, afStepValue, nNumCoordinates, lLineColor, nLineStyle, nLineWidth)
        
    End Sub
    
    Sub PlotLine(ByVal nX1 As Integer, ByVal fY1 As Single, ByVal nX2 As Integer, ByVal fY2 As Single, _
            ByVal nStyleIndex As Short, ByRef afX()() As Single, ByRef afY()() As Single, _
            ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByRef nNumLines As Integer)
        
        ' appends a line to an existing multipoly array
        Dim nMaxLines As Integer
        ' Starting from zero lines throws away any earlier afX/afY. Layout is afX(point)(line):
        ' afX(0)/afY(0) hold every line's start point, and afX(1)/afY(1) hold every end point.
        If nNumLines = 0 Then
            ReDim afX(1)
            ReDim afY(1)
            nMaxLines = 0
        Else
            ' Capacity is read from anNumPoints, so all six arrays must grow together and never be
            ' resized separately.
            nMaxLines = anNumPoints.Length
        End If
        
        ' Grows in steps of 16. Example: adding a line when nNumLines = 16 and the capacity is 16
        ' resizes everything to 32.
        If nNumLines + 1 > nMaxLines Then
            nMaxLines = nMaxLines + 16
            ReDim Preserve afX(0)(nMaxLines - 1)
            ReDim Preserve afY(0)(nMaxLines - 1)
            ReDim Preserve afX(1)(nMaxLines - 1)
            ReDim Preserve afY(1)(nMaxLines - 1)
            ReDim Preserve anNumPoints(nMaxLines - 1)
            ReDim Preserve anStyleIndex(nMaxLines - 1)
        End If
        
        ' Bar numbers are stored as Single X values so they match the Y arrays the plot routine
        ' takes.
        afX(0)(nNumLines) = nX1
        afY(0)(nNumLines) = fY1
        afX(1)(nNumLines) = nX2
        afY(1)(nNumLines) = fY2
        anNumPoints(nNumLines) = 2
        anStyleIndex(nNumLines) = nStyleIndex
        nNumLines = nNumLines + 1
        
    End Sub
    
    
    ''' <summary>
    ''' Reads the layout that PlotLine builds, afX(point)(line), with exactly two points per line.
    ''' </summary>
    Public Sub PlotPriceMultiLine(ByVal oPlot As CSystemPlotBase, ByVal nStartRec As Integer, _
        ByVal nEndRec As Integer, ByVal afX()() As Single, ByVal afY()() As Single, _
        ByVal anNumPoints() As Integer, ByVal anStyleIndex() As Short, ByVal nNumLines As Integer, _
        ByVal anLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, ByVal anLineWidth() As Short)
        
        ' this routine shows how to plot a multiline.
        ' The lines arrays have already been built. Nothing more to do except call the routine
        ' that plots the lines. Note that for each line, the X points and Y points are contained in
        ' separate arrays, paired by index number and indexed by the the original bar number of the
        ' base data.
        
        Dim anXPoints(,) As Single
        Dim anYPoints(,) As Single
        Dim lLine As Integer
        Dim anTempNumPoints() As Integer
        
        If nNumLines = 0 Then Exit Sub
        
        ' we only have to create the parameters of the arrays that we want to plot:
        ReDim anXPoints(nNumLines, 1)
        ReDim anYPoints(nNumLines, 1)
        
        For lLine = 0 To nNumLines - 1
            anXPoints(lLine, 0) = afX(0)(lLine)
            anXPoints(lLine, 1) = afX(1)(lLine)
            anYPoints(lLine, 0) = afY(0)(lLine)
            anYPoints(lLine, 1) = afY(1)(lLine)
        Next lLine
        
        ' trim the temp array to exactly the correct parameters.
        ReDim Preserve anTempNumPoints(nNumLines - 1)
        ' These parameters are ByVal, so trimming only replaces the local reference. The caller's
        ' arrays keep their spare capacity.
        ReDim Preserve anNumPoints(nNumLines - 1)
        ReDim Preserve anStyleIndex(nNumLines - 1)
        
        ' now we can call the routine to plot the multiline
        Call oPlot.PlotPriceMultiPolyLine(anXPoints, anYPoints, anTempNumPoints, anNumPoints, anStyleIndex, _
            nNumLines, anLineColor, anLineStyle, anLineWidth)

    End Sub
    
    ''' <summary>
    ''' Uses the layout afX(line)(point), with one inner array per line. This is the reverse of
    ''' PlotLine, so its output belongs with PlotPriceMultiPolyLine, not PlotPriceMultiLine.
    ''' </summary>
    Public Sub PlotPolyLine(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal afValues() As Single, _
        ByVal nStyleIndex As Short, ByRef afX()() As Single, ByRef afY()() As Single, _
        ByRef anNumPoints() As Integer, ByRef anStyleIndex() As Short, ByRef nNumLines As Integer)
        
        ' this routine builds a line based on a singe line of data.
        ' This would also probably work as a PLOT.  Eg. You could plot a horizontal line across
        ' the first bar and the last bar on the dp with whatever lineColor and lineWidth you want.
        
        ' input params are:
        '
        ' nStartRec:    the first bar# in the data range to be included in the line.
        ' nEndRec:      the last bar's# in the data range to be included in the line.
        ' afValues():   the total data array for the line. contains records for the entire file. Different
        '               lines can utilize different sets of data. Each line will have its own afValues() array.
        '               therefore each lines afValues() array can be referenced separately.
        '               Each separate line is a split segment and may have more than one segment depending on
        '               the level of difficulty of your system.
        ' nStyleIndex:  zero-based index number pointing to the specific line style parameters that you want this
        '               line to be plotted as. Final plotting parameters are included in the arrays of linecolor(),
        '               lineStyle() and lineWidth(). The index number will point you to the specific items in each
        '               of these arrays for the live line.
        ' afx():        the total line array. see below
        ' afy():        same as above, but for the value array.
        ' anNumPoints(): should contain the number of points contained in this particular line segment.
        '               if there is only one line to draw, this should have only zero index. If there are 56
        '               different line segments to draw, this array will have 56 different members, each one
        '               containing the number of points in that line's segment.
        
        '   anStyleIndex():  contains the style index#, used by the plotting routine to reference the final
        '               plotting parameters (line color, width and style) of each line.
        ' nNumlines:  usually the previous index# of anNumPoints(). It is the total number of lines.
        '               However, sometimes you might not want to consider an index number in the anNumPoints()
        '               array as being used or needing to be plotted. In these cases, the nNumLines will serve as
        '               the total number of lines in the arrays that you want to be plotted. For example, if you
        '               make an array with 100 lines only because you have added 16 lines each time that was
        '               needed, the array at any given time will contain several additional blank index numbers.
        '               When you are ready to plot these lines, you only want the range of allocated lines, not
        '               all of them. In this case you would have to set nNumLines = lActualNumLines var that contains
        '               the real number of lines.
        
        Dim lIndex As Integer
        Dim nMaxLines As Integer
        Dim nNumPoints As Integer = nEndRec - nStartRec + 1
        ' A range of a single bar, or one where nEndRec comes before nStartRec, adds no line and
        ' leaves nNumLines unchanged.
        If nNumPoints <= 1 Then Exit Sub
        
        ' set the number of lines array to 0 if there is no line or line segment to be plotted
        ' otherwise, set the value of this array for any line that is to be plotted.
        If nNumLines = 0 Then
            nMaxLines = 0
        Else
            nMaxLines = anNumPoints.Length
        End If
        
        ' if we need to, redimension the line arrays.
        If nNumLines + 1 > nMaxLines Then
            ' The outer arrays grow in steps of 8. Each line's own inner arrays are sized
            ' separately below.
            nMaxLines = nMaxLines + 8
            ReDim Preserve afX(nMaxLines - 1)
            ReDim Preserve afY(nMaxLines - 1)
            ReDim Preserve anNumPoints(nMaxLines - 1)
            ReDim Preserve anStyleIndex(nMaxLines - 1)
        End If
        
        ' redim the aFX and AFY arrays static size for the number of points in this line.
        ' these points contain the original bar index RECORD number so that the plot routine
        ' can plot the line according to the bar number
        ReDim Preserve afX(nNumLines)(nNumPoints - 1)
        ReDim Preserve afY(nNumLines)(nNumPoints - 1)
        
        ' Assign the X axis values. each will correspond to the bar index number
        ' and each Y axis point will correspond to the data value at the same bar
        ' index.
        For lIndex = 0 To nNumPoints - 1
            afX(nNumLines)(lIndex) = nStartRec + lIndex
            afY(nNumLines)(lIndex) = afValues(nStartRec + lIndex)
        Next lIndex
        
        ' this function 'pushes' the line onto the array.
        anNumPoints(nNumLines) = CShort(nNumPoints)
        anStyleIndex(nNumLines) = nStyleIndex
        nNumLines = nNumLines + 1
    
    End Sub
    
    ''' <summary>
    ''' Copies the lines built by PlotPolyLine into the rectangular arrays the plot call needs.
    ''' </summary>
    Public Sub PlotPriceMultiPolyLine(ByVal oPlot As CSystemPlotBase, ByVal nStartRec As Integer, _
        ByVal nEndRec As Integer, ByVal afX()() As Single, ByVal afY()() As Single, _
        ByVal anNumPoints() As Integer, ByVal anStyleIndex() As Short, ByVal nNumLines As Integer, _
        ByVal anLineColor() As Integer, ByVal anLineStyle() As enuLineStyle, ByVal anLineWidth() As Short)
        
        ' this routine shows how to plot a multiline.
        ' The lines arrays have already been built. Nothing more to do except call the routine
        ' that plots the lines. Note that for each line, the X points and Y points are contained in
        ' separate arrays, paired by index number and indexed by the the original bar number of the
        ' base data.
        
        Dim anXPoints(,) As Single
        Dim anYPoints(,) As Single
        Dim lLine As Integer
        Dim anTempNumPoints() As Integer
        Dim nBiggest As Integer = -1
        Dim lPoint As Integer
        
        ' From here on nNumLines is above zero, so the loop always replaces the starting -1 in
        ' nBiggest with a real count.
        If nNumLines = 0 Then Exit Sub
        
        ' what is the biggest number of points in the lines array?
        For lLine = 0 To nNumLines - 1
            If anNumPoints(lLine) > nBiggest Then nBiggest = anNumPoints(lLine)
        Next lLine
        
        ' we only have to create the parameters of the arrays that we want to plot:
        ReDim anXPoints(nNumLines, nBiggest)
        ReDim anYPoints(nNumLines, nBiggest)
        
        For lLine = 0 To nNumLines - 1
            For lPoint = 0 To anNumPoints(lLine) - 1
                anXPoints(lLine, lPoint) = afX(lLine)(lPoint)
                anYPoints(lLine, lPoint) = afY(lLine)(lPoint)
            Next lPoint
        Next lLine
        
        ' trim the temp array to exactly the correct parameters.
        ReDim Preserve anTempNumPoints(nNumLines - 1)
        ' As in PlotPriceMultiLine, trimming these ByVal copies leaves the caller's arrays
        ' unchanged.
        ReDim Preserve anNumPoints(nNumLines - 1)
        ReDim Preserve anStyleIndex(nNumLines - 1)
        
        ' now we can call the routine to plot the multiline
        Call oPlot.PlotPriceMultiPolyLine(anXPoints, anYPoints, anTempNumPoints, anNumPoints, anStyleIndex, _
            nNumLines, anLineColor, anLineStyle, anLineWidth)

    End Sub
    
End Module
