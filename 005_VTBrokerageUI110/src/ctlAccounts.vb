' Shows one brokerage account's settings, commissions and balances in a user control, and passes
' account button clicks up to the hosting form as events. The host first calls Initialize with
' flags that choose a layout: the standard frames, the WELRITEC frame, or the TK balance and
' buying-power frames. ChangeAccount then records the account name and fills the labels of every
' layout through InitializeAccountInfo, while UpdateAccount refills them without changing the
' name. The edit, delete and import clicks carry the recorded name and do nothing while none is
' recorded; each click handler logs exceptions that the modOTError filter accepts.
Option Explicit On

Imports ZenveLor
Imports VelnoMex
Imports SyvaNo

''' <summary>
''' Derives from ZenveLor.ctlBase, whose TranslateForm member is overridden below.
''' </summary>
Friend Class ctlAccounts
    Inherits ZenveLor.ctlBase

    ''' <summary>
    ''' Raised on every add click, with no account name and whether or not ChangeAccount has run.
    ''' </summary>
    Friend Event OnAccountAdd()
    ''' <summary>
    ''' The edit, remove and import events carry msAccountName, the name of the account last passed
    ''' to ChangeAccount.
    ''' </summary>
    Friend Event OnAccountEdit(ByVal sAccountName As String)
    Friend Event OnAccountRemove(ByVal sAccountName As String)
    Friend Event OnAccountImport(ByVal sAccountName As String)

    ''' <summary>
    ''' Sets each frame, label and button caption from TL applied to a fixed string, including the
    ''' WELRITEC labels that stay hidden in most layouts; lblWELRITECCurrentBP gets no caption here,
    ''' and Initialize sets it for GXIB.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        fraAccountInfo.Text = TL("General Information")
        fraDefaultTradingInfo.Text = TL("Default Trading Commissions")
        fraAccountSummary.Text = TL("Account Summary")
        lblOpenBalance.Text = TL("Opening Balance:")
        lblMaxMargin.Text = TL("Max Margin:")
        lblType.Text = TL("Type:")
        lblStocks.Text = TL("Stocks:")
        lblFunds.Text = TL("Funds:")
        lblFutures.Text = TL("Futures:")
        lblAccountEquity.Text = TL("Account Equity")
        lblValueLongs.Text = TL("Value of Longs")
        lblValueShorts.Text = TL("Value of Shorts")
        lblAvailableCash.Text = TL("Available Cash")
        lblBuyingPower.Text = TL("Buying Power")
        lblWELRITECAccountMargin.Text = TL("Account Margin:")
        lblWELRITECCurrentCash.Text = TL("Current Cash:")
        lblWELRITECCurrentEquity.Text = TL("Current Equity:")
        lblWELRITECLongsTotal.Text = TL("Longs Total Value:")
        lblWELRITECMorningBP.Text = TL("Morning Buying Power:")
        ' VB strings have no escape sequences, so the backslash is passed on exactly as written.
        lblWELRITECRealizedPL.Text = TL("Realized Profit\Loss:")
        lblWELRITECShortsTotal.Text = TL("Shorts Total Value:")
        cmdAddAccount.Text = TL("&Add Account")
        cmdEditAccount.Text = TL("&Edit Account")
        cmdDeleteAccount.Text = TL("&Delete Account")
    End Sub

    Private Sub cmdAddAccount_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddAccount.Click
        Dim sNatExTrace As String = String.Empty
        Try
            ' Subscribers run synchronously inside RaiseEvent, so an exception thrown by a handler
            ' in the host surfaces in this Try.
            RaiseEvent OnAccountAdd()
        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatExTrace)
            ' Reached only when FilterNativeException returns True; otherwise the exception keeps
            ' propagating. The filter runs before the stack unwinds, so GetExceptionPointers still
            ' refers to the active exception, and whatever sNatExTrace holds afterwards is
            ' appended to the managed stack trace.
            Call modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatExTrace, True)
        End Try
    End Sub

    Private Sub cmdEditAccount_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEditAccount.Click
        Dim sNatExTrace As String = String.Empty
        Try
            ' Does nothing until ChangeAccount has stored a non-empty name, so clicks made before
            ' any account is shown raise no event.
            If Not String.IsNullOrEmpty(msAccountName) Then RaiseEvent OnAccountEdit(msAccountName)
        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatExTrace)
            Call modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatExTrace, True)
        End Try
    End Sub

    Private Sub cmdDeleteAccount_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDeleteAccount.Click
        Dim sNatExTrace As String = String.Empty
        Try
            ' Same guard as edit; EnableDelete and Initialize can also disable or hide this
            ' button.
            If Not String.IsNullOrEmpty(msAccountName) Then RaiseEvent OnAccountRemove(msAccountName)
        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatExTrace)
            Call modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatExTrace, True)
        End Try
    End Sub

    Private Sub cmdImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdImport.Click
        Dim sNatExTrace As String = String.Empty
        Try
            ' Same guard as edit and delete.
            If Not String.IsNullOrEmpty(msAccountName) Then RaiseEvent OnAccountImport(msAccountName)
        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatExTrace)
            Call modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNatExTrace, True)
        End Try
    End Sub

    ''' <summary>
    ''' Adjusts visibility and layout only and shows no data; the labels are filled later by
    ''' ChangeAccount or UpdateAccount.
    ''' </summary>
    Friend Sub Initialize(ByVal bVirtualBroker As Boolean, ByVal bTranscend As Boolean, ByVal bGXIB As Boolean, ByVal bDalveDex As Boolean)
        cmdEditAccount.Visible = Not bVirtualBroker
        cmdImport.Visible = Not bVirtualBroker
        lblOpenBalance.Visible = Not bVirtualBroker
        lblOpenBalanceValue.Visible = Not bVirtualBroker
        lblConfirmation.Visible = Not bVirtualBroker
        If bVirtualBroker Then
            ' Edit is hidden for the virtual broker, so delete takes its slot and no gap is left
            ' between the buttons.
            cmdDeleteAccount.Location = cmdEditAccount.Location
        End If
        ' The frame stays visible but is disabled, so the commission values can still be read.
        fraDefaultTradingInfo.Enabled = Not bVirtualBroker
        ' Any of these three flags hides add, delete and all three standard frames;
        ' bVirtualBroker's settings for edit, import and the opening balance still apply
        ' alongside.
        If bTranscend OrElse bGXIB OrElse bDalveDex Then
            cmdAddAccount.Visible = False
            cmdDeleteAccount.Visible = False
            fraAccountInfo.Visible = False
            fraAccountSummary.Visible = False
            fraDefaultTradingInfo.Visible = False
            If bGXIB Then
                lblWELRITECMorningBP.Visible = False
                lblWELRITECMorningBPValue.Visible = False
                lblWELRITECCurrentBP.Text = "Buying Power:"
                ' Each WELRITEC row moves up one slot into the place of the row above, filling the gap
                ' left by the hidden morning row. The moves run bottom-up so every line reads a
                ' Top that has not yet been overwritten. For example, RealizedPL goes 211 to 187,
                ' UnrealizedPL 187 to 163, ShortsTotal 163 to 139, LongsTotal 139 to 117 and
                ' CurrentBP 117 to 93.
                lblWELRITECRealizedPL.Top = lblWELRITECUnrealizedPL.Top
                lblWELRITECRealizedPLValue.Top = lblWELRITECUnrealizedPLValue.Top
                lblWELRITECUnrealizedPL.Top = lblWELRITECShortsTotal.Top
                lblWELRITECUnrealizedPLValue.Top = lblWELRITECShortsTotalValue.Top
                lblWELRITECShortsTotal.Top = lblWELRITECLongsTotal.Top
                lblWELRITECShortsTotalValue.Top = lblWELRITECLongsTotalValue.Top
                lblWELRITECLongsTotal.Top = lblWELRITECCurrentBP.Top
                lblWELRITECLongsTotalValue.Top = lblWELRITECCurrentBPValue.Top
                ' The moves are relative to the current Top values, so calling Initialize again
                ' with bGXIB shifts the rows up by one more slot.
                lblWELRITECCurrentBP.Top = lblWELRITECMorningBP.Top
                lblWELRITECCurrentBPValue.Top = lblWELRITECMorningBPValue.Top
            End If
            ' Set after the GXIB block, so the WELRITEC frame shows only when bTranscend is true,
            ' whatever bGXIB is; the TK frames follow bDalveDex alone.
            fraWELRITECAccountInfo.Visible = bTranscend
            fraTKBalances.Visible = bDalveDex
            fraTKBuyingPower.Visible = bDalveDex
            If bDalveDex Then
                ' The TK frames take the place of the now hidden fraAccountInfo, side by side with
                ' a 4 pixel gap: with fraAccountInfo at Left 8 and fraTKBalances 200 wide,
                ' fraTKBuyingPower starts at Left 212.
                fraTKBalances.Top = fraAccountInfo.Top
                fraTKBalances.Left = fraAccountInfo.Left

                fraTKBuyingPower.Top = fraAccountInfo.Top
                fraTKBuyingPower.Left = fraTKBalances.Right + 4
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the Enabled state changes; a button hidden by Initialize stays hidden.
    ''' </summary>
    Friend Sub EnableDelete(ByVal bEnable As Boolean)
        cmdDeleteAccount.Enabled = bEnable
    End Sub

    ''' <summary>
    ''' Fills the value labels of all three layouts, hidden or not, from one IAccount, so whichever
    ''' layout Initialize chose is populated. A Nothing account fails at the first member access.
    ''' </summary>
    Private Sub InitializeAccountInfo(ByVal oAccount As IAccount)

        Dim oCulture As Globalization.CultureInfo
        Dim sCurSymbol As String

        oCulture = New Globalization.CultureInfo(Globalization.CultureInfo.CurrentCulture.Name)

        ' The leading space separates number and symbol; with an en-US culture, a net commission
        ' of 2.5 becomes "2.5 $".
        sCurSymbol = " " & oCulture.NumberFormat.CurrencySymbol

        With oAccount
            ' FormatCurrency follows the current culture's currency format, whereas the commission
            ' texts below always put sCurSymbol after the number.
            lblOpenBalanceValue.Text = FormatCurrency(.OpeningBalance)
            ' Margin is a fraction, so 0.5 is shown as "50 %". The TK equity percentage and the
            ' WELRITEC margin reuse this text.
            lblMaxMarginValue.Text = (.Margin * 100) & " %"
            lblWELRITECAccountMarginValue.Text = lblMaxMarginValue.Text

            ' A tax type outside these three cases leaves lblTypeValue holding whatever text it
            ' had before.
            Select Case .TaxType
                Case IAccount.enuTaxType.enuTaxable
                    lblTypeValue.Text = TL("Taxable")
                Case IAccount.enuTaxType.enuTaxDeferred
                    lblTypeValue.Text = TL("Tax-Deferred")
                Case IAccount.enuTaxType.enuPaper
                    lblTypeValue.Text = TL("Paper")
            End Select
            ' Produces "Notification Confirmation Required" or "Notification Confirmation Not
            ' Required".
            lblConfirmation.Text = "Notification Confirmation"
            If Not .RequireNotificationConfirmation Then lblConfirmation.Text &= " Not"
            lblConfirmation.Text &= " Required"

            ' Rounds to 5 places before joining: 0.0123456 as a net per-share rate gives "0.01235
            ' $ per Share", and as a percentage per trade "0.01235 % per Trade".
            lblStocksValue.Text = Math.Round(.Commissions.CommissionStocks, 5) & _
                IIf(.Commissions.CommissionTypeStocks = enuCalculationMethod.enuCalculationMethodNet, sCurSymbol, " %") & _
                IIf(.Commissions.CommissionReferenceStocks = enuCommissionReference.enuShareContract, " per Share", " per Trade")

            lblIncrementalStocksValue.Text = "No incremental commission"
            If .Commissions.IncrementalCommissionEnabled Then
                ' For example, 0.005 net above a limit of 500 reads "0.005 $ per Share over 500
                ' Shares".
                lblIncrementalStocksValue.Text = Math.Round(.Commissions.IncrementalCommission, 5) & _
                    IIf(.Commissions.IncrementalCommissionType = enuCalculationMethod.enuCalculationMethodNet, sCurSymbol, " %") & _
                    " per Share over " & .Commissions.IncrementalCommissionLimit & " Shares"
            End If

            lblMaxStocksValue.Text = "No maximum commission"
            If .Commissions.MaxCommissionEnabled Then
                lblMaxStocksValue.Text = Math.Round(.Commissions.MaxCommission, 5) & _
                                IIf(.Commissions.MaxCommissionType = enuCalculationMethod.enuCalculationMethodNet, sCurSymbol, " %") & " per Trade Max"
            End If

            lblMinStocksValue.Text = "No minimum commission"
            If .Commissions.MinCommissionEnabled Then
                ' The minimum is always shown in currency, with no percent option.
                lblMinStocksValue.Text = Math.Round(.Commissions.MinCommission, 5) & _
                    sCurSymbol & " per Trade Min"
            End If

            lblFundsValue.Text = Math.Round(.Commissions.CommissionFunds, 5) & _
                IIf(.Commissions.CommissionTypeFunds = enuCalculationMethod.enuCalculationMethodNet, sCurSymbol, " %") & _
                " per Trade"

            ' Futures say "per Contract" where stocks say "per Share", using the same
            ' enuShareContract test.
            lblFuturesValue.Text = Math.Round(.Commissions.CommissionFutures, 5) & _
                IIf(.Commissions.CommissionTypeFutures = enuCalculationMethod.enuCalculationMethodNet, sCurSymbol, " %") & _
                IIf(.Commissions.CommissionReferenceFutures = enuCommissionReference.enuShareContract, " per Contract", " per Trade")

            ' Option commissions get neither a currency symbol nor a percent sign: 1 and 0.65 give
            ' "1 per Trade + 0.65 per Contract".
            lblOptionValue.Text = Math.Round(.Commissions.CommissionOptionsPerTrade, 5) & " per Trade" & _
                " + " & Math.Round(.Commissions.CommissionOptionsPerContract, 5) & " per Contract"

            ' The WELRITEC and TK labels copy the formatted text, so every layout shows the same
            ' string, whichever one is visible.
            lblAccountEquityValue.Text = FormatCurrency(.CurrentEquity)
            lblWELRITECCurrentEquityValue.Text = lblAccountEquityValue.Text
            lblTKAccountValueValue.Text = lblAccountEquityValue.Text
            lblValueLongsValue.Text = FormatCurrency(.LongPositionsValue)
            lblWELRITECLongsTotalValue.Text = lblValueLongsValue.Text
            lblValueShortsValue.Text = FormatCurrency(.ShortPositionsValue)
            lblWELRITECShortsTotalValue.Text = lblValueShortsValue.Text
            lblAvailableCashValue.Text = FormatCurrency(.CurrentCash)
            lblWELRITECCurrentCashValue.Text = lblAvailableCashValue.Text
            lblBuyingPowerValue.Text = FormatCurrency(.CurrentBP)
            lblWELRITECCurrentBPValue.Text = lblBuyingPowerValue.Text
            ' MorningBP, RealizedPL and UnrealizedPL feed only WELRITEC labels; the figures that
            ' follow feed only TK labels.
            lblWELRITECMorningBPValue.Text = FormatCurrency(.MorningBP)
            lblWELRITECRealizedPLValue.Text = FormatCurrency(.RealizedPL)
            lblWELRITECUnrealizedPLValue.Text = FormatCurrency(.UnrealizedPL)
            lblTKCashValue.Text = FormatCurrency(.CurrentCash)
            lblTKMarginValue.Text = FormatCurrency(.MarginBalance)
            lblTKSecuritiesValue.Text = FormatCurrency(.TotalPositionsValue)
            lblTKStocksLongValue.Text = FormatCurrency(.LongStocksPositionsValue)
            lblTKStockShortValue.Text = FormatCurrency(.ShortStocksPositionsValue)
            lblTKOptionsLongValue.Text = FormatCurrency(.LongOptionsPositionsValue)
            lblTKOptionsShortValue.Text = FormatCurrency(.ShortOptionsPositionsValue)
            lblTKDTBPSotcksValue.Text = FormatCurrency(.DayTradingBuyingPower)
            lblTKDTBPStocksSODValue.Text = FormatCurrency(.DayTradingBuyingPowerSOD)
            lblTKBPStocksValue.Text = FormatCurrency(.StockBuyingPower)
            lblTKBPStocksSODValue.Text = FormatCurrency(.StockBuyingPowerSOD)
            lblTKBPOptionValue.Text = FormatCurrency(.OptionBuyingPower)
            lblTKBPOptionSODValue.Text = FormatCurrency(.OptionBuyingPowerSOD)
            lblTKFundsForWithdrawalValue.Text = FormatCurrency(.FundsForWithdrawal)
            lblTKEquityPercentageValue.Text = lblMaxMarginValue.Text
        End With
        oCulture = Nothing
    End Sub

    ''' <summary>
    ''' Refills the labels without touching msAccountName, so button events keep naming the account
    ''' set by ChangeAccount even if oAccount is a different one.
    ''' </summary>
    Friend Sub UpdateAccount(ByVal oAccount As IAccount)
        InitializeAccountInfo(oAccount)
    End Sub

    ''' <summary>
    ''' The name is stored before the labels are filled, so if InitializeAccountInfo throws, the
    ''' buttons already report the new account.
    ''' </summary>
    Friend Sub ChangeAccount(ByVal oAccount As IAccount)
        msAccountName = oAccount.AccountName
        InitializeAccountInfo(oAccount)
    End Sub

    ''' <summary>
    ''' Returns Nothing until ChangeAccount has run.
    ''' </summary>
    Friend ReadOnly Property AccountName() As String
        Get
            Return msAccountName
        End Get
    End Property

    ''' <summary>
    ''' Written only by ChangeAccount; read by the edit, delete and import handlers and by
    ''' AccountName.
    ''' </summary>
    Private msAccountName As String

End Class
