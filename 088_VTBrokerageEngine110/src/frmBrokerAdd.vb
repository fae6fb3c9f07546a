' A modal dialog collects the settings for a new broker account, checks them against the account
' table and hands them back through ByRef parameters. The caller must call Initialize before
' showing the form; it fills the broker and forex lists and positions the DalveDex fields.
' Changing the selected broker (and each activation) shows, hides, enables or disables fields to
' suit that broker. Add, or Enter on the form, closes with DialogResult OK only after
' ValidateInput passes; the caller then calls GetValues, which converts text on the strength of
' those checks.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports VelnoMex.modDBUtils
Imports ZenveLor.modLocalize
Imports VelnoMex.modUtilityMain
Imports ZenveLor.modOTError
Imports SyvaNo
Imports ElroVan
Imports VTDalveDex110
Imports ZenveLor

Partial Friend Class frmBrokerAdd
    Inherits ZenveLor.frmBase

#Region ""

    ''' <summary>
    ''' Broker client collection from Initialize; a client is looked up by the name shown in
    ''' lstBrokers to read its UsesSeperateHost and UsesForexTranslation flags.
    ''' </summary>
    Private mcolBrokers As ZenveLor.IBrokerClientCollection
    ''' <summary>
    ''' Forex spot codes as key/description pairs; list positions in lstForexSpotCodes match
    ''' SortedList indexes, so a selected index maps back to a key.
    ''' </summary>
    Private mcolForexSpotCodes As SortedList
    ''' <summary>
    ''' Forex contributors kept the same way as the spot codes, with positions matching
    ''' lstForexContributors.
    ''' </summary>
    Private mcolForexContributors As SortedList
    ''' <summary>
    ''' Existing broker accounts; ValidateInput filters a DataView over this table to reject
    ''' duplicate names and duplicate ports per broker.
    ''' </summary>
    Private mdtBrokers As DataTable

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Every caption and tooltip goes through TL so the dialog is shown in the current language.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Add Broker Account")
        Me.lblBroker.Text = TL("Broker:")
        Me.lblUserID.text = TL("User ID:")
        Me.lblPassword.text = TL("Password:")
        Me.lblHost.text = TL("Host:")
        Me.lblPort.text = TL("Port:")
        Me.lblClientID.text = TL("Client ID:")
        Me.lblTimeout.Text = TL("Timeout:")
        Me.lblMaxLeverage.text = TL("Max Leverage:")
        Me.lblTimesEquity.Text = TL("Percent x Equity.")
        Me.lblSpecialNote.Text = _
            TL("Note: The Max Leverage setting only takes into account the allocation of open positions " & _
               "at the time a Trade Plan is created (automated or manual).")
        Me.cmdCancel.Text = TL("&Cancel")
        Me.cmdAdd.Text = TL("&Add")
        Me.ttMain.SetToolTip(Me.lstBrokers, TL("Available brokers to choose from."))
        Me.ttMain.SetToolTip(Me.txtName, TL("Broker account identifier (i.e. Account Number)"))
        Me.ttMain.SetToolTip(Me.txtUserID, TL("User ID needed to log into broker."))
        Me.ttMain.SetToolTip(Me.txtPassword, TL("Password needed to log into broker."))
        Me.ttMain.SetToolTip(Me.txtHost, TL("The IP Address of computer running the host brokerage application."))
        Me.ttMain.SetToolTip(Me.txtPort, TL("The port number to use to connect to host brokerage application."))
        Me.ttMain.SetToolTip(Me.txtClientID, TL("The Client ID to identify your connection to host brokerage application."))
        Me.ttMain.SetToolTip(Me.txtTimeout, TL("Connection timeout setting in seconds."))
        Me.ttMain.SetToolTip(Me.txtMaxLeverage, TL("Maximum percentage of cash allocated to new positions to prevent margin calls."))
        Me.ttMain.SetToolTip(Me.cmdCancel, TL("Cancel the setting up of a broker."))
        Me.ttMain.SetToolTip(Me.cmdAdd, TL("Add the setting up of a broker."))
    End Sub

#End Region

    ''' <summary>
    ''' Activated fires each time the form regains focus, not just on first show.
    ''' </summary>
    Private Sub frmBrokerAdd_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated

        Const sPROC As String = "frmBrokerAdd_Activated"
        Dim sNativeStack As String = String.Empty

        Try

            ' Reapplies the layout for the current broker; the handler does not use sender or e,
            ' so Nothing is passed. This also refills the exchange and currency defaults if
            ' Initialize left them empty.
            Me.lstBrokers_SelectedIndexChanged(Nothing, Nothing)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
            Return
        End Try

        Return
    End Sub


    ''' <summary>
    ''' Enter acts like the Add button, with the same validation gate.
    ''' </summary>
    Private Sub frmBrokerAdd_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        Const sPROC As String = "frmBrokerAdd_KeyDown"
        Dim sNativeStack As String = String.Empty

        Try

            ' If validation fails, ValidateInput has already shown a message and the form stays
            ' open.
            If e.KeyCode = Keys.Enter Then
                If Me.ValidateInput Then
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                    Me.Close()
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
            Return
        End Try

        Return
    End Sub
    ''' <summary>
    ''' Closes with Cancel, so the caller skips GetValues.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Const sPROC As String = "cmdCancel_Click"
        Dim sNativeStack As String = String.Empty

        Try
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
            Return
        End Try

        Return
    End Sub

    ''' <summary>
    ''' Closes with OK only when every check in ValidateInput passes.
    ''' </summary>
    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAdd.Click

        Const sPROC As String = "cmdAdd_Click"
        Dim sNativeStack As String = String.Empty

        Try

            If Me.ValidateInput Then
                Me.DialogResult = System.Windows.Forms.DialogResult.OK
                Me.Close()
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
            Return
        End Try

        Return
    End Sub

    ''' <summary>
    ''' Sets field state for the selected broker: which connection fields are editable, whether
    ''' DalveDex fields replace the host fields, and whether forex and exchange settings apply.
    ''' </summary>
    Private Sub lstBrokers_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstBrokers.SelectedIndexChanged

        Const sPROC As String = "lstBrokers_SelectedIndexChanged"
        Dim sNativeStack As String = String.Empty

        Try

            ' Reading the item at SelectedIndex needs a selection; Initialize selects index 0
            ' before this can run from Activated.
            Dim sBroker As String = CStr(lstBrokers.Items(lstBrokers.SelectedIndex))
            Dim bSeperateHost As Boolean = mcolBrokers.Client(sBroker).UsesSeperateHost
            Dim bDalveDex As Boolean = String.Compare(sBroker, "DalveDex", True) = 0

            chkPreviewOrders.Visible = bDalveDex
            fraForexTranslation.Visible = Not bDalveDex
            ' A broker with a separate host gets host, port and client ID. Any other broker gets
            ' user ID and password. Each label follows its text box's Enabled state.
            txtUserID.Enabled = Not bSeperateHost
            lblUserID.Enabled = txtUserID.Enabled
            txtPassword.Enabled = Not bSeperateHost
            lblPassword.Enabled = txtPassword.Enabled
            txtHost.Enabled = bSeperateHost
            lblHost.Enabled = txtHost.Enabled
            txtPort.Enabled = bSeperateHost
            lblPort.Enabled = txtPort.Enabled
            txtClientID.Enabled = bSeperateHost
            lblClientID.Enabled = txtClientID.Enabled

            ' Initialize moves each DalveDex field onto the spot of its host, port, client ID or
            ' timeout partner. Each pair must therefore be set to opposite visibility, or the two
            ' controls overlap.
            lblHost.Visible = Not bDalveDex
            lblConsumerKey.Visible = bDalveDex
            txtHost.Visible = Not bDalveDex
            txtConsumerKey.Visible = bDalveDex
            lblPort.Visible = Not bDalveDex
            lblConsumerSecret.Visible = bDalveDex
            txtPort.Visible = Not bDalveDex
            txtConsumerSecret.Visible = bDalveDex
            lblClientID.Visible = Not bDalveDex
            lblOAuthToken.Visible = bDalveDex
            txtClientID.Visible = Not bDalveDex
            txtOAuthToken.Visible = bDalveDex
            lblTimeout.Visible = Not bDalveDex
            lblOAuthTokenSecret.Visible = bDalveDex
            txtTimeout.Visible = Not bDalveDex
            txtOAuthTokenSecret.Visible = bDalveDex

            ' The forex frame is also hidden for DalveDex above. This line only decides whether
            ' it is editable for the other brokers.
            fraForexTranslation.Enabled = mcolBrokers.Client(sBroker).UsesForexTranslation

            ' Exchange and currency are editable for only one broker name, compared
            ' case-insensitively. Any other broker has both boxes cleared.
            fraExchangeCurrency.Enabled = String.Compare(sBroker, "Interactive Brokers", True) = 0
            ' For the enabled broker, an empty box is filled from the trade period manager's
            ' default country. US gives ISLAND and USD, AU gives ASX and AUD, and other countries
            ' leave the boxes as they are. Text already there is kept.
            If Not fraExchangeCurrency.Enabled Then
                txtPrimaryExchange.Text = String.Empty
                txtDefaultcurrency.Text = String.Empty
            ElseIf goTradePeriodMgr.DefaultCountry = "US" Then
                If txtPrimaryExchange.Text = String.Empty Then txtPrimaryExchange.Text = "ISLAND"
                If txtDefaultcurrency.Text = String.Empty Then txtDefaultcurrency.Text = "USD"
            ElseIf goTradePeriodMgr.DefaultCountry = "AU" Then
                If txtPrimaryExchange.Text = String.Empty Then txtPrimaryExchange.Text = "ASX"
                If txtDefaultcurrency.Text = String.Empty Then txtDefaultcurrency.Text = "AUD"
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
            Return
        End Try

        Return
    End Sub

    ''' <summary>
    ''' Shared key filter for port, timeout and client ID. Only typed keys pass through here, so
    ''' ValidateInput still checks IsNumeric.
    ''' </summary>
    Private Sub txtNumeric_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPort.KeyPress, txtTimeout.KeyPress, txtClientID.KeyPress

        Const sPROC As String = "txtNumeric_KeyPress"
        Dim sNativeStack As String = String.Empty

        Try

            ' Codes 48 to 57 are the digits 0 to 9. Backspace (8) and the period (46) are also let
            ' through; any other key is suppressed by setting Handled. For example, typing "a" is
            ' dropped and typing "7" is kept.
            If Asc(e.KeyChar) < 48 Or Asc(e.KeyChar) > 57 Then
                If Asc(e.KeyChar) <> 8 Then    'backspace
                    If Asc(e.KeyChar) <> 46 Then    'dot
                        e.Handled = True
                    End If
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
            Return
        End Try

        Return
    End Sub

    ''' <summary>
    ''' This must be called before the form is shown. At least one client must be neither
    ''' PaperBased, CTranscendClient nor CDalveDexClient, or setting SelectedIndex to 0 below
    ''' throws.
    ''' </summary>
    Friend Sub Initialize(ByVal colBrokers As ZenveLor.IBrokerClientCollection, _
                          ByVal colForexSpotCodes As SortedList, _
                          ByVal colForexContributors As SortedList, _
                          ByVal dtBrokers As DataTable, _
                          ByVal sPrimaryExchange As String, _
                          ByVal sDefaultCurrency As String)

        ' Stored for later use by the selection handler, ValidateInput and GetValues.
        mcolBrokers = colBrokers
        mcolForexSpotCodes = colForexSpotCodes
        mcolForexContributors = colForexContributors
        mdtBrokers = dtBrokers

        ' Set location for DalveDex properties (when visible)
        Me.lblConsumerKey.Top = Me.lblHost.Top
        Me.lblConsumerKey.Left = Me.lblHost.Left
        Me.txtConsumerKey.Top = Me.txtHost.Top
        Me.txtConsumerKey.Left = Me.txtHost.Left
        Me.lblConsumerSecret.Top = Me.lblPort.Top
        Me.lblConsumerSecret.Left = Me.lblPort.Left
        Me.txtConsumerSecret.Top = Me.txtPort.Top
        Me.txtConsumerSecret.Left = Me.txtPort.Left
        Me.lblOAuthToken.Top = Me.lblClientID.Top
        Me.lblOAuthToken.Left = Me.lblClientID.Left
        Me.txtOAuthToken.Top = Me.txtClientID.Top
        Me.txtOAuthToken.Left = Me.txtClientID.Left
        Me.lblOAuthTokenSecret.Top = Me.lblTimeout.Top
        Me.lblOAuthTokenSecret.Left = Me.lblTimeout.Left
        Me.txtOAuthTokenSecret.Top = Me.txtTimeout.Top
        Me.txtOAuthTokenSecret.Left = Me.txtTimeout.Left
        ' The forex frame is hidden for DalveDex, so the Preview Orders box takes its place.
        Me.chkPreviewOrders.Top = Me.fraForexTranslation.Top
        Me.chkPreviewOrders.Left = Me.fraForexTranslation.Left

        ' Paper-based clients and the two excluded client types are left out, so only eligible
        ' brokers appear, in collection order. Index 0 is then the first eligible one.
        Dim nIndex As Integer

        For nIndex = 0 To mcolBrokers.NumClients - 1
            If Not mcolBrokers.Clients(nIndex).PaperBased Then
                If Not TypeOf mcolBrokers.Clients(nIndex) Is CTranscendClient Then ' Do not allow the ability to add a Paper Trading Account
                If Not TypeOf mcolBrokers.Clients(nIndex) Is CDalveDexClient Then ' Do not allow the ability to add a Paper Trading subclass
                    Me.lstBrokers.Items.Add(mcolBrokers.Clients(nIndex).Broker)
                End If
                End If
            End If
        Next

        ' Setting SelectedIndex raises SelectedIndexChanged at once, which needs mcolBrokers
        ' stored above.
        Me.lstBrokers.SelectedIndex = 0

        ' Each item reads "key - description". StrComp with Text compares without case, and if
        ' several keys match the default, the last match stays selected. If none match, nothing is
        ' selected.
        For nIndex = 0 To mcolForexSpotCodes.Count - 1
            Me.lstForexSpotCodes.Items.Add(CStr(mcolForexSpotCodes.GetKey(nIndex)) & " - " & CStr(mcolForexSpotCodes.GetByIndex(nIndex)))
            If StrComp(CStr(mcolForexSpotCodes.GetKey(nIndex)), CVendorUtils.DefaultForexSpotCode, CompareMethod.Text) = 0 Then
                Me.lstForexSpotCodes.SelectedIndex = nIndex
            End If
        Next

        ' Same fill and default selection as the spot codes, for the contributors list.
        For nIndex = 0 To mcolForexContributors.Count - 1
            Me.lstForexContributors.Items.Add(CStr(mcolForexContributors.GetKey(nIndex)) & " - " & CStr(mcolForexContributors.GetByIndex(nIndex)))
            If StrComp(CStr(mcolForexContributors.GetKey(nIndex)), CVendorUtils.DefaultForexContributor, CompareMethod.Text) = 0 Then
                Me.lstForexContributors.SelectedIndex = nIndex
            End If
        Next

        ' These run after the selection handler has already filled any defaults, so the caller's
        ' values replace them, even when empty. The next Activated refills empty boxes.
        Me.txtPrimaryExchange.Text = sPrimaryExchange
        Me.txtDefaultcurrency.Text = sDefaultCurrency

    End Sub

    ' Arguments: NONE
    ' Return Value: TRUE - Input is valid
    '               FALSE - Input is invalid
    ' Purpose: This function will check all textbox for input to ensure that it is within range and accepatable.
    Private Function ValidateInput() As Boolean

        ' One DataView is reused for both duplicate checks; each new RowFilter replaces the last
        ' one.
        Dim dv As New DataView(Me.mdtBrokers)
        Dim bDalveDex As Boolean

        ' Checks run in a fixed order and stop at the first failure, so the user sees one message
        ' at a time.
        If lstBrokers.SelectedIndex < 0 Then
            MsgBox(TL("Please select a broker to use from the list of brokers supported."), MsgBoxStyle.Information, TL("No Broker Selected"))
            Return False
        End If

        Dim sBroker As String = CStr(lstBrokers.Items(lstBrokers.SelectedIndex))

        bDalveDex = String.Compare(sBroker, "DalveDex", True) = 0

        ' An empty name is rejected first. The four reserved names are then refused whatever their
        ' letter case, so "paper" fails like "Paper".
        If txtName.Text.Length = 0 Then
            MsgBox(TL("You must enter a '%1' for this broker account before continuing.", "Name"), MsgBoxStyle.Information, TL("Missing %1", "Name"))
            Return False
        ElseIf StrComp(txtName.Text, "Paper", CompareMethod.Text) = 0 OrElse _
               StrComp(txtName.Text, "SimulationMode", CompareMethod.Text) = 0 OrElse _
               StrComp(txtName.Text, "Paper-GameMode", CompareMethod.Text) = 0 OrElse _
               StrComp(txtName.Text, "GXTrader", CompareMethod.Text) = 0 Then
            MsgBox(TL("You cannot use the name entered as it is reserved."), MsgBoxStyle.Information, TL("Name Reserved"))
            Return False
        End If

        ' SQLFixup is applied to the typed name before it goes inside the quoted filter
        ' expression. Any matching row means the account name is already used.
        dv.RowFilter = "[Name] = '" & SQLFixup(txtName.Text) & "'"
        If dv.Count > 0 Then
            MsgBox(TL("You already have a broker setup with the name '%1', plese choose a unique name.", txtName.Text), MsgBoxStyle.Information, TL("Name Already Taken"))
            Return False
        End If

        ' Check fields for DalveDex settings
        If bDalveDex Then
            If txtConsumerKey.Text.Length = 0 OrElse _
               txtConsumerSecret.Text.Length = 0 OrElse _
               txtOAuthToken.Text.Length = 0 OrElse _
               txtOAuthTokenSecret.Text.Length = 0 Then
                MsgBox(TL("You must enter Consumer Key, Consumer Secret, OAuth Token and OAuth Token Secret for a DalveDex account." & "\n" & _
                          "Obtain these settings, or create new ones by choosing 'Create a new Application', at https://developers.dalvedex.com/applications", "API Authentication"), _
                       MsgBoxStyle.Information, TL("Missing DalveDex API Authentication"))
                Return False
            End If
        ElseIf txtTimeout.Text.Length = 0 Then
            MsgBox(TL("You must enter a '%1' setting for this broker before continuing.", "Timeout"), MsgBoxStyle.Information, TL("Missing %1", "Timeout"))
            Return False
        ElseIf Not IsNumeric(txtTimeout.Text) Then
            MsgBox(TL("You must enter a valid '%1' setting for this broker before continuing.", "Timeout"), MsgBoxStyle.Information, TL("Invalid %1", "Timeout"))
            Return False
        End If

        ' Every broker needs a leverage that converts to a Single above zero. For example, "0" or
        ' "-5" is refused and "150" is accepted.
        If txtMaxLeverage.Text.Length = 0 Then
            MsgBox(TL("You must enter a '%1' setting for open trades before continuing.", "maximum leverage"), MsgBoxStyle.Information, TL("Missing %1", "Maximum Leverage"))
            Return False
        ElseIf Not IsNumeric(txtMaxLeverage.Text) Then
            MsgBox(TL("You must enter a valid '%1' setting for open trades before continuing.", "maximum leverage"), MsgBoxStyle.Information, TL("Invalid %1", "Maximum Leverage"))
            Return False
        ElseIf CSng(txtMaxLeverage.Text) <= 0 Then
            MsgBox(TL("You must enter a '%1' setting of greater than (%2) for open trades before continuing.", "maximum leverage", 0), MsgBoxStyle.Information, TL("Invalid %1", "Maximum Leverage"))
            Return False
        End If

        ' These checks match the fields the selection handler enables: port and client ID for
        ' separate-host brokers, user ID and password for the rest.
        If mcolBrokers.Client(sBroker).UsesSeperateHost Then
            ' Port must be numeric and no more than 32767. For example, "70000" fails and "7497"
            ' passes on to the uniqueness check.
            If txtPort.Text.Length = 0 Then
                MsgBox(TL("You must enter a '%1' setting for this broker before continuing.", "Port"), MsgBoxStyle.Information, TL("Missing %1", "Port"))
                Return False
            ElseIf Not IsNumeric(txtPort.Text) OrElse CInt(txtPort.Text) > 32767 Then
                MsgBox(TL("You must enter a valid '%1' setting for this broker before continuing.", "Port"), MsgBoxStyle.Information, TL("Invalid %1", "Port"))
                Return False
            End If
            ' For broker X and port 7497 the filter is "[Broker] = 'X' AND [Port] = 7497". Any row
            ' found means the same broker already has a connection on that port.
            dv.RowFilter = "[Broker] = '" & SQLFixup(sBroker) & "' AND [Port] = " & CInt(txtPort.Text)
            If dv.Count > 0 Then
                MsgBox(TL("You must use a unique %1 for each connection to the same broker.", "Port"), MsgBoxStyle.Information, TL("Invalid %1", "Port"))
                Return False
            End If

            ' Client ID has the same numeric and 32767 limits as the port. Unlike the port, it is
            ' not checked for uniqueness.
            If txtClientID.Text.Length = 0 Then
                MsgBox(TL("You must enter a '%1' setting for this broker before continuing.", "Client ID"), MsgBoxStyle.Information, TL("Missing %1", "Client ID"))
                Return False
            ElseIf Not IsNumeric(txtClientID.Text) OrElse CInt(txtClientID.Text) > 32767 Then
                MsgBox(TL("You must enter a valid '%1' setting for this broker before continuing.", "Client ID"), MsgBoxStyle.Information, TL("Invalid %1", "Client ID"))
                Return False
            End If
        Else
            ' Only emptiness is checked here; the text is passed on as typed.
            If txtUserID.Text.Length = 0 Then
                MsgBox(TL("You must enter a '%1' for this broker before continuing.", "User ID"), MsgBoxStyle.Information, TL("Missing %1", "User ID"))
                Return False
            ElseIf txtPassword.Text.Length = 0 Then
                MsgBox(TL("You must enter a '%1' for this broker before continuing.", "Password"), MsgBoxStyle.Information, TL("Missing %1", "Password"))
                Return False
            End If
        End If

        ' Reached only after every check that applies to this broker has passed.
        Return True

    End Function

    ''' <summary>
    ''' Call only after the dialog closed with OK, because the CInt and CSng conversions below rely
    ''' on ValidateInput having passed.
    ''' </summary>
    Friend Sub GetValues(ByRef sBroker As String, ByRef sName As String, ByRef sUserID As String, _
                          ByRef sPassword As String, ByRef sHost As String, ByRef nPort As Integer, _
                          ByRef nClientID As Integer, ByRef nTimeout As Integer, _
                          ByRef sConsumerKey As String, ByRef sConsumerSecret As String, _
                          ByRef sOAuthToken As String, ByRef sOAuthTokenSecret As String, _
                          ByRef bPreviewOrders As Boolean, ByRef fMaxLeverage As Single, _
                          ByRef sForexSpotCode As String, ByRef sForexContributor As String, _
                          ByRef sPrimaryExchange As String, ByRef sDefaultCurrency As String)

        ' Reads the broker at the current selection, which ValidateInput required to exist.
        sBroker = CStr(lstBrokers.Items(lstBrokers.SelectedIndex))

        sName = txtName.Text
        sUserID = txtUserID.Text
        sPassword = txtPassword.Text
        ' The timeout is converted only when numeric, because ValidateInput never checks it
        ' for DalveDex.
        If IsNumeric(txtTimeout.Text) Then nTimeout = CInt(txtTimeout.Text)

        ' A separate-host broker takes host, port and client ID from the form. Any other broker
        ' gets the fixed values below, whatever its hidden boxes hold.
        If mcolBrokers.Client(sBroker).UsesSeperateHost Then
            sHost = txtHost.Text
            nPort = CInt(txtPort.Text)
            nClientID = CInt(txtClientID.Text)
        Else
            sHost = "127.0.0.1"
            nPort = 7496
            nClientID = 2000
        End If
        ' All four DalveDex fields and the preview flag are returned for every broker. For other
        ' brokers they hold whatever the hidden controls contain.
        sConsumerKey = txtConsumerKey.Text
        sConsumerSecret = txtConsumerSecret.Text
        sOAuthToken = txtOAuthToken.Text
        sOAuthTokenSecret = txtOAuthTokenSecret.Text
        bPreviewOrders = chkPreviewOrders.Checked

        ' Safe to convert because ValidateInput confirmed a numeric value above zero.
        fMaxLeverage = CSng(txtMaxLeverage.Text)

        ' The selected list positions are mapped back to SortedList keys, which works because
        ' Initialize added items in index order. Brokers without forex translation get the vendor
        ' defaults instead.
        If mcolBrokers.Client(sBroker).UsesForexTranslation Then
            sForexSpotCode = CStr(mcolForexSpotCodes.GetKey(Me.lstForexSpotCodes.SelectedIndex))
            sForexContributor = CStr(mcolForexContributors.GetKey(Me.lstForexContributors.SelectedIndex))
        Else
            sForexSpotCode = CVendorUtils.DefaultForexSpotCode
            sForexContributor = CVendorUtils.DefaultForexContributor
        End If

        ' Returned as shown. For brokers other than the one enabled for exchange settings, the
        ' selection handler has already cleared both values.
        sDefaultCurrency = Me.txtDefaultcurrency.Text
        sPrimaryExchange = Me.txtPrimaryExchange.Text

    End Sub


End Class
