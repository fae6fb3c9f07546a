' Lays out labelled inputs for a trading method's settings and moves them to and from one section
' of a CIni. LoadSettings fills the trade-plan list, then each input from its key, with a default
' for each missing key. SaveSettings writes the same keys back, so the two key lists must stay
' matched. SaveSettings converts numbers with Val, so text it cannot read is stored as 0;
' ValidateData reports the first such unusable input.
Option Strict Off
Option Explicit On

''' <summary>
''' The trading settings of a PrivoTra method (frmThrottleBase and the 100 forms): the trade plan
''' its orders use, the allocation per trade, how many symbols it holds, the VBA market filter,
''' symbol filter and ranking, and whether switching closes the open trades. They are kept in the
''' method's settings under the section given.
''' </summary>
Public Class ctlThrottleSettings
    Inherits ZenveLor.ctlBase

    Public WithEvents cmbTradeplan As New ComboBox
    Public WithEvents txtVBAAllocation As New TextBox
    Public WithEvents txtNumStocks As New TextBox
    Public WithEvents txtVBAMarketFilter As New TextBox
    Public WithEvents txtMarketSymbol As New TextBox
    Public WithEvents txtVBASymbolFilter As New TextBox
    Public WithEvents txtVBASymbolRanking As New TextBox
    Public WithEvents optRankDESC As New RadioButton
    Public WithEvents optRankASC As New RadioButton
    Public WithEvents chkCloseTradesWhenSwitching As New CheckBox
    Public WithEvents chkMarketFilterCloseExisting As New CheckBox

    ''' <summary>
    ''' Pseudo-plans placed after the brokerage's templates; TRADEPLAN_STRATEGY is also the default
    ''' and the fallback plan.
    ''' </summary>
    Private Const TRADEPLAN_STRATEGY As String = "(Strategy)"
    Private Const TRADEPLAN_NONE As String = "(None)"

    Public Sub New()
        ' The running top of the next row. Each AddRow moves it down 24: seven rows take it from 4
        ' to 172.
        Dim nTop As Integer = 4
        cmbTradeplan.DropDownStyle = ComboBoxStyle.DropDownList
        AddRow("Trade plan:", cmbTradeplan, nTop)
        AddRow("Allocation per trade (%):", txtVBAAllocation, nTop)
        AddRow("Number of symbols:", txtNumStocks, nTop)
        AddRow("Market filter (VBA):", txtVBAMarketFilter, nTop)
        AddRow("Market symbol:", txtMarketSymbol, nTop)
        AddRow("Symbol filter (VBA):", txtVBASymbolFilter, nTop)
        AddRow("Symbol ranking (VBA):", txtVBASymbolRanking, nTop)
        optRankDESC.Text = "Highest first"
        optRankASC.Text = "Lowest first"
        ' The two radio buttons share one parent, so checking one unchecks the other.
        optRankDESC.SetBounds(150, nTop, 110, 20)
        optRankASC.SetBounds(270, nTop, 110, 20)
        Controls.Add(optRankDESC)
        Controls.Add(optRankASC)
        nTop += 24
        chkCloseTradesWhenSwitching.Text = "Close open trades when switching"
        chkCloseTradesWhenSwitching.SetBounds(8, nTop, 300, 20)
        Controls.Add(chkCloseTradesWhenSwitching)
        nTop += 24
        chkMarketFilterCloseExisting.Text = "Close open positions when the market filter fails"
        chkMarketFilterCloseExisting.SetBounds(8, nTop, 400, 20)
        Controls.Add(chkMarketFilterCloseExisting)
        ' The height ends one row below the last check box: 172 + 24 + 24 = 220, so the size is
        ' 612 by 244.
        Size = New Size(612, nTop + 24)
    End Sub

    ''' <summary>
    ''' nTop is ByRef so each call places its row under the previous one. The label sits 3 pixels
    ''' lower to line up with the input's text.
    ''' </summary>
    Private Sub AddRow(ByVal sCaption As String, ByVal oControl As Control, ByRef nTop As Integer)
        Dim oLabel As New Label
        oLabel.Text = sCaption
        oLabel.SetBounds(8, nTop + 3, 140, 18)
        oControl.SetBounds(150, nTop, 440, 20)
        Controls.Add(oLabel)
        Controls.Add(oControl)
        nTop += 24
    End Sub

    ''' <summary>
    ''' Fills the trade plans (the templates of the brokerage, then the strategy's own plan and no
    ''' trading) and shows the settings stored under sSection.
    ''' </summary>
    Public Sub LoadSettings(ByVal oIni As CIni, ByVal sSection As String)
        Dim sTradeplan As String

        ' Cleared first so that loading again does not list the plans twice.
        cmbTradeplan.Items.Clear()
        If goBrokerManager IsNot Nothing AndAlso goBrokerManager.TradePlanManager IsNot Nothing Then
            For Each sName As String In goBrokerManager.TradePlanManager.TemplateNames
                cmbTradeplan.Items.Add(sName)
            Next
        End If
        ' The Contains checks keep a template with the same name as a pseudo-plan from appearing
        ' twice.
        If Not cmbTradeplan.Items.Contains(TRADEPLAN_STRATEGY) Then cmbTradeplan.Items.Add(TRADEPLAN_STRATEGY)
        If Not cmbTradeplan.Items.Contains(TRADEPLAN_NONE) Then cmbTradeplan.Items.Add(TRADEPLAN_NONE)
        sTradeplan = oIni.LoadData(sSection, "Tradeplan", TRADEPLAN_STRATEGY)
        ' A stored plan that is no longer listed falls back to the strategy's own plan.
        If cmbTradeplan.Items.Contains(sTradeplan) Then
            cmbTradeplan.SelectedItem = sTradeplan
        Else
            cmbTradeplan.SelectedItem = TRADEPLAN_STRATEGY
        End If

        ' Shown rounded to two decimals; the default is 5.
        txtVBAAllocation.Text = Math.Round(oIni.LoadData(sSection, "Allocation", 5.0#), 2).ToString
        txtNumStocks.Text = oIni.LoadData(sSection, "NumStocks", 1).ToString
        txtVBAMarketFilter.Text = oIni.LoadData(sSection, "VBAMarketFilter", "")
        txtMarketSymbol.Text = oIni.LoadData(sSection, "MarketSymbol", "")
        txtVBASymbolFilter.Text = oIni.LoadData(sSection, "VBASymbolFilter", "")
        txtVBASymbolRanking.Text = oIni.LoadData(sSection, "VBASymbolRanking", "")
        optRankDESC.Checked = oIni.LoadData(sSection, "RankDescending", True)
        ' Only the descending choice is stored; ascending is always its opposite.
        optRankASC.Checked = Not optRankDESC.Checked
        chkCloseTradesWhenSwitching.Checked = oIni.LoadData(sSection, "CloseTradesWhenSwitching", True)
        chkMarketFilterCloseExisting.Checked = oIni.LoadData(sSection, "MarketFilterCloseExisting", False)
    End Sub

    Public Sub SaveSettings(ByVal oIni As CIni, ByVal sSection As String)
        oIni.SaveData(sSection, "Tradeplan", CStr(cmbTradeplan.SelectedItem))
        ' Val reads the leading number: "12.5%" saves 12.5 and "abc" saves 0. CInt then rounds the
        ' symbol count, so "2.6" saves 3.
        oIni.SaveData(sSection, "Allocation", CDbl(Val(txtVBAAllocation.Text)))
        oIni.SaveData(sSection, "NumStocks", CInt(Val(txtNumStocks.Text)))
        ' The filter and symbol texts are stored trimmed.
        oIni.SaveData(sSection, "VBAMarketFilter", txtVBAMarketFilter.Text.Trim)
        oIni.SaveData(sSection, "MarketSymbol", txtMarketSymbol.Text.Trim)
        oIni.SaveData(sSection, "VBASymbolFilter", txtVBASymbolFilter.Text.Trim)
        oIni.SaveData(sSection, "VBASymbolRanking", txtVBASymbolRanking.Text.Trim)
        oIni.SaveData(sSection, "RankDescending", optRankDESC.Checked)
        oIni.SaveData(sSection, "CloseTradesWhenSwitching", chkCloseTradesWhenSwitching.Checked)
        oIni.SaveData(sSection, "MarketFilterCloseExisting", chkMarketFilterCloseExisting.Checked)
    End Sub

    ''' <summary>The first setting that can't be used, in sErrorMsg; True when all can.</summary>
    Public Function ValidateData(ByRef sErrorMsg As String) As Boolean
        sErrorMsg = ""
        ' Checks run in this order and stop at the first failure. IsNumeric accepts decimals, but
        ' CInt rounds them: "0.4" becomes 0 and fails.
        If Not (IsNumeric(txtNumStocks.Text.Trim) AndAlso CInt(txtNumStocks.Text.Trim) > 0) Then
            sErrorMsg = "Number of symbols needs to be a positive number."
            Return False
        End If
        ' The range is above 0 and up to 100: "100" passes and "0" fails.
        If Not (IsNumeric(txtVBAAllocation.Text.Trim) AndAlso CDbl(txtVBAAllocation.Text.Trim) > 0 AndAlso CDbl(txtVBAAllocation.Text.Trim) <= 100) Then
            sErrorMsg = "Allocation per trade needs to be a percentage above 0 and up to 100."
            Return False
        End If
        ' A market filter needs a market symbol, but a market symbol without a filter is accepted.
        If txtVBAMarketFilter.Text.Trim.Length > 0 AndAlso txtMarketSymbol.Text.Trim.Length = 0 Then
            sErrorMsg = "The market filter needs a market symbol."
            Return False
        End If
        Return True
    End Function
End Class
