' Shows a modal dialog for editing one broker account's connection settings. The caller first
' calls Initialize to fill the boxes, pick the layout and hand over the forex lists and broker
' table, then shows the form, and on DialogResult.OK reads the edited values back through
' GetValues. The API-key controls are laid over the host, port, client ID and timeout controls, so
' the mbDalveDex flag only switches which set is visible. mbSeperateHost then decides whether user
' ID and password or host, port and client ID are editable and checked. ValidateInput guards both
' the Update button and the Enter key, and checks that the port is not already used by this
' broker's other accounts in the supplied table.
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports VelnoMex.modDBUtils
Imports SyvaNo
Imports System.Runtime.InteropServices

Friend Class frmBrokerUpdate
    Inherits ZenveLor.frmBase

#Region "Class Variables"

    ''' <summary>
    ''' ValidateInput uses this and msName to find the account being edited, so that its own row is
    ''' left out of the port-uniqueness check.
    ''' </summary>
    Private msBroker As String
    ''' <summary>
    ''' Set in Initialize from the broker name. It picks the visible layout and the first branch of
    ''' ValidateInput.
    ''' </summary>
    Private mbDalveDex As Boolean
    Private msName As String
    ''' <summary>
    ''' When True, host, port and client ID are editable and validated while user ID and password
    ''' are disabled; when False it is the reverse. The Activated handler applies it, so Initialize
    ''' must set it before the form is shown.
    ''' </summary>
    Private mbSeperateHost As Boolean
    ''' <summary>
    ''' Enables the forex frame on activation and decides whether GetValues returns the list
    ''' selections or the vendor defaults.
    ''' </summary>
    Private mbForexTranslation As Boolean
    ''' <summary>
    ''' Initialize fills the list box in this SortedList's index order, so list index i and
    ''' GetKey(i) refer to the same entry. GetValues relies on that to turn a selection back into a
    ''' key. The contributors list below follows the same rule.
    ''' </summary>
    Private mcolForexSpotCodes As SortedList
    Private mcolForexContributors As SortedList
    ''' <summary>
    ''' Table of all broker accounts. ValidateInput filters it through a DataView to detect port
    ''' clashes.
    ''' </summary>
    Private mdtBrokers As DataTable

#End Region

#Region "Form Managment"

    ''' <summary>
    ''' Passes every caption and tooltip through TL so the dialog appears in the current language.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Update Broker Account")

        Me.lblUserID.Text = TL("User ID:")
        Me.lblPassword.Text = TL("Password")
        Me.lblHost.Text = TL("Host:")
        Me.lblPort.Text = TL("Port:")
        Me.lblClientID.Text = TL("Client ID:")
        Me.lblTimeout.Text = TL("Timeout:")
        Me.lblMaxLeverage.Text = TL("Max Leverage:")
        Me.lblTimesEquity.Text = TL("Percent x Equity.")
        Me.lblSpecialNote.Text = TL("Note: The Max Leverage setting only takes into account the allocation of open positions at the time a Trade Plan is created (automated or manual).")

        Me.cmdCancel.Text = TL("&Cancel")
        Me.cmdUpdate.Text = TL("&Update")

        ttMain.SetToolTip(Me.txtUserID, TL("User ID needed to log into broker."))
        ttMain.SetToolTip(Me.txtPassword, TL("Password needed to log into broker."))
        ttMain.SetToolTip(Me.txtHost, TL("The IP Address of computer running the host brokerage application."))
        ttMain.SetToolTip(Me.txtPort, TL("The port number to use to connect to host brokerage application."))
        ttMain.SetToolTip(Me.txtClientID, TL("The Client ID to identify your connection to host brokerage application."))
        ttMain.SetToolTip(Me.txtTimeout, TL("Connection timeout setting in seconds."))
        ttMain.SetToolTip(Me.txtMaxLeverage, TL("Maximum percentage of cash allocated to new positions to prevent margin calls."))
        ttMain.SetToolTip(Me.cmdCancel, TL("Cancel the setting up of a broker."))
        ttMain.SetToolTip(Me.cmdUpdate, TL("Update the brokerage account information."))

    End Sub

    Private Sub frmBrokerAdd_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated

        ' FilterNativeException fills sNativeStack while the exception filter runs. Only
        ' exceptions the filter accepts reach LogError; any others propagate to the caller. Each
        ' handler below uses the same pattern.
        Dim sNativeStack As String = String.Empty

        Try

            ' These labels take their Enabled state from their text box's Visible flag, which
            ' Initialize set for the chosen layout, not from mbSeperateHost.
            Me.txtUserID.Enabled = Not mbSeperateHost
            Me.lblUserID.Enabled = Me.txtUserID.Visible
            Me.txtPassword.Enabled = Not mbSeperateHost
            Me.lblPassword.Enabled = Me.txtPassword.Visible

            Me.txtHost.Enabled = mbSeperateHost
            Me.lblHost.Enabled = Me.txtHost.Visible
            Me.txtPort.Enabled = mbSeperateHost
            Me.lblPort.Enabled = Me.txtPort.Visible
            Me.txtClientID.Enabled = mbSeperateHost
            Me.lblClientID.Enabled = Me.txtClientID.Visible

            Me.fraForexTranslation.Enabled = mbForexTranslation

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    Private Sub frmBrokerageSettings_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        Dim sNativeStack As String = String.Empty

        Try

            ' Enter works like the Update button: the dialog closes with OK only when
            ' ValidateInput passes; otherwise it stays open after ValidateInput has shown its
            ' message.
            If e.KeyCode = Keys.Enter Then
                If Me.ValidateInput = True Then
                    Me.DialogResult = Windows.Forms.DialogResult.OK
                    Me.Close()
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Dim sNativeStack As String = String.Empty

        Try

            ' Returning Cancel tells the caller not to read anything back through GetValues.
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    Private Sub cmdUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdate.Click

        Dim sNativeStack As String = String.Empty

        Try

            If Me.ValidateInput = True Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    Private Sub txtNumeric_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtTimeout.KeyPress, txtClientID.KeyPress, txtPort.KeyPress

        Dim sNativeStack As String = String.Empty

        Try

            ' Character codes 48 to 57 are the digits 0 to 9. Backspace (8) and period (46) are
            ' also let through, and every other key is marked Handled so it never reaches the box.
            ' For example, "a" (97) is dropped, but "1.5" can still be typed, so ValidateInput
            ' checks these boxes again.
            If Asc(e.KeyChar) < 48 Or Asc(e.KeyChar) > 57 Then
                If Not Asc(e.KeyChar) = 8 Then ' allow backspace
                    If Not Asc(e.KeyChar) = 46 Then 'allow period
                        e.Handled = True
                    End If
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, True)
        End Try

    End Sub

    Friend Sub Initialize(ByVal sBroker As String, _
                          ByVal sName As String, _
                          ByVal bSeperateHost As Boolean, _
                          ByVal bForexTranslation As Boolean, _
                          ByVal sUserID As String, _
                          ByVal sPassword As String, _
                          ByVal sHost As String, _
                          ByVal nPort As Integer, _
                          ByVal nClientID As Integer, _
                          ByVal nTimeout As Integer, _
                          ByVal sConsumerKey As String, _
                          ByVal sConsumerSecret As String, _
                          ByVal sOAuthToken As String, _
                          ByVal sOAuthTokenSecret As String, _
                          ByVal bPreviewOrders As Boolean, _
                          ByVal fMaxOpenPercent As Single, _
                          ByVal sForexSpot As String, _
                          ByVal sForexContributor As String, _
                          ByVal colForexSpotCodes As SortedList, _
                          ByVal colForexContributors As SortedList, _
                          ByVal dtBrokers As DataTable, _
                          ByVal sPrimaryExchange As String, _
                          ByVal sDefaultCurrency As String)

        ' Initialize must run before the form is shown. Both SortedLists must be non-null, and
        ' each needs at least one entry, because index 0 is selected when no stored key matches.
        Dim nIndex As Integer

        ' The comparison ignores case, so "dalvedex" selects the API-key layout too.
        mbDalveDex = (String.Compare(sBroker, "DalveDex", True) = 0)

        Me.txtUserID.Text = sUserID
        Me.txtPassword.Text = sPassword
        Me.txtHost.Text = sHost
        Me.txtPort.Text = nPort.ToString
        Me.txtClientID.Text = nClientID.ToString
        Me.txtTimeout.Text = nTimeout.ToString
        Me.txtMaxLeverage.Text = fMaxOpenPercent.ToString

        ' Each API-key control is moved onto a host-layout counterpart: key onto host, secret onto
        ' port, token onto client ID, token secret onto timeout, and the preview checkbox onto the
        ' forex frame. Both sets fill the same slots, and only visibility decides which one shows.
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

        Me.chkPreviewOrders.Top = Me.fraForexTranslation.Top
        Me.chkPreviewOrders.Left = Me.fraForexTranslation.Left

        ' In each overlaid pair exactly one control is visible, chosen by mbDalveDex.
        Me.lblHost.Visible = Not mbDalveDex
        Me.lblConsumerKey.Visible = mbDalveDex
        Me.txtHost.Visible = Not mbDalveDex
        Me.txtConsumerKey.Visible = mbDalveDex

        Me.lblPort.Visible = Not mbDalveDex
        Me.lblConsumerSecret.Visible = mbDalveDex
        Me.txtPort.Visible = Not mbDalveDex
        Me.txtConsumerSecret.Visible = mbDalveDex

        Me.lblClientID.Visible = Not mbDalveDex
        Me.lblOAuthToken.Visible = mbDalveDex
        Me.txtClientID.Visible = Not mbDalveDex
        Me.txtOAuthToken.Visible = mbDalveDex

        Me.lblTimeout.Visible = Not mbDalveDex
        Me.lblOAuthTokenSecret.Visible = mbDalveDex
        Me.txtTimeout.Visible = Not mbDalveDex
        Me.txtOAuthTokenSecret.Visible = mbDalveDex

        Me.chkPreviewOrders.Visible = mbDalveDex
        Me.fraForexTranslation.Visible = Not mbDalveDex

        ' Only one broker name enables the exchange and currency frame, again compared without
        ' regard to case. The two boxes are filled either way.
        Me.fraExchangeCurrency.Enabled = (String.Compare(sBroker, "Interactive Brokers", True) = 0)
        Me.txtPrimaryExchange.Text = sPrimaryExchange
        Me.txtDefaultcurrency.Text = sDefaultCurrency


        ' Stored after the layout work because the Activated handler and ValidateInput read these
        ' fields later.
        msBroker = sBroker
        msName = sName
        mbSeperateHost = bSeperateHost
        mbForexTranslation = bForexTranslation
        mcolForexSpotCodes = colForexSpotCodes
        mcolForexContributors = colForexContributors
        mdtBrokers = dtBrokers

        txtConsumerKey.Text = sConsumerKey
        txtConsumerSecret.Text = sConsumerSecret
        txtOAuthToken.Text = sOAuthToken
        txtOAuthTokenSecret.Text = sOAuthTokenSecret

        ' Each row reads "key - value"; key K with value V shows as "K - V".
        For nIndex = 0 To mcolForexSpotCodes.Count - 1
            lstForexSpotCodes.Items.Add(CStr(mcolForexSpotCodes.GetKey(nIndex)) & " - " & CStr(mcolForexSpotCodes.GetByIndex(nIndex)))
        Next

        For nIndex = 0 To mcolForexContributors.Count - 1
            lstForexContributors.Items.Add(CStr(mcolForexContributors.GetKey(nIndex)) & " - " & CStr(mcolForexContributors.GetByIndex(nIndex)))
        Next

        If mbForexTranslation = True Then
            ' IndexOfKey returns -1 for a key that is not in the list, so an unknown stored code
            ' falls back to the first entry.
            If mcolForexSpotCodes.IndexOfKey(sForexSpot) >= 0 Then
                lstForexSpotCodes.SelectedIndex = mcolForexSpotCodes.IndexOfKey(sForexSpot)
            Else
                lstForexSpotCodes.SelectedIndex = 0
            End If

            If mcolForexContributors.IndexOfKey(sForexContributor) >= 0 Then
                lstForexContributors.SelectedIndex = mcolForexContributors.IndexOfKey(sForexContributor)
            Else
                lstForexContributors.SelectedIndex = 0
            End If
        Else
            ' With translation off, the first entries are selected anyway; GetValues then ignores
            ' the selection and uses the vendor defaults.
            lstForexSpotCodes.SelectedIndex = 0
            lstForexContributors.SelectedIndex = 0
        End If

    End Sub

    Private Function ValidateInput() As Boolean

        ' The view is only used by the port-uniqueness filter further down.
        Dim oDV As DataView = New DataView(mdtBrokers)

        ' DalveDex accounts need all four keys but skip the timeout check, because their timeout
        ' box is hidden.
        If mbDalveDex Then
            If txtConsumerKey.Text.Length = 0 OrElse txtConsumerSecret.Text.Length = 0 OrElse txtOAuthToken.Text.Length() = 0 OrElse txtOAuthTokenSecret.Text.Length() = 0 Then
                MsgBox(TL("You must enter Consumer Key, Consumer Secret, OAuth Token and OAuth Token Secret for a DalveDex account.\nObtain these settings, or create new ones by choosing 'Create a new Application', at https://developers.dalvedex.com/applications", "API Authentication"), MsgBoxStyle.Information, TL("Missing DalveDex API Authentication"))
                Return False
            End If
        Else
            If txtTimeout.Text.Length = 0 Then
                MsgBox(TL("You must enter a '%1' setting for this broker before continuing.", "Timeout"), MsgBoxStyle.Information, TL("Missing %1", "Timeout"))
                Return False
            End If

            If Not IsNumeric(txtTimeout.Text) Then
                MsgBox(TL("You must enter a valid '%1' setting for this broker before continuing.", "Timeout"), MsgBoxStyle.Information, TL("Invalid %1", "Timeout"))
                Return False
            End If
        End If

        ' Checks run in a fixed order and stop at the first failure, so the user sees exactly one
        ' message per attempt. Maximum leverage is checked in every layout: it must be present,
        ' numeric and above zero.
        If txtMaxLeverage.Text.Length = 0 Then
            MsgBox(TL("You must enter a '%1' setting for open trades before continuing.", "maximum leverage"), MsgBoxStyle.Information, TL("Missing %1", "Maximum Leverage"))
            Return False
        End If

        If Not IsNumeric(txtMaxLeverage.Text) Then
            MsgBox(TL("You must enter a valid '%1' setting for open trades before continuing.", "maximum leverage"), MsgBoxStyle.Information, TL("Invalid %1", "Maximum Leverage"))
            Return False
        End If

        ' CSng runs only after IsNumeric has accepted the text. For example, "0" fails here while
        ' "150" passes.
        If CSng(txtMaxLeverage.Text) <= 0 Then
            MsgBox(TL("You must enter a '%1' setting of greater than (%2) for open trades before continuing.", "maximum leverage", 0), MsgBoxStyle.Information, TL("Invalid %1", "Maximum Leverage"))
            Return False
        End If

        ' This branch runs in both layouts, because it depends only on mbSeperateHost.
        If mbSeperateHost = True Then
            If txtPort.Text.Length = 0 Then
                MsgBox(TL("You must enter a '%1' setting for this broker before continuing.", "Port"), MsgBoxStyle.Information, TL("Missing %1", "Port"))
                Return False
            End If

            ' OrElse stops before CInt when the text is not numeric. Values above Short.MaxValue
            ' (32767) are rejected, so "40000" fails while "5000" passes.
            If Not IsNumeric(txtPort.Text) OrElse CInt(txtPort.Text) > Short.MaxValue Then
                MsgBox(TL("You must enter a valid '%1' setting for this broker before continuing.", "Port"), MsgBoxStyle.Information, TL("Invalid %1", "Port"))
                Return False
            End If

            ' The filter matches rows for the same broker, with a different account name, on the
            ' same port. Excluding this account's own name lets an unchanged port be saved again.
            ' Both strings go through SQLFixup before being quoted; the port is inserted as an
            ' unquoted integer.
            oDV.RowFilter = "[Broker] = '" & SQLFixup(msBroker) & "' AND [Name] <> '" & SQLFixup(Me.msName) & "' AND [Port] = " & CInt(txtPort.Text)

            If oDV.Count > 0 Then
                MsgBox(TL("You must use a unique %1 for each connection to the same broker.", "Port"), MsgBoxStyle.Information, TL("Invalid %1", "Port"))
                Return False
            End If

            If txtClientID.Text.Length = 0 Then
                MsgBox(TL("You must enter a '%1' setting for this broker before continuing.", "Client ID"), MsgBoxStyle.Information, TL("Missing %1", "Client ID"))
                Return False
            End If

            ' Uses the same numeric and 32767 limit as the port check.
            If Not IsNumeric(txtClientID.Text) OrElse CInt(txtClientID.Text) > Short.MaxValue Then
                MsgBox(TL("You must enter a valid '%1' setting for this broker before continuing.", "Client ID"), MsgBoxStyle.Information, TL("Invalid %1", "Client ID"))
                Return False
            End If
        Else
            ' Without a separate host, user ID and password are required and the host fields are
            ' not checked.
            If txtUserID.Text.Length = 0 Then
                MsgBox(TL("You must enter a '%1' for this broker before continuing.", "User ID"), MsgBoxStyle.Information, TL("Missing %1", "User ID"))
                Return False
            End If

            If txtPassword.Text.Length = 0 Then
                MsgBox(TL("You must enter a '%1' for this broker before continuing.", "Password"), MsgBoxStyle.Information, TL("Missing %1", "Password"))
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Call this after the dialog closes with OK. The numeric boxes are converted with CInt and
    ''' CSng, which throw on empty or non-numeric text, so those boxes need to hold numbers when
    ''' this runs.
    ''' </summary>
    Friend Sub GetValues(ByRef sUserID As String, _
                         ByRef sPassword As String, _
                         ByRef sHost As String, _
                         ByRef nPort As Integer, _
                         ByRef nClientID As Integer, _
                         ByRef nTimeout As Integer, _
                         ByRef sConsumerKey As String, _
                         ByRef sConsumerSecret As String, _
                         ByRef sOAuthToken As String, _
                         ByRef sOAuthTokenSecret As String, _
                         ByRef bPreviewOrders As Boolean, _
                         ByRef fMaxLeverage As Single, _
                         ByRef sForexSpotCode As String, _
                         ByRef sForexContributor As String, _
                         ByRef sPrimaryExchange As String, _
                         ByRef sDefaultCurrency As String)

        sUserID = Me.txtUserID.Text
        sPassword = Me.txtPassword.Text
        nTimeout = CInt(txtTimeout.Text)
        sHost = Me.txtHost.Text
        nPort = CInt(Me.txtPort.Text)
        nClientID = CInt(Me.txtClientID.Text)
        fMaxLeverage = CSng(txtMaxLeverage.Text)

        sConsumerKey = Me.txtConsumerKey.Text
        sConsumerSecret = Me.txtConsumerSecret.Text
        sOAuthToken = Me.txtOAuthToken.Text
        sOAuthTokenSecret = Me.txtOAuthTokenSecret.Text
        bPreviewOrders = Me.chkPreviewOrders.Checked

        ' The selected list index is turned back into its SortedList key through GetKey. This
        ' works because Initialize added the rows in the list's own index order.
        If mbForexTranslation Then
            sForexSpotCode = CStr(mcolForexSpotCodes.GetKey(lstForexSpotCodes.SelectedIndex))
            sForexContributor = CStr(mcolForexContributors.GetKey(lstForexContributors.SelectedIndex))
        Else
            sForexSpotCode = CVendorUtils.DefaultForexSpotCode
            sForexContributor = CVendorUtils.DefaultForexContributor
        End If

        ' Both values come back as typed, even when their frame was disabled for this broker.
        sPrimaryExchange = txtPrimaryExchange.Text
        sDefaultCurrency = txtDefaultcurrency.Text

    End Sub

#End Region

End Class
