' Edits one alert's settings in a dialog whose controls are all built in code and placed at fixed
' pixel positions. Initialize must run first: it fills the period list and the type list, and it
' sets group or symbol mode through msGroup. InitRegularAlert, InitTrendlineAlert and InitData
' then pick list entries by matching values, so they find nothing to select without that first
' call. Changing the type turns on only the inputs that type uses. OK checks the entries, and the
' caller then copies them onto an IAlert with GetValues. The trendline fields and the period
' arrays carry state from the Init calls through to GetValues.
Option Strict Off
Option Explicit On

Imports enuAlertType = ZenveLor.IAlertManager.enuAlertType

''' <summary>
''' The alert editor: what an alert watches (a real-time field against a limit, a new signal, a new
''' pattern or an indicator, of one symbol, a group or any symbol), on which periodicity and
''' compression, and what it does when it fires (sound, message, chart). CAlertManager and
''' CVTAlertManager open it for a new alert (Initialize with a symbol or group, then
''' InitRegularAlert or InitTrendlineAlert) or an existing one (Initialize with the alert, or
''' InitData), show it, and on OK take the settings with GetValues.
''' </summary>
Public Class frmEditAlert
    Inherits ZenveLor.frmBase

    ' AlertType bits (CVTAlertManager.CheckAlert): 1 plays the sound, 2 shows the message.
    Private Const ALERT_ACTION_SOUND As Integer = 1
    Private Const ALERT_ACTION_MESSAGE As Integer = 2

    ''' <summary>
    ''' lblSymbol has no text here because Initialize sets it to "Symbol" or "Group" for the mode.
    ''' </summary>
    Private lblSymbol As New Label With {.Left = 8, .Top = 12, .Width = 90}
    Private txtSymbol As New TextBox With {.Left = 104, .Top = 9, .Width = 120}
    Private lblType As New Label With {.Left = 8, .Top = 40, .Width = 90, .Text = TL("Alert on")}
    ''' <summary>
    ''' DropDownList allows only listed entries, so every selected item is a CAlertTypeItem, which
    ''' SelectedType casts to; WithEvents lets the index change drive which inputs are enabled.
    ''' </summary>
    Private WithEvents cmbType As New ComboBox With {.Left = 104, .Top = 37, .Width = 220, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private lblPC As New Label With {.Left = 8, .Top = 68, .Width = 90, .Text = TL("Period")}
    ''' <summary>
    ''' Entry i of this list stands for manPeriodicity(i) with manCompression(i); GetValues and
    ''' SelectPC rely on that index match.
    ''' </summary>
    Private cmbPC As New ComboBox With {.Left = 104, .Top = 65, .Width = 120, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private lblLimit As New Label With {.Left = 8, .Top = 96, .Width = 90, .Text = TL("Limit")}
    Private txtLimit As New TextBox With {.Left = 104, .Top = 93, .Width = 80}
    ''' <summary>
    ''' Index 0 means at or above and index 1 means at or below; GetValues stores index 1 as
    ''' DirectionBelow.
    ''' </summary>
    Private cmbDirection As New ComboBox With {.Left = 190, .Top = 93, .Width = 134, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private lblSignal As New Label With {.Left = 8, .Top = 124, .Width = 90, .Text = TL("Signals")}
    Private chkFlip As New CheckBox With {.Left = 104, .Top = 121, .Width = 70, .Text = TL("New")}
    Private chkEnter As New CheckBox With {.Left = 176, .Top = 121, .Width = 90, .Text = TL("Reinforcing")}
    Private chkExit As New CheckBox With {.Left = 268, .Top = 121, .Width = 56, .Text = TL("Exit")}
    Private chkBias As New CheckBox With {.Left = 104, .Top = 143, .Width = 70, .Text = TL("Pending")}
    Private chkTrend As New CheckBox With {.Left = 176, .Top = 143, .Width = 90, .Text = TL("Trending")}
    Private lblSigDirection As New Label With {.Left = 8, .Top = 170, .Width = 90, .Text = TL("Side")}
    ''' <summary>
    ''' The list index is cast to and from enuSignalAlertDirections (InitData, GetValues), so the
    ''' order Both, Long, Short is read as the enum's values.
    ''' </summary>
    Private cmbSigDirection As New ComboBox With {.Left = 104, .Top = 167, .Width = 120, .DropDownStyle = ComboBoxStyle.DropDownList}
    Private lblStrategy As New Label With {.Left = 8, .Top = 198, .Width = 90, .Text = TL("Strategy")}
    Private txtStrategy As New TextBox With {.Left = 104, .Top = 195, .Width = 220}
    Private lblPatterns As New Label With {.Left = 8, .Top = 226, .Width = 90, .Text = TL("Patterns")}
    Private txtPatterns As New TextBox With {.Left = 104, .Top = 223, .Width = 220}
    Private lblLong As New Label With {.Left = 8, .Top = 254, .Width = 90, .Text = TL("Long rule")}
    Private txtLongIndicator As New TextBox With {.Left = 104, .Top = 251, .Width = 220}
    Private lblShort As New Label With {.Left = 8, .Top = 282, .Width = 90, .Text = TL("Short rule")}
    Private txtShortIndicator As New TextBox With {.Left = 104, .Top = 279, .Width = 220}
    Private chkGTC As New CheckBox With {.Left = 104, .Top = 307, .Width = 220, .Text = TL("Good till cancelled")}
    Private chkAlwaysActive As New CheckBox With {.Left = 104, .Top = 329, .Width = 220, .Text = TL("Stay active after it fires")}
    ''' <summary>
    ''' Checked by default so a new alert shows a message; InitData replaces this with the alert's
    ''' AlertType bit.
    ''' </summary>
    Private chkMessage As New CheckBox With {.Left = 104, .Top = 351, .Width = 220, .Text = TL("Show a message"), .Checked = True}
    Private chkShowChart As New CheckBox With {.Left = 104, .Top = 373, .Width = 220, .Text = TL("Show the chart")}
    Private chkSound As New CheckBox With {.Left = 104, .Top = 395, .Width = 70, .Text = TL("Sound")}
    Private txtWAVPath As New TextBox With {.Left = 176, .Top = 393, .Width = 120}
    Private WithEvents cmdBrowse As New Button With {.Left = 298, .Top = 392, .Width = 26, .Text = "..."}
    Private lblPlayTimes As New Label With {.Left = 8, .Top = 424, .Width = 90, .Text = TL("Play times")}
    ''' <summary>
    ''' InitData clamps stored values into 1..99 because a NumericUpDown rejects a Value outside
    ''' Minimum..Maximum.
    ''' </summary>
    Private numPlayTimes As New NumericUpDown With {.Left = 104, .Top = 421, .Width = 60, .Minimum = 1, .Maximum = 99, .Value = 1}
    Private lblTimeout As New Label With {.Left = 170, .Top = 424, .Width = 80, .Text = TL("Timeout (s)")}
    ''' <summary>
    ''' 0 to 86400 seconds, up to one day.
    ''' </summary>
    Private numTimeout As New NumericUpDown With {.Left = 252, .Top = 421, .Width = 72, .Minimum = 0, .Maximum = 86400}
    ''' <summary>
    ''' cmdOK sets no DialogResult of its own, so the dialog stays open until cmdOK_Click accepts
    ''' the entries; cmdCancel closes it directly.
    ''' </summary>
    Private WithEvents cmdOK As New Button With {.Left = 168, .Top = 456, .Width = 75, .Text = TL("OK")}
    Private cmdCancel As New Button With {.Left = 249, .Top = 456, .Width = 75, .Text = TL("Cancel"), .DialogResult = DialogResult.Cancel}

    Private moOTUtility As IOTUtility
    ''' <summary>
    ''' Parallel arrays taken from the caller as given, possibly Nothing; only the first Math.Min of
    ''' their lengths pairs are used.
    ''' </summary>
    Private manPeriodicity() As enuPeriodicity
    Private manCompression() As Short
    ''' <summary>
    ''' Not empty means group mode: the type list, the locked symbol box and the symbol GetValues
    ''' writes all follow from it.
    ''' </summary>
    Private msGroup As String = ""
    ''' <summary>
    ''' Set by InitTrendlineAlert or InitData; it keeps the limit and the type locked and makes
    ''' GetValues write the line's two points.
    ''' </summary>
    Private mbTrendline As Boolean
    ''' <summary>
    ''' Stays Date.MinValue unless a trendline supplies it; GetValues uses it only then.
    ''' </summary>
    Private mdCreateDate As Date
    Private mdX1 As Date, mdX2 As Date
    Private mfY1 As Single, mfY2 As Single

    Public Sub New()
        Me.Text = TL("Alert")
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ClientSize = New Drawing.Size(336, 490)
        cmbDirection.Items.AddRange(New Object() {TL("At or above"), TL("At or below")})
        cmbDirection.SelectedIndex = 0
        cmbSigDirection.Items.AddRange(New Object() {TL("Both"), TL("Long"), TL("Short")})
        cmbSigDirection.SelectedIndex = 0
        Me.Controls.AddRange(New Control() {lblSymbol, txtSymbol, lblType, cmbType, lblPC, cmbPC, lblLimit, txtLimit, cmbDirection,
                                            lblSignal, chkFlip, chkEnter, chkExit, chkBias, chkTrend, lblSigDirection, cmbSigDirection,
                                            lblStrategy, txtStrategy, lblPatterns, txtPatterns, lblLong, txtLongIndicator, lblShort, txtShortIndicator,
                                            chkGTC, chkAlwaysActive, chkMessage, chkShowChart, chkSound, txtWAVPath, cmdBrowse,
                                            lblPlayTimes, numPlayTimes, lblTimeout, numTimeout, cmdOK, cmdCancel})
        ' Enter goes through cmdOK_Click validation; Esc cancels.
        Me.AcceptButton = cmdOK
        Me.CancelButton = cmdCancel
    End Sub

    ''' <summary>
    ''' A new alert on sSymbol, or on the group sGroup when it is given (its types are then the
    ''' by-group ones); the periods offered are the loaded ones (anPeriodicity with anCompression).
    ''' </summary>
    Public Sub Initialize(ByVal sSymbol As String, ByVal sGroup As String, ByVal anPeriodicity() As enuPeriodicity, ByVal anCompression() As Short, ByVal oOTUtility As IOTUtility)
        moOTUtility = oOTUtility
        msGroup = If(sGroup, "")
        manPeriodicity = anPeriodicity
        manCompression = anCompression

        ' The period list is rebuilt from the arrays on each call.
        cmbPC.Items.Clear()
        If manPeriodicity IsNot Nothing AndAlso manCompression IsNot Nothing Then
            ' For example, 3 periodicities with 2 compressions give 2 entries, so a selected index
            ' is always valid in both arrays.
            For nIndex As Integer = 0 To Math.Min(manPeriodicity.Length, manCompression.Length) - 1
                cmbPC.Items.Add(CProfile.GetPeriodDescription(manPeriodicity(nIndex), manCompression(nIndex)))
            Next
        End If
        ' With no periods, nothing is selected; GetValues then leaves the alert's period unchanged
        ' and OK does not ask for one.
        If cmbPC.Items.Count > 0 Then cmbPC.SelectedIndex = 0

        cmbType.Items.Clear()
        ' Group mode offers only the by-group types and shows the group name, read-only, in the
        ' symbol box.
        If msGroup.Length > 0 Then
            lblSymbol.Text = TL("Group")
            txtSymbol.Text = msGroup
            txtSymbol.ReadOnly = True
            AddTypes(enuAlertType.ALERT_NewSignalByGroup, enuAlertType.ALERT_NewPatternByGroup, enuAlertType.ALERT_IndicatorByGroup)
        Else
            lblSymbol.Text = TL("Symbol")
            txtSymbol.Text = If(sSymbol, "")
            ' Symbol mode offers the real-time field types, the per-symbol signal, pattern and
            ' indicator types, and the any-symbol ones.
            AddTypes(enuAlertType.ALERT_rtLast, enuAlertType.ALERT_rtBid, enuAlertType.ALERT_rtAsk, enuAlertType.ALERT_rtHigh,
                     enuAlertType.ALERT_rtLow, enuAlertType.ALERT_rtOpen, enuAlertType.ALERT_rtPrevClose, enuAlertType.ALERT_rtNet,
                     enuAlertType.ALERT_rtNetPct, enuAlertType.ALERT_rtVolume, enuAlertType.ALERT_rtTradeSize, enuAlertType.ALERT_rtBidSize,
                     enuAlertType.ALERT_rtAskSize, enuAlertType.ALERT_rtOpenInt, enuAlertType.ALERT_rt52WeekHigh, enuAlertType.ALERT_rt52WeekLow,
                     enuAlertType.ALERT_NewSignal, enuAlertType.ALERT_NewPattern, enuAlertType.ALERT_Indicator,
                     enuAlertType.ALERT_NewSignalAnySymbol, enuAlertType.ALERT_NewPatternAnySymbol, enuAlertType.ALERT_IndicatorAnySymbol)
        End If
        ' Selecting the first type raises cmbType_SelectedIndexChanged, which enables the inputs
        ' for that type.
        If cmbType.Items.Count > 0 Then cmbType.SelectedIndex = 0
    End Sub

    ''' <summary>An existing alert: the editor opened on its symbol (or group) and its settings.</summary>
    Public Sub Initialize(ByVal oAlert As IAlert, ByVal anPeriodicity() As enuPeriodicity, ByVal anCompression() As Short, ByVal oOTUtility As IOTUtility)
        ' GetValues stores a group alert's group name in Symbol, so that value goes back in as
        ' sGroup.
        If IsGroupType(oAlert.RTField) Then
            Initialize("", oAlert.Symbol, anPeriodicity, anCompression, oOTUtility)
        Else
            Initialize(oAlert.Symbol, "", anPeriodicity, anCompression, oOTUtility)
        End If
        ' InitData comes after Initialize because it selects among the entries Initialize just
        ' added.
        InitData(oAlert)
    End Sub

    ''' <summary>A price alert on the last trade at fPrice (above the market when it is above).</summary>
    Public Sub InitRegularAlert(ByVal sSymbol As String, ByVal fPrice As Single)
        ' In group mode the box holds the group name, which must stay.
        If msGroup.Length = 0 Then txtSymbol.Text = If(sSymbol, "")
        ' If ALERT_rtLast is not offered, as in group mode, SelectType leaves the current type
        ' selected.
        SelectType(enuAlertType.ALERT_rtLast)
        ' A price of 0 counts as no price given and leaves the limit blank.
        If fPrice <> 0 Then txtLimit.Text = fPrice.ToString(Globalization.CultureInfo.CurrentCulture)
    End Sub

    ''' <summary>
    ''' An alert on a trend line from (dX1, fY1) to (dX2, fY2) on the chart's period: it fires when
    ''' the last trade crosses the line from the side given by bAboveTrendline.
    ''' </summary>
    Public Sub InitTrendlineAlert(ByVal sSymbol As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal dCreateDate As Date,
                                  ByVal dX1 As Date, ByVal fY1 As Single, ByVal dX2 As Date, ByVal fY2 As Single, ByVal bAboveTrendline As Boolean)
        ' Set before SelectType so that the type handler it triggers keeps txtLimit disabled.
        mbTrendline = True
        mdCreateDate = dCreateDate
        mdX1 = dX1 : mfY1 = fY1 : mdX2 = dX2 : mfY2 = fY2
        txtSymbol.Text = If(sSymbol, "")
        txtSymbol.ReadOnly = True
        SelectType(enuAlertType.ALERT_rtLast)
        cmbType.Enabled = False
        SelectPC(nPeriodicity, nCompression)
        ' The limit shows the line's second price and cannot be edited; OK does not check it, and
        ' GetValues still parses it into Limit.
        txtLimit.Text = fY2.ToString(Globalization.CultureInfo.CurrentCulture)
        txtLimit.Enabled = False
        ' Above the line selects "At or above", which GetValues stores as DirectionBelow False and
        ' PriceAbove True.
        cmbDirection.SelectedIndex = If(bAboveTrendline, 0, 1)
    End Sub

    ''' <summary>Shows an alert's settings.</summary>
    Public Sub InitData(ByVal oAlert As IAlert)
        With oAlert
            ' For a group alert, Symbol is the group name that Initialize already placed in the
            ' box.
            If Not IsGroupType(.RTField) Then txtSymbol.Text = .Symbol
            ' Selecting the type runs the enabling handler first; the values below are filled in
            ' afterwards.
            SelectType(.RTField)
            SelectPC(.Periodicity, .Compression)
            txtLimit.Text = .Limit.ToString(Globalization.CultureInfo.CurrentCulture)
            cmbDirection.SelectedIndex = If(.DirectionBelow, 1, 0)
            ' Each box reads one flag of AlertSignalType, and GetValues ORs the same five flags
            ' back; Exit maps to ExitLong and Trending to TrendLong.
            chkFlip.Checked = (.AlertSignalType And enuSignalTypes.Flip) <> 0
            chkEnter.Checked = (.AlertSignalType And enuSignalTypes.Enter) <> 0
            chkExit.Checked = (.AlertSignalType And enuSignalTypes.ExitLong) <> 0
            chkBias.Checked = (.AlertSignalType And enuSignalTypes.Bias) <> 0
            chkTrend.Checked = (.AlertSignalType And enuSignalTypes.TrendLong) <> 0
            ' The stored direction value is used as the list index.
            cmbSigDirection.SelectedIndex = CInt(.AlertSignalDirection)
            txtStrategy.Text = If(.Strategy, "")
            ' The patterns are joined with ", "; GetValues splits on commas and trims, so "A, B"
            ' comes back as {"A","B"}.
            txtPatterns.Text = If(.AlertPatterns Is Nothing, "", String.Join(", ", .AlertPatterns))
            txtLongIndicator.Text = If(.LongIndicator, "")
            txtShortIndicator.Text = If(.ShortIndicator, "")
            chkGTC.Checked = .GTC
            chkAlwaysActive.Checked = .AlertAlwaysActive
            ' AlertType is a bit set; for example, 3 checks both Sound and Message.
            chkSound.Checked = (.AlertType And ALERT_ACTION_SOUND) <> 0
            chkMessage.Checked = (.AlertType And ALERT_ACTION_MESSAGE) <> 0
            chkShowChart.Checked = .ShowChart
            txtWAVPath.Text = If(.WAVPath, "")
            ' Out-of-range stored values are pulled to the nearest limit, for example PlayTimes 0
            ' becomes 1 and 150 becomes 99.
            numPlayTimes.Value = Math.Max(numPlayTimes.Minimum, Math.Min(numPlayTimes.Maximum, .PlayTimes))
            numTimeout.Value = Math.Max(numTimeout.Minimum, Math.Min(numTimeout.Maximum, .Timeout))
            ' Only a trendline alert changes the trendline state; otherwise it keeps its defaults.
            If .Trendline Then
                mbTrendline = True
                mdX1 = .TrendlineDate1 : mfY1 = .TrendlinePrice1
                mdX2 = .TrendlineDate2 : mfY2 = .TrendlinePrice2
                mdCreateDate = .DateCreated
                ' Disabled here because the type handler ran at SelectType, before mbTrendline
                ' became True.
                txtLimit.Enabled = False
                cmbType.Enabled = False
            End If
        End With
    End Sub

    ''' <summary>Puts the settings on oAlert; a new alert becomes active, created now.</summary>
    Public Sub GetValues(ByVal oAlert As IAlert)
        ' ALERT_Undefined when no type is selected.
        Dim nType As enuAlertType = SelectedType()
        Dim nSignals As Integer

        With oAlert
            .RTField = nType
            ' There are three symbol cases: the group name as a composite, the all-symbols marker
            ' with default country, exchange and type, or the typed symbol looked up.
            If msGroup.Length > 0 Then
                .Symbol = msGroup
                ' A group's alert is kept as a composite symbol's, as the alert manager loads group alerts.
                .SymbolType = enuSymbolType.enuSymbolTypeComposite
            ElseIf IsAnySymbolType(nType) Then
                .Symbol = CAlertUtil.AllSymbols
                .Country = CAlertUtil.DefaultCountry
                .Exchange = CAlertUtil.DefaultExchange
                .SymbolType = CAlertUtil.DefaultSymbolType
            Else
                ' Trimmed and upper-cased, so " msft " is stored as "MSFT".
                SetSymbol(oAlert, txtSymbol.Text.Trim.ToUpper)
            End If
            If cmbPC.SelectedIndex >= 0 Then
                .Periodicity = manPeriodicity(cmbPC.SelectedIndex)
                .Compression = manCompression(cmbPC.SelectedIndex)
            End If
            ' An empty or unparsable limit is stored as 0; OK rejects unparsable text only for
            ' value types that are not trendlines.
            .Limit = ParseSingle(txtLimit.Text)
            .DirectionBelow = (cmbDirection.SelectedIndex = 1)
            If chkFlip.Checked Then nSignals = nSignals Or enuSignalTypes.Flip
            If chkEnter.Checked Then nSignals = nSignals Or enuSignalTypes.Enter
            If chkExit.Checked Then nSignals = nSignals Or enuSignalTypes.ExitLong
            If chkBias.Checked Then nSignals = nSignals Or enuSignalTypes.Bias
            If chkTrend.Checked Then nSignals = nSignals Or enuSignalTypes.TrendLong
            .AlertSignalType = nSignals
            ' Math.Max turns no selection (-1) into index 0.
            .AlertSignalDirection = CType(Math.Max(0, cmbSigDirection.SelectedIndex), enuSignalAlertDirections)
            .Strategy = txtStrategy.Text.Trim
            ' An empty box stores Nothing; otherwise every comma-separated piece is kept, trimmed.
            .AlertPatterns = If(txtPatterns.Text.Trim.Length = 0, Nothing,
                                Array.ConvertAll(txtPatterns.Text.Split(","c), Function(s As String) s.Trim))
            .LongIndicator = txtLongIndicator.Text
            .ShortIndicator = txtShortIndicator.Text
            .GTC = chkGTC.Checked
            .AlertAlwaysActive = chkAlwaysActive.Checked
            ' For example, Sound and Message both checked give 1 Or 2 = 3.
            .AlertType = If(chkSound.Checked, ALERT_ACTION_SOUND, 0) Or If(chkMessage.Checked, ALERT_ACTION_MESSAGE, 0)
            .ShowChart = chkShowChart.Checked
            .WAVPath = txtWAVPath.Text.Trim
            .PlayTimes = CInt(numPlayTimes.Value)
            .Timeout = CInt(numTimeout.Value)
            ' The points are written only when True; otherwise the alert's earlier points stay.
            .Trendline = mbTrendline
            If mbTrendline Then
                .TrendlineDate1 = mdX1 : .TrendlinePrice1 = mfY1
                .TrendlineDate2 = mdX2 : .TrendlinePrice2 = mfY2
            End If
            ' An alert with no creation date or with ID 0 counts as new: it gets the trendline's
            ' creation date when one is set, otherwise Now, and becomes Active. Existing alerts
            ' keep their date and status.
            If .DateCreated = Date.MinValue OrElse .AlertID = 0 Then
                .DateCreated = If(mbTrendline AndAlso mdCreateDate <> Date.MinValue, mdCreateDate, Now)
                .Status = IAlertManager.enuAlertStatus.Alert_Active
            End If
        End With
        ' Done after the With block so PriceAbove is the inverse of the DirectionBelow value just
        ' written.
        If TypeOf oAlert Is CVTAlert Then CType(oAlert, CVTAlert).PriceAbove = Not oAlert.DirectionBelow
    End Sub

    Private Sub cmbType_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbType.SelectedIndexChanged
        Dim nType As enuAlertType = SelectedType()
        ' A type above zero is treated as one compared against the limit; this includes no type
        ' other than the positive ones.
        Dim bValue As Boolean = nType > 0
        Dim bSignal As Boolean = IsSignalType(nType)
        Dim bPattern As Boolean = IsPatternType(nType)
        Dim bIndicator As Boolean = IsIndicatorType(nType)
        ' A trendline keeps its limit locked.
        txtLimit.Enabled = bValue AndAlso Not mbTrendline
        cmbDirection.Enabled = bValue
        ' The signal checkboxes and the strategy box apply only to signal types.
        For Each oControl As Control In New Control() {chkFlip, chkEnter, chkExit, chkBias, chkTrend, txtStrategy}
            oControl.Enabled = bSignal
        Next
        cmbSigDirection.Enabled = bSignal OrElse bPattern OrElse bIndicator
        txtPatterns.Enabled = bPattern
        txtLongIndicator.Enabled = bIndicator
        txtShortIndicator.Enabled = bIndicator
        ' Stay active applies only to types that are not limit comparisons.
        chkAlwaysActive.Enabled = Not bValue
        ' Group and any-symbol alerts do not use the typed symbol.
        txtSymbol.Enabled = msGroup.Length = 0 AndAlso Not IsAnySymbolType(nType)
    End Sub

    Private Sub cmdBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBrowse.Click
        ' The dialog opens on the current path, and picking a file also turns the sound on.
        Using dlg As New OpenFileDialog With {.Filter = TL("Sounds") & " (*.wav)|*.wav", .FileName = txtWAVPath.Text}
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                txtWAVPath.Text = dlg.FileName
                chkSound.Checked = True
            End If
        End Using
    End Sub

    ''' <summary>
    ''' The checks run in order and only the first failure is shown; DialogResult is set only when
    ''' all pass, which closes the modal dialog.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        Dim nType As enuAlertType = SelectedType()
        Dim sMessage As String = ""
        If msGroup.Length = 0 AndAlso Not IsAnySymbolType(nType) AndAlso txtSymbol.Text.Trim.Length = 0 Then
            sMessage = TL("Enter a symbol.")
        ElseIf nType > 0 AndAlso Not mbTrendline AndAlso Not Single.TryParse(txtLimit.Text, Nothing) Then
            sMessage = TL("Enter the limit as a number.")
        ElseIf IsSignalType(nType) AndAlso Not (chkFlip.Checked OrElse chkEnter.Checked OrElse chkExit.Checked OrElse chkBias.Checked OrElse chkTrend.Checked) Then
            sMessage = TL("Choose the signals to watch.")
        ElseIf IsPatternType(nType) AndAlso txtPatterns.Text.Trim.Length = 0 Then
            sMessage = TL("Enter the patterns to watch.")
        ElseIf IsIndicatorType(nType) AndAlso txtLongIndicator.Text.Trim.Length = 0 AndAlso txtShortIndicator.Text.Trim.Length = 0 Then
            sMessage = TL("Enter a long or a short rule.")
        ElseIf cmbPC.Items.Count > 0 AndAlso cmbPC.SelectedIndex < 0 Then
            sMessage = TL("Choose the period.")
        End If
        If sMessage.Length > 0 Then
            MessageBox.Show(Me, sMessage, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>The symbol with its country, exchange and type as the program knows it.</summary>
    Private Sub SetSymbol(ByVal oAlert As IAlert, ByVal sSymbol As String)
        Dim oSymbol As INSSymbol = Nothing
        ' If there is no utility, no symbol, or the lookup fails, only the symbol text is stored
        ' and the alert's country, exchange and type stay as they were.
        If moOTUtility IsNot Nothing AndAlso sSymbol.Length > 0 AndAlso moOTUtility.GetSymbolInfo(sSymbol, "", oSymbol) AndAlso oSymbol IsNot Nothing Then
            If TypeOf oAlert Is CVTAlert Then
                ' A CVTAlert also receives the details through SetAlertSymbolInfo before the
                ' interface properties are set.
                CType(oAlert, CVTAlert).SetAlertSymbolInfo(oSymbol.Symbol, oSymbol.Country, oSymbol.Exchange, oSymbol.SymbolType)
            End If
            oAlert.Symbol = oSymbol.Symbol
            oAlert.Country = oSymbol.Country
            oAlert.Exchange = oSymbol.Exchange
            oAlert.SymbolType = oSymbol.SymbolType
        Else
            oAlert.Symbol = sSymbol
        End If
    End Sub

    Private Sub AddTypes(ByVal ParamArray anType() As enuAlertType)
        For Each nType As enuAlertType In anType
            ' Each type is wrapped so the list shows its name and still keeps the enum value.
            cmbType.Items.Add(New CAlertTypeItem(nType))
        Next
    End Sub

    Private Sub SelectType(ByVal nType As enuAlertType)
        ' A linear search; no match leaves the selection unchanged.
        For nIndex As Integer = 0 To cmbType.Items.Count - 1
            If CType(cmbType.Items(nIndex), CAlertTypeItem).AlertType = nType Then
                cmbType.SelectedIndex = nIndex
                Exit Sub
            End If
        Next
    End Sub

    Private Function SelectedType() As enuAlertType
        If cmbType.SelectedItem Is Nothing Then Return enuAlertType.ALERT_Undefined
        Return CType(cmbType.SelectedItem, CAlertTypeItem).AlertType
    End Function

    Private Sub SelectPC(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        If manPeriodicity Is Nothing OrElse manCompression Is Nothing Then Exit Sub
        ' Bounded by both arrays and the list, so the index is valid in all three; no match leaves
        ' the selection unchanged.
        For nIndex As Integer = 0 To Math.Min(Math.Min(manPeriodicity.Length, manCompression.Length), cmbPC.Items.Count) - 1
            If manPeriodicity(nIndex) = nPeriodicity AndAlso manCompression(nIndex) = nCompression Then
                cmbPC.SelectedIndex = nIndex
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Parses with the current culture; for example, "abc" gives 0.
    ''' </summary>
    Private Shared Function ParseSingle(ByVal sText As String) As Single
        Dim fValue As Single
        If Single.TryParse(sText, fValue) Then Return fValue
        Return 0
    End Function

    Private Shared Function IsGroupType(ByVal nType As enuAlertType) As Boolean
        Return nType = enuAlertType.ALERT_NewSignalByGroup OrElse nType = enuAlertType.ALERT_NewPatternByGroup OrElse nType = enuAlertType.ALERT_IndicatorByGroup
    End Function

    Private Shared Function IsAnySymbolType(ByVal nType As enuAlertType) As Boolean
        Return nType = enuAlertType.ALERT_NewSignalAnySymbol OrElse nType = enuAlertType.ALERT_NewPatternAnySymbol OrElse nType = enuAlertType.ALERT_IndicatorAnySymbol
    End Function

    ''' <summary>
    ''' Each family (signal, pattern, indicator) covers its per-symbol, by-group and any-symbol
    ''' types; the enabling and validation code tests the family.
    ''' </summary>
    Private Shared Function IsSignalType(ByVal nType As enuAlertType) As Boolean
        Return nType = enuAlertType.ALERT_NewSignal OrElse nType = enuAlertType.ALERT_NewSignalByGroup OrElse nType = enuAlertType.ALERT_NewSignalAnySymbol
    End Function

    Private Shared Function IsPatternType(ByVal nType As enuAlertType) As Boolean
        Return nType = enuAlertType.ALERT_NewPattern OrElse nType = enuAlertType.ALERT_NewPatternByGroup OrElse nType = enuAlertType.ALERT_NewPatternAnySymbol
    End Function

    Private Shared Function IsIndicatorType(ByVal nType As enuAlertType) As Boolean
        Return nType = enuAlertType.ALERT_Indicator OrElse nType = enuAlertType.ALERT_IndicatorByGroup OrElse nType = enuAlertType.ALERT_IndicatorAnySymbol
    End Function

    ''' <summary>An alert type in the list, shown by its name.</summary>
    Private Class CAlertTypeItem
        ''' <summary>
        ''' The value SelectType matches and SelectedType returns.
        ''' </summary>
        Public ReadOnly AlertType As enuAlertType
        Public Sub New(ByVal nType As enuAlertType)
            AlertType = nType
        End Sub
        ''' <summary>
        ''' The ComboBox shows this text for the entry.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return CAlertUtil.AlertTypeName(AlertType)
        End Function
    End Class
End Class
