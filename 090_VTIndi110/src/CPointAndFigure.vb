Imports ZenveLor
Partial Public NotInheritable Class CPointAndFigure
    ' ** --------------------------------------------------------------------------------------
    ' ** What:       Point and Figure indicator
    ' ** --------------------------------------------------------------------------------------
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Point and Figure", "PNF", "Point-and-figure columns of the prices on a box-number scale.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
        InitializeParameters(4, New String() {"Price Type", "Box Size", "Reversal", "Box Multiplier"}, _
                             New enuParamType() {enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypeFloat}, _
                             New Single() {1, 1, 3, 1})
        InitializeDisplaySettings(2, New String() {"X", "O"})
    End Sub

    '*********************************************************************************************************
    '*  Review History
    '*
    '*          Modified    Reason
    '*          20041027    Implement scaling algorithm and BatchProcessing
    '*
    '*********************************************************************************************************

#Region "Constants"
    'Box constants
    Private Const mnHIGH As Integer = 1
    ''' <summary>
    ''' Indexes into CPNFColumn.anBox: 0 is the lowest box of a column and 1 is the highest.
    ''' </summary>
    Private Const mnLOW As Integer = 0

    Private Const mnNUMTICKLINES As Integer = 4
    Private Const mnNUMREGLINES As Integer = 4
    ''' <summary>
    ''' Four tick lines plus four regular lines put the alignment line at index 8. The total is 9.
    ''' </summary>
    Private Const mnALIGNMENTLINE As Integer = mnNUMTICKLINES + mnNUMREGLINES
    Private Const mnNUMLINESTOTAL As Integer = mnNUMTICKLINES + mnNUMREGLINES + 1    'One alignment line

#End Region

    ''' <summary>
    ''' Parameter 0 is the price type and must be 1 to 3. Box size and reversal may go up to three
    ''' times their declared maximum. For example, a maximum of 10 accepts values up to 30.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sTrace As String = String.Empty
        Try
            ' ** --------------------------------------------------------------------------------------
            ' ** Method: ValidParameters
            ' **
            ' ** What:   Performs validation on the indicator parameters.
            ' **
            ' ** Note:   Called from ParametersDialogInfo.
            ' ** --------------------------------------------------------------------------------------
            ' ** Parameters:
            ' **  sErrorDescription: String holding the error description. No error currently returns
            ' **                    String.Empty.
            ' **
            ' ** Returns:
            ' **  Boolean: True for no error; False for errors
            ' ** --------------------------------------------------------------------------------------
            If ParameterValue(0) < 1 Or ParameterValue(0) > 3 Then
                'Incorrect value
                sErrorDescription = "Invalid price type: " & ParameterValue(0).ToString
                ValidParameters = False
                Exit Function
            End If
            ' Or evaluates both sides, so both ParameterMinValue and ParameterMaxValue are always
            ' called.
            If ParameterValue(1) < ParameterMinValue(1) Or _
                    ParameterValue(1) > ParameterMaxValue(1) * 3 Then
                sErrorDescription = "Invalid box size value: " & ParameterValue(1).ToString

                'Incorrect value
                ValidParameters = False
                Exit Function
            End If
            If ParameterValue(2) < ParameterMinValue(2) Or _
                    ParameterValue(2) > ParameterMaxValue(2) * 3 Then
                'Incorrect value
                sErrorDescription = "Invalid reversal value: " & ParameterValue(2).ToString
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

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, _
                                   ByVal oPlot As CSystemPlotExBase, _
                                   ByVal oSignals As CVoteLineBase)
        ' ** --------------------------------------------------------------------------------------
        ' ** Method:    Plot
        ' ** What: This routine is the main plot routine. It calls the PNF calculation to get the
        ' **       PNF information (columns, boxes, etc), it then calls the PlotPNF routine.
        ' **
        '       re: If you're plotting the PNF effective in ranges, spread-wise, you'll want to
        '           compress the long arrays into one during the calculation within the pnf method.
        '
        '           if you're ouputing the actual pnf low-wise, and spread-wise, you'll still
        '           want to mold the PNF calculation results to each price bar... so that the
        '           PNF draw piece can handle a "ratio" of bars-to-columns of more than one.

        ' **
        ' ** --------------------------------------------------------------------------------------
        ' ** Parameters:
        ' **   oDP: CDataProvider object
        ' **   oPlot: CSystemPlotEx object
        ' **   oSignals: CVoteLine object
        ' **
        ' ** Returns: nothing
        ' ** --------------------------------------------------------------------------------------
        'Declare locals.
        Dim sTrace As String = String.Empty
        Dim afParameters() As Single
        Dim tPNFColumns() As CPNFColumn
        Dim tAllBoxes() As CPNFBox
        Dim nNumColumns As Integer
        Dim nNumBoxes As Integer
        Dim anLowHigh()() As Single
        Try
            'Now go get pnf results...
            afParameters = New Single() {ParameterValue(0), ParameterValue(1), ParameterValue(2), -1}
            Dim oCalc As CCalculationsBase = CType(oDP, COTDPBase).GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePointAndFigure, _
                                    enuTerm.enuTermShort, afParameters)
            oCalc.PointAndFigureData(tPNFColumns, nNumColumns, tAllBoxes, nNumBoxes, anLowHigh)
            'Exit Sub if problem (should be trapped in PNF)
            If nNumColumns = Nothing And nNumBoxes = Nothing Then Exit Sub
            'Plot PNF
            PlotPNF(0, oDP.NumRec, oDP, oPlot, 0, 0, _
                    tPNFColumns, nNumColumns, tAllBoxes, nNumBoxes, _
                        anLowHigh, ParameterValue(3))        '261 chg
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)

            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)

        End Try
    End Sub
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sTrace As String = String.Empty
        Try
            ' ** This indicator is simply a plot of the INTUITIVE peaks and valleys. It does not
            ' ** participate in entry analysis
            GetEntryFilterData = False
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)

            modOTError.LogError(ex, Err.Number, Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & _
                    "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)

        End Try
    End Function
    ''' <summary>
    ''' nNumColumns must be non-zero, because integer division by zero throws. An alignment index of
    ''' 0 compares equal to Nothing and selects the unaligned fit.
    ''' </summary>
    Private Shared Sub PNFWidthAndOffset(ByVal nNumColumns As Integer, ByVal nAlignPriceNdx As Integer, ByVal nAlignPNFNdx As Integer, ByVal nNumRec As Integer, ByRef nPNFColWidth As Integer, ByRef nPNFOffset As Integer)
        ' Method:  PNFWidthAndOffset
        ' What:    Sets the column width (number of price bars for each column) and
        '          the offset (number of price bars before the first column begins).
        ' Declaration:
        '     Private Shared Sub PNFWidthAndOffset(ByVal nNumColumns As Integer, _
        '         ByVal nAlignPriceNdx As Integer, ByVal nAlignPNFNdx As Integer, _
        '         ByVal nNumRec As Integer, _
        '         ByRef nPNFColWidth As Integer, ByRef nPNFOffset As Integer)
        ' Parameters:
        '     nNumColumns - Number of PNF columns
        '     nAlignPriceNdx - Index of price bar to align to
        '     nAlignPNFNdx - Index of PNF column to align to
        '     nNumRec - Number of price records in data provider
        '     nPNFColWidth - Returns the width for each PNF column.
        '     nPNFOffset - Returns the price bars before the first column.
        Dim dAlignRatio As Double    ' ** Alignment ratio for selecting best scale.
        Dim dAlignColRatio As Double    ' ** Alignment ratio of columns.
        Dim dAlignColWidth As Double
        Dim dRoundoff As Double    ' ** Roundoff to align latest price bar.
        Dim nRightCols As Integer    ' ** Number of columns to the right of Alignment column.
        '
        If nAlignPriceNdx = Nothing Or nAlignPNFNdx = Nothing Then
            ' ** No (un-)alignment; just set width (columns per bar) to best fit
            nPNFColWidth = (nNumRec - 1) \ nNumColumns
            ' The last column ends at bar nNumColumns * width - 1, and that bar must stay below
            ' nNumRec.
            If (nNumColumns - 1) * nPNFColWidth + nPNFColWidth - 1 >= nNumRec Then
                ' ** Just in case of round-down errors and we have too few columns.
                nPNFColWidth -= 1
            End If
            nPNFOffset = nNumRec - ((nNumColumns - 1) * nPNFColWidth + nPNFColWidth)
        Else
            ' ** Complicated alignment.
            ' ** First, get the optimal width and the associated height of columns.
            dAlignRatio = nAlignPriceNdx / CInt(IIf(nAlignPNFNdx = Nothing, 1, nAlignPNFNdx))
            nRightCols = nNumColumns - nAlignPNFNdx
            ' ** See if we can make it with selected values.
            dAlignColRatio = (nNumRec - 1 - nAlignPriceNdx) / CInt(IIf(nRightCols = Nothing, 1, nRightCols))
            If dAlignRatio < dAlignColRatio Then
                ' Example: 100 bars, 12 columns, aligning bar 40 to column 5. The left ratio is 8
                ' and the right ratio is 59 / 7 = 8.4, so the width is 8. The roundoff is then 4
                ' and the offset 0, which starts column 5 at bar 40.
                nPNFColWidth = Math.Floor(dAlignRatio)
            Else
                nPNFColWidth = Math.Floor(dAlignColRatio)
            End If
            If nPNFColWidth < 1 Then nPNFColWidth = 1

            ' ** Next, get the roundoff necessary to make the latest price bar
            ' ** lie under the latest PNF column.
            dRoundoff = nNumRec - (nPNFColWidth * nNumColumns)
            dAlignColWidth = nAlignPNFNdx * nPNFColWidth + dRoundoff - nAlignPriceNdx
            ' A negative value is clamped to 0, since Nothing assigned to a Double is 0. The
            ' offset then equals the full roundoff.
            If dAlignColWidth < 0 Then dAlignColWidth = Nothing
            nPNFOffset = dRoundoff - dAlignColWidth
        End If
    End Sub
    ''' <summary>
    ''' Builds the custom scale. There is one label every 10 boxes, and each bar gets the box range
    ''' of the column drawn over it.
    ''' </summary>
    Private Shared Sub PlotPNFScale(ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
            ByVal oPlot As CSystemPlotBase, _
            ByVal atColumns() As CPNFColumn, ByVal nNumColumns As Integer, _
            ByVal anMinMaxBox() As Integer, _
            ByRef afMin() As Single, ByRef afMax() As Single, _
            ByVal nPNFColWidth As Integer, ByVal nPNFOffset As Integer, _
            ByVal bRSDP As Boolean, _
            ByVal fBoxMultiplier As Single)
        ' ** Draw PNF Scale
        Dim afPrice() As Single
        Dim sTicks() As String
        Dim nMaxBoxScaleNdx As Integer    ' ** Number of Boxes to fill entire left channel
        Dim nBoxScaleNdx As Integer    ' ** Index of Box scale number array
        Dim nStartCol As Integer
        Dim nBarNdx As Integer    ' ** BAR index to equal final BAR of RSDP
        Dim nColNdx As Integer    ' ** COLUMN Array index
        Dim nPNFNdx As Integer    ' ** PNF BAR index within each COLUMN
        Dim tColumn As CPNFColumn
        '
        If oPlot Is Nothing Then Exit Sub
        ' ** =========================================================
        ' ** Set-up vertical scale labels
        ' ** =========================================================
        nMaxBoxScaleNdx = anMinMaxBox(1) \ 10
        afPrice = New Single(nMaxBoxScaleNdx) {}
        sTicks = New String(nMaxBoxScaleNdx) {}
        For nBoxScaleNdx = 0 To nMaxBoxScaleNdx Step 1
            afPrice(nBoxScaleNdx) = nBoxScaleNdx * 10
            sTicks(nBoxScaleNdx) = CCalc_PointAndFigure.GetBoxByNumber(fBoxMultiplier, nBoxScaleNdx * 10)
        Next nBoxScaleNdx

        ' ** =========================================================
        ' ** Set-up horizontal scale data
        ' ** =========================================================
        ReDim afMax(nStartRec + nNumRec - 1), afMin(nStartRec + nNumRec - 1)

        'First turn of the [tick marks/tick values/horizontal scale]
        For nColNdx = 0 To nNumColumns - 1
            tColumn = atColumns(nColNdx)
            nStartCol = nPNFOffset + nColNdx * nPNFColWidth
            For nPNFNdx = 0 To nPNFColWidth - 1 Step 1
                ' The upper bound is one above the top box so that the top box lies inside the
                ' range.
                afMax(nStartCol + nPNFNdx) = tColumn.anBox(mnHIGH) + 1
                afMin(nStartCol + nPNFNdx) = tColumn.anBox(mnLOW)
            Next
            tColumn = Nothing
        Next nColNdx

        'Turn on the data before the first column (to keep the TickValues from coming back as '0'
        For nBarNdx = 0 To nPNFOffset - 1 Step 1
            ' Bars before the first column borrow its range. Otherwise their tick values would
            ' come back as zero.
            afMax(nBarNdx) = atColumns(0).anBox(mnHIGH) + 1
            afMin(nBarNdx) = atColumns(0).anBox(mnLOW)
        Next

        'Turn on the data after the last column (to keep the 'tickvalues' from coming back as '0')
        For nBarNdx = nPNFOffset + nNumColumns * nPNFColWidth To UBound(afMax)
            afMax(nBarNdx) = atColumns(nNumColumns - 1).anBox(mnHIGH) + 1
            afMin(nBarNdx) = atColumns(nNumColumns - 1).anBox(mnLOW)
        Next

        'Turn on the last bar of the data.
        If bRSDP Then
            ' Lifts the last bar's upper bound to two above the highest box, stretching the scale
            ' past the tallest column.
            afMax(nStartRec + nNumRec - 1) = anMinMaxBox(1) + 2
        End If
        ' The label count matches the length of afPrice and sTicks.
        oPlot.PlotFullScaleCustom(CShort(nMaxBoxScaleNdx + 1), _
                        afPrice, sTicks, afMin, afMax, False, oPlot.Palette(enuPCDPalette.enuPalGridlines))

    End Sub
    Private Shared Function Min(ByVal f1 As Single, ByVal f2 As Single, ByVal f3 As Single) As Single
        Min = System.Math.Min(System.Math.Min(f1, f2), f3)
    End Function

End Class
