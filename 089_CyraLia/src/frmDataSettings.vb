' Lets the user choose a data feed with its credentials, a symbol limit, an OmniData mode and an
' automatic download interval, and writes these choices to the INI store under the "Data Settings"
' and "Options" sections. A caller runs Initialize, which fills the feed list from the plugin
' data-service IDs and selects the current feed. That selection raises
' cmbDataServices_SelectedIndexChanged, which sets mbOmniData, resizes the dialog and loads the
' stored credentials. The mbInitializing flag, shared by these methods, stops the handler from
' overriding the caller's batch flag while the form is being filled. OK validates the input, saves
' per-service keys and keeps the previous service for the two read-only properties, while Cancel
' closes without writing anything.
Imports ZenveLor
Imports VelnoMex

#Region " frmDataSettings "
''+
' Formname   : frmDataSettings
'
' Descrip    : Form used to specify admin settings for data services
'
'
' Dependents : frmDataSettings.frm
'
' Parameters : (n/a)
'
' Returns    : (n/a)
'
Public Class frmDataSettings
    Inherits ZenveLor.frmBase

    Private mbRetry As Boolean         'Flag used to specify if we should re-prompt user from within same pass through
    Private mbOK As Boolean
    ''' <summary>
    ''' True only while Initialize is filling the form. While it is set, the selection handler keeps
    ''' the batch flag passed in by the caller, and SaveSettings writes nothing.
    ''' </summary>
    Private mbInitializing As Boolean

    ''' <summary>
    ''' Holds the OmniData mode: True for batch download, False for real time. It is set by
    ''' Initialize and by the two option clicks, and by the selection handler once initialization is
    ''' done. OK forces it to False when the chosen feed is not OmniData.
    ''' </summary>
    Private mbOmniDataEOD As Boolean
    ''' <summary>
    ''' Set only in cmbDataServices_SelectedIndexChanged. It is True when the selected feed's
    ''' service id matches "OmniData", ignoring case.
    ''' </summary>
    Private mbOmniData As Boolean
    ''' <summary>
    ''' Filled by OK from the stored RTService_BatchDownload key before that key is overwritten. It
    ''' defaults to True when the key is missing.
    ''' </summary>
    Private mbOldServiceOmniEOD As Boolean
    Private Const INI_SECT_DATA As String = "Data Settings"
    ''' <summary>
    ''' The RTService value read from the INI store just before OK overwrites it. It stays at its
    ''' field default until OK reaches the save step.
    ''' </summary>
    Private msOldService As String

    ''+
    ' Method      : TranslateForm
    ' Descrip     : Translate all visible text to the currently loaded language.
    ''-
    Protected Overrides Sub TranslateForm()
        lblDatafeed.Text = TL("Data Feed:")
        lblUsername.Text = TL("User Name:")
        lblPassword.Text = TL("Password:")
        lblMaxSymbols.Text = TL("Maximum number of symbols:")
        fraomniData.Text = TL("OmniData")
        optOmnidataEOD.Text = TL("Batch Download")
        optOmnidataRT.Text = TL("Real Time")
        chkOnDemand.Text = TL("On-Demand Downloading")
        chkDownloadEOD.Text = TL("Automatically download data every")
        lblMinutes.Text = TL("minutes")
        cmdCancel.Text = TL("&Cancel")
        cmdOk.Text = TL("&OK")

        ToolTip1.SetToolTip(cmbDataServices, TL("Select the datafeed"))
        ToolTip1.SetToolTip(txtUsername, TL("Enter your username for the datafeed"))
        ToolTip1.SetToolTip(txtPassword, TL("Enter your password for the datafeed"))
        ToolTip1.SetToolTip(txtMaxNumSymbols, TL("Maximum number of symbols to get data for"))
        ToolTip1.SetToolTip(optOmnidataRT, TL("Choose OmniData Realtime as the datafeed"))
        ToolTip1.SetToolTip(optOmnidataEOD, TL("Choose OmniData Batch download as the datafeed"))
        ToolTip1.SetToolTip(cmdOk, TL("Accept your changes."))
        ToolTip1.SetToolTip(cmdCancel, TL("Cancel your changes."))
    End Sub

#Region "Event Handlers"

    ''+
    ' Function     : Public Function Initialize
    ' Descrip      : Initializes the control
    '
    ' Parameters   :
    ' Service      : MachLink or BDS
    ' UserName     : Name of user
    ' Password     : Password for the user
    ' DatafeedName : Full name of the datafeed
    '
    ' Returns      : Nothing
    ''-
    Public Sub Initialize(ByVal sService As String, ByVal sUserName As String, ByVal sPassword As String, ByVal sDatafeedName As String, ByVal bOmniDataEOD As Boolean)
        ' This default is used only when the MAXSYMBOLS key has not been saved before.
        Const KNI_DEFAULT_MAX_SYMBOLS As Integer = 1000
        Dim sDataServices() As String
        Dim nIndex As Integer
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim oPlugins As VelnoMex.CPlugins = New VelnoMex.CPlugins

            ' Must be set before any combo selection below, because each selection raises
            ' SelectedIndexChanged, and that handler checks this flag.
            mbInitializing = True
            cmbDataServices.Items.Clear()

            mbOmniDataEOD = bOmniDataEOD

            ' The combo holds display names, not IDs, in the same order as this array. The
            ' handlers later turn the display text back into an id through
            ' CDataSettings.GetServiceId.
            sDataServices = oPlugins.GetDataServiceIDs()

            For nIndex = 0 To UBound(sDataServices)
                cmbDataServices.Items.Add(oPlugins.Name(sDataServices(nIndex)))
            Next


            txtMaxNumSymbols.Text = goGlobals.goIni.LoadData(INI_SECT_DATA, "MAXSYMBOLS", KNI_DEFAULT_MAX_SYMBOLS)

            txtUsername.Text = sUserName
            txtPassword.Text = sPassword

            ' With an empty name, the selection below looks for the "None" entry. The selection
            ' handler also treats "None" specially by disabling the credential boxes.
            If Len(sDatafeedName) = 0 Then sDatafeedName = "None"

            ' The order of these three entries must match the Select Case in GetSymbolType, which
            ' maps index 0, 1 and 2 to All, Stock and Fund.
            cmbBatchSymbolTypes.Items.Add("All Symbols")
            cmbBatchSymbolTypes.Items.Add("Stocks")
            cmbBatchSymbolTypes.Items.Add("Funds")

            Dim bFoundDatafeed As Boolean
            ' The caller's service id is matched against the plugin IDs ignoring case, so
            ' "omnidata" matches "OmniData". Only the display name is then used to make the
            ' selection.
            For nIndex = 0 To UBound(sDataServices)
                If StrComp(sDataServices(nIndex), sService, vbTextCompare) = 0 Then
                    bFoundDatafeed = True
                End If
            Next

            If bFoundDatafeed Then
                ' When the text matches a list item, the item is selected and SelectedIndexChanged
                ' runs. That handler sets mbOmniData and replaces the user name and password boxes
                ' with the values stored for that service.
                cmbDataServices.Text = sDatafeedName
            Else
                ZenveLor.modOTError.Log(TL("Invalid datafeed %1!", sDatafeedName))
            End If

            ' If the name did not match any entry, the first feed is selected instead, so a
            ' selection always exists and mbOmniData gets set before it is read below.
            If cmbDataServices.SelectedIndex = -1 Then
                cmbDataServices.SelectedIndex = 0
            End If

            chkDownloadEOD.Checked = goGlobals.goIni.LoadData("Options", "AutoEOD", True)
            txtMinutes.Text = goGlobals.goIni.LoadData("Options", "UpdateEODQuotes", 5)

            ' mbOmniData here reflects the feed selected above, not sService. The batch branch
            ' enables the batch controls and loads their stored values, while the real-time branch
            ' disables them.
            If mbOmniData And mbOmniDataEOD Then
                EnableControls(True, sService)
                optOmnidataEOD.Checked = True
            ElseIf mbOmniData And Not mbOmniDataEOD Then
                EnableControls(False, sService)
                optOmnidataRT.Checked = True
            Else
                ' For feeds other than OmniData, the OmniData frame is hidden and the dialog
                ' shrinks, so the buttons sit 10 pixels below the max-symbols box.
                fraomniData.Visible = False

                cmdOk.Top = txtMaxNumSymbols.Top + txtMaxNumSymbols.Height + 10
                cmdCancel.Top = cmdOk.Top
                Me.Height = cmdOk.Top + cmdOk.Height + VelnoMex.modAppUtils.GetCaptionHeight(FormBorderStyle.FixedDialog) + 10
            End If

            mbInitializing = False

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            Const bRETHROW As Boolean = False
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, bRETHROW)
        End Try


    End Sub

    ''' <summary>
    ''' Only acts when bEnabled is True: it resets the download checkbox tooltip and the translated
    ''' texts. With False it leaves everything unchanged.
    ''' </summary>
    Private Sub SetEODDataUpdate(ByVal bEnabled As Boolean)
        If bEnabled Then
            ToolTip1.SetToolTip(chkDownloadEOD, TL(""))
            lblMinutes.Text = TL("minutes")
            chkDownloadEOD.Text = TL("&Automatically download data every")
        End If
    End Sub

    ''+
    ' Function     : cmdOK
    ' Descrip      : Save the settings and close
    ''-
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOk.Click
        Const bRETHROW As Boolean = True
        Dim sServID As String
        Dim nBatchSymType As ZenveLor.enuSymbolType
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' The interval is checked only when automatic download is on. For example, "0" or "x"
            ' is rejected, while "5" passes and is later saved by SaveSettings.
            If chkDownloadEOD.Checked Then
                If Not IsNumeric(txtMinutes.Text) Then
                    MsgBox(TL("Please enter a valid value for ""Update EOD quotes"""), MsgBoxStyle.Exclamation)
                    Exit Sub
                ElseIf CInt(txtMinutes.Text) < 1 Then
                    MsgBox(TL("Please enter a valid value for ""Update EOD quotes"""), MsgBoxStyle.Exclamation)
                    Exit Sub
                End If
            End If

            ' Values are checked in this order: numeric, below 100000, then positive after
            ' rounding with CLng. For example, "250" is saved, "100000" and "0" are rejected, and
            ' "0.4" is rejected because CLng gives 0. The text is saved exactly as typed.
            If IsNumeric(txtMaxNumSymbols.Text) Then
                If CDbl(txtMaxNumSymbols.Text) >= 100000 Then
                    MsgBox(TL("The value for 'maximum number of symbols' is too large. Please enter a number smaller than 100000."), MsgBoxStyle.Exclamation, TL("Invalid value"))
                    Exit Sub
                Else
                    If CLng(txtMaxNumSymbols.Text) > 0 Then
                        goGlobals.goIni.SaveData(INI_SECT_DATA, "MAXSYMBOLS", txtMaxNumSymbols.Text)
                    Else
                        MsgBox(TL("The value for 'maximum number of symbols' is not valid. Please enter a positive value."), MsgBoxStyle.Exclamation, TL("Invalid value"))
                        Exit Sub
                    End If
                End If
            Else
                MsgBox(TL("The value for 'maximum number of symbols' is not valid. Please enter a numeric value."), MsgBoxStyle.Exclamation, TL("Invalid value"))
                Exit Sub
            End If

            ' With no entry selected, the enum's invalid value is used. That value is written only
            ' when batch mode is saved below.
            If cmbBatchSymbolTypes.SelectedIndex >= 0 Then
                nBatchSymType = GetSymbolType(cmbBatchSymbolTypes.SelectedIndex)
            Else
                nBatchSymType = enuSymbolType.enuSymbolTypeInvalid
            End If

            sServID = CDataSettings.GetServiceId(cmbDataServices.Text)

            ' When the display text maps to no service id, no credentials or service keys are
            ' written, but the check, SaveSettings and close below still run.
            If Len(sServID) > 0 Then

                'Save the old service
                msOldService = goGlobals.goIni.LoadData(INI_SECT_DATA, "RTService", "")
                If StrComp(msOldService, "omniData", vbTextCompare) = 0 Then
                    mbOldServiceOmniEOD = goGlobals.goIni.LoadData(INI_SECT_DATA, "RTService_BatchDownload", True)
                End If

                ' A feed other than OmniData can never be stored in batch mode, so the per-service
                ' batch keys below are written only for OmniData in batch mode.
                If Not mbOmniData Then
                    mbOmniDataEOD = False
                End If

                ' Credentials are stored per service under "<id>_Username" and "<id>_Password", so
                ' switching feeds in the combo brings back each feed's own values.
                goGlobals.goIni.SaveData(INI_SECT_DATA, sServID & "_Username", Trim(txtUsername.Text))
                goGlobals.goIni.SaveData(INI_SECT_DATA, sServID & "_Password", Trim(txtPassword.Text))
                goGlobals.goIni.SaveData(INI_SECT_DATA, "RTService", sServID)
                If mbOmniData Then goGlobals.goIni.SaveData(INI_SECT_DATA, "RTService_BatchDownload", mbOmniDataEOD)

                If mbOmniDataEOD Then
                    goGlobals.goIni.SaveData(INI_SECT_DATA, sServID & "_chkDemand", chkOnDemand.Checked)
                    goGlobals.goIni.SaveData(INI_SECT_DATA, sServID & "_cbBatchDownload", nBatchSymType)
                End If
            End If

            ' Runs after the new service id is saved. It is skipped when goWorld has not been
            ' created.
            If Not goWorld Is Nothing Then goWorld.CheckSymbolsDataSource(sServID)

            SaveSettings()
            CloseForm()

            ' Set only after the form has been closed, and only on this path. Any early validation
            ' exit leaves it unchanged and keeps the dialog open.
            mbOK = True

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, bRETHROW)
        End Try

    End Sub


    ''' <summary>
    ''' Writes the Options keys. It does nothing during Initialize. The interval is saved only when
    ''' automatic download is checked, and cmdOK_Click has already checked that it is a whole number
    ''' of at least 1.
    ''' </summary>
    Private Sub SaveSettings()
        If mbInitializing Then
            Exit Sub
        Else
            goGlobals.goIni.SaveData("Options", "AutoEOD", chkDownloadEOD.Checked)
            If chkDownloadEOD.Checked Then goGlobals.goIni.SaveData("Options", "UpdateEODQuotes", CInt(txtMinutes.Text))
        End If
    End Sub

    ''' <summary>
    ''' Returns the RTService value that OK captured before saving the new choice.
    ''' </summary>
    Public ReadOnly Property OldDataService() As String
        Get
            Const bRETHROW As Boolean = False
            Dim sNativeExceptionInfo As String = String.Empty

            Try
                OldDataService = msOldService
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, bRETHROW)
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Returns the batch-download flag captured for the previous service when that service was
    ''' OmniData. Otherwise it keeps its last value.
    ''' </summary>
    Public ReadOnly Property IsOldDataServiceOmniDataEOD() As Boolean
        Get
            Const bRETHROW As Boolean = False
            Dim sNativeExceptionInfo As String = String.Empty

            Try
                IsOldDataServiceOmniDataEOD = mbOldServiceOmniEOD
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, bRETHROW)
            End Try
        End Get

    End Property

    ''+
    ' Function     : cmdCancel
    ' Descrip      : Close on cancel with no change made
    ''-
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Const bRETHROW As Boolean = True
        Dim sNativeExceptionInfo As String = String.Empty

        ' Cancel writes nothing to the INI store. Any changes exist only in the controls and are
        ' dropped when the form closes.
        Try

            CloseForm()
            mbOK = False

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, bRETHROW)
        End Try

    End Sub

    ''' <summary>
    ''' Finds the combo index whose mapped symbol type equals nSymbolType. For example, a stored
    ''' Fund type selects index 2. If no index matches and nothing is selected yet, the first entry,
    ''' All Symbols, is selected.
    ''' </summary>
    Private Sub SelectBatchDownloadComboBox(ByVal nSymbolType As ZenveLor.enuSymbolType)
        Dim nIndex As Integer
        For nIndex = 0 To cmbBatchSymbolTypes.Items.Count - 1
            If GetSymbolType(nIndex) = nSymbolType Then
                cmbBatchSymbolTypes.SelectedIndex = nIndex
                Exit For
            End If
        Next
        If cmbBatchSymbolTypes.SelectedIndex < 0 Then
            cmbBatchSymbolTypes.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Maps a combo index to a symbol type. Index 0 gives -1 for All Symbols. Any other index
    ''' asserts in debug builds and returns the enum's zero value.
    ''' </summary>
    Private Function GetSymbolType(ByVal nIndex As Integer) As ZenveLor.enuSymbolType
        Select Case nIndex
            Case 0
                GetSymbolType = -1
            Case 1
                GetSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeStock
            Case 2
                GetSymbolType = ZenveLor.enuSymbolType.enuSymbolTypeFund
            Case Else
                System.Diagnostics.Debug.Assert(False, "unknown case")
        End Select
    End Function

    Private Sub chkDownloadEOD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDownloadEOD.Click
        Const bRETHROW As Boolean = True
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' The interval box and its label are shown only while automatic download is checked.
            txtMinutes.Visible = chkDownloadEOD.Checked
            lblMinutes.Visible = chkDownloadEOD.Checked

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, bRETHROW)
        End Try

    End Sub

    ''+
    ' Sub        : Private Sub EnableControls(ByVal bEnabled As Boolean, ByVal sService As String) 
    ' Descrpt    : Enables the form controls
    '
    ' Parameters : bEnabled - True - Enables controls, False - Disables controls
    ''-
    Private Sub EnableControls(ByVal bEnabled As Boolean, ByVal sService As String)
        ' All five batch-download controls share the same enabled state.
        lblMinutes.Enabled = bEnabled
        cmbBatchSymbolTypes.Enabled = bEnabled
        txtMinutes.Enabled = bEnabled
        chkOnDemand.Enabled = bEnabled
        chkDownloadEOD.Enabled = bEnabled

        ' Stored values are loaded only when enabling. The on-demand flag defaults to False and
        ' the batch symbol type defaults to Stock. Disabling leaves the current values in place.
        If bEnabled And Len(sService) > 0 Then
            chkOnDemand.Checked = VelnoMex.modUtility.TIIf(goGlobals.goIni.LoadData(INI_SECT_DATA, sService & "_chkDemand", False), True, False)
            SelectBatchDownloadComboBox(goGlobals.goIni.LoadData(INI_SECT_DATA, sService & "_cbBatchDownload", ZenveLor.enuSymbolType.enuSymbolTypeStock))
        End If
    End Sub

    ''+
    ' Sub          : Private Sub optOmniDataEOD_Click(...)
    ' Descrpt      : Enables the form controls when OmniData EOD is selected
    ' Parameters   : sender, e - Standard click event parameters
    ''-
    Private Sub optOmniDataEOD_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optOmnidataEOD.Click
        Const bRETHROW As Boolean = True
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Besides changing the mode, this reloads the OmniData per-service settings into the
            ' batch controls.
            mbOmniDataEOD = True
            EnableControls(True, "OmniData")

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, bRETHROW)
        End Try
    End Sub

    ''+
    ' Sub          : Private Sub optOmniDataRT_Click(...)
    ' Descrpt      : Disables the form controls when OmniData Real Time is selected
    ' Parameters   : sender, e - Standard click event parameters
    ''-
    Private Sub optOmniDataRT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optOmnidataRT.Click
        Const bRETHROW As Boolean = True
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Real-time mode disables the batch controls but keeps their values. OK then skips
            ' writing the per-service batch keys, because mbOmniDataEOD is False.
            mbOmniDataEOD = False
            EnableControls(False, "OmniData")

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, bRETHROW)
        End Try
    End Sub

    ''+
    ' Sub          : CloseForm
    ' Descrip      : ShuddOwn the form 
    ''-
    Private Sub CloseForm()
        ' The form is closed first, and then the process callback is called with True.
        Me.Close()
        goOTProcessCallback.PreventShadows(True)
    End Sub

    ''+
    ' Sub          : frmDataSettings_Load
    ' Descrip      : Load the form. Add the list of Datafeeds to the combo box
    ''-
    Private Sub frmDataSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Const bRETHROW As Boolean = True
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            ' Only translates the texts here. The feed list is filled by Initialize.
            TranslateForm()

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, bRETHROW)
        End Try
    End Sub

    ''+
    ' Sub          : cmbDataServices_SelectedIndexChanged
    ' Descrpt      : When the service is changed, set the form to let the user change it
    ' Parameters   : sender, e - Standard click event parameters
    ''-
    Private Sub cmbDataServices_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDataServices.SelectedIndexChanged
        Const bRETHROW As Boolean = True
        Dim sService As String
        Dim bBatchDownload As Boolean
        Dim bEndOfDay As Boolean
        Dim sNativeExceptionInfo As String = String.Empty

        Try
            Dim oPlugins As VelnoMex.CPlugins = New VelnoMex.CPlugins

            ' The display text is mapped back to its service id. This id is used both to compare
            ' with OmniData and as the prefix for the per-service INI keys.
            sService = CDataSettings.GetServiceId(cmbDataServices.Text)

            If StrComp(sService, "OmniData", vbTextCompare) = 0 Then
                fraomniData.Visible = True
                ' Showing the frame moves the buttons 10 pixels below it. For example, a frame
                ' with Top 120 and Height 80 puts OK at 210, and the form height becomes 210 plus
                ' the button height, 10 and the caption height.
                cmdOk.Top = fraomniData.Top + fraomniData.Height + 10
                cmdCancel.Top = cmdOk.Top
                Me.Height = cmdOk.Top + cmdOk.Height + 10 + VelnoMex.modAppUtils.GetCaptionHeight(FormBorderStyle.FixedDialog)

                mbOmniData = True
            Else
                fraomniData.Visible = False
                cmdOk.Top = txtMaxNumSymbols.Top + txtMaxNumSymbols.Height + 10

                cmdCancel.Top = cmdOk.Top

                Me.Height = cmdOk.Top + cmdOk.Height + VelnoMex.modAppUtils.GetCaptionHeight(FormBorderStyle.FixedDialog) + 10

                mbOmniData = False
            End If

            ' What OK saves is the choice the form shows (the designer's Real Time, or the user's click).
            If mbOmniData AndAlso Not mbInitializing Then mbOmniDataEOD = optOmnidataEOD.Checked
            ' Batch controls are active only when the feed is OmniData and batch mode is chosen.
            ' During Initialize, this uses the flag passed in by the caller.
            bBatchDownload = mbOmniData And mbOmniDataEOD

            bEndOfDay = oPlugins.EndOfDay(sService)

            ' Whenever this runs, the boxes show the credentials stored for the selected service,
            ' with an empty string when none are stored. This replaces any text that Initialize
            ' put in from its arguments.
            txtUsername.Text = goGlobals.goIni.LoadData(INI_SECT_DATA, sService & "_Username", "")
            txtPassword.Text = goGlobals.goIni.LoadData(INI_SECT_DATA, sService & "_Password", "")

            ' The "None" feed, compared ignoring case, has no credentials, so both boxes are
            ' disabled for it.
            txtUsername.Enabled = If(StrComp(cmbDataServices.Text, "None", vbTextCompare) = 0, False, True)
            txtPassword.Enabled = If(StrComp(cmbDataServices.Text, "None", vbTextCompare) = 0, False, True)

            EnableControls(bBatchDownload, sService)
            SetEODDataUpdate(bBatchDownload)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, bRETHROW)
        End Try
    End Sub


#End Region


End Class
#End Region
