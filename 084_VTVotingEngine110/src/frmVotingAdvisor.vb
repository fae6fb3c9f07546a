''' <summary>
''' Builds a fixed-size dialog that shows one advisor's text and values, an optional long or short
''' rating, the exit order's trade plan as a table, and the active stops of one chosen order. The
''' constructor lays the form out from top to bottom. It wraps the two text labels with
''' AdjustLabelHeight, then passes a running vertical position into SetTradePlanInfo and then
''' SetStopInfo. Each of those adds rows of new labels below the previous section and returns the
''' bottom edge it reached. The new labels copy their font from lblAdvisor and their column position
''' and size from the designer's header labels. The form height is then taken from the lower of that
''' bottom edge and the bottom of the rating panel.
''' </summary>
Friend Class frmVotingAdvisor
    Inherits ZenveLor.frmBase
    'frmBase is a Form which has specific translation code other wise Dim as Inherits System.Windows.Forms.Form

    Public Sub New(ByVal sCaption As String, ByVal sAdvisor As String, ByVal sAdvisorValues As String, ByVal enuType As Short, ByVal nRating As Short, ByVal oEntryOrder As ZenveLor.COrderStrategy, ByVal oExitOrder As ZenveLor.COrderStrategy, ByVal oDP As ZenveLor.CNSDPBase, ByVal sCurrency As String)
        MyBase.New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        Dim nTop, nFormHeight, nAdvisorHeight As Integer

        Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")

        nTop = 0
        Me.Text = sCaption
        lblAdvisor.Text = sAdvisor
        lblAdvisorValues.Text = sAdvisorValues
        ' Both rating labels get the same text; enuType below decides which one, if either, is
        ' visible.
        lblLong.Text = CStr(nRating)
        lblShort.Text = CStr(nRating)
        Call AdjustLabelHeight(lblAdvisor.Width, lblAdvisor)
        Call AdjustLabelHeight(lblAdvisorValues.Width, lblAdvisorValues)
        ' When the wrapped values text is shorter than the picture plus 30, it sits beside the
        ' picture, so it is narrowed by the picture width and wrapped again. For example, with a
        ' 64 high picture and a 40 high label, 40 < 94, so the label is narrowed.
        If lblAdvisorValues.Height < (picAdvisor.Height + 30) Then
            lblAdvisorValues.Width = lblAdvisorValues.Width - picAdvisor.Width
            Call AdjustLabelHeight(lblAdvisorValues.Width, lblAdvisorValues)
        End If

        ' The panel grows by one rating label only for a long or short signal; any other type
        ' hides both labels and leaves the panel as tall as the picture.
        If enuType = enuSignals.enuSignalsLong Then
            lblLong.Visible = True
            lblShort.Visible = False
            pnlAdvisor.Height = picAdvisor.Height + lblLong.Height
        ElseIf enuType = enuSignals.enuSignalsShort Then
            lblLong.Visible = False
            lblShort.Visible = True
            pnlAdvisor.Height = picAdvisor.Height + lblShort.Height
        Else
            lblLong.Visible = False
            lblShort.Visible = False
            pnlAdvisor.Height = picAdvisor.Height
        End If

        ' The trade plan comes only from the exit order. Without one, the whole trade-plan section
        ' is hidden and the stop section starts directly under the values label.
        If (Not oExitOrder Is Nothing) Then
            nAdvisorHeight = SetTradePlanInfo(oExitOrder.aoOrderTradePlan, oDP, sCurrency, lblAdvisorValues.Top + lblAdvisorValues.Height)
        Else
            nAdvisorHeight = lblAdvisorValues.Top + lblAdvisorValues.Height
            lblTradePlanInfo.Visible = False
            lblStep.Visible = False
            lblCondition.Visible = False
            lblSecurity.Visible = False
            lblDate.Visible = False
            lblTradeSize.Visible = False
            lblPrice.Visible = False
            lblNet.Visible = False
        End If

        ' SetStopInfo continues from the trade-plan bottom and returns the bottom of all content.
        nFormHeight = SetStopInfo(oEntryOrder, oExitOrder, sCurrency, nAdvisorHeight)

        ' The form fits whichever is lower, the content bottom or the panel bottom, plus the OK
        ' button, the caption height of a fixed dialog border and a 10 pixel margin.
        If nFormHeight > pnlAdvisor.Top + pnlAdvisor.Height Then
            Me.Height = nFormHeight + cmdOK.Height + VelnoMex.modAppUtils.GetCaptionHeight(System.Windows.Forms.FormBorderStyle.FixedDialog) + 10
        Else
            Me.Height = pnlAdvisor.Top + pnlAdvisor.Height + cmdOK.Height + VelnoMex.modAppUtils.GetCaptionHeight(System.Windows.Forms.FormBorderStyle.FixedDialog) + 10
        End If

    End Sub
    Protected Overrides Sub TranslateForm()
        ' The ampersand in the text passed to TL marks the button's access key.
        cmdOK.Text = ZenveLor.modLocalize.TL("&OK")
    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click
        Dim sAddInfo As String = String.Empty
        Try
            ' An exception here is caught only when FilterNativeException accepts it. The filter
            ' runs before the Catch block and fills sAddInfo, which is appended to the logged
            ' stack trace; exceptions the filter rejects pass on to the caller.
            Me.Close()
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sAddInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sAddInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one table row per trade-plan entry below nHeight and returns the bottom of the last
    ''' label added. A Nothing plan hides the section and returns nHeight unchanged.
    ''' </summary>
    Private Function SetTradePlanInfo(ByVal aoOrderTradePlan() As ZenveLor.COrderTradePlan, ByVal oDP As ZenveLor.COTDPBase, ByVal sCurrency As String, ByVal nHeight As Integer) As Integer
        Dim i, nQuantitySegmentHeight, nLegID, nStep, nRec As Integer
        Dim oLabel As System.Windows.Forms.Label = Nothing
        Dim nNETCashFlow As Single
        Dim fQuantities()() As Single
        Dim sDate, sQuantity As String
        If aoOrderTradePlan Is Nothing Then
            lblTradePlanInfo.Visible = False
            lblStep.Visible = False
            lblSecurity.Visible = False
            lblCondition.Visible = False
            lblDate.Visible = False
            lblTradeSize.Visible = False
            lblPrice.Visible = False
            lblNet.Visible = False
            Return nHeight
        End If

        ' The gap before the header is one column-header height. Inside the loop, this variable
        ' later holds the tallest wrapped cell of the previous row.
        nQuantitySegmentHeight = lblStep.Height
        nHeight = nHeight + nQuantitySegmentHeight

        lblTradePlanInfo.Top = nHeight
        nHeight = nHeight + lblTradePlanInfo.Height
        lblStep.Top = nHeight
        lblCondition.Top = nHeight
        lblSecurity.Top = nHeight
        lblDate.Top = nHeight
        lblTradeSize.Top = nHeight
        lblPrice.Top = nHeight
        lblNet.Top = nHeight

        ' Fills fQuantities, indexed by step and then by leg; its sign per step and leg picks the
        ' wording of each row's trade size below.
        VTReportingEngine110.COrders.GetClosableQuantityForEachLegPerStep(aoOrderTradePlan, fQuantities)

        For i = 0 To aoOrderTradePlan.Length - 1
            nLegID = aoOrderTradePlan(i).nLegID
            nStep = aoOrderTradePlan(i).nStep

            ' Each row starts below the previous one by that row's tallest wrapped cell; the first
            ' row starts one header height below the headers.
            nHeight = nHeight + nQuantitySegmentHeight
            ' The row date comes from the bar found by the entry's TBO, and intraday periodicities
            ' add the time.
            nRec = oDP.FindRecordByTBO(aoOrderTradePlan(i).nTBO)
            If VelnoMex.CPeriod.IsIntradayPeriodicity(oDP.Period.BasePeriodicity) Then
                sDate = Format(oDP.Date(nRec), "Short Date") & " " & Format(oDP.Date(nRec), "Short Time")
            Else
                sDate = Format(oDP.Date(nRec), "Short Date")
            End If
            ' The net column is a running total, so buys (positive quantity) subtract and sells
            ' add; pair-trader data also multiplies by the price factor. Example: buy 0.5 at 20
            ' gives -10, then sell 0.5 at 22 adds 11, so the rows show -10 and then 1.
            If oDP.IsPairTrader = True Then
                nNETCashFlow = nNETCashFlow + (-1 * aoOrderTradePlan(i).fQuantity * aoOrderTradePlan(i).fPrice * aoOrderTradePlan(i).dPriceFactor)
            Else
                nNETCashFlow = nNETCashFlow + (-1 * aoOrderTradePlan(i).fQuantity * aoOrderTradePlan(i).fPrice)

            End If
            ' A positive quantity reads Buy when the step's closable quantity for that leg is
            ' positive, otherwise Cover. A negative quantity reads Short when it is negative,
            ' otherwise Sell. The size is shown as a percentage rounded to 2 decimals, so -0.25 is
            ' passed to TL as 25.
            If aoOrderTradePlan(i).fQuantity > 0 Then
                If fQuantities(nStep)(nLegID) > 0 Then
                    sQuantity = ZenveLor.modLocalize.TL("Buy %1%", Math.Round(System.Math.Abs(aoOrderTradePlan(i).fQuantity) * 100, 2))
                Else
                    sQuantity = ZenveLor.modLocalize.TL("Cover %1%", Math.Round(System.Math.Abs(aoOrderTradePlan(i).fQuantity) * 100, 2))
                End If
            Else
                If fQuantities(nStep)(nLegID) < 0 Then
                    sQuantity = ZenveLor.modLocalize.TL("Short %1%", Math.Round(System.Math.Abs(aoOrderTradePlan(i).fQuantity) * 100, 2))
                Else
                    sQuantity = ZenveLor.modLocalize.TL("Sell %1%", Math.Round(System.Math.Abs(aoOrderTradePlan(i).fQuantity) * 100, 2))
                End If
            End If

            'Print Tradeplan Step
            oLabel = New System.Windows.Forms.Label
            oLabel.Font = lblAdvisor.Font
            oLabel.Left = lblStep.Left
            oLabel.Top = nHeight
            oLabel.Size = lblStep.Size
            ' Steps are stored zero-based but shown one-based.
            oLabel.Text = (nStep + 1).ToString
            Me.Controls.Add(oLabel)

            'Print Tradeplan Condition
            oLabel = New System.Windows.Forms.Label
            oLabel.Font = lblAdvisor.Font
            oLabel.Left = lblCondition.Left
            oLabel.Top = nHeight
            oLabel.Size = lblCondition.Size
            oLabel.Text = aoOrderTradePlan(i).sCondition
            ' The height is multiplied by one plus the integer quotient of preferred width over
            ' cell width. For example, 250 px of text in a 100 px cell gives 1 + 2 = 3 times the
            ' header height. Only the condition, symbol and date cells are grown this way.
            oLabel.Height = oLabel.Height * (1 + (oLabel.PreferredWidth) \ oLabel.Width)
            Me.Controls.Add(oLabel)

            ' The row height is reset from the condition cell, then raised by the symbol and date
            ' cells when they are taller.
            nQuantitySegmentHeight = oLabel.Height

            'Print Tradeplan Symbol
            oLabel = New System.Windows.Forms.Label
            oLabel.Font = lblAdvisor.Font
            oLabel.Left = lblSecurity.Left
            oLabel.Top = nHeight
            oLabel.Size = lblSecurity.Size
            ' Entries on a symbol other than the main one show the short option-contract
            ' description of their trade-on symbol.
            If aoOrderTradePlan(i).bMainSymbol Then
                oLabel.Text = aoOrderTradePlan(i).sSymbol
            Else
                oLabel.Text = VelnoMex.modOptionsUtils.OptionContractDescriptionShort(aoOrderTradePlan(i).oTradeOnSymbolX.sSymbol, False, False)
            End If
            oLabel.Height = oLabel.Height * (1 + (oLabel.PreferredWidth) \ oLabel.Width)
            Me.Controls.Add(oLabel)
            If oLabel.Height > nQuantitySegmentHeight Then
                nQuantitySegmentHeight = oLabel.Height
            End If

            'Print Tradeplan Date
            oLabel = New System.Windows.Forms.Label
            oLabel.Font = lblAdvisor.Font
            oLabel.Left = lblDate.Left
            oLabel.Top = nHeight
            oLabel.Size = lblDate.Size
            oLabel.Text = sDate
            oLabel.Height = oLabel.Height * (1 + (oLabel.PreferredWidth) \ oLabel.Width)
            Me.Controls.Add(oLabel)
            If oLabel.Height > nQuantitySegmentHeight Then
                nQuantitySegmentHeight = oLabel.Height
            End If

            'Print Tradeplan Trade Size
            oLabel = New System.Windows.Forms.Label
            oLabel.Font = lblAdvisor.Font
            oLabel.Left = lblTradeSize.Left
            oLabel.Top = nHeight
            oLabel.Size = lblTradeSize.Size
            oLabel.Text = sQuantity
            Me.Controls.Add(oLabel)

            'Print Tradeplan Price
            oLabel = New System.Windows.Forms.Label
            oLabel.Font = lblAdvisor.Font
            oLabel.Left = lblPrice.Left
            oLabel.Top = nHeight
            oLabel.Size = lblPrice.Size
            ' Currency symbols show 5 decimals and other types 2. The net cell uses the current
            ' entry's symbol type even though its total spans earlier entries.
            If aoOrderTradePlan(i).nSymbolType = ZenveLor.enuSymbolType.enuCurrency Then
                oLabel.Text = sCurrency & Math.Round(aoOrderTradePlan(i).fPrice, 5).ToString
            Else
                oLabel.Text = sCurrency & Math.Round(aoOrderTradePlan(i).fPrice, 2).ToString
            End If
            Me.Controls.Add(oLabel)

            'Print Net Cash Flow
            oLabel = New System.Windows.Forms.Label
            oLabel.Font = lblAdvisor.Font
            oLabel.Left = lblNet.Left
            oLabel.Top = nHeight
            oLabel.Size = lblNet.Size
            If aoOrderTradePlan(i).nSymbolType = ZenveLor.enuSymbolType.enuCurrency Then
                oLabel.Text = sCurrency & Math.Round(nNETCashFlow, 5).ToString
            Else
                oLabel.Text = sCurrency & Math.Round(nNETCashFlow, 2).ToString
            End If
            Me.Controls.Add(oLabel)
        Next i
        ' oLabel stays Nothing only when the plan array is empty, and a fixed 100 is then
        ' returned. Otherwise the result is the bottom of the net cell, which keeps the header
        ' height even when other cells in that row wrapped taller.
        If oLabel Is Nothing Then
            Return 100 'Couldn't find the label.To be safe, give an absolute value to prevent over flow
        Else
            Return oLabel.Top + oLabel.Height
        End If
    End Function
    ''' <summary>
    ''' Lists the active stops of one order below nHeight and returns the new bottom edge. When both
    ''' orders exist, the entry order is used only if both its signal entry and exit records are at
    ''' or after the exit order's; for example, entry 10/15 against exit 8/12 picks entry. Otherwise
    ''' the exit order is used. With only one order given, the entry order is used, even when it is
    ''' Nothing.
    ''' </summary>
    Private Function SetStopInfo(ByVal oEntryOrder As ZenveLor.COrderStrategy, ByVal oExitOrder As ZenveLor.COrderStrategy, ByVal sCurrency As String, ByVal nHeight As Integer) As Integer
        Dim i, nLabelHeight As Integer
        Dim oLabel As System.Windows.Forms.Label
        Dim bActiveStops As Boolean
        Dim oOrder As ZenveLor.COrderStrategy
        If oEntryOrder IsNot Nothing AndAlso oExitOrder IsNot Nothing Then
            If oEntryOrder.nSigEntryRec >= oExitOrder.nSigEntryRec And oEntryOrder.nSigExitRec >= oExitOrder.nSigExitRec Then
                oOrder = oEntryOrder
            Else
                oOrder = oExitOrder
            End If
        Else
            oOrder = oEntryOrder
        End If
        ' With no chosen order, no stops, or no active stop, the section is hidden and nHeight is
        ' returned unchanged.
        If oOrder Is Nothing OrElse oOrder.asStops Is Nothing OrElse oOrder.asStops.Length <= 0 Then
            lblStopInfo.Visible = False
            lblStop.Visible = False
            lblStopLevel.Visible = False
            Return nHeight
        End If
        ' ORs every active flag; the later loop indexes abStopActive by asStops positions, so it
        ' needs at least as many flags as stop names.
        For i = 0 To oOrder.abStopActive.Length - 1
            bActiveStops = bActiveStops Or oOrder.abStopActive(i)
        Next i
        If bActiveStops = False Then
            lblStopInfo.Visible = False
            lblStop.Visible = False
            lblStopLevel.Visible = False
            Return nHeight
        End If

        ' Every row here uses lblStop's height. For example, starting at 200 with height 13, the
        ' title goes at 213, the column headers at 226, two active stops at 239 and 252, and 265
        ' is returned as one row of bottom margin.
        nLabelHeight = lblStop.Height
        nHeight = nHeight + nLabelHeight

        lblStopInfo.Top = nHeight
        nHeight = nHeight + nLabelHeight

        lblStop.Top = nHeight
        lblStopLevel.Top = nHeight

        For i = 0 To oOrder.asStops.Length - 1
            If oOrder.abStopActive(i) Then
                nHeight = nHeight + nLabelHeight

                'Print Stop Name
                oLabel = New System.Windows.Forms.Label
                oLabel.Font = lblAdvisor.Font
                oLabel.Left = lblStop.Left
                oLabel.Top = nHeight
                oLabel.Size = lblStop.Size
                oLabel.Text = oOrder.asStops(i)
                Me.Controls.Add(oLabel)

                'Print Stop Level
                oLabel = New System.Windows.Forms.Label
                oLabel.Font = lblAdvisor.Font
                oLabel.Left = lblStopLevel.Left
                oLabel.Top = nHeight
                oLabel.Size = lblStopLevel.Size
                ' The level is tested as a Boolean, so zero shows N/A and any nonzero level shows
                ' with the currency prefix.
                If oOrder.afStopLevels(i) Then
                    oLabel.Text = sCurrency & oOrder.afStopLevels(i).ToString
                Else
                    oLabel.Text = ZenveLor.modLocalize.TL("N/A")
                End If
                Me.Controls.Add(oLabel)

            End If
        Next i

        Return nHeight + nLabelHeight

    End Function
    ''' <summary>
    ''' Sets the label height from a count of wrapped lines that is worked out by measuring text
    ''' with GDI+ against fAreaWidth. The Graphics object is disposed on both exits. Empty text
    ''' gives a height of 0.
    ''' </summary>
    Private Sub AdjustLabelHeight(ByVal fAreaWidth As Single, ByVal oLabel As System.Windows.Forms.Label)
        Dim oGraphics As System.Drawing.Graphics = Me.CreateGraphics
        Dim sStringLeft, sTemp, sWord, sTempWord As String
        Dim nLines, nSpace, nReturn, i As Integer
        Dim sStrings() As String
        Dim TempSize As SizeF

        sStringLeft = oLabel.Text
        sTemp = ""
        sWord = ""
        sTempWord = ""
        nLines = 1
        nSpace = 0
        nReturn = 0
        ReDim sStrings(0)
        If Len(oLabel.Text) = 0 Then
            oLabel.Height = 0
            oGraphics.Dispose()
            Exit Sub
        End If

        ' One line's height is taken from measuring a fixed sample string in the label's font.
        TempSize = oGraphics.MeasureString("TEST STRING", oLabel.Font)
        Do While sStringLeft <> ""
            'Continue string into next line
            sWord = ""

            ' The next piece ends at whichever comes first, a space or a CR-LF pair; a word taken
            ' at a space keeps its trailing space.
            nSpace = InStr(sStringLeft, " ")

            'Format new line based on returns
            nReturn = InStr(sStringLeft, vbCrLf)
            If nSpace <> 0 And (nSpace < nReturn Or nReturn = 0) Then
                'The next space is before the next return
                sWord = Mid(sStringLeft, 1, nSpace)
                sStringLeft = Mid(sStringLeft, nSpace + 1)

            ElseIf nReturn <> 0 And (nReturn < nSpace Or nSpace = 0) Then
                'The next return is before the next space
                nLines = nLines + 1
                'Increase array by one and Save last string
                ReDim Preserve sStrings(sStrings.GetLength(0))
                sStrings(sStrings.GetLength(0) - 1) = sTemp
                ' A hard return adds one line, plus a second one when the current line together
                ' with the text before the return is wider than the area.
                If oGraphics.MeasureString(sTemp & Mid(sStringLeft, 1, nReturn - 1), oLabel.Font).Width > fAreaWidth Then
                    nLines = nLines + 1
                End If
                sTemp = ""
                sWord = ""
                ' The result skips both characters of the CR-LF pair.
                sStringLeft = Mid(sStringLeft, nReturn + 2)
            Else
                'No spaces or returns left in the string
                sWord = sStringLeft
                sStringLeft = ""
            End If

            'Figure out if the next word fits the page
            If oGraphics.MeasureString(RTrim(sTemp & sWord), oLabel.Font).Width <= fAreaWidth Then
                ' The word joins the current line when the line plus the word, with trailing
                ' spaces trimmed, still fits.
                sTemp = sTemp & sWord
            Else
                'The word does not fit the page. Continue with the next word.
                If oGraphics.MeasureString(RTrim(sWord), oLabel.Font).Width > fAreaWidth Then
                    ' A word wider than the whole area is split character by character. Each time
                    ' one more character overflows, a line is counted and that character starts
                    ' the next piece; for example, a 250 px word in a 100 px area adds about two
                    ' lines.
                    sTempWord = ""
                    For i = 0 To sWord.Length - 1
                        sTempWord = sTempWord & sWord.Chars(i)
                        If oGraphics.MeasureString(RTrim(sTempWord), oLabel.Font).Width > fAreaWidth Then
                            'Increase array by one and Save last string
                            ReDim Preserve sStrings(sStrings.GetLength(0))
                            sStrings(sStrings.GetLength(0) - 1) = Mid(sTempWord, 1, Len(sTempWord) - 1)
                            nLines = nLines + 1
                            sTempWord = sWord.Chars(i)
                        End If
                    Next i
                    sTemp = sTempWord
                Else
                    'Increase array by one and Save last string
                    ReDim Preserve sStrings(sStrings.GetLength(0))
                    ' Otherwise the word starts a new line and the finished line is stored.
                    sStrings(sStrings.GetLength(0) - 1) = sTemp
                    nLines = nLines + 1
                    sTemp = sWord
                End If
            End If

        Loop
        ' The height is the line count times one line's height; for example, 3 lines at 13 give
        ' 39, with the Single result converted to the integer Height.
        oLabel.Height = nLines * TempSize.Height
        oGraphics.Dispose()

    End Sub
End Class
