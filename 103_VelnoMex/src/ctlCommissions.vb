' A settings panel for commission and slippage values that moves data between an ICommissions
' object and its text boxes, option buttons and check boxes. Initialize copies the object into the
' controls, and TranslateForm sets captions and tooltips through TL. ValidateInput checks each
' text box and fills blank disabled fields with default text. GetValues then builds a new
' CCommissions from the controls. ValidateInput should run before GetValues, because GetValues
' converts text with CType and throws on empty or non-numeric text. EnableUI keeps the optional
' incremental, maximum and minimum inputs enabled only while their check box is ticked.
Imports ZenveLor

Public Partial Class ctlCommissions

    ''' <summary>
    ''' Handles the three optional-feature check boxes, so ticking or clearing any of them re-runs
    ''' EnableUI. Setting one of these boxes from code, as Initialize and
    ''' optStocksShare_CheckedChanged do, also raises this handler, but only when the value actually
    ''' changes.
    ''' </summary>
    Private Sub CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkMinPerTrade.CheckedChanged, chkIncremental.CheckedChanged, chkMaxPerTrade.CheckedChanged
        Dim vMethodName As String = String.Empty
        Try   'remember to use try catch block for all functions()
            EnableUI()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vMethodName)
            ' The event handlers pass True as the last LogError argument, while the public methods
            ' below pass False.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vMethodName, True)
        End Try
    End Sub

    ''' <summary>
    ''' Incremental commission only applies to per-share stock commissions. Choosing Share enables
    ''' and ticks chkIncremental. Choosing Trade unchecks optStocksShare, so this also fires and
    ''' disables and clears it.
    ''' </summary>
    Private Sub optStocksShare_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optStocksShare.CheckedChanged
        Dim vMethodName As String = String.Empty
        Try   'remember to use try catch block for all functions()
            chkIncremental.Enabled = optStocksShare.Checked
            ' Changing Checked raises the check-box handler above, which calls EnableUI, so the
            ' incremental inputs follow without an explicit call here.
            chkIncremental.Checked = optStocksShare.Checked
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vMethodName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vMethodName, True)
        End Try
    End Sub

#Region "Number Checking"
    ''' <summary>
    ''' Filters keystrokes in every numeric text box before the character reaches the box. Pasted
    ''' text does not raise KeyPress, so ValidateInput remains the real check.
    ''' </summary>
    Private Sub Numeric_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) _
        Handles _
            txtStocks.KeyPress _
    , txtFunds.KeyPress _
    , txtFutures.KeyPress _
    , txtOptionsPerTrade.KeyPress _
    , txtOptionsPerContract.KeyPress _
    , txtStockSlippage.KeyPress _
    , txtFundSlippage.KeyPress _
    , txtOptionSlippage.KeyPress _
    , txtFutureSlippage.KeyPress _
    , txtMinPerTrade.KeyPress _
    , txtIncremental.KeyPress _
    , txtMaxPerTrade.KeyPress _
    , txtIncrementalLimit.KeyPress

        Dim vMethodName As String = String.Empty
        Try   'remember to use try catch block for all functions()
            ' Digits, control keys such as Backspace, and punctuation pass through. Punctuation
            ' covers '.', ',' and '-', so a minus sign can be typed and is only rejected later by
            ' ValidateInput. '+', '$', letters and spaces are not punctuation and are blocked.
            If Char.IsDigit(e.KeyChar) Or Char.IsControl(e.KeyChar) Or Char.IsPunctuation(e.KeyChar) Then
            Else
                ' Marking the event handled stops the character from being inserted; the empty
                ' Then branch is the accept path.
                e.Handled = True
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vMethodName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vMethodName, True)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Loads every field of oCommissions into the controls. Each Select Case has no Case Else, so
    ''' an enum value other than the two handled leaves that option pair as it already was.
    ''' </summary>
    Public Sub Initialize(ByVal oCommissions As ICommissions)
        Dim vMethodName As String = String.Empty

        Try   'remember to use try catch block for all functions()
            ' "0.####" prints at most four decimals and drops trailing zeros. For example, 0.005
            ' shows as "0.005", 10 as "10" and 1.23456 as "1.2346".
            txtStocks.Text = Format(oCommissions.CommissionStocks, "0.####")
            Select Case oCommissions.CommissionTypeStocks
                Case enuCalculationMethod.enuCalculationMethodNet : optStocksDollar.Checked = True
                Case enuCalculationMethod.enuCalculationMethodPercent : optStocksPercent.Checked = True
            End Select
            Select Case oCommissions.CommissionReferenceStocks
                Case enuCommissionReference.enuShareContract : optStocksShare.Checked = True
                Case enuCommissionReference.enuTrade : optStocksTrade.Checked = True
            End Select
            chkIncremental.Checked = oCommissions.IncrementalCommissionEnabled
            Select Case oCommissions.IncrementalCommissionType
                Case enuCalculationMethod.enuCalculationMethodNet : optIncrementalDollar.Checked = True
                Case enuCalculationMethod.enuCalculationMethodPercent : optIncrementalPercent.Checked = True
            End Select
            ' The limit is written with ToString rather than Format, so it keeps its full value
            ' with no decimal trimming.
            txtIncrementalLimit.Text = oCommissions.IncrementalCommissionLimit.ToString
            chkMaxPerTrade.Checked = oCommissions.MaxCommissionEnabled
            txtMaxPerTrade.Text = Format(oCommissions.MaxCommission, "0.####")
            Select Case oCommissions.MaxCommissionType
                Case enuCalculationMethod.enuCalculationMethodNet : optMaxDollar.Checked = True
                Case enuCalculationMethod.enuCalculationMethodPercent : optMaxPercent.Checked = True
            End Select
            chkMinPerTrade.Checked = oCommissions.MinCommissionEnabled
            txtMinPerTrade.Text = Format(oCommissions.MinCommission, "0.####")
            txtIncremental.Text = Format(oCommissions.IncrementalCommission, "0.####")
            txtFunds.Text = Format(oCommissions.CommissionFunds, "0.####")
            Select Case oCommissions.CommissionTypeFunds
                Case enuCalculationMethod.enuCalculationMethodNet : optFundsDollar.Checked = True
                Case enuCalculationMethod.enuCalculationMethodPercent : optFundsPercent.Checked = True
            End Select
            txtOptionsPerContract.Text = Format(oCommissions.CommissionOptionsPerContract, "0.####")
            ' Unlike the other fields this uses "#0.##", keeping two decimals. For example, 1.2345
            ' shows as "1.23", and GetValues will later read back the rounded 1.23.
            txtOptionsPerTrade.Text = Format(oCommissions.CommissionOptionsPerTrade, "#0.##")
            txtFutures.Text = Format(oCommissions.CommissionFutures, "0.####")
            Select Case oCommissions.CommissionTypeFutures
                Case enuCalculationMethod.enuCalculationMethodNet : optFuturesDollar.Checked = True
                Case enuCalculationMethod.enuCalculationMethodPercent : optFuturesPercent.Checked = True
            End Select
            Select Case oCommissions.CommissionReferenceFutures
                Case enuCommissionReference.enuShareContract : optFuturesContract.Checked = True
                Case enuCommissionReference.enuTrade : optFuturesTrade.Checked = True
            End Select

            txtStockSlippage.Text = Format(oCommissions.SlippageStocks, "0.####")
            Select Case oCommissions.SlippageTypeStocks
                Case enuCalculationMethod.enuCalculationMethodNet : optStockSlippageDollar.Checked = True
                Case enuCalculationMethod.enuCalculationMethodPercent : optStockSlippagePercent.Checked = True
            End Select
            txtFundSlippage.Text = Format(oCommissions.SlippageFunds, "0.####")
            Select Case oCommissions.SlippageTypeFunds
                Case enuCalculationMethod.enuCalculationMethodNet : optFundSlippageDollar.Checked = True
                Case enuCalculationMethod.enuCalculationMethodPercent : optFundSlippagePercent.Checked = True
            End Select
            txtOptionSlippage.Text = Format(oCommissions.SlippageOptions, "0.####")
            Select Case oCommissions.SlippageTypeOptions
                Case enuCalculationMethod.enuCalculationMethodNet : optOptionSlippageDollar.Checked = True
                Case enuCalculationMethod.enuCalculationMethodPercent : optOptionSlippagePercent.Checked = True
            End Select
            txtFutureSlippage.Text = Format(oCommissions.SlippageFutures, "0.####")
            Select Case oCommissions.SlippageTypeFutures
                Case enuCalculationMethod.enuCalculationMethodNet : optFutureSlippageDollar.Checked = True
                Case enuCalculationMethod.enuCalculationMethodPercent : optFutureSlippagePercent.Checked = True
            End Select
            ' Setting Checked only raises CheckedChanged when the value changes, so this explicit
            ' call syncs the enabled state even when the loaded flags match the current check
            ' boxes.
            EnableUI()
            tabCommissions.Visible = False
            'this is needed because at design time tabCommissions had to be visible
            'usercontrol must be visible in the form designer because otherwise it would be practically unusable
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vMethodName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vMethodName, False)
        End Try
    End Sub

    ''' <summary>
    ''' Every visible caption and tooltip text goes through TL before being assigned. Tooltips are
    ''' set only for commission-tab controls; none of the slippage text boxes or option buttons get
    ''' one here.
    ''' </summary>
    Public Sub TranslateForm()
        Dim vMethodName As String = String.Empty

        Try   'remember to use try catch block for all functions()

            tabComm.Text = TL("Commissions")
            tabSlip.Text = TL("Slippage")
            lblStocks.Text = TL("Stocks:")
            optStocksDollar.Text = TL("$")
            optStocksPercent.Text = TL("% per")
            optStocksTrade.Text = TL("Trade")
            optStocksShare.Text = TL("Share")
            optIncrementalDollar.Text = TL("$")
            ' These captions are phrase fragments; the incremental limit text box is captioned by
            ' lblIncremental ("Shares") set on the next line.
            optIncrementalPercent.Text = TL("% per Share over")
            lblIncremental.Text = TL("Shares")
            optMaxDollar.Text = TL("$")
            optMaxPercent.Text = TL("% per Trade Max")
            lblMinPerTrade.Text = TL("$ per Trade Min")
            lblFunds.Text = TL("Funds:")
            optFundsDollar.Text = TL("$")
            optFundsPercent.Text = TL("% per Trade")
            lblOptions.Text = TL("Options:")
            lblFutures.Text = TL("Futures:")
            optFuturesDollar.Text = TL("$")
            optFuturesPercent.Text = TL("% per")
            optFuturesContract.Text = TL("Contract")
            optFuturesTrade.Text = TL("Trade")
            lblStocksComm.Text = TL("Stocks:")
            lblFundsComm.Text = TL("Funds:")
            lblOptionsComm.Text = TL("Options:")
            lblFuturesComm.Text = TL("Futures:")
            lblOptionPerContract.Text = TL("per Contract")
            lblOptionsPerTrade.Text = TL("per Trade  + ")

            ToolTip1.SetToolTip(txtStocks, TL("Commissions for stocks."))
            ToolTip1.SetToolTip(txtFunds, TL("Commissions for funds."))
            ToolTip1.SetToolTip(txtFutures, TL("Commissions for futures."))
            ToolTip1.SetToolTip(txtOptionsPerTrade, TL("Commissions for options per trade."))
            ToolTip1.SetToolTip(txtOptionsPerContract, TL("Commissions for options per contract."))
            ToolTip1.SetToolTip(txtIncremental, TL("Additional commission"))
            ToolTip1.SetToolTip(txtIncrementalLimit, TL("Additional commissions is charged for trades over ..."))
            ToolTip1.SetToolTip(txtMaxPerTrade, TL("Enter the maximum commission."))
            ToolTip1.SetToolTip(txtMinPerTrade, TL("Enter the minimum commission."))
            ToolTip1.SetToolTip(optStocksDollar, TL("Commission is a net amount."))
            ToolTip1.SetToolTip(optStocksPercent, TL("Commissions is a percentage."))
            ToolTip1.SetToolTip(optStocksTrade, TL("Commission is specified per trade."))
            ToolTip1.SetToolTip(optStocksShare, TL("Commission is specified per share."))
            ToolTip1.SetToolTip(optIncrementalDollar, TL("Commission is a net amount."))
            ToolTip1.SetToolTip(optIncrementalPercent, TL("Commissions is a percentage."))
            ToolTip1.SetToolTip(optMaxDollar, TL("Maximum commissions is a net amount."))
            ToolTip1.SetToolTip(optMaxPercent, TL("Maximum commissions is a percentage."))
            ToolTip1.SetToolTip(optFundsDollar, TL("Commission is a net amount."))
            ToolTip1.SetToolTip(optFundsPercent, TL("Commissions is a percentage."))
            ToolTip1.SetToolTip(optFuturesDollar, TL("Commission is a net amount."))
            ToolTip1.SetToolTip(optFuturesPercent, TL("Commissions is a percentage."))
            ToolTip1.SetToolTip(optFuturesContract, TL("Commission is specified per contract."))
            ToolTip1.SetToolTip(optFuturesTrade, TL("Commission is specified per trade."))

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vMethodName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vMethodName, False)
        End Try
    End Sub

    ''' <summary>
    ''' oCommissions is ByRef because the method replaces the caller's reference with a fresh
    ''' CCommissions rather than changing the object passed in. For each option pair, the property
    ''' is set only if one of the two buttons is checked; otherwise it keeps the CCommissions
    ''' default.
    ''' </summary>
    Public Sub GetValues(ByRef oCommissions As ICommissions)
        Dim vMethodName As String = String.Empty
        Try   'remember to use try catch block for all functions()

            ' The reference is replaced before any conversion. If a later CType throws and the
            ' filter catches it, the caller is left holding a partly filled object.
            oCommissions = New CCommissions
            ' CType from String to Double throws for empty or non-numeric text. The disabled-field
            ' defaults filled by ValidateInput exist so these conversions succeed.
            oCommissions.CommissionStocks = CType(txtStocks.Text, Double)
            If optStocksDollar.Checked Then oCommissions.CommissionTypeStocks = enuCalculationMethod.enuCalculationMethodNet
            If optStocksPercent.Checked Then oCommissions.CommissionTypeStocks = enuCalculationMethod.enuCalculationMethodPercent
            If optStocksShare.Checked Then oCommissions.CommissionReferenceStocks = enuCommissionReference.enuShareContract
            If optStocksTrade.Checked Then oCommissions.CommissionReferenceStocks = enuCommissionReference.enuTrade
            ' The maximum, minimum and incremental values are read even when their check box is
            ' cleared. The Enabled flags below record whether they apply.
            oCommissions.MaxCommission = CType(txtMaxPerTrade.Text, Double)
            If optMaxDollar.Checked Then oCommissions.MaxCommissionType = enuCalculationMethod.enuCalculationMethodNet
            If optMaxPercent.Checked Then oCommissions.MaxCommissionType = enuCalculationMethod.enuCalculationMethodPercent
            oCommissions.MaxCommissionEnabled = chkMaxPerTrade.Checked
            oCommissions.MinCommission = CType(txtMinPerTrade.Text, Double)
            oCommissions.MinCommissionEnabled = chkMinPerTrade.Checked

            oCommissions.IncrementalCommission = CType(txtIncremental.Text, Double)
            If optIncrementalDollar.Checked Then oCommissions.IncrementalCommissionType = enuCalculationMethod.enuCalculationMethodNet
            If optIncrementalPercent.Checked Then oCommissions.IncrementalCommissionType = enuCalculationMethod.enuCalculationMethodPercent
            ' Converting text to Integer parses it as a number and then rounds to even, so "500.5"
            ' becomes 500 and "501.5" becomes 502. A value above Integer.MaxValue passes
            ' ValidateInput's Single check but throws OverflowException here.
            oCommissions.IncrementalCommissionLimit = CType(txtIncrementalLimit.Text, Integer)
            oCommissions.IncrementalCommissionEnabled = chkIncremental.Checked

            oCommissions.CommissionFunds = CType(txtFunds.Text, Double)
            If optFundsDollar.Checked Then oCommissions.CommissionTypeFunds = enuCalculationMethod.enuCalculationMethodNet
            If optFundsPercent.Checked Then oCommissions.CommissionTypeFunds = enuCalculationMethod.enuCalculationMethodPercent

            oCommissions.CommissionOptionsPerContract = CType(txtOptionsPerContract.Text, Double)
            oCommissions.CommissionOptionsPerTrade = CType(txtOptionsPerTrade.Text, Double)
            oCommissions.CommissionFutures = CType(txtFutures.Text, Double)
            If optFuturesDollar.Checked Then oCommissions.CommissionTypeFutures = enuCalculationMethod.enuCalculationMethodNet
            If optFuturesPercent.Checked Then oCommissions.CommissionTypeFutures = enuCalculationMethod.enuCalculationMethodPercent
            If optFuturesContract.Checked Then oCommissions.CommissionReferenceFutures = enuCommissionReference.enuShareContract
            If optFuturesTrade.Checked Then oCommissions.CommissionReferenceFutures = enuCommissionReference.enuTrade

            oCommissions.SlippageStocks = CType(txtStockSlippage.Text, Double)
            If optStockSlippageDollar.Checked Then oCommissions.SlippageTypeStocks = enuCalculationMethod.enuCalculationMethodNet
            If optStockSlippagePercent.Checked Then oCommissions.SlippageTypeStocks = enuCalculationMethod.enuCalculationMethodPercent
            oCommissions.SlippageFunds = CType(txtFundSlippage.Text, Double)
            If optFundSlippageDollar.Checked Then oCommissions.SlippageTypeFunds = enuCalculationMethod.enuCalculationMethodNet
            If optFundSlippagePercent.Checked Then oCommissions.SlippageTypeFunds = enuCalculationMethod.enuCalculationMethodPercent
            oCommissions.SlippageOptions = CType(txtOptionSlippage.Text, Double)
            If optOptionSlippageDollar.Checked Then oCommissions.SlippageTypeOptions = enuCalculationMethod.enuCalculationMethodNet
            If optOptionSlippagePercent.Checked Then oCommissions.SlippageTypeOptions = enuCalculationMethod.enuCalculationMethodPercent
            oCommissions.SlippageFutures = CType(txtFutureSlippage.Text, Double)
            If optFutureSlippageDollar.Checked Then oCommissions.SlippageTypeFutures = enuCalculationMethod.enuCalculationMethodNet
            If optFutureSlippagePercent.Checked Then oCommissions.SlippageTypeFutures = enuCalculationMethod.enuCalculationMethodPercent

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vMethodName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vMethodName, False)
        End Try
    End Sub

    ''' <summary>
    ''' Checks fields in a fixed order and stops at the first bad one with a message box, returning
    ''' False. If the Try catches an exception, execution reaches End Function and the function
    ''' returns the Boolean default, False.
    ''' </summary>
    Public Function ValidateInput() As Boolean
        Dim vMethodName As String = String.Empty

        Try   'remember to use try catch block for all functions()
            ' Trim with this character removes only spaces, so a box holding "   " counts as
            ' blank, but tabs would not be trimmed.
            Dim WhiteSpace As Char = " "c
            ' OrElse keeps CSng from running on non-numeric text, where it would throw. The
            ' comparison is done as Single, so "-0" passes and "-0.01" fails.
            If (Not IsNumeric(txtStocks.Text) OrElse CSng(txtStocks.Text) < 0) Then
                MsgBox(TL("The stocks commission value must be a non-negative numeric value."), MsgBoxStyle.Information, TL("Invalid Stocks Commission"))
                Return False
            End If
            ' A blank field behind a cleared check box gets default text so the numeric check and
            ' GetValues' conversion succeed. If the box is ticked, blank text is left in place and
            ' fails on the next check.
            If Not chkIncremental.Checked And txtIncremental.Text.Trim(WhiteSpace).Length = 0 Then
                txtIncremental.Text = "0.005"
            End If
            If (Not IsNumeric(txtIncremental.Text) OrElse CSng(txtIncremental.Text) < 0) Then
                MsgBox(TL("The incremental commission value must be a non-negative numeric value."), MsgBoxStyle.Information, TL("Invalid Incremental Commission"))
                Return False
            End If
            If Not chkIncremental.Checked And txtIncrementalLimit.Text.Trim(WhiteSpace).Length = 0 Then
                txtIncrementalLimit.Text = "500"
            End If
            If (Not IsNumeric(txtIncrementalLimit.Text) OrElse CSng(txtIncrementalLimit.Text) < 0) Then
                MsgBox(TL("The number of shares limit for the incremental commission must be a non-negative numeric value."), MsgBoxStyle.Information, TL("Invalid Incremental Commission Limit"))
                Return False
            End If
            ' For example, with chkMaxPerTrade cleared and the box empty, the text becomes "10",
            ' passes the check below, and GetValues stores MaxCommission 10 with
            ' MaxCommissionEnabled False.
            If Not chkMaxPerTrade.Checked And txtMaxPerTrade.Text.Trim(WhiteSpace).Length = 0 Then
                txtMaxPerTrade.Text = "10"
            End If
            If (Not IsNumeric(txtMaxPerTrade.Text) OrElse CSng(txtMaxPerTrade.Text) < 0) Then
                MsgBox(TL("The maximum commission per trade value must be a non-negative numeric value."), MsgBoxStyle.Information, TL("Invalid Max Commission"))
                Return False
            End If
            If Not chkMinPerTrade.Checked And txtMinPerTrade.Text.Trim(WhiteSpace).Length = 0 Then
                txtMinPerTrade.Text = "1"
            End If
            If (Not IsNumeric(txtMinPerTrade.Text) OrElse CSng(txtMinPerTrade.Text) < 0) Then
                MsgBox(TL("The minimum commission per trade value must be a non-negative numeric value."), MsgBoxStyle.Information, TL("Invalid Min Commission"))
                Return False
            End If
            ' Funds, options, futures and the four slippage fields have no optional check box, so
            ' blank text in any of them fails rather than being defaulted.
            If (Not IsNumeric(txtFunds.Text) OrElse CSng(txtFunds.Text) < 0) Then
                MsgBox(TL("The funds commission value must be a non-negative numeric value."), MsgBoxStyle.Information, TL("Invalid Funds Commission"))
                Return False
            End If
            If (Not IsNumeric(txtOptionsPerTrade.Text) OrElse CSng(txtOptionsPerTrade.Text) < 0) Then
                MsgBox(TL("The options commission per trade value must be a non-negative numeric value."), MsgBoxStyle.Information, TL("Invalid Options Commission"))
                Return False
            End If
            If (Not IsNumeric(txtOptionsPerContract.Text) OrElse CSng(txtOptionsPerContract.Text) < 0) Then
                MsgBox(TL("The options commission per contract value must be a non-negative numeric value."), MsgBoxStyle.Information, TL("Invalid Options Commission"))
                Return False
            End If
            If (Not IsNumeric(txtFutures.Text) OrElse CSng(txtFutures.Text) < 0) Then
                MsgBox(TL("The futures commission value must be a non-negative numeric value."), MsgBoxStyle.Information, TL("Invalid Futures Commission"))
                Return False
            End If
            If (Not IsNumeric(txtStockSlippage.Text) OrElse CSng(txtStockSlippage.Text) < 0) Then
                MsgBox(TL("The stocks slippage value must be a non-negative numeric value."), MsgBoxStyle.Information, TL("Invalid Stocks Slippage"))
                Return False
            End If
            If (Not IsNumeric(txtFundSlippage.Text) OrElse CSng(txtFundSlippage.Text) < 0) Then
                MsgBox(TL("The funds slippage value must be a non-negative numeric value."), MsgBoxStyle.Information, TL("Invalid Funds Slippage"))
                Return False
            End If
            If (Not IsNumeric(txtOptionSlippage.Text) OrElse CSng(txtOptionSlippage.Text) < 0) Then
                MsgBox(TL("The options slippage value must be a non-negative numeric value."), MsgBoxStyle.Information, TL("Invalid Options Slippage"))
                Return False
            End If
            If (Not IsNumeric(txtFutureSlippage.Text) OrElse CSng(txtFutureSlippage.Text) < 0) Then
                MsgBox(TL("The futures slippage value must be a non-negative numeric value."), MsgBoxStyle.Information, TL("Invalid Futures Slippage"))
                Return False
            End If
            ' Reached only when every field holds non-negative numeric text, which GetValues can
            ' then convert, apart from the integer-range limit noted there.
            Return True

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), vMethodName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & vMethodName, False)
        End Try
    End Function

#Region "Control State Management"

    ''' <summary>
    ''' Only Enabled changes here; text and selections are kept, so GetValues still reads disabled
    ''' values and ValidateInput still checks them. No Try block is used, so errors surface in the
    ''' calling handler's filter. The minimum feature has a single text box and no dollar/percent
    ''' option pair to toggle.
    ''' </summary>
    Private Sub EnableUI()
        'disable inputs if checkboxes have been unchecked
        txtIncremental.Enabled = chkIncremental.Checked
        optIncrementalDollar.Enabled = chkIncremental.Checked
        optIncrementalPercent.Enabled = chkIncremental.Checked
        txtIncrementalLimit.Enabled = chkIncremental.Checked
        txtMaxPerTrade.Enabled = chkMaxPerTrade.Checked
        optMaxDollar.Enabled = chkMaxPerTrade.Checked
        optMaxPercent.Enabled = chkMaxPerTrade.Checked
        txtMinPerTrade.Enabled = chkMinPerTrade.Checked
    End Sub

#End Region

End Class
