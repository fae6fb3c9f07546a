Imports System.Drawing
Imports ZenveLor

Partial Module _modPlot

    ''' <summary>
    ''' Stores a whole named line (Plot, PlotPrice, PlotVolume, PlotHist with an array). The first
    ''' call for a name creates the line; a later call with the same name replaces its values and
    ''' the properties the caller gave. The line runs over the data's valid records.
    ''' </summary>
    Private Sub HandlePlotInstanceNoBar(ByVal oPlottable As CPlottableBase, ByVal sName As String, ByVal afData As Single(), ByVal fLevel As Single, ByVal ColorName As System.Drawing.Color, ByVal nWidth As Short, ByVal nStyle As enuLineStyle, ByVal nProperty As CPlottableBase.GivenProperty, ByVal bScale As Boolean, ByVal nType As enuPlotType, ByVal fMin As Single, ByVal fMax As Single, ByRef atLocal As PlotStruct())
        Dim nIndex As Integer
        Dim nLine As Integer
        Dim lColor As Integer = System.Drawing.ColorTranslator.ToWin32(ColorName)

        If oPlottable Is Nothing Then Exit Sub
        'Mark this plot as plotted
        _Plotted = True

        If Not IsInPlotStructsCollection(sName, atLocal, nIndex) Then
            nIndex = GetNextIndexInStructArray(atLocal)
            ReDim Preserve atLocal(nIndex)
            nLine = GetLineIndex(oPlottable, sName)
        Else
            nLine = atLocal(nIndex).nLineIndex
        End If
        atLocal(nIndex) = New PlotStruct(sName, nType, 0, SymbolData.NumRec - 1, afData, lColor, nStyle, nWidth) With {.nLineIndex = nLine}
        'Take the user's settings of this line for what the script did not give
        If nLine < oPlottable.NumLines Then Call ResetInstanceOfPlotStruct(nProperty, oPlottable, atLocal(nIndex), True)

        If nType = enuPlotType.PlotHist Then atLocal(nIndex).fLevel = fLevel
        'Start and end records of the line, with its placeholders filled in
        Call FixInputData(atLocal(nIndex), nType)
        If bScale Then Call InitMinAndMaxInStruct(fMin, fMax, SymbolData.NumRec, True, atLocal(nIndex))
    End Sub

    ''' <summary>
    ''' Creates the line that _Plot and its kin start at bar nBar: NumRec values, placeholders
    ''' (FLRVALUE) before nBar, running from nBar to the last record as the bar loop fills it.
    ''' False when there are no records.
    ''' </summary>
    Private Function CreatePlotInstanceWithBar(ByVal oPlottable As CPlottableBase, ByVal nBar As Integer, ByVal sName As String, ByVal fData As Single, ByVal lColor As Integer, ByVal nWidth As Short, ByVal nStyle As enuLineStyle, ByVal bColorArray As Boolean, ByVal nProperty As CPlottableBase.GivenProperty, ByVal nType As enuPlotType, ByRef nIndex As Integer, ByRef atLocal As PlotStruct()) As Boolean
        Dim nNumRec As Integer = SymbolData.NumRec
        Dim afValues(nNumRec - 1) As Single

        If nNumRec = 0 OrElse nBar < 0 OrElse nBar >= nNumRec Then Return False
        Call InitSingleArray(afValues, FLRVALUE)
        afValues(nBar) = fData

        nIndex = GetNextIndexInStructArray(atLocal)
        ReDim Preserve atLocal(nIndex)
        If bColorArray Then
            atLocal(nIndex) = New PlotStruct(sName, nType, nBar, nNumRec - 1, afValues, nStyle, nWidth)
            atLocal(nIndex).alLineColor(nBar) = lColor
        Else
            atLocal(nIndex) = New PlotStruct(sName, nType, nBar, nNumRec - 1, afValues, lColor, nStyle, nWidth)
        End If
        atLocal(nIndex).nLineIndex = GetLineIndex(oPlottable, sName)
        If atLocal(nIndex).nLineIndex < oPlottable.NumLines Then Call ResetInstanceOfPlotStruct(If(bColorArray, nBar, -1), nProperty, oPlottable, atLocal(nIndex), True)
        Return True
    End Function

    ''' <summary>
    ''' Adds a trend line given by its two points. Both points must lie within the records, as for
    ''' an update of an existing trend. Its scale arrays take part in the plot's automatic scale.
    ''' </summary>
    Private Function CreateNewTrendStruct(ByVal oPlottable As CPlottableBase, ByVal sName As String, ByVal afX1 As Single, ByVal afY1 As Single, ByVal afX2 As Single, ByVal afY2 As Single, ByVal lColor As Integer, ByVal nWidth As Short, ByVal nStyle As enuLineStyle, ByVal nPlotType As enuPlotType, ByVal nType As CPlottableBase.GivenProperty, ByVal bWithScale As Boolean, ByVal fMin As Single, ByVal fMax As Single, ByRef atPlot As PlotStruct()) As Boolean
        Dim nCount As Integer = SymbolData.NumRec
        Dim nIndex As Integer

        If Not ((afX1 < nCount) AndAlso (afX1 > 0) AndAlso (afX2 > 0) AndAlso (afX2 < nCount)) Then Return False

        nIndex = GetNextIndexInStructArray(atPlot)
        ReDim Preserve atPlot(nIndex)
        atPlot(nIndex) = New PlotStruct(sName, nPlotType, afX1, afY1, afX2, afY2, lColor, nStyle, nWidth)
        atPlot(nIndex).nLineIndex = GetLineIndex(oPlottable, sName)
        'The trend's scale over every record: the bounds given, else its own two values
        If bWithScale Then
            Call InitMinAndMaxInStruct(fMin, fMax, nCount, False, atPlot(nIndex))
        Else
            Call InitMinAndMaxInStruct(Math.Min(afY1, afY2), Math.Max(afY1, afY2), nCount, False, atPlot(nIndex))
        End If
        If atPlot(nIndex).nLineIndex < oPlottable.NumLines Then Call ResetInstanceOfPlotStruct(nType, oPlottable, atPlot(nIndex), True)
        Return True
    End Function

    ''' <summary>
    ''' The plottable's line of that name, else the next line of this plot's count.
    ''' </summary>
    Private Function GetLineIndex(ByVal oPlottable As CPlottableBase, ByVal sName As String) As Integer
        Dim nLine As Integer = FindIndexOfThisLineByName(oPlottable, sName)
        If nLine < 0 Then nLine = CreateNewLine()
        Return nLine
    End Function

End Module
