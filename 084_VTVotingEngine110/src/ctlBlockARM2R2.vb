' Hosts three tabs of knowledge-base lookup settings for stocks, futures and funds. Each radio
' option picks a canned accuracy level by its index into a settings record's atKBLookup table,
' with index 0 as the custom row, and the four text boxes show that row's minimum advisor, hits,
' deviation and reward-risk values. Initialize must run first: it stores the records the handlers
' read, checks the matching options so their CheckedChanged handlers fill the boxes, and restores
' the last tab and commodity from an INI store. Futures keep one record per commodity, chosen by
' name through the dropdown. Typing into a box switches that tab to its custom option and writes
' the boxes back through UpdateCustomValues, and the shared mbSemaphore flag stops code-driven box
' fills and option changes from setting each other off.
Imports System.ComponentModel
Imports ZenveLor
Imports VelnoMex

Friend Class ctlBlockARM2R2
    Inherits ZenveLor.ctlBase

    ''' <summary>
    ''' INI path and id kept from Initialize so that GetValues can reopen the same CIni store when
    ''' it saves the displayed tab and commodity.
    ''' </summary>
    Private msPath As String
    Private msUniqueID As String
    ''' <summary>
    ''' Stocks settings, where nIndex picks the active row of atKBLookup: 0 for custom and 1 to 5
    ''' for the 75, 70, 65, 60 and 50 options.
    ''' </summary>
    Private mtStocks As CBlockARM2R2.TypeCannedSettings
    ''' <summary>
    ''' One settings record per futures commodity, matched to the dropdown by sName. Element 0 is
    ''' listed first and is the fallback when a name is not found, and each nIndex uses 0 for custom
    ''' and 1 to 3 for the 65, 60 and 55 options.
    ''' </summary>
    Private matFutures() As CBlockARM2R2.TypeCannedSettings
    ''' <summary>
    ''' Funds settings, using the same index mapping as the stocks record.
    ''' </summary>
    Private mtFunds As CBlockARM2R2.TypeCannedSettings
    ''' <summary>
    ''' Set while code fills the boxes or checks a custom option. The TextChanged handlers then
    ''' don't treat code-written text as a user edit, and the CheckedChanged handlers don't
    ''' overwrite text the user has just typed.
    ''' </summary>
    Private mbSemaphore As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub TranslateForm()
        'this is an override from the base class that provides an easy way to translate
        'controls that are NOT bound with the messaging system

        'handle all text translations
        tabStocks.Text = modLocalize.TL("Stocks")
        TabFutures.Text = modLocalize.TL("Futures")
        TabFunds.Text = modLocalize.TL("Funds")

        'STOCKS
        fraStocksCannedSettings.Text = modLocalize.TL("Canned Settings")
        lblStocksTargetAccuracy.Text = modLocalize.TL("Target Accuracy")
        lblStocksSignalsDay.Text = modLocalize.TL("Signals / Day")
        optStocksCustom.Text = modLocalize.TL("Custom")

        'FUTURES
        fraFuturesCannedSettings.Text = modLocalize.TL("Canned Settings")
        lblFuturesTargetAccuracy.Text = modLocalize.TL("Target Accuracy")
        lblFuturesSignalsDay.Text = modLocalize.TL("Signals / Day")
        optFuturesCustom.Text = modLocalize.TL("Custom")

        'FUNDS
        fraFundsCannedSettings.Text = modLocalize.TL("Canned Settings")
        lblFundsTargetAccuracy.Text = modLocalize.TL("Target Accuracy")
        lblFundsSignalsDay.Text = modLocalize.TL("Signals / Day")
        optFundsCustom.Text = modLocalize.TL("Custom")

        'KB LOOKUP FRAME (all 3 the same)
        fraStocksLookup.Text = modLocalize.TL("Knowledge Base Lookup")
        lblStocksMinValues.Text = modLocalize.TL("Minimum Values:")
        lblStocksMinAdv.Text = modLocalize.TL("Advisor:")
        lblStocksMinHits.Text = modLocalize.TL("Hits:")
        lblStocksMinDev.Text = modLocalize.TL("Deviation:")
        lblStocksMinRewRisk.Text = modLocalize.TL("Reward - Risk:")

        fraFuturesLookup.Text = modLocalize.TL("Knowledge Base Lookup")
        lblFuturesMinValues.Text = modLocalize.TL("Minimum Values:")
        lblFuturesMinAdv.Text = modLocalize.TL("Advisor:")
        lblFuturesMinHits.Text = modLocalize.TL("Hits:")
        lblFuturesMinDev.Text = modLocalize.TL("Deviation:")
        lblFuturesMinRewRisk.Text = modLocalize.TL("Reward - Risk:")

        fraFundsLookup.Text = modLocalize.TL("Knowledge Base Lookup")
        lblFundsMinValues.Text = modLocalize.TL("Minimum Values:")
        lblFundsMinAdv.Text = modLocalize.TL("Advisor:")
        lblFundsMinHits.Text = modLocalize.TL("Hits:")
        lblFundsMinDev.Text = modLocalize.TL("Deviation:")
        lblFundsMinRewRisk.Text = modLocalize.TL("Reward - Risk:")

        lblCommodity.Text = modLocalize.TL("Commodity:")

        'handle all tooltip translations

        ToolTip1.SetToolTip(optStocks75, modLocalize.TL("Select the target accuracy."))
        ToolTip1.SetToolTip(optStocks70, modLocalize.TL("Select the target accuracy."))
        ToolTip1.SetToolTip(optStocks65, modLocalize.TL("Select the target accuracy."))
        ToolTip1.SetToolTip(optStocks60, modLocalize.TL("Select the target accuracy."))
        ToolTip1.SetToolTip(optStocks50, modLocalize.TL("Select the target accuracy."))
        ToolTip1.SetToolTip(optStocksCustom, modLocalize.TL("Enter custom values for the Knowledge Base lookup."))

        ToolTip1.SetToolTip(optFutures65, modLocalize.TL("Select the target accuracy."))
        ToolTip1.SetToolTip(optFutures60, modLocalize.TL("Select the target accuracy."))
        ToolTip1.SetToolTip(optFutures55, modLocalize.TL("Select the target accuracy."))
        ToolTip1.SetToolTip(optFuturesCustom, modLocalize.TL("Enter custom values for the Knowledge Base lookup."))

        ToolTip1.SetToolTip(optFunds75, modLocalize.TL("Select the target accuracy."))
        ToolTip1.SetToolTip(optFunds70, modLocalize.TL("Select the target accuracy."))
        ToolTip1.SetToolTip(optFunds65, modLocalize.TL("Select the target accuracy."))
        ToolTip1.SetToolTip(optFunds60, modLocalize.TL("Select the target accuracy."))
        ToolTip1.SetToolTip(optFunds50, modLocalize.TL("Select the target accuracy."))
        ToolTip1.SetToolTip(optFundsCustom, modLocalize.TL("Enter custom values for the Knowledge Base lookup."))

        ToolTip1.SetToolTip(txtStocksMinAdv, modLocalize.TL("Enter the minimum advisor (GHits/(GHits+LHits)) to consider a KB rule."))
        ToolTip1.SetToolTip(txtStocksMinHits, modLocalize.TL("Enter the minimum number of hits (GHits+LHits) to consider a KB rule."))
        ToolTip1.SetToolTip(txtStocksMinDev, modLocalize.TL("Enter the minimum deviation (GMean-GDevs) to consider a KB rule."))
        ToolTip1.SetToolTip(txtStocksMinRewRisk, modLocalize.TL("Enter the minimum value of reward minus risk (GMean-LMean) to consider a KB rule."))

        ToolTip1.SetToolTip(txtFuturesMinAdv, modLocalize.TL("Enter the minimum advisor (GHits/(GHits+LHits)) to consider a KB rule."))
        ToolTip1.SetToolTip(txtFuturesMinHits, modLocalize.TL("Enter the minimum number of hits (GHits+LHits) to consider a KB rule."))
        ToolTip1.SetToolTip(txtFuturesMinDev, modLocalize.TL("Enter the minimum deviation (GMean-GDevs) to consider a KB rule."))
        ToolTip1.SetToolTip(txtFuturesMinRewRisk, modLocalize.TL("Enter the minimum value of reward minus risk (GMean-LMean) to consider a KB rule."))

        ToolTip1.SetToolTip(txtFundsMinAdv, modLocalize.TL("Enter the minimum advisor (GHits/(GHits+LHits)) to consider a KB rule."))
        ToolTip1.SetToolTip(txtFundsMinHits, modLocalize.TL("Enter the minimum number of hits (GHits+LHits) to consider a KB rule."))
        ToolTip1.SetToolTip(txtFundsMinDev, modLocalize.TL("Enter the minimum deviation (GMean-GDevs) to consider a KB rule."))
        ToolTip1.SetToolTip(txtFundsMinRewRisk, modLocalize.TL("Enter the minimum value of reward minus risk (GMean-LMean) to consider a KB rule."))

        ToolTip1.SetToolTip(cmbCommodity, modLocalize.TL("Select the commodity to specificy the accuracy, and minimum values for."))
    End Sub

    ''' <summary>
    ''' Maps the checked stocks option to mtStocks.nIndex and shows that row in the four boxes.
    ''' Switching options raises CheckedChanged on both the option being cleared and the one being
    ''' set, so the call for the cleared option is ignored.
    ''' </summary>
    Private Sub StocksCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optStocksCustom.CheckedChanged, optStocks75.CheckedChanged, optStocks70.CheckedChanged, optStocks65.CheckedChanged, optStocks60.CheckedChanged, optStocks50.CheckedChanged
        Dim sSource As String = String.Empty

        Try
            'only activate if checked by default
            If Not CType(sender, RadioButton).Checked Then
                Exit Sub
            End If

            ' Select Case True takes the first option whose Checked is True; for example, choosing
            ' 70 stores index 2, so the boxes then show atKBLookup(2).
            Select Case True
                Case optStocksCustom.Checked
                    mtStocks.nIndex = 0
                Case optStocks50.Checked
                    mtStocks.nIndex = 5
                Case optStocks60.Checked
                    mtStocks.nIndex = 4
                Case optStocks65.Checked
                    mtStocks.nIndex = 3
                Case optStocks70.Checked
                    mtStocks.nIndex = 2
                Case optStocks75.Checked
                    mtStocks.nIndex = 1
            End Select

            ' The index is stored even while the flag is set, which happens when StocksTextChanged
            ' checks the custom option; in that case the boxes keep the user's typed text instead
            ' of being refilled from the custom row.
            If Not mbSemaphore Then
                Try
                    mbSemaphore = True
                    ' Each SetKBValue raises StocksTextChanged, which sees the flag and only
                    ' refreshes the label states, so the option just chosen is not switched back
                    ' to custom.
                    SetKBValue(txtStocksMinAdv, mtStocks.atKBLookup(mtStocks.nIndex).nMinAdvisor)
                    SetKBValue(txtStocksMinHits, mtStocks.atKBLookup(mtStocks.nIndex).nMinHits)
                    SetKBValue(txtStocksMinDev, mtStocks.atKBLookup(mtStocks.nIndex).fMinDeviation)
                    SetKBValue(txtStocksMinRewRisk, mtStocks.atKBLookup(mtStocks.nIndex).fMinRewardRisk)
                Finally
                    mbSemaphore = False
                End Try
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Treats any edit of a stocks box as a custom entry: it checks the custom option, then passes
    ''' the record and the four boxes to UpdateCustomValues.
    ''' </summary>
    Private Sub StocksTextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtStocksMinAdv.TextChanged, txtStocksMinDev.TextChanged, txtStocksMinHits.TextChanged, txtStocksMinRewRisk.TextChanged
        Dim sSource As String = String.Empty

        Try
            If Not mbSemaphore Then
                Try
                    mbSemaphore = True
                    ' Checking custom raises StocksCheckedChanged, which sets mtStocks.nIndex to 0
                    ' but sees the flag and leaves the boxes alone.
                    optStocksCustom.Checked = True
                    If optStocksCustom.Checked Then
                        UpdateCustomValues(mtStocks, txtStocksMinAdv, txtStocksMinHits, txtStocksMinDev, txtStocksMinRewRisk)
                    End If
                Finally
                    mbSemaphore = False
                End Try
            End If

            ' This runs whether or not the flag was set, so the labels also follow code-driven
            ' fills. A label is dimmed when its box is empty or not numeric; for example, a stored
            ' -999 shows as an empty box and dims its label.
            lblStocksMinAdv.Enabled = IsNumeric(txtStocksMinAdv.Text)
            lblStocksMinHits.Enabled = IsNumeric(txtStocksMinHits.Text)
            lblStocksMinDev.Enabled = IsNumeric(txtStocksMinDev.Text)
            lblStocksMinRewRisk.Enabled = IsNumeric(txtStocksMinRewRisk.Text)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Shows the stored option and values of the commodity just picked in the dropdown.
    ''' </summary>
    Private Sub cmbCommodity_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbCommodity.SelectedIndexChanged
        Dim sSource As String = String.Empty

        Try
            Dim nIndex As Integer
            Dim sCommodity As String

            sCommodity = cmbCommodity.Text
            ' A name that is not in matFutures gives index 0, the first commodity.
            nIndex = GetCommodityIndex(cmbCommodity.Text)

            ' An option that changes to True raises FuturesCheckedChanged. That handler looks up the
            ' commodity now shown in the dropdown, so it loads that commodity's stored values.
            ' An option that was already checked raises nothing, so the boxes are refilled below.
            optFuturesCustom.Checked = (matFutures(nIndex).nIndex = 0)
            optFutures55.Checked = (matFutures(nIndex).nIndex = 3)
            optFutures60.Checked = (matFutures(nIndex).nIndex = 2)
            optFutures65.Checked = (matFutures(nIndex).nIndex = 1)

            ' If FuturesCheckedChanged has already refilled the boxes, this repeats the fill with
            ' the same row; if no option changed, this is the only refill.
            ShowFuturesKBValues(nIndex)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        Finally
        End Try

    End Sub

    ''' <summary>
    ''' Stores the checked futures option as the nIndex of the commodity currently in the dropdown,
    ''' then shows that row; for example, checking 60 sets index 2.
    ''' </summary>
    Private Sub FuturesCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optFuturesCustom.CheckedChanged, optFutures65.CheckedChanged, optFutures60.CheckedChanged, optFutures55.CheckedChanged
        Dim sSource As String = String.Empty

        Try
            'only activate if checked by default
            If Not CType(sender, RadioButton).Checked Then
                Exit Sub
            End If

            Dim nIndex As Integer

            nIndex = GetCommodityIndex(cmbCommodity.Text)

            Select Case True
                Case optFuturesCustom.Checked
                    matFutures(nIndex).nIndex = 0
                Case optFutures55.Checked
                    matFutures(nIndex).nIndex = 3
                Case optFutures60.Checked
                    matFutures(nIndex).nIndex = 2
                Case optFutures65.Checked
                    matFutures(nIndex).nIndex = 1
            End Select

            ' When this runs because FuturesTextChanged checked the custom option, the flag is set
            ' and the typed text is kept.
            ShowFuturesKBValues(nIndex)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Fills the four futures boxes from the active row of the given commodity. The flag makes
    ''' their TextChanged events skip the switch to custom, and the early exit leaves the boxes
    ''' untouched while another fill or a user edit is in progress.
    ''' </summary>
    Private Sub ShowFuturesKBValues(ByVal nIndex As Integer)
        If mbSemaphore Then Exit Sub
        Try
            mbSemaphore = True
            SetKBValue(txtFuturesMinAdv, matFutures(nIndex).atKBLookup(matFutures(nIndex).nIndex).nMinAdvisor)
            SetKBValue(txtFuturesMinHits, matFutures(nIndex).atKBLookup(matFutures(nIndex).nIndex).nMinHits)
            SetKBValue(txtFuturesMinDev, matFutures(nIndex).atKBLookup(matFutures(nIndex).nIndex).fMinDeviation)
            SetKBValue(txtFuturesMinRewRisk, matFutures(nIndex).atKBLookup(matFutures(nIndex).nIndex).fMinRewardRisk)
        Finally
            mbSemaphore = False
        End Try
    End Sub

    ''' <summary>
    ''' Same as StocksTextChanged, but it writes into the record of the commodity shown in the
    ''' dropdown.
    ''' </summary>
    Private Sub FuturesTextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFuturesMinAdv.TextChanged, txtFuturesMinDev.TextChanged, txtFuturesMinHits.TextChanged, txtFuturesMinRewRisk.TextChanged
        Dim sSource As String = String.Empty

        Try
            If Not mbSemaphore Then
                Try
                    mbSemaphore = True
                    optFuturesCustom.Checked = True
                    If optFuturesCustom.Checked Then
                        Dim nIndex As Integer

                        nIndex = GetCommodityIndex(cmbCommodity.Text)
                        UpdateCustomValues(matFutures(nIndex), txtFuturesMinAdv, txtFuturesMinHits, txtFuturesMinDev, txtFuturesMinRewRisk)
                    End If
                Finally
                    mbSemaphore = False
                End Try
            End If

            lblFuturesMinAdv.Enabled = IsNumeric(txtFuturesMinAdv.Text)
            lblFuturesMinHits.Enabled = IsNumeric(txtFuturesMinHits.Text)
            lblFuturesMinDev.Enabled = IsNumeric(txtFuturesMinDev.Text)
            lblFuturesMinRewRisk.Enabled = IsNumeric(txtFuturesMinRewRisk.Text)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Funds version of StocksCheckedChanged, with the same index mapping.
    ''' </summary>
    Private Sub FundsCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optFundsCustom.CheckedChanged, optFunds60.CheckedChanged, optFunds65.CheckedChanged, optFunds50.CheckedChanged, optFunds75.CheckedChanged, optFunds70.CheckedChanged
        Dim sSource As String = String.Empty

        Try
            'only activate if checked by default
            If Not CType(sender, RadioButton).Checked Then
                Exit Sub
            End If

            Select Case True
                Case optFundsCustom.Checked
                    mtFunds.nIndex = 0
                Case optFunds50.Checked
                    mtFunds.nIndex = 5
                Case optFunds60.Checked
                    mtFunds.nIndex = 4
                Case optFunds65.Checked
                    mtFunds.nIndex = 3
                Case optFunds70.Checked
                    mtFunds.nIndex = 2
                Case optFunds75.Checked
                    mtFunds.nIndex = 1
            End Select

            If Not mbSemaphore Then
                Try
                    mbSemaphore = True
                    SetKBValue(txtFundsMinAdv, mtFunds.atKBLookup(mtFunds.nIndex).nMinAdvisor)
                    SetKBValue(txtFundsMinHits, mtFunds.atKBLookup(mtFunds.nIndex).nMinHits)
                    SetKBValue(txtFundsMinDev, mtFunds.atKBLookup(mtFunds.nIndex).fMinDeviation)
                    SetKBValue(txtFundsMinRewRisk, mtFunds.atKBLookup(mtFunds.nIndex).fMinRewardRisk)
                Finally
                    mbSemaphore = False
                End Try
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Funds version of StocksTextChanged.
    ''' </summary>
    Private Sub FundsTextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFundsMinAdv.TextChanged, txtFundsMinDev.TextChanged, txtFundsMinHits.TextChanged, txtFundsMinRewRisk.TextChanged
        Dim sSource As String = String.Empty

        Try
            If Not mbSemaphore Then
                Try
                    mbSemaphore = True
                    optFundsCustom.Checked = True
                    If optFundsCustom.Checked Then
                        UpdateCustomValues(mtFunds, txtFundsMinAdv, txtFundsMinHits, txtFundsMinDev, txtFundsMinRewRisk)
                    End If
                Finally
                    mbSemaphore = False
                End Try
            End If

            lblFundsMinAdv.Enabled = IsNumeric(txtFundsMinAdv.Text)
            lblFundsMinHits.Enabled = IsNumeric(txtFundsMinHits.Text)
            lblFundsMinDev.Enabled = IsNumeric(txtFundsMinDev.Text)
            lblFundsMinRewRisk.Enabled = IsNumeric(txtFundsMinRewRisk.Text)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sSource, True)
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Must be called before the control is used. The handlers read the fields set here, and the
    ''' Initialize calls below depend on them already being assigned, because checking an option
    ''' fills the boxes from these records.
    ''' </summary>
    Friend Sub Initialize(ByVal sPath As String, ByVal sUniqueID As String, ByVal tStocks As CBlockARM2R2.TypeCannedSettings, ByVal atFutures() As CBlockARM2R2.TypeCannedSettings, ByVal tFunds As CBlockARM2R2.TypeCannedSettings)
        Dim oIni As CIni
        Dim nTabDisplayed As Integer

        oIni = New CIni(sPath, sUniqueID)

        msPath = sPath
        msUniqueID = sUniqueID
        mtStocks = tStocks
        matFutures = atFutures
        mtFunds = tFunds

        'set control values based on mt_s
        InitializeStocks()
        InitializeFutures(oIni)
        InitializeFunds()

        'determine ENABLED state based on authorization
        tabStocks.Enabled = (goSecurity.AuthorizedARM2Stocks And mtStocks.bAvailable)
        TabFutures.Enabled = (goSecurity.AuthorizedARM2Futures And matFutures.Length > 0)
        TabFunds.Enabled = (goSecurity.AuthorizedARM2Funds And mtFunds.bAvailable)
        'activate last tab displayed
        nTabDisplayed = oIni.LoadData("General", "LastARM2R2TabDisplayed", 0)
        If tabSymbolType.TabPages(nTabDisplayed).Enabled Then
            tabSymbolType.SelectedIndex = nTabDisplayed
        Else
            If tabStocks.Enabled Then
                'just go with the default 0
            ElseIf TabFutures.Enabled Then
                tabSymbolType.SelectedIndex = 1
            ElseIf TabFunds.Enabled Then
                tabSymbolType.SelectedIndex = 2
            End If
        End If

        oIni.Dispose()
    End Sub

    ''' <summary>
    ''' Checks the option that matches mtStocks.nIndex, and the option set to True raises
    ''' StocksCheckedChanged, which fills the boxes. An index outside 0 to 5 checks no option and
    ''' fills nothing, and an unavailable record leaves the options untouched.
    ''' </summary>
    Private Sub InitializeStocks()
        If mtStocks.bAvailable Then
            optStocksCustom.Checked = (mtStocks.nIndex = 0)
            optStocks50.Checked = (mtStocks.nIndex = 5)
            optStocks60.Checked = (mtStocks.nIndex = 4)
            optStocks65.Checked = (mtStocks.nIndex = 3)
            optStocks70.Checked = (mtStocks.nIndex = 2)
            optStocks75.Checked = (mtStocks.nIndex = 1)
        End If
    End Sub

    ''' <summary>
    ''' Funds version of InitializeStocks, with the same index mapping.
    ''' </summary>
    Private Sub InitializeFunds()
        If mtFunds.bAvailable Then
            optFundsCustom.Checked = (mtFunds.nIndex = 0)
            optFunds50.Checked = (mtFunds.nIndex = 5)
            optFunds60.Checked = (mtFunds.nIndex = 4)
            optFunds65.Checked = (mtFunds.nIndex = 3)
            optFunds70.Checked = (mtFunds.nIndex = 2)
            optFunds75.Checked = (mtFunds.nIndex = 1)
        End If
    End Sub


    ''' <summary>
    ''' Fills the commodity dropdown with the names of elements 1 onward in sorted order, puts
    ''' element 0 in front of them, and then reselects the commodity saved by GetValues, defaulting
    ''' to element 0.
    ''' </summary>
    Private Sub InitializeFutures(ByVal oIni As CIni)
        If matFutures.Length > 0 Then

            'populate dropdown but firt sort after adding
            cmbCommodity.Items.Clear()
            cmbCommodity.Sorted = True
            For nIndex As Integer = 1 To matFutures.Length - 1
                cmbCommodity.Items.Add(matFutures(nIndex).sName)
            Next
            ' Sorting is turned off before the insert so that element 0 stays at position 0
            ' instead of being sorted in among the others.
            cmbCommodity.Sorted = False

            'now add the first one to make sure it is ever in the dropdown
            cmbCommodity.Items.Insert(0, matFutures(0).sName)

            'set to last commodity displayed
            cmbCommodity.Text = oIni.LoadData("General", "LastARM2R2CommodityDisplayed", matFutures(0).sName)

        End If
    End Sub

    ''' <summary>
    ''' Saves the displayed tab and commodity for the next Initialize, then returns the three
    ''' settings records as they were edited through the control.
    ''' </summary>
    Friend Sub GetValues(ByRef tStocks As CBlockARM2R2.TypeCannedSettings, ByRef atFutures() As CBlockARM2R2.TypeCannedSettings, ByRef tFunds As CBlockARM2R2.TypeCannedSettings)
        Dim oIni As CIni

        'saves tab being displayed
        oIni = New CIni(msPath, msUniqueID)
        oIni.SaveData("General", "LastARM2R2TabDisplayed", tabSymbolType.SelectedIndex)
        oIni.SaveData("General", "LastARM2R2CommodityDisplayed", cmbCommodity.Text)
        oIni.Dispose()
        oIni = Nothing

        'resets for the return
        tStocks = mtStocks
        atFutures = matFutures
        tFunds = mtFunds
    End Sub

    ''' <summary>
    ''' Checks the enabled tabs in the order stocks, funds, futures and stops at the first one that
    ''' fails, so at most one message box is shown.
    ''' </summary>
    Friend Function ValidateInput() As Boolean
        Dim bValid As Boolean

        bValid = True
        If tabStocks.Enabled Then
            bValid = bValid And ValidateStocksInput()
        End If
        If bValid And TabFunds.Enabled Then
            bValid = bValid And ValidateFundsInput()
        End If
        If bValid And TabFutures.Enabled Then
            bValid = bValid And ValidateFuturesInput()
        End If

        Return bValid
    End Function

    ''' <summary>
    ''' Empty boxes pass. The advisor must be a whole number from 0 to 100 after CInt rounding (for
    ''' example, 99.6 becomes 100 and passes), hits must not be negative, and deviation and
    ''' reward-risk only need to be numeric. Each failure shows a message and leaves through Exit
    ''' Function, which returns the default False.
    ''' </summary>
    Private Function ValidateStocksInput() As Boolean
        Dim nTemp As Integer

        'skip if not enabled
        If Not tabStocks.Enabled Then
            Return True
        End If

        If Len(Trim(txtStocksMinAdv.Text)) > 0 Then
            If Not IsNumeric(Trim(txtStocksMinAdv.Text)) Then
                MsgBox(modLocalize.TL("The minimum advisor value for stocks needs to be a numeric value!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If

            nTemp = CInt(Trim(txtStocksMinAdv.Text))
            If nTemp < 0 Or nTemp > 100 Then
                MsgBox(modLocalize.TL("The minimum advisor value needs to be between 0 and 100!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If
        End If

        If Len(Trim(txtStocksMinHits.Text)) > 0 Then
            If Not IsNumeric(Trim(txtStocksMinHits.Text)) Then
                MsgBox(modLocalize.TL("The minimum number of hits for stocks needs to be a numeric value!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If

            nTemp = CInt(Trim(txtStocksMinHits.Text))
            If nTemp < 0 Then
                MsgBox(modLocalize.TL("The minimum number of hits cannot be negative!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If
        End If

        If Len(Trim(txtStocksMinDev.Text)) > 0 Then
            If Not IsNumeric(txtStocksMinDev.Text) Then
                MsgBox(modLocalize.TL("The minimum deviation for stocks needs to be a numeric value!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If
        End If

        If Len(Trim(txtStocksMinRewRisk.Text)) > 0 Then
            If Not IsNumeric(txtStocksMinRewRisk.Text) Then
                MsgBox(modLocalize.TL("The minimum Reward-Risk value for stocks needs to be a numeric value!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Futures version of ValidateStocksInput with the same rules; it checks only the boxes of the
    ''' commodity currently shown.
    ''' </summary>
    Private Function ValidateFuturesInput() As Boolean
        Dim nTemp As Integer

        'skip if not enabled
        If Not TabFutures.Enabled Then
            Return True
        End If

        If Len(Trim(txtFuturesMinAdv.Text)) > 0 Then
            If Not IsNumeric(Trim(txtFuturesMinAdv.Text)) Then
                MsgBox(modLocalize.TL("The minimum advisor value for futures needs to be a numeric value!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If

            nTemp = CInt(Trim(txtFuturesMinAdv.Text))
            If nTemp < 0 Or nTemp > 100 Then
                MsgBox(modLocalize.TL("The minimum advisor value needs to be between 0 and 100!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If
        End If

        If Len(Trim(txtFuturesMinHits.Text)) > 0 Then
            If Not IsNumeric(Trim(txtFuturesMinHits.Text)) Then
                MsgBox(modLocalize.TL("The minimum number of hits for futures needs to be a numeric value!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If

            nTemp = CInt(Trim(txtFuturesMinHits.Text))
            If nTemp < 0 Then
                MsgBox(modLocalize.TL("The minimum number of hits cannot be negative!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If
        End If

        If Len(Trim(txtFuturesMinDev.Text)) > 0 Then
            If Not IsNumeric(txtFuturesMinDev.Text) Then
                MsgBox(modLocalize.TL("The minimum deviation for futures needs to be a numeric value!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If
        End If

        If Len(Trim(txtFuturesMinRewRisk.Text)) > 0 Then
            If Not IsNumeric(txtFuturesMinRewRisk.Text) Then
                MsgBox(modLocalize.TL("The minimum Reward-Risk value for futures needs to be a numeric value!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Funds version of ValidateStocksInput, with the same rules.
    ''' </summary>
    Private Function ValidateFundsInput() As Boolean
        Dim nTemp As Integer

        'skip if not enabled
        If Not TabFunds.Enabled Then
            Return True
        End If

        If Len(Trim(txtFundsMinAdv.Text)) > 0 Then
            If Not IsNumeric(Trim(txtFundsMinAdv.Text)) Then
                MsgBox(modLocalize.TL("The minimum advisor value for funds needs to be a numeric value!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If

            nTemp = CInt(Trim(txtFundsMinAdv.Text))
            If nTemp < 0 Or nTemp > 100 Then
                MsgBox(modLocalize.TL("The minimum advisor value needs to be between 0 and 100!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If
        End If

        If Len(Trim(txtFundsMinHits.Text)) > 0 Then
            If Not IsNumeric(Trim(txtFundsMinHits.Text)) Then
                MsgBox(modLocalize.TL("The minimum number of hits for funds needs to be a numeric value!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If

            nTemp = CInt(Trim(txtFundsMinHits.Text))
            If nTemp < 0 Then
                MsgBox(modLocalize.TL("The minimum number of hits cannot be negative!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If
        End If

        If Len(Trim(txtFundsMinDev.Text)) > 0 Then
            If Not IsNumeric(txtFundsMinDev.Text) Then
                MsgBox(modLocalize.TL("The minimum deviation for funds needs to be a numeric value!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If
        End If

        If Len(Trim(txtFundsMinRewRisk.Text)) > 0 Then
            If Not IsNumeric(txtFundsMinRewRisk.Text) Then
                MsgBox(modLocalize.TL("The minimum Reward-Risk value for funds needs to be a numeric value!"), MsgBoxStyle.Exclamation)
                Exit Function
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' The value -999 marks an unset entry and is shown as an empty box; any other value is shown
    ''' with Single.ToString, so 65 becomes "65" and 1.5 becomes "1.5".
    ''' </summary>
    Private Sub SetKBValue(ByVal oText As TextBox, ByVal fValue As Single)
        If fValue <> -999 Then
            oText.Text = fValue.ToString
        Else
            oText.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Finds the record whose sName equals the given name, ignoring case through
    ''' CompareMethod.Text. When no name matches, the function runs off its end and returns the
    ''' Integer default of 0, which is the first commodity.
    ''' </summary>
    Private Function GetCommodityIndex(ByVal sName As String) As Integer

        For nIndex As Integer = 0 To matFutures.Length - 1
            If StrComp(matFutures(nIndex).sName, sName, CompareMethod.Text) = 0 Then
                Return nIndex
            End If
        Next

    End Function

End Class
