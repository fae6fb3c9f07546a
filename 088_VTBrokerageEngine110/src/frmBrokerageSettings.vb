' Lets the user add, edit, remove and connection-test brokerage accounts held as rows of a
' DataTable supplied by the caller. The caller must call Initialize before showing the form: it
' stores the broker client collection, the lookup lists and the table, wraps the table in a
' DataView and binds that view to the grid. Every add, edit or remove writes to that same table
' and calls AcceptChanges at once, so GetValues hands back the same table object already changed.
' User IDs and passwords are stored in the table encrypted and Base64-encoded, and extra OAuth
' values for one broker type go to a separate INI table. Form position and grid layout are
' restored and saved in the brokerage database's INI table.
Imports ZenveLor

Friend Class frmBrokerageSettings
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Broker clients looked up by broker type with Client(sBroker); used for capability flags when
    ''' editing and for the live connection test.
    ''' </summary>
    Private mcolBrokers As ZenveLor.IBrokerClientCollection
    ''' <summary>
    ''' The caller's table, edited in place; every change is committed with AcceptChanges right
    ''' away, so the table never keeps pending row states.
    ''' </summary>
    Private mdtBrokers As DataTable
    ''' <summary>
    ''' Passed unchanged to the add and edit dialogs, together with the contributor list below.
    ''' </summary>
    Private mcolForexSpotCodes As SortedList
    Private mcolForexContributors As SortedList
    Private WithEvents moGridBrokers As VelnoMex.CGrid
    ''' <summary>
    ''' View over mdtBrokers that is bound to the grid; the grid's selected-row indexes are
    ''' positions in this view, not in the table.
    ''' </summary>
    Private mdvBrokers As DataView
    Private mlistDefaultOrderTypes As List(Of ZenveLor.IOrder.enuOrderType)
    ''' <summary>
    ''' Re-entrancy guard for cmdTestBroker_Click, so a second click during a connection attempt is
    ''' ignored.
    ''' </summary>
    Private mbConnecting As Boolean

#Region " Region Localization "
    ''' <summary>
    ''' Sets captions and tooltips, passing each text through TL for localization.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Configure Broker Settings")

        Me.fraBrokerAccounts.Text = "Brokerage Accounts"
        Me.cmdAddBroker.Text = TL("&Add")
        Me.cmdEditBroker.Text = TL("&Edit")
        Me.cmdRemoveBroker.Text = TL("&Remove")
        Me.cmdTestBroker.Text = TL("&Test")
        Me.cmdCancel.Text = TL("&Cancel")
        Me.cmdSave.Text = TL("&Save")

        Me.chkAutoTrade.Text = TL("When using the entry buttons on the 'Alerts and Orders' toolbar enter the trade without confirmation.")
        Me.chkIgnorePaperWarnings.Text = TL("Ignore order and account warnings when using 'Paper' broker.")

        ttMain.SetToolTip(Me.tdbBrokers, TL("Broker account list."))
        ttMain.SetToolTip(Me.cmdAddBroker, "Add brokerage account.")
        ttMain.SetToolTip(Me.cmdEditBroker, "Edit brokerage account.")
        ttMain.SetToolTip(Me.cmdRemoveBroker, "Remove brokerage account.")
        ttMain.SetToolTip(Me.cmdTestBroker, TL("Test brokerage account connection."))
        ttMain.SetToolTip(Me.cmdCancel, TL("Cancel editing of brokerage accounts."))
        ttMain.SetToolTip(Me.cmdSave, TL("Save all edits to brokerage accounts made."))
    End Sub
#End Region

    ''' <summary>
    ''' Restores the saved window position and size from the INI table that Closing writes.
    ''' </summary>
    Private Sub frmBrokerageSettings_Load(ByVal sender As System.Object,
                                     ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sCallStack As String = String.Empty
        Dim iniFile As VelnoMex.CIni

        Try


            iniFile = New VelnoMex.CIni(VelnoMex.CDBUtils.BrokerageDBPath, VelnoMex.CDBUtils.INITableName)
            iniFile.RestoreFormPosition(Me, Me.Location, Me.Size)
            iniFile.Dispose()

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            ' The When filter runs FilterNativeException first and fills sCallStack with native
            ' details; only if it returns True is the exception caught here and logged with both
            ' stacks, otherwise it is not caught by this handler. Every handler in the form
            ' follows this pattern.
            ZenveLor.modOTError.LogError(exc, Err.Number,
                                Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Saves window position and grid layout to the same INI table, and InitGrid loads that layout
    ''' the next time the form opens.
    ''' </summary>
    Private Sub frmBrokerageSettings_Closing(ByVal sender As Object,
                                  ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim sCallStack As String = String.Empty
        Dim iniFile As VelnoMex.CIni

        Try


            iniFile = New VelnoMex.CIni(VelnoMex.CDBUtils.BrokerageDBPath, VelnoMex.CDBUtils.INITableName)
            iniFile.SaveFormPosition(Me)
            VelnoMex.CGrid.SaveGrid(iniFile, Me.tdbBrokers)
            iniFile.Dispose()

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            ZenveLor.modOTError.LogError(exc, Err.Number,
                                Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Checks the registration, runs the add dialog and, on OK, appends one committed row built
    ''' from the dialog's values, then stores any OAuth values for the new account.
    ''' </summary>
    Private Sub cmdAddBroker_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddBroker.Click
        Dim sCallStack As String = String.Empty
        Dim dlg As Windows.Forms.DialogResult
        Dim sBroker As String
        Dim sConsumerKey As String
        Dim sConsumerSecret As String
        Dim sBrokerName As String
        Dim sHost As String
        Dim nClient As Integer
        Dim iPort As Integer
        Dim bPreviewOrders As Boolean
        Dim nMaxLeverage As Single
        Dim iConnectTimeoutSeconds As Integer
        Dim sForexSpotSymbol As String
        Dim sForexContributor As String
        Dim sOAuthToken As String
        Dim sOAuthTokenSecret As String
        Dim drNew As DataRow
        Dim sUserID As String
        Dim sPassword As String
        Dim sPrimaryExchange As String
        Dim sDefaultCurrency As String
        Dim frmBrokerAdd As frmBrokerAdd

        Try
            ' The dialog is created before the registration check, so the Finally block disposes
            ' it on the early Exit Sub as well.
            frmBrokerAdd = New frmBrokerAdd

            'Check to see if user is authorized for PRO or Brokerage
            If Not goSecurity.AuthorizedPRO() And Not goSecurity.AuthorizedBrokerage() Then
                MsgBox(TL("You must be registered for Integrated Brokerage to be able to add a broker."), vbInformation, TL("No Valid Registration Found"))
                Exit Sub
            End If

            ' sPrimaryExchange and sDefaultCurrency have not been assigned here, so both are
            ' Nothing when they reach the dialog.
            frmBrokerAdd.Initialize(Me.mcolBrokers, Me.mcolForexSpotCodes, Me.mcolForexContributors, Me.mdtBrokers, sPrimaryExchange, sDefaultCurrency)

            dlg = frmBrokerAdd.ShowDialog()
            If dlg = Windows.Forms.DialogResult.OK Then
                ' Fills every ByRef local from the dialog, in the order of the parameter list.
                frmBrokerAdd.GetValues(sBroker, sBrokerName, sUserID, sPassword, sHost, iPort, nClient, iConnectTimeoutSeconds, sConsumerKey, sConsumerSecret, sOAuthToken, sOAuthTokenSecret, bPreviewOrders, nMaxLeverage, sForexSpotSymbol, sForexContributor, sPrimaryExchange, sDefaultCurrency)

                drNew = Me.mdtBrokers.NewRow
                drNew.Item("Name") = sBrokerName
                drNew.Item("Broker") = sBroker
                ' Credentials are stored as Base64 text of TripleDES output; Edit and Test reverse
                ' this with FromBase64String and then DecryptTripleDES.
                drNew.Item("UserID") = Convert.ToBase64String(VelnoMex.modCommGlobal.EncryptTripleDES(sUserID))
                drNew.Item("Password") = Convert.ToBase64String(VelnoMex.modCommGlobal.EncryptTripleDES(sPassword))
                drNew.Item("Host") = sHost
                drNew.Item("Port") = iPort
                drNew.Item("ClientID") = nClient
                drNew.Item("Timeout") = iConnectTimeoutSeconds
                ' A new account never starts as the default; the default is only changed through
                ' the grid's Default checkbox, which BeforeColUpdate keeps unique.
                drNew.Item("Default") = False
                drNew.Item("MaxLeverage") = nMaxLeverage
                drNew.Item("ForexSpotCode") = sForexSpotSymbol
                drNew.Item("ForexContributor") = sForexContributor
                drNew.Item("PrimaryExchange") = sPrimaryExchange
                drNew.Item("Defaultcurrency") = sDefaultCurrency
                Me.mdtBrokers.Rows.Add(drNew)
                ' Commits the Added row at once, so the caller gets a table with no pending
                ' changes.
                Me.mdtBrokers.AcceptChanges()

                ' OAuth values are kept out of the table, in an INI section named after the
                ' account, so the name in the row is the key that links them.
                Call SaveOAuthTokens(sBroker, sBrokerName, sConsumerKey, sConsumerSecret, sOAuthToken, sOAuthTokenSecret, bPreviewOrders)

            End If

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            ZenveLor.modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)

        Finally
            ' Runs on every path, including the early exit for a missing registration.
            If frmBrokerAdd IsNot Nothing Then frmBrokerAdd.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the selected row from the view, decrypts its credentials, loads its OAuth values and
    ''' opens the update dialog; on OK it writes the returned values back to the same row and
    ''' commits them.
    ''' </summary>
    Private Sub cmdEditBroker_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEditBroker.Click


        Dim sCallStack As String = String.Empty
        Dim dlg As Windows.Forms.DialogResult
        Dim sBroker As String
        Dim sConsumerKey As String
        Dim sConsumerSecret As String
        Dim sName As String
        Dim sUserID As String
        Dim sPassword As String
        Dim sHost As String
        Dim nClient As Integer
        Dim iPort As Integer
        Dim bPreviewOrders As Boolean
        Dim nMaxLeverage As Single
        Dim iConnectTimeoutSeconds As Integer
        Dim sForexSpotSymbol As String
        Dim sForexContributor As String
        Dim sOAuthToken As String
        Dim sOAuthTokenSecret As String
        Dim nBroker As Integer
        Dim sPrimaryExchange As String
        Dim sDefaultCurrency As String
        Dim frmBrokerUpdate As frmBrokerUpdate

        Try


            frmBrokerUpdate = New frmBrokerUpdate

            ' With no selection there is no row index to read, so the method stops before touching
            ' the view.
            If Me.tdbBrokers.SelectedRows.Count <= 0 Then
                MsgBox(TL("Please select a row before trying to edit a broker entry."), vbInformation, TL("No Selection"))
                Exit Sub
            End If

            ' The first selected index is a position in mdvBrokers, the view the grid is bound to,
            ' so it points at the row the user sees.
            nBroker = Me.tdbBrokers.SelectedRows(0)
            sBroker = CStr(mdvBrokers(nBroker).Item("Broker"))
            sName = CStr(mdvBrokers(nBroker).Item("Name"))
            ' Reverses the Base64 and TripleDES encoding applied when the row was added or edited.
            sUserID = VelnoMex.modCommGlobal.DecryptTripleDES(Convert.FromBase64String(CStr(mdvBrokers(nBroker).Item("UserID"))))
            sPassword = VelnoMex.modCommGlobal.DecryptTripleDES(Convert.FromBase64String(CStr(mdvBrokers(nBroker).Item("Password"))))
            sHost = CStr(mdvBrokers(nBroker).Item("Host"))
            iPort = CInt(mdvBrokers(nBroker).Item("Port"))
            nClient = CInt(mdvBrokers(nBroker).Item("ClientID"))
            iConnectTimeoutSeconds = CInt(mdvBrokers(nBroker).Item("Timeout"))
            nMaxLeverage = CSng(mdvBrokers(nBroker).Item("MaxLeverage"))
            sForexSpotSymbol = CStr(mdvBrokers(nBroker).Item("ForexSpotCode"))
            sForexContributor = CStr(mdvBrokers(nBroker).Item("ForexContributor"))
            sPrimaryExchange = CStr(mdvBrokers(nBroker).Item("PrimaryExchange"))
            sDefaultCurrency = CStr(mdvBrokers(nBroker).Item("Defaultcurrency"))


            ' Only the broker type checked inside LoadOAuthTokens gets these values; for any other
            ' type they stay Nothing and bPreviewOrders stays False.
            Call LoadOAuthTokens(sBroker, sName, sConsumerKey, sConsumerSecret, sOAuthToken, sOAuthTokenSecret, bPreviewOrders)

            ' The client for this broker type supplies two capability flags that go to the dialog
            ' along with the row's current values and the shared lookup lists.
            Call frmBrokerUpdate.Initialize(sBroker, sName, Me.mcolBrokers.Client(sBroker).UsesSeperateHost, Me.mcolBrokers.Client(sBroker).UsesForexTranslation, sUserID, sPassword, sHost, iPort, nClient, iConnectTimeoutSeconds, sConsumerKey, sConsumerSecret, sOAuthToken, sOAuthTokenSecret, bPreviewOrders, nMaxLeverage, sForexSpotSymbol, sForexContributor, Me.mcolForexSpotCodes, Me.mcolForexContributors, Me.mdtBrokers, sPrimaryExchange, sDefaultCurrency)

            dlg = frmBrokerUpdate.ShowDialog()
            If dlg = Windows.Forms.DialogResult.OK Then
                ' Broker type and name are not among the returned values, so they stay fixed
                ' during an edit, and SaveOAuthTokens writes to the same INI section the values
                ' were loaded from.
                frmBrokerUpdate.GetValues(sUserID, sPassword, sHost, iPort, nClient, iConnectTimeoutSeconds, sConsumerKey, sConsumerSecret, sOAuthToken, sOAuthTokenSecret, bPreviewOrders, nMaxLeverage, sForexSpotSymbol, sForexContributor, sPrimaryExchange, sDefaultCurrency)

                ' Written through the view at the same index that was read, so the same table row
                ' is updated.
                Me.mdvBrokers(nBroker).Item("UserID") = Convert.ToBase64String(VelnoMex.modCommGlobal.EncryptTripleDES(sUserID))
                Me.mdvBrokers(nBroker).Item("Password") = Convert.ToBase64String(VelnoMex.modCommGlobal.EncryptTripleDES(sPassword))
                Me.mdvBrokers(nBroker).Item("Host") = sHost
                Me.mdvBrokers(nBroker).Item("Port") = iPort
                Me.mdvBrokers(nBroker).Item("ClientID") = nClient
                Me.mdvBrokers(nBroker).Item("Timeout") = iConnectTimeoutSeconds
                Me.mdvBrokers(nBroker).Item("MaxLeverage") = nMaxLeverage
                Me.mdvBrokers(nBroker).Item("ForexSpotCode") = sForexSpotSymbol
                Me.mdvBrokers(nBroker).Item("ForexContributor") = sForexContributor
                Me.mdvBrokers(nBroker).Item("PrimaryExchange") = sPrimaryExchange
                Me.mdvBrokers(nBroker).Item("Defaultcurrency") = sDefaultCurrency
                Me.mdtBrokers.AcceptChanges()

                Call SaveOAuthTokens(sBroker, sName, sConsumerKey, sConsumerSecret, sOAuthToken, sOAuthTokenSecret, bPreviewOrders)

            End If

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            ZenveLor.modOTError.LogError(exc, Err.Number,
                                Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)

        Finally
            If frmBrokerUpdate IsNot Nothing Then frmBrokerUpdate.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' After a Yes answer it deletes the selected row through the view and commits, and
    ''' AcceptChanges then removes the deleted row from the table.
    ''' </summary>
    Private Sub cmdRemoveBroker_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRemoveBroker.Click
        Dim sCallStack As String = String.Empty
        Dim dlg As MsgBoxResult
        Dim sMessage As String
        Dim nSelectedRow As Integer
        Dim sName As String

        Try


            If Me.tdbBrokers.SelectedRows.Count <= 0 Then
                MsgBox(TL("Please select a row before trying to remove a broker entry."), vbInformation, TL("No Selection"))
                Exit Sub
            End If

            nSelectedRow = Me.tdbBrokers.SelectedRows(0)
            ' The name is read before Delete because the prompt shows it.
            sName = CStr(mdvBrokers(nSelectedRow).Item("Name"))

            ' TL puts sName in place of %1 in the translated text.
            sMessage = TL("Are you sure you want to remove the '%1' broker entry?", sName)
            dlg = MsgBox(sMessage, vbYesNo, TL("Confirm"))
            If dlg = MsgBoxResult.Yes Then
                mdvBrokers(nSelectedRow).Delete()
                ' A row marked Deleted is detached from the table by AcceptChanges, so no Deleted
                ' row state is left behind.
                mdtBrokers.AcceptChanges()
            End If

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            ZenveLor.modOTError.LogError(exc, Err.Number,
                                Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Tests the selected account by connecting and then disconnecting, but only when no live,
    ''' non-paper client is connected; the result is shown in a message box.
    ''' </summary>
    Private Sub cmdTestBroker_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTestBroker.Click
        Dim sCallStack As String = String.Empty
        Dim bError As Boolean
        Dim iRow As Integer
        Dim nDefaultMaxLeverage As Integer
        Dim nConnectTimeoutSeconds As Integer
        Dim sTestResult As String
        Dim sDefaultCurrency As String
        Dim sForexContributor As String
        Dim sForexSpotCode As String
        Dim sBrokerName As String
        Dim iPort As Integer
        Dim sHost As String
        Dim oBroker As ZenveLor.IBrokerClient
        Dim nClientID As Integer
        Dim sError As String
        Dim sBroker As String
        Dim sPassword As String
        Dim sUserID As String
        Dim sConsumerKey As String
        Dim sConsumerSecret As String
        Dim sOAuthToken As String
        Dim sOAuthTokenSecret As String
        Dim sPrimaryExchange As String

        Try
            ' The flag is set before the inner Try, whose Finally clears it, so an exception or
            ' the Exit Sub for an empty selection still re-enables testing.
            If mbConnecting Then Exit Sub
            mbConnecting = True

            Try
                If Me.tdbBrokers.SelectedRows.Count <= 0 Then Exit Sub
                ' bError ends True if any client is both connected and not paper based. Example: a
                ' connected paper client and a disconnected live client give False Or (True And
                ' False) Or (False And True) = False, so the test goes ahead.
                For Each oBroker In Me.mcolBrokers.Clients
                    bError = bError Or (oBroker.Connected And Not oBroker.PaperBased)
                Next

                If Not bError Then

                    iRow = Me.tdbBrokers.SelectedRows(0)
                    sBrokerName = CStr(Me.mdvBrokers(iRow).Item("Name"))
                    sBroker = CStr(Me.mdvBrokers(iRow).Item("Broker"))
                    sUserID = VelnoMex.modCommGlobal.DecryptTripleDES(Convert.FromBase64String(CStr(mdvBrokers(iRow).Item("UserID"))))
                    sPassword = VelnoMex.modCommGlobal.DecryptTripleDES(Convert.FromBase64String(CStr(mdvBrokers(iRow).Item("Password"))))
                    sHost = CStr(Me.mdvBrokers(iRow).Item("Host"))
                    iPort = CInt(Me.mdvBrokers(iRow).Item("Port"))
                    nClientID = CInt(Me.mdvBrokers(iRow).Item("ClientID"))
                    nConnectTimeoutSeconds = CInt(Me.mdvBrokers(iRow).Item("Timeout"))
                    ' MaxLeverage is converted with CInt, which rounds half to even: 2.5 becomes 2
                    ' and 3.5 becomes 4.
                    nDefaultMaxLeverage = CInt(Me.mdvBrokers(iRow).Item("MaxLeverage"))
                    sForexSpotCode = CStr(Me.mdvBrokers(iRow).Item("ForexSpotCode"))
                    sForexContributor = CStr(Me.mdvBrokers(iRow).Item("ForexContributor"))
                    sPrimaryExchange = CStr(Me.mdvBrokers(iRow).Item("PrimaryExchange"))
                    sDefaultCurrency = CStr(Me.mdvBrokers(iRow).Item("DefaultCurrency"))


                    'OAuth --- For Dalvedex
                    Call LoadOAuthTokens(sBroker, sBrokerName, sConsumerKey, sConsumerSecret, sOAuthToken, sOAuthTokenSecret)

                    ' The loop variable is reused here and now holds the client for the selected
                    ' row's broker type.
                    oBroker = Me.mcolBrokers.Client(sBroker)
                    ZenveLor.modMain.goMouse.Busy()
                    ' Connect reports success through its return value and fills sError through
                    ' the ByRef argument when it fails.
                    If oBroker.Connect(sUserID, sPassword, sBrokerName, sHost, iPort, nClientID, sConsumerKey, sConsumerSecret, nConnectTimeoutSeconds, nDefaultMaxLeverage, sForexSpotCode, sForexContributor, sPrimaryExchange, sDefaultCurrency, False, sError) Then
                        sTestResult = TL("A connection to '%1' was successfully made.", oBroker.Name) & vbCrLf
                    Else
                        ' The failure text names the host rather than the broker.
                        sTestResult = TL("A connection to '%1' could not be established for the following reason:", sHost) & vbCrLf & vbCrLf & sError
                    End If
                    ' Disconnect is called whether or not Connect succeeded, so the test never
                    ' leaves a connection open.
                    oBroker.Disconnect()

                    ZenveLor.modMain.goMouse.Done()
                Else
                    sTestResult = TL("You must disconnect from any live brokerage connection before attempting connection test.") & vbCrLf
                End If

                ' Shown on both branches: either the connection result or the request to
                ' disconnect first.
                MsgBox(sTestResult, vbInformation, TL("Connection Test Result"))

            Finally
                ' Clears the guard however the inner block ends.
                mbConnecting = False
            End Try
        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            ZenveLor.modOTError.LogError(exc, Err.Number,
                                Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Closes the form with OK, and the Closing handler then saves layout; the caller reads the
    ''' outcome through GetValues.
    ''' </summary>
    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Dim sCallStack As String = String.Empty

        Try


            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            ZenveLor.modOTError.LogError(exc, Err.Number,
                                Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)

        End Try

    End Sub

    ''' <summary>
    ''' Edits were already committed to the shared table when each action ran, so closing with
    ''' Cancel does not undo them on that object; the caller receives only the Cancel result.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Dim sCallStack As String = String.Empty

        Try


            Me.DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            ZenveLor.modOTError.LogError(exc, Err.Number,
                                Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)

        End Try

    End Sub

    ''' <summary>
    ''' InitGrid sets this column's NumberFormat to "FormatText Event", which makes the grid raise
    ''' this event; the suffix is appended to the shown text, so a stored 150 shows as 150 followed
    ''' by the translated suffix, while the stored value stays numeric.
    ''' </summary>
    Private Sub tdbBrokers_FormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbBrokers.FormatText
        Dim sCallStack As String = String.Empty

        Try


            If StrComp(e.Column.DataField, "MaxLeverage", CompareMethod.Text) = 0 Then
                e.Value = e.Value & TL("% x Equity")
            End If

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            ZenveLor.modOTError.LogError(exc, Err.Number,
                                Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Double-clicking with a row selected runs the same path as the Edit button.
    ''' </summary>
    Private Sub tdbBrokers_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tdbBrokers.DoubleClick
        Dim sCallStack As String = String.Empty

        Try


            If Me.tdbBrokers.SelectedRows.Count > 0 Then
                Call cmdEditBroker_Click(sender, e)
            End If

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            ZenveLor.modOTError.LogError(exc, Err.Number,
                                Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' Before a new Default value is committed, sets Default to False on every row currently marked
    ''' True, so after the edit at most the edited row is True. Example: A is the default and the
    ''' user ticks B; A is cleared here, then B's True is written.
    ''' </summary>
    Private Sub tdbBrokers_BeforeColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.BeforeColUpdateEventArgs) Handles tdbBrokers.BeforeColUpdate
        Dim sCallStack As String = String.Empty
        Dim dvLocal As DataView
        Dim drvLocal As DataRowView

        Try


            If StrComp("DEFAULT", e.Column.DataColumn.DataField, CompareMethod.Text) = 0 Then
                ' A separate view with its own filter is used, so the grid's bound view keeps its
                ' rows and order.
                dvLocal = New DataView(Me.mdtBrokers)
                dvLocal.RowFilter = "[Default] = True"
                If dvLocal.Count > 0 Then
                    For Each drvLocal In dvLocal
                        drvLocal.Item("Default") = False
                    Next
                End If
            End If

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            ZenveLor.modOTError.LogError(exc, Err.Number,
                                Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)

        End Try
    End Sub

    ''' <summary>
    ''' After a Default cell edit, UpdateData pushes the value to the bound view at once instead of
    ''' waiting until the row is left.
    ''' </summary>
    Private Sub tdbBrokers_AfterColUpdate(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbBrokers.AfterColUpdate
        Dim sCallStack As String = String.Empty

        Try
            If StrComp("DEFAULT", e.Column.DataColumn.DataField, CompareMethod.Text) = 0 Then
                Me.tdbBrokers.UpdateData()
            End If

        Catch exc As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCallStack)
            ZenveLor.modOTError.LogError(exc, Err.Number,
                                Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCallStack, True)

        End Try


    End Sub

    ''' <summary>
    ''' Must run before the form is shown, because the grid binding and the add, edit and test
    ''' handlers all depend on the references stored here.
    ''' </summary>
    Friend Sub Initialize(ByVal colBrokers As ZenveLor.IBrokerClientCollection,
                          ByVal colForexSpotCodes As SortedList,
                          ByVal colForexContributors As SortedList,
                          ByVal dtBrokers As DataTable,
                          ByVal bAutoTrade As Boolean,
                          ByVal bAutoConnect As Boolean,
                          ByVal bIgnorePaperWarnings As Boolean)

        Me.mcolBrokers = colBrokers
        Me.mcolForexSpotCodes = colForexSpotCodes
        Me.mcolForexContributors = colForexContributors
        Me.mdtBrokers = dtBrokers
        ' A view is made over the table that was passed in; the grid binds to it in InitGrid.
        Me.mdvBrokers = New DataView(Me.mdtBrokers)
        Me.chkAutoConnect.Checked = bAutoConnect
        Me.chkAutoTrade.Checked = bAutoTrade
        Me.chkIgnorePaperWarnings.Checked = bIgnorePaperWarnings

        'Check to see if user is authorized for Brokerage or GXTrader, if not disable this grid
        Me.fraBrokerAccounts.Enabled = goSecurity.AuthorizedBrokerage() OrElse goSecurity.AuthorizedGXTrader()

        Call InitGrid()
        ' The auto-trade checkbox is hidden and disabled, so GetValues returns for it the value
        ' that was passed in.
        Me.chkAutoTrade.Enabled = False
        Me.chkAutoTrade.Visible = False

    End Sub

    ''' <summary>
    ''' Returns the same table object passed to Initialize, along with the current checkbox states.
    ''' </summary>
    Friend Sub GetValues(ByRef dtBrokers As DataTable,
                                ByRef bAutoTrade As Boolean,
                                ByRef bAutoConnect As Boolean,
                                ByRef bIgnorePaperWarnings As Boolean)
        dtBrokers = Me.mdtBrokers
        bAutoTrade = Me.chkAutoTrade.Checked
        bAutoConnect = Me.chkAutoConnect.Checked
        bIgnorePaperWarnings = Me.chkIgnorePaperWarnings.Checked
    End Sub

    ''' <summary>
    ''' Applies default or saved column layout, locks every column except Default, sets the leverage
    ''' column to custom formatting and finally binds the view.
    ''' </summary>
    Private Sub InitGrid()

        Dim oIni As VelnoMex.CIni
        Dim dc As C1.Win.C1TrueDBGrid.C1DisplayColumn
        Dim nSizes() As Integer

        oIni = New VelnoMex.CIni(VelnoMex.CDBUtils.BrokerageDBPath, VelnoMex.CDBUtils.INITableName)
        ' ReDim with upper bound 3 gives four elements, the default widths of the first four
        ' columns.
        ReDim nSizes(3)
        nSizes(0) = 175
        nSizes(1) = 130
        nSizes(2) = 94
        nSizes(3) = 35

        VelnoMex.CGrid.InitGrid(Me.tdbBrokers)
        ' LoadGrid gets the INI table and the default widths, so a layout saved by Closing can
        ' take the place of these defaults.
        VelnoMex.CGrid.LoadGrid(oIni, Me.tdbBrokers, nSizes)
        oIni.Dispose()

        ' Wraps the grid with simple multi-select; the handlers in this form read only
        ' SelectedRows(0).
        Me.moGridBrokers = New VelnoMex.CGrid(Me.tdbBrokers, VelnoMex.CGrid.enuMultiSelect.enuMultiSelectSimple, False)
        tdbBrokers.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
        tdbBrokers.AllowColSelect = False

        For Each dc In Me.tdbBrokers.Splits(0).DisplayColumns
            ' Only the column whose Name is Default, compared without case, is left unlocked, so
            ' its checkbox is the only cell the user can edit in the grid.
            dc.Locked = StrComp(dc.Name, "Default", CompareMethod.Text) <> 0
        Next

        ' Looked up by caption with a space, while FormatText matches the DataField without one.
        With tdbBrokers.Columns("Max Leverage")
            .NumberFormat = "FormatText Event"
        End With

        ' Binding is done last, after layout, locking and formatting are set on the grid.
        Me.tdbBrokers.SetDataBinding(Me.mdvBrokers, "", True)

    End Sub

    ''' <summary>
    ''' Acts only when the broker type matches the literal below, ignoring case; for any other type
    ''' nothing is written.
    ''' </summary>
    Private Sub SaveOAuthTokens(ByVal sBroker As String, ByVal sName As String, ByVal sConsumerKey As String, ByVal sConsumerSecret As String, ByVal sOAuthToken As String, ByVal sOAuthTokenSecret As String, ByVal bPreviewOrders As Boolean)

        Dim oBrokerageIni As VelnoMex.CIni

        If String.Compare(sBroker, "DalveDex", True) = 0 Then
            ' The INI table is named after the broker type, and each account gets its own section
            ' under its display name.
            oBrokerageIni = New VelnoMex.CIni(VelnoMex.CDBUtils.BrokerageDBPath, sBroker)
            ' Each token is stored as Base64 text of TripleDES output, the same encoding used for
            ' credentials in the table.
            oBrokerageIni.SaveData(sName, "ConsumerKey", Convert.ToBase64String(VelnoMex.modCommGlobal.EncryptTripleDES(sConsumerKey)))
            oBrokerageIni.SaveData(sName, "ConsumerSecret", Convert.ToBase64String(VelnoMex.modCommGlobal.EncryptTripleDES(sConsumerSecret)))
            oBrokerageIni.SaveData(sName, "OAuthToken", Convert.ToBase64String(VelnoMex.modCommGlobal.EncryptTripleDES(sOAuthToken)))
            oBrokerageIni.SaveData(sName, "OAuthTokenSecret", Convert.ToBase64String(VelnoMex.modCommGlobal.EncryptTripleDES(sOAuthTokenSecret)))
            oBrokerageIni.SaveData(sName, "PreviewOrders", bPreviewOrders)

            oBrokerageIni.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Reverse of SaveOAuthTokens for the same broker type; for other types the ByRef arguments are
    ''' left exactly as the caller passed them.
    ''' </summary>
    Private Sub LoadOAuthTokens(ByVal sBroker As String, ByVal sName As String, ByRef sConsumerKey As String, ByRef sConsumerSecret As String, ByRef sOAuthToken As String, ByRef sOAuthTokenSecret As String, Optional ByRef bPreviewOrders As Boolean = False)

        Dim oBrokerageIni As VelnoMex.CIni

        If String.Compare(sBroker, "DalveDex", True) = 0 Then
            oBrokerageIni = New VelnoMex.CIni(VelnoMex.CDBUtils.BrokerageDBPath, sBroker)

            sConsumerKey = oBrokerageIni.LoadData(sName, "ConsumerKey", "")
            ' A missing key returns the "" default, which is kept as an empty string instead of
            ' being decoded and decrypted.
            If sConsumerKey.Length > 0 Then sConsumerKey = VelnoMex.modCommGlobal.DecryptTripleDES(Convert.FromBase64String(sConsumerKey))
            sConsumerSecret = oBrokerageIni.LoadData(sName, "ConsumerSecret", "")
            If sConsumerSecret.Length > 0 Then sConsumerSecret = VelnoMex.modCommGlobal.DecryptTripleDES(Convert.FromBase64String(sConsumerSecret))
            sOAuthToken = oBrokerageIni.LoadData(sName, "OAuthToken", "")
            If sOAuthToken.Length > 0 Then sOAuthToken = VelnoMex.modCommGlobal.DecryptTripleDES(Convert.FromBase64String(sOAuthToken))
            sOAuthTokenSecret = oBrokerageIni.LoadData(sName, "OAuthTokenSecret", "")
            If sOAuthTokenSecret.Length > 0 Then sOAuthTokenSecret = VelnoMex.modCommGlobal.DecryptTripleDES(Convert.FromBase64String(sOAuthTokenSecret))
            ' A missing PreviewOrders key gives "False", so CBool yields False.
            bPreviewOrders = CBool(oBrokerageIni.LoadData(sName, "PreviewOrders", "False"))

            oBrokerageIni.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Shows a non-empty error text in a message box; Nothing or an empty string shows nothing.
    ''' </summary>
    Friend Sub ShowError(ByVal sError As String)
        If sError IsNot Nothing AndAlso sError.Length > 0 Then
            MsgBox(sError, vbInformation, TL("Connection Error"))
        End If
    End Sub


End Class
