' Provides a dialog that adds or edits either a commodity or a forex cross rate, with the mode
' chosen by one Boolean flag that the other members branch on. Callers set the mode first, then
' either ReSet to defaults or InitForm from an existing modMain.Commodity record; ResizeForm, also
' run on load, shows the fields for that mode. Choosing a country queries the ExchangeInfo table
' and refills the exchange, day-session and night-session lists in one shared order, so a country
' must be selected before an exchange. OK runs ValidateData and only then marks the dialog OK and
' hides it. GetValues reads the fields back into a record and relies on that check, since it
' parses the text without catching errors.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports VelnoMex
Imports ADODB
Public Class frmCommodity
    Inherits frmBase

    ''' <summary>
    ''' Trading month letters, one per calendar month from January to December as the txtMonth
    ''' tooltip describes; ReSet puts all twelve into txtMonth, so a new commodity starts out traded
    ''' every month.
    ''' </summary>
    Const ALL_MONTHS As String = "FGHJKMNQUVXZ"

    ''' <summary>
    ''' True selects commodity mode and False forex mode; ResizeForm, TranslateForm, GetValues,
    ''' InitForm, ValidateData and ReSet all branch on it, so it must be set through Commodity
    ''' before any of them run.
    ''' </summary>
    Private mbCommodity As Boolean
    ''' <summary>
    ''' Connection used to query the ExchangeInfo table for the country and exchange lists.
    ''' </summary>
    Private mConnExchange As CADOConnection

    ''' <summary>
    ''' Only stores the mode flag and redraws nothing, so if the form is already loaded, call
    ''' ResizeForm afterwards to show the matching fields.
    ''' </summary>
    WriteOnly Property Commodity() As Boolean
        Set(ByVal Value As Boolean)
            Dim sNativeInfo As String = String.Empty

            Try
                mbCommodity = Value
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError( _
                    ex, _
                    Err.Number, _
                    Err.Description, _
                    ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, _
                    False)

            End Try
        End Set
    End Property

    ''' <summary>
    ''' Fills all three exchange lists from goTradePeriodMgr's exchange collection in the same
    ''' order, so one index names the same exchange in each list, then selects the default exchange
    ''' in all three.
    ''' </summary>
    Private Sub FillExchange()

        Dim lDefaultExchange As Integer
        Dim collExch As INSCollection
        Dim oItem As Object
        Dim sExch As String

        ' fill the combox with the list of exchanges
        cmbExchange.Items.Clear()
        cmbDaySession.Items.Clear()
        cmbNightSession.Items.Clear()

        collExch = goTradePeriodMgr.ExchangesList

        For Each oItem In collExch.Values
            sExch = CStr(oItem)
            cmbExchange.Items.Add(sExch)
            cmbDaySession.Items.Add(sExch)
            cmbNightSession.Items.Add(sExch)
        Next oItem


        ' FindString does a case-insensitive prefix match and returns -1 when nothing matches;
        ' that leaves all three lists with no selection, which ValidateData then rejects.
        lDefaultExchange = cmbExchange.FindString(goTradePeriodMgr.DefaultExchange)
        cmbExchange.SelectedIndex = lDefaultExchange
        cmbNightSession.SelectedIndex = lDefaultExchange
        cmbDaySession.SelectedIndex = lDefaultExchange

    End Sub

    ''' <summary>
    ''' Selects the first exchange whose text starts with sExchange; it must run after any country
    ''' change, because UpdateExchangeInfo rebuilds the list and resets the selection to the first
    ''' entry.
    ''' </summary>
    Private Sub SelectExchange(ByVal sExchange As String)
        cmbExchange.SelectedIndex = CInt(cmbExchange.FindString(sExchange))
    End Sub
    ''' <summary>
    ''' In commodity mode this shows the commodity-only fields and hides txtPip with Label1; in
    ''' forex mode it does the reverse. It then renames the title and the four shared labels to
    ''' match the mode.
    ''' </summary>
    Friend Sub ResizeForm()

        cmbNightSession.Visible = mbCommodity
        lblNightSession.Visible = mbCommodity
        cmbDaySession.Visible = mbCommodity
        lblDaySession.Visible = mbCommodity
        txtBrokerRoute.Visible = mbCommodity
        lblBrokerroute.Visible = mbCommodity
        lblFNDay.Visible = mbCommodity
        txtFNDay.Visible = mbCommodity
        lblPFactor.Visible = mbCommodity
        txtPFactor.Visible = mbCommodity
        lblQuotedIn.Visible = mbCommodity
        txtQuotedIn.Visible = mbCommodity
        txtTypicalPrice.Visible = mbCommodity
        lblTypicalPrice.Visible = mbCommodity
        txtLastTrading.Visible = mbCommodity
        lblLastTradingDay.Visible = mbCommodity
        lblMonth.Visible = mbCommodity
        txtMonth.Visible = mbCommodity
        txtPip.Visible = Not mbCommodity
        Label1.Visible = Not mbCommodity
        If (mbCommodity = True) Then
            Me.Text = TL("Add Commodity")
            lblSymbol.Text = TL("Commodity:")
            lblContractSize.Text = TL("Contract Size:")
            lblMargin.Text = TL("Margin:")
            lblGroup_Spread.Text = TL("Group:")
            Me.Height = 515
        Else
            Me.Text = TL("Add FOREX")
            lblSymbol.Text = TL("CrossRate:")
            lblContractSize.Text = TL("Lot Size:")
            lblMargin.Text = TL("Leverage:")
            lblGroup_Spread.Text = TL("Spread:")
            ' The forex form ends a fixed margin below txtGroup_Spread: with that box at Y = 200
            ' and a 23-pixel OK button, the height is 200 + 23 + 65 = 288.
            Me.Height = txtGroup_Spread.Location.Y + cmdOK.Height + 65
        End If
        ' Mirrors the full name in a tooltip so it can be read when it overflows the box; an empty
        ' name leaves any earlier tooltip unchanged.
        If txtName.Text.Length > 0 Then
            ToolTip1.SetToolTip(txtName, txtName.Text)
        End If
    End Sub
    ''' <summary>
    ''' Uses commodity wording for every caption; ResizeForm rewrites the title and the four shared
    ''' labels for the current mode, so it must run after this for forex wording to show.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Add Commodity")
        lblSymbol.Text = TL("Commodity:")
        lblCountry.Text = TL("Country:")
        lblExchange.Text = TL("Exchange:")
        lblName.Text = TL("Name:")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
        lblMonth.Text = TL("Month:")
        lblBrokerroute.Text = TL("BrokerRoute:")
        lblContractSize.Text = TL("Contract Size:")
        lblDaySession.Text = TL("Day Session:")
        lblFNDay.Text = TL("FN Day:")
        lblLastTradingDay.Text = TL("Last Trading:")
        lblMargin.Text = TL("Margin:")
        lblNightSession.Text = TL("Night Session:")
        lblPFactor.Text = TL("PFactor:")
        lblQuotedIn.Text = TL("QuotedIn:")
        lblTickSize.Text = TL("Tick Size:")
        lblTypicalPrice.Text = TL("Typical:")
        lblGroup_Spread.Text = TL("Group")
        ToolTip1.SetToolTip(cmbCountry, TL("Country"))
        ToolTip1.SetToolTip(cmbDaySession, TL("Exchange for Day Session"))
        ToolTip1.SetToolTip(cmbExchange, TL("Exchange"))
        ToolTip1.SetToolTip(cmbNightSession, TL("Exchange for Night Session"))
        ToolTip1.SetToolTip(txtBrokerRoute, TL("Exchange that is sent to the broker, if the broker cares about exchange"))
        ' These tooltips follow mbCommodity as it stands when this runs; changing the mode later
        ' does not refresh them.
        If (mbCommodity = True) Then
            ToolTip1.SetToolTip(txtContractSize, TL("Contract Size in unit defined in the Quoted In"))
            ToolTip1.SetToolTip(txtGroup_Spread, TL("Commodity Group"))
            ToolTip1.SetToolTip(txtMargin, TL("Broker Margin"))
            ToolTip1.SetToolTip(txtName, TL("Commodity Name"))
            ToolTip1.SetToolTip(txtSymbol, TL("Commodity Base"))
        Else
            ToolTip1.SetToolTip(txtSymbol, TL("Forex Cross Rate"))
            ToolTip1.SetToolTip(txtContractSize, TL("The standard unit size of a contract"))
            ToolTip1.SetToolTip(txtGroup_Spread, TL("Broker Spread"))
            ToolTip1.SetToolTip(txtMargin, TL("Broker Leverage"))
            ToolTip1.SetToolTip(txtName, TL("Detailed description name for this cross rate"))
        End If
        ToolTip1.SetToolTip(txtTickSize, TL("Smallest increment"))
        ToolTip1.SetToolTip(txtFNDay, TL("First Notice Day, in text form as 'Nth Day PorC', like 'First Friday Previous', '2nd Wed Curr'"))
        ToolTip1.SetToolTip(txtLastTrading, TL("Last Trading Day in format of 'Nth Day PorC', like ' 3rd Friday Current' or '2nd Tue Prev'"))
        ToolTip1.SetToolTip(txtMonth, TL("Months Traded, in order. F=Jan, G=Feb ... Z=Dec"))
        ToolTip1.SetToolTip(txtName, TL("Commodity Name"))
        ToolTip1.SetToolTip(txtPFactor, TL("Price Factor in dollars per Point."))
        ToolTip1.SetToolTip(txtQuotedIn, TL("Text indicating the quotation means for a commodity,such as c/lb for cents per pound"))
        ToolTip1.SetToolTip(txtTypicalPrice, TL("Typical Price is used to adjust between formats"))
        ToolTip1.SetToolTip(cmdOK, TL("OK"))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel"))
    End Sub

    ''' <summary>
    ''' Copies the form into tCommodity, which is passed ByRef so the caller's record is updated;
    ''' fields that belong only to the other mode keep whatever the caller put there. The Parse
    ''' calls throw on malformed text, so call this only after ValidateData has returned True.
    ''' </summary>
    Friend Sub GetValues(ByRef tCommodity As modMain.Commodity)

        If (mbCommodity = True) Then
            tCommodity.fPfactor = System.Double.Parse(txtPFactor.Text)
            ' Typical price is optional: blank text stores 0.0, which InitForm later shows as "0".
            If (String.IsNullOrEmpty(txtTypicalPrice.Text) = True) Then
                tCommodity.fTypical = 0.0
            Else
                tCommodity.fTypical = System.Double.Parse(txtTypicalPrice.Text)
            End If

            tCommodity.sBrokerRoute = txtBrokerRoute.Text
            tCommodity.sDaySession = cmbDaySession.Text
            tCommodity.sFNDay = txtFNDay.Text
            tCommodity.sLastTradingDay = txtLastTrading.Text
            tCommodity.sNigntSession = cmbNightSession.Text
            tCommodity.sQuotedIn = txtQuotedIn.Text
            tCommodity.sTradingMonths = txtMonth.Text
            tCommodity.tSymbol.nType = enuSymbolType.enuSymbolTypeCommodity
            tCommodity.tSymbol.sGroup = txtGroup_Spread.Text
        Else
            tCommodity.tSymbol.nType = enuSymbolType.enuSymbolTypeForex
            ' Spread must be a whole number here; ValidateData parses it the same way, so text
            ' like "1.5" is rejected before this point.
            tCommodity.nSpread = System.Int32.Parse(txtGroup_Spread.Text)
            tCommodity.dPip = System.Double.Parse(txtPip.Text)
        End If
        tCommodity.tSymbol.sSymbol = txtSymbol.Text
        tCommodity.tSymbol.sName = txtName.Text
        tCommodity.tSymbol.sExchange = cmbExchange.Text
        ' The country combo shows names, but the record stores the ISO code converted back from
        ' the displayed name.
        tCommodity.tSymbol.sCountry = ConvertCountryToISOCountryCode(cmbCountry.Text)
        tCommodity.nContractSize = System.Int32.Parse(txtContractSize.Text)
        tCommodity.dTickSize = System.Double.Parse(txtTickSize.Text)
        tCommodity.fMargin = System.Double.Parse(txtMargin.Text)

    End Sub

    ''' <summary>
    ''' Loads an existing record into the form without validating it; values are written as text
    ''' that GetValues will parse again.
    ''' </summary>
    Friend Sub InitForm(ByVal tCommodity As modMain.Commodity)
        If (mbCommodity = True) Then
            txtBrokerRoute.Text = tCommodity.sBrokerRoute
            txtFNDay.Text = tCommodity.sFNDay
            txtLastTrading.Text = tCommodity.sLastTradingDay
            txtMonth.Text = tCommodity.sTradingMonths
            txtPFactor.Text = CStr(tCommodity.fPfactor)
            txtQuotedIn.Text = tCommodity.sQuotedIn
            txtTypicalPrice.Text = CStr(tCommodity.fTypical)
            txtGroup_Spread.Text = tCommodity.tSymbol.sGroup
        Else
            ' The custom format writes up to ten decimals with no exponent notation, so a pip of
            ' 0.00001 shows as "0.00001" where CStr would give "1E-05". Trailing zeros are
            ' dropped, and anything below 0.00000000005 shows as "0".
            txtPip.Text = tCommodity.dPip.ToString("0.##########")
            txtGroup_Spread.Text = CStr(tCommodity.nSpread)
        End If
        txtMargin.Text = CStr(tCommodity.fMargin)
        txtContractSize.Text = CStr(tCommodity.nContractSize)
        txtTickSize.Text = tCommodity.dTickSize.ToString("0.##########")
        txtSymbol.Text = tCommodity.tSymbol.sSymbol
        txtName.Text = tCommodity.tSymbol.sName

        ' Country comes before exchange because selecting a country fires cmbCountry's change
        ' handlers, which rebuild all three exchange lists and select their first entries; the
        ' exchange and sessions are picked only after that.
        SelectCountry(tCommodity.tSymbol.sCountry)
        SelectExchange(tCommodity.tSymbol.sExchange)
        If (mbCommodity = True) Then
            ' Sessions are matched by prefix in the rebuilt lists; a name that is not found leaves
            ' that list unselected.
            cmbDaySession.SelectedIndex = CInt(cmbDaySession.FindString(tCommodity.sDaySession))
            cmbNightSession.SelectedIndex = CInt(cmbNightSession.FindString(tCommodity.sNigntSession))
        End If
    End Sub
    ''' <summary>
    ''' Maps an ISO code to its display name and selects it; only Nothing falls back to "US", while
    ''' an empty string is looked up as it is.
    ''' </summary>
    Private Sub SelectCountry(ByVal sCountryCode As String)

        If (sCountryCode Is Nothing) Then
            sCountryCode = "US"
        End If

        Dim CountryName As String = ConvertISOCountryCodeToName(sCountryCode)
        ' Changing SelectedIndex here triggers cmbCountry_SelectedIndexChanged, which reloads the
        ' exchange lists for the new country.
        cmbCountry.SelectedIndex = CInt(cmbCountry.FindString(CountryName))

    End Sub

    ''' <summary>
    ''' Hides without setting DialogResult here, leaving the form instance in place rather than
    ''' disposing it.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sNativeInfo As String = String.Empty

        Try
            Me.Hide()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, _
                                Err.Description, _
                                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try
    End Sub

    ''' <summary>
    ''' The dialog closes only when every check passes; on failure ValidateData has already shown a
    ''' message, and the form stays open with the user's input intact.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sNativeInfo As String = String.Empty
        Dim result As Boolean

        Try
            result = ValidateData()
            If (result = True) Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Hide()
            End If
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, _
                                Err.Description, _
                                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try
    End Sub

    ''' <summary>
    ''' Lists each distinct country code found in ExchangeInfo as a display name, then selects the
    ''' requested country. The query sorts by code, so the displayed names need not be in
    ''' alphabetical order.
    ''' </summary>
    Private Sub InitializeCountry(ByVal sInitCountry As String)
        Dim lRows As DataRowCollection
        Dim lRowIndex As Integer
        Dim sCountryCode As String
        Dim sCountryName As String
        Dim sSQL As String

        sSQL = "SELECT DISTINCT COUNTRY FROM ExchangeInfo ORDER BY Country ASC"
        lRows = mConnExchange.GetDataTable(sSQL, "ExchangeInfo").Rows

        cmbCountry.Items.Clear()

        For lRowIndex = 0 To lRows.Count - 1
            sCountryCode = CStr(lRows.Item(lRowIndex)(0))
            sCountryName = ConvertISOCountryCodeToName(sCountryCode)
            cmbCountry.Items.Add(sCountryName)
        Next lRowIndex

        ' Len treats Nothing as zero, so both a missing and an empty name fall back to the
        ' CountryAddSymbol setting in the General section, which itself defaults to "US".
        If (Len(sInitCountry) = 0) Then
            sCountryCode = goGlobals.goIni.LoadData("General", "CountryAddSymbol", "US")
            sInitCountry = ConvertISOCountryCodeToName(sCountryCode)
        End If

        For lRowIndex = 0 To cmbCountry.Items.Count - 1
            ' Unlike FindString, this compares the whole string while ignoring case, and the first
            ' match wins.
            If (StrComp(CStr(cmbCountry.Items.Item(lRowIndex)), sInitCountry, CompareMethod.Text) = 0) Then
                cmbCountry.SelectedIndex = lRowIndex
                Exit Sub
            End If
        Next lRowIndex

        ' If no country matches, the first country in the list is selected.
        cmbCountry.SelectedIndex = 0

    End Sub
    
    ''' <summary>
    ''' Typing in the country box refreshes the exchanges on each change; text whose code matches no
    ''' ExchangeInfo rows leaves the lists as they were.
    ''' </summary>
    Private Sub cmbCountry_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmbCountry.TextChanged

        Dim sNativeInfo As String = String.Empty

        Try
            UpdateExchangeInfo()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, _
                                Err.Description, _
                                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try

    End Sub
    
    ''' <summary>
    ''' Picking from the list refreshes the exchanges through the same routine as typing.
    ''' </summary>
    Private Sub cmbCountry_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmbCountry.SelectedIndexChanged

        Dim sNativeInfo As String = String.Empty

        Try
            UpdateExchangeInfo()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, _
                                Err.Description, _
                                ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the exchange, day-session and night-session lists from the ExchangeInfo rows for
    ''' the selected country, ordered by IndexOfTradeSession.
    ''' </summary>
    Private Sub UpdateExchangeInfo()
        Dim colValues As DataRowCollection
        Dim lRow As Integer
        Dim sCountryCode As String
        Dim sSQL As String

        ' The Country column holds ISO codes, so the displayed name is converted before the
        ' lookup.
        sCountryCode = ConvertCountryToISOCountryCode(cmbCountry.Text)

        sSQL = "SELECT * FROM ExchangeInfo WHERE Country='" & _
                modDBUtils.SQLFixup(sCountryCode) & "' ORDER BY IndexOfTradeSession ASC"
        colValues = mConnExchange.GetDataTable(sSQL, "ExchangeInfo").Rows

        ' With no rows, the old lists and selections are kept, so a country without exchanges
        ' never empties them.
        If colValues.Count = 0 Then
            Exit Sub
        End If

        cmbExchange.Items.Clear()
        cmbDaySession.Items.Clear()
        cmbNightSession.Items.Clear()

        ' The three lists receive the same names in the same order, which lets ReSet copy
        ' cmbExchange's index into the session lists.
        For lRow = 0 To colValues.Count - 1
            cmbExchange.Items.Add(colValues.Item(lRow).Item("Name"))
            cmbNightSession.Items.Add(colValues.Item(lRow).Item("Name"))
            cmbDaySession.Items.Add(colValues.Item(lRow).Item("Name"))
        Next lRow

        ' Selecting the first entry of each list discards any earlier choice; a caller that wants
        ' a particular exchange must select it after the country.
        cmbExchange.SelectedIndex = 0
        cmbDaySession.SelectedIndex = 0
        cmbNightSession.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Checks the fields in a fixed order and stops at the first problem, showing one message and
    ''' returning False, so the user fixes one field at a time. Numeric fields must parse and be
    ''' zero or more, and a parse failure shows the same message as a negative value.
    ''' </summary>
    Private Function ValidateData() As Boolean

        If mbCommodity Then
            If txtSymbol.Text.Length = 0 Then
                MsgBox(TL("Please enter a valid commodity"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Enter a valid Commodity"))
                Return False
            End If
        Else
            If txtSymbol.Text.Length = 0 Then
                MsgBox(TL("Please enter a valid crossrate"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Enter a valid crossrate"))
                Return False
            End If
        End If

        If txtName.Text.Length <= 0 Then
            MsgBox(TL("Please enter a valid name"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Enter Name"))
            Return False
        End If

        ' Check country
        If cmbCountry.SelectedIndex = -1 Then
            MsgBox(TL("Please select a country"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Select Country"))
            Return False
        End If

        ' Check exchange
        If cmbExchange.SelectedIndex < 0 Then
            MsgBox(TL("Please select a valid exchange"), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, TL("Select Exchange"))
            Return False
        End If

        Try
            ' "-0.5" parses but fails the sign test, while "abc" throws and reaches the Catch;
            ' both show the tick size message. Zero is accepted.
            If txtTickSize.Text.Length <= 0 OrElse System.Double.Parse(txtTickSize.Text) < 0 Then
                MsgBox(TL("Please enter a valid tick size"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Tick Size"))
                Return False
            End If
        Catch ex As System.Exception
            MsgBox(TL("Please enter a valid tick size"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Tick Size"))
            Return False
        End Try

        ' Commodity mode requires contract size, margin, group, both sessions, broker route and
        ' price factor, and checks typical price only when it is filled in.
        If mbCommodity Then
            Try
                ' Contract size parses as Int32, so "100" passes while "100.5" or a value beyond
                ' the Int32 range fails.
                If txtContractSize.Text.Length <= 0 OrElse System.Int32.Parse(txtContractSize.Text) < 0 Then
                    MsgBox(TL("Please enter a valid contract size"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Contract Size"))
                    Return False
                End If
            Catch ex As System.Exception
                MsgBox(TL("Please enter a valid contract size"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Contract Size"))
                Return False
            End Try

            Try
                If (txtMargin.Text.Length <= 0) OrElse (System.Double.Parse(txtMargin.Text) < 0) Then
                    MsgBox(TL("Please enter a margin"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Margin"))
                    Return False
                End If
            Catch ex As System.Exception
                MsgBox(TL("Please enter a valid margin"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Margin"))
                Return False
            End Try

            If txtGroup_Spread.Text.Length <= 0 Then
                MsgBox(TL("Please enter a valid group name"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Group Name"))
                Return False
            End If

            If cmbDaySession.SelectedIndex < 0 Then
                MsgBox(TL("Please select a valid day session exchange"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Select Day Sesseion Exchange"))
                Return False
            End If

            If cmbNightSession.SelectedIndex < 0 Then
                MsgBox(TL("Please select a valid night sesseion exchange"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Select Night Sesseion Exchange"))
                Return False
            End If

            If txtBrokerRoute.Text.Length = 0 Then
                MsgBox(TL("Please select a valid broker route"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Broker Route"))
                Return False
            End If

            Try
                If txtPFactor.Text.Length <= 0 OrElse System.Double.Parse(txtPFactor.Text) < 0 Then
                    MsgBox(TL("Please enter a valid price factor"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter price Factor"))
                    Return False
                End If
            Catch ex As System.Exception
                MsgBox(TL("Please enter a valid price factor"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter price Factor"))
                Return False
            End Try

            Try
                ' Typical price may be blank, matching GetValues, which stores 0.0 in that case.
                If txtTypicalPrice.Text.Length > 0 AndAlso System.Double.Parse(txtTypicalPrice.Text) < 0 Then
                    MsgBox(TL("Please enter a valid number"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Typical Price"))
                    Return False
                End If
            Catch ex As System.Exception
                MsgBox(TL("Please enter a valid number"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Typical Price"))
                Return False
            End Try
        Else
            ' Forex mode requires lot size, leverage, pip and spread and skips the commodity-only
            ' fields.
            Try
                If (txtContractSize.Text.Length <= 0) OrElse (System.Int32.Parse(txtContractSize.Text) < 0) Then
                    MsgBox(TL("Please enter a valid lot size"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Lot Size"))
                    Return False
                End If
            Catch ex As System.Exception
                MsgBox(TL("Please enter a valid lot size"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Lot Size"))
                Return False
            End Try

            Try
                If (txtMargin.Text.Length <= 0) OrElse (System.Double.Parse(txtMargin.Text) < 0) Then
                    MsgBox(TL("Please enter a valid number"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Leverage"))
                    Return False
                End If
            Catch ex As System.Exception
                MsgBox(TL("Please enter a valid number"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Leverage"))
                Return False
            End Try

            Try
                If (txtPip.Text.Length <= 0) OrElse (System.Double.Parse(txtPip.Text) < 0) Then
                    MsgBox(TL("Please enter a valid number"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Pip"))
                    Return False
                End If
            Catch ex As System.Exception
                MsgBox(TL("Please enter a valid number"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Pip"))
                Return False
            End Try

            Try
                ' Spread must be a whole non-negative number because GetValues stores it with
                ' Int32.Parse.
                If (txtGroup_Spread.Text.Length <= 0) OrElse (System.Int32.Parse(txtGroup_Spread.Text) < 0) Then
                    MsgBox(TL("Please enter a valid number"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Spread"))
                    Return False
                End If
            Catch ex As System.Exception
                MsgBox(TL("Please enter a valid number"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Spread"))
                Return False
            End Try

            Try
                If txtTypicalPrice.Text.Length > 0 AndAlso System.Double.Parse(txtTypicalPrice.Text) < 0 Then
                    MsgBox(TL("Please enter a valid number"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Typical Price"))
                    Return False
                End If
            Catch ex As System.Exception
                MsgBox(TL("Please enter a valid number"), MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation, TL("Enter Typical Price"))
                Return False
            End Try
        End If

        Return True

    End Function

    ''' <summary>
    ''' Clears the form for a new entry. It selects the default country and then the default
    ''' exchange, so the exchange survives the list rebuild that the country change causes.
    ''' </summary>
    Friend Sub ReSet()

        SelectCountry(goTradePeriodMgr.DefaultCountry)
        SelectExchange(goTradePeriodMgr.DefaultExchange)
        If mbCommodity = True Then
            txtBrokerRoute.Text = ""
            ' New commodities start with a first notice day of "Last Day Previous", in the 'Nth
            ' Day PorC' text form that the txtFNDay tooltip describes.
            txtFNDay.Text = "Last Day Previous"
            txtLastTrading.Text = ""
            txtMonth.Text = ALL_MONTHS
            txtPFactor.Text = ""
            txtQuotedIn.Text = ""
            txtTypicalPrice.Text = ""
            ' Copying the exchange index works because all three lists hold the same names in the
            ' same order; a missing default exchange gives -1 here too.
            cmbDaySession.SelectedIndex = cmbExchange.SelectedIndex
            cmbNightSession.SelectedIndex = cmbExchange.SelectedIndex
            txtGroup_Spread.Text = ""
        Else
            txtGroup_Spread.Text = "" 'Spread
        End If

        txtMargin.Text = ""
        txtContractSize.Text = ""
        txtTickSize.Text = ""
        ' txtPip is cleared in both modes, though only forex mode shows it.
        txtPip.Text = ""
        txtSymbol.Text = ""
        txtName.Text = ""
    End Sub


    ''' <summary>
    ''' Applies the layout for the current mode when the form first loads, so Commodity must be set
    ''' before the form is shown.
    ''' </summary>
    Private Sub frmCommodity_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim sNativeInfo As String = String.Empty

        Try
            ResizeForm()

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, _
                                 Err.Description, _
                                 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)

        End Try
    End Sub
End Class
