' Collects the settings for importing price data from one CSV or TXT file, or from a directory of
' files: symbol, country, exchange, symbol type, periodicity, compression, time zone and an
' optional date range. InitForm must run first because it fills the combos from the trade period
' manager and stores the ini object that LoadSettings and SaveSettings use. Pressing OK runs
' ValidateData and sets mbSaveSettings, and that flag decides whether GetValue hands back values
' and whether SaveSettings writes the main section. Advanced options are edited in a separate
' dialog and are written only when that dialog raises mbSaveAdvancedSettings. Symbol resolution
' fills the country, exchange, time zone and type fields, and it can clear mbValidData, which
' blocks OK.
#Region " Imports "
Imports ZenveLor
Imports VelnoMex
Imports VelnoMex.modAppUtils
Imports VelnoMex.CIni
#End Region
Public Class frmFileImportData
    Inherits ZenveLor.frmBase

#Region " Local Variables "
    ''' <summary>
    ''' Supplies the time zone manager, the exchange list, the default exchange and the reference
    ''' lookup used to find a resolved symbol's time zone.
    ''' </summary>
    Private moTradePeriodMgr As VelnoMex.ITradePeriodMgr
    ''' <summary>
    ''' Used only by cmdResolveSymbol_Click to look up the typed symbol.
    ''' </summary>
    Private moDPMgr As ZenveLor.IOTDPMgr
    ''' <summary>
    ''' Filled by LoadSettings and replaced by the advanced dialog; written back only through
    ''' SaveAdvancedSettings.
    ''' </summary>
    Private moAdvancedSettings As FileImportAdvancedSettings
    ''' <summary>
    ''' Holds either the data provider's resolution result or, after AddNewSymbol succeeds, values
    ''' copied from the form; FillResolvedSymbolInfo reads it.
    ''' </summary>
    Private moSymbolResolved As tSymbol
    ''' <summary>
    ''' Cleared when resolution fails or a resolved type cannot be shown, and reset by
    ''' FillSymbolType; while False, ValidateData rejects OK without a message.
    ''' </summary>
    Private mbValidData As Boolean
    ''' <summary>
    ''' Becomes True only after ValidateData passes in cmdOk_Click, and both GetValue and
    ''' SaveSettings do nothing useful while it is False.
    ''' </summary>
    Private mbSaveSettings As Boolean 'Determines if the user saved or cancelled
    ''' <summary>
    ''' Raised through the advanced dialog's GetValue; SaveSettings writes the advanced section only
    ''' when it is True, even if the main dialog was cancelled.
    ''' </summary>
    Private mbSaveAdvancedSettings As Boolean
    'Stores the settings in an ini file
    Private moIni As VelnoMex.CIni
    ''' <summary>
    ''' Key names in this section must match between LoadSettings and SaveAdvancedSettings or saved
    ''' values will not be read back.
    ''' </summary>
    Private Const INI_SECTION_ADVANCED As String = "FileImportAdvanced"
    ''' <summary>
    ''' Holds the main-form values; Type and Periodicity are stored as combo indices, so changing
    ''' the item order in the Init routines changes their meaning.
    ''' </summary>
    Private Const INI_SECTION As String = "FileImport"
#End Region

#Region " Public Interface "

    ''' <summary>
    ''' Call this before showing the form or calling LoadSettings, since it sets the fields those
    ''' methods depend on.
    ''' </summary>
    Public Sub InitForm(ByVal oTradePeriodMgr As VelnoMex.ITradePeriodMgr, ByVal oDpMgr As ZenveLor.IOTDPMgr, ByVal oIni As VelnoMex.CIni)

        Dim sSource As String = ""

        Try

            ' Must be assigned before the combo initialisers, which read the time zone manager,
            ' exchange list and default exchange from it.
            moTradePeriodMgr = oTradePeriodMgr
            InitCmbTimeZone()
            InitCmbExchange()
            InitCmbPeriodicity()
            InitCmbSymbolType()
            moDPMgr = oDpMgr
            ' FindString does a case-insensitive prefix match, so the first item beginning with
            ' this text is chosen, or none if nothing matches.
            cmbCountry.SelectedIndex = cmbCountry.FindString("US - UNITED STATES")
            mbValidData = True
            mbSaveAdvancedSettings = False
            optSingleFile.Select()
            ' Assigned last, so LoadSettings and SaveSettings cannot be used until InitForm has
            ' completed.
            moIni = oIni

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            ' Only exceptions accepted by the FilterNativeException filter are logged here; the
            ' rest propagate to the caller, and any text held in sSource is appended to the log
            ' entry.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the label and button captions through TL for translation.
    ''' </summary>
    Protected Overrides Sub TranslateForm()

        Me.Text = TL("File Import Data")
        lblSymbol.Text = TL("Symbol :")
        lblSymbolType.Text = TL("Symbol Type :")
        lblPeriodicity.Text = TL("Data Periodicity :")
        optSingleFile.Text = TL("Import One File:")
        optMultipleFiles.Text = TL("Import Multiple Files:")
        lblExchange.Text = TL("Exchange :")
        lblCountry.Text = TL("Country :")
        lblCompression.Text = TL("Data Compression :")
        cmdAdvanced.Text = TL("&Advanced")
        cmdCancel.Text = TL("&Cancel")
        cmdOk.Text = TL("&OK")
        cmdResolveSymbol.Text = TL("Resolve")

        Me.ToolTip1.SetToolTip(Me.cmdAdvanced, "The advanced settings")
        Me.ToolTip1.SetToolTip(Me.cmdBrowseFile, "Browse to find the file to import")
        Me.ToolTip1.SetToolTip(Me.cmdBrowseDirectory, "Browse to find the directory to import")
        Me.ToolTip1.SetToolTip(Me.cmdOk, "OK")
        Me.ToolTip1.SetToolTip(Me.cmdCancel, "Cancel")
        Me.ToolTip1.SetToolTip(Me.cmdResolveSymbol, "Resolve the US Symbols")

    End Sub

#End Region

#Region " Form Related "

    ''' <summary>
    ''' The item text is what GetPriodicity matches on, and the position is what LoadSettings and
    ''' SaveSettings store, so both the wording and the order are part of the saved format.
    ''' </summary>
    Private Sub InitCmbPeriodicity()

        cmbPeriodicity.Items.Add("Minutes")
        cmbPeriodicity.Items.Add("Daily")
        cmbPeriodicity.Items.Add("Weekly")
        cmbPeriodicity.Items.Add("Monthly")
        cmbPeriodicity.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' The list depends on the active profile, and FillSymbolType picks items by position, so both
    ''' methods must agree on the order: with no profile the list is Stock, Index, Fund, and under a
    ''' futures profile it is Future, Forex.
    ''' </summary>
    Private Sub InitCmbSymbolType()

        If goProfile Is Nothing Then
            cmbSymbolType.Items.Add("Stock")
            cmbSymbolType.Items.Add("Index")
            cmbSymbolType.Items.Add("Fund")
        Else
            Select Case goProfile.ProfileType
                Case enuProfileType.enuInvalid
                    'Do nothing
                Case enuProfileType.enuStocks
                    cmbSymbolType.Items.Add("Stock")
                    cmbSymbolType.Items.Add("Index")
                Case enuProfileType.enuFutures
                    cmbSymbolType.Items.Add("Future")
                    cmbSymbolType.Items.Add("Forex")
                Case enuProfileType.enuFunds
                    cmbSymbolType.Items.Add("Fund")
            End Select
        End If
        cmbSymbolType.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Call after InitForm. Each value is read from the ini with a fallback passed as the last
    ''' argument, and controls are then set from the results.
    ''' </summary>
    Friend Sub LoadSettings()

        moAdvancedSettings.sFileHeader = moIni.LoadData(INI_SECTION_ADVANCED, "FileHeader", "")
        moAdvancedSettings.nTimeZoneID = moIni.LoadData(INI_SECTION_ADVANCED, "TimeZoneId", enuNSTimeZone.enuTZEastern)
        moAdvancedSettings.sDecimalDelimiter = moIni.LoadData(INI_SECTION_ADVANCED, "Delimiter", ".")
        moAdvancedSettings.sGroupingSym = moIni.LoadData(INI_SECTION_ADVANCED, "GroupingSymbol", "NO")
        moAdvancedSettings.bBarTimeAtOpen = moIni.LoadData(INI_SECTION_ADVANCED, "BarTimeAtOpen", True)
        moAdvancedSettings.sSeparator = moIni.LoadData(INI_SECTION_ADVANCED, "Separator", ",")
        moAdvancedSettings.bAutoDetectDate = moIni.LoadData(INI_SECTION_ADVANCED, "AutoDetectDate", True)
        moAdvancedSettings.sDateFormat = moIni.LoadData(INI_SECTION_ADVANCED, "DateFormat", "Windows Format")

        ' A missing key gives the same US entry that InitForm preselects.
        cmbCountry.SelectedItem = moIni.LoadData(INI_SECTION, "Country", "US - UNITED STATES")
        ' Goes through SelectExchange's prefix match, so the stored text only needs to match the
        ' start of an exchange name.
        SelectExchange(moIni.LoadData(INI_SECTION, "Exchange", moTradePeriodMgr.DefaultExchange))
        ' The stored index is relative to the current profile's list, so an index saved under one
        ' profile can name a different type under another.
        cmbSymbolType.SelectedIndex = moIni.LoadData(INI_SECTION, "Type", 0)
        cmbPeriodicity.SelectedIndex = moIni.LoadData(INI_SECTION, "Periodicity", 0)
        ' The fallback of -1 matches the "(Use Global Setting)" item that InitCmbTimeZone inserts
        ' first, so with no saved value that item is selected.
        SelectTimeZone(moIni.LoadData(INI_SECTION, "TimeZone", -1))
        txtCompression.Text = moIni.LoadData(INI_SECTION, "Compression", 1)
        optSingleFile.Checked = moIni.LoadData(INI_SECTION, "SingleFile", True)
        ' Keeps the radio pair consistent when the ini value is read, instead of relying on the
        ' grouping to uncheck the other button.
        optMultipleFiles.Checked = Not optSingleFile.Checked
        chkCombineFiles.Checked = moIni.LoadData(INI_SECTION, "CombineFiles", True)
        optPartialFile.Checked = moIni.LoadData(INI_SECTION, "PartialFile", False)
        optWholeFile.Checked = Not optPartialFile.Checked
        ' With no saved range, the date span defaults to the last year, ending now.
        dtFrom.Value = moIni.LoadData(INI_SECTION, "FromDate", Now.AddYears(-1))
        dtTo.Value = moIni.LoadData(INI_SECTION, "ToDate", Now)

    End Sub

    ''' <summary>
    ''' Writes the advanced section and the main section independently, each behind its own flag.
    ''' </summary>
    Friend Sub SaveSettings()

        If mbSaveAdvancedSettings = True Then
            SaveAdvancedSettings(moIni, moAdvancedSettings)
        End If

        If mbSaveSettings = True Then

            moIni.SaveData(INI_SECTION, "Country", CStr(cmbCountry.SelectedItem))
            moIni.SaveData(INI_SECTION, "Exchange", cmbExchange.Text)
            moIni.SaveData(INI_SECTION, "Type", cmbSymbolType.SelectedIndex)
            moIni.SaveData(INI_SECTION, "Periodicity", cmbPeriodicity.SelectedIndex)
            ' With no time zone selected, -1 is stored, the same value carried by the "(Use Global
            ' Setting)" item, so both cases restore to that item.
            If cmbTimeZone.SelectedIndex >= 0 Then
                ' The stored number is the enum value kept in the ListItem, not its combo index,
                ' because InitCmbTimeZone skips zones without a display name.
                moIni.SaveData(INI_SECTION, "TimeZone", CInt(DirectCast((DirectCast(cmbTimeZone.Items(cmbTimeZone.SelectedIndex), ListItem).oData), enuNSTimeZone)))
            Else
                moIni.SaveData(INI_SECTION, "TimeZone", -1)
            End If
            moIni.SaveData(INI_SECTION, "Compression", txtCompression.Text)
            moIni.SaveData(INI_SECTION, "SingleFile", optSingleFile.Checked)
            moIni.SaveData(INI_SECTION, "CombineFiles", chkCombineFiles.Checked)
            moIni.SaveData(INI_SECTION, "PartialFile", optPartialFile.Checked)
            moIni.SaveData(INI_SECTION, "FromDate", dtFrom.Value)
            moIni.SaveData(INI_SECTION, "ToDate", dtTo.Value)
        End If

    End Sub

    ''' <summary>
    ''' Shared, so advanced settings can be persisted through an ini object without a form instance,
    ''' using the same keys LoadSettings reads.
    ''' </summary>
    Friend Shared Sub SaveAdvancedSettings(ByVal oIni As VelnoMex.CIni, ByVal oSettings As FileImportAdvancedSettings)

        oIni.SaveData(INI_SECTION_ADVANCED, "FileHeader", oSettings.sFileHeader)
        oIni.SaveData(INI_SECTION_ADVANCED, "TimeZoneId", CInt(oSettings.nTimeZoneID))
        oIni.SaveData(INI_SECTION_ADVANCED, "Delimiter", oSettings.sDecimalDelimiter)
        oIni.SaveData(INI_SECTION_ADVANCED, "GroupingSymbol", oSettings.sGroupingSym)
        oIni.SaveData(INI_SECTION_ADVANCED, "BarTimeAtOpen", oSettings.bBarTimeAtOpen)
        oIni.SaveData(INI_SECTION_ADVANCED, "Separator", oSettings.sSeparator)
        oIni.SaveData(INI_SECTION_ADVANCED, "DateFormat", oSettings.sDateFormat)
        oIni.SaveData(INI_SECTION_ADVANCED, "AutoDetectDate", oSettings.bAutoDetectDate)

    End Sub

    ''' <summary>
    ''' Moves the resolved symbol's data into the controls. The country is always set to the US
    ''' entry, whatever the resolved country is.
    ''' </summary>
    Private Sub FillResolvedSymbolInfo()

        Dim oRef As ZenveLor.INSTradePeriodPC

        cmbCountry.SelectedIndex = cmbCountry.FindString("US - UNITED STATES")
        SelectExchange(moSymbolResolved.sExchange)

        ' Builds a daily reference with compression 1 and time zone value 0 for the resolved
        ' symbol only to learn the time zone the manager reports for it.
        oRef = moTradePeriodMgr.GetReference(moSymbolResolved.sSymbol, moSymbolResolved.sCountry, _
                                                moSymbolResolved.sExchange, enuPeriodicity.enuPeriodDaily, 1, _
                                                CType(0, enuNSTimeZone), Nothing)

        SelectTimeZone(oRef.TimeZone)
        FillSymbolType(moSymbolResolved.nSymbolType)

    End Sub

    ''' <summary>
    ''' Maps a symbol type to a combo position that matches the lists built in InitCmbSymbolType,
    ''' and sets mbValidData to True first, so a successful resolve clears an earlier failure.
    ''' </summary>
    Private Sub FillSymbolType(ByVal nType As enuSymbolType)

        mbValidData = True

        If goProfile Is Nothing Then
            Select Case nType
                Case enuSymbolType.enuSymbolTypeStock
                    cmbSymbolType.SelectedIndex = 0
                Case enuSymbolType.enuSymbolTypeIndex
                    cmbSymbolType.SelectedIndex = 1
                Case enuSymbolType.enuSymbolTypeFund
                    cmbSymbolType.SelectedIndex = 2
                Case Else
                    ' An unmapped type leaves nothing selected, and ValidateData then asks the
                    ' user to choose a type.
                    cmbSymbolType.SelectedIndex = -1
            End Select
            Exit Sub
        End If

        Select Case goProfile.ProfileType
            Case enuProfileType.enuStocks
                ' The stocks list has only Stock and Index, so any type other than Stock lands on
                ' Index; under a futures profile, likewise, any type other than Future lands on
                ' Forex.
                If nType = enuSymbolType.enuSymbolTypeStock Then
                    cmbSymbolType.SelectedIndex = 0
                Else
                    cmbSymbolType.SelectedIndex = 1
                End If
            Case enuProfileType.enuFutures
                If nType = enuSymbolType.enuSymbolTypeFuture Then
                    cmbSymbolType.SelectedIndex = 0
                Else
                    cmbSymbolType.SelectedIndex = 1
                End If
            Case enuProfileType.enuFunds
                ' The funds list has a single entry, so every type selects it.
                cmbSymbolType.SelectedIndex = 0
            Case enuProfileType.enuInvalid
                ' With an invalid profile the list is empty, so the type cannot be shown; the
                ' symbol stays marked invalid until a later resolve succeeds.
                Log("The symbol Type : " & CInt(nType) & " is not in the list of symbolTypes")
                cmbSymbolType.SelectedIndex = -1
                MsgBox(TL("This Type is not in the listed types"), MsgBoxStyle.Information, TL("Type out of range"))
                mbValidData = False
        End Select
    End Sub

    ''' <summary>
    ''' Returns the symbol-related controls to their defaults. Index 0 of the time zone combo is the
    ''' "(Use Global Setting)" item, and the type is left unselected so the user must choose again.
    ''' </summary>
    Private Sub ResetResolvedSymbol()

        cmbCountry.SelectedIndex = cmbCountry.FindString("US - UNITED STATES")
        cmbSymbolType.SelectedIndex = -1
        cmbTimeZone.SelectedIndex = 0
        SelectExchange(moTradePeriodMgr.DefaultExchange)
        txtSymbol.Text = ""

    End Sub

    ''' <summary>
    ''' Checks run in a fixed order, and the first failure shows its message and returns False, so
    ''' the user sees one problem at a time.
    ''' </summary>
    Private Function ValidateData() As Boolean

        ' This check is silent because a message was already shown when the flag was cleared.
        If mbValidData = False Then
            Return False
        End If

        If txtSymbol.Text.Length = 0 Then
            MsgBox(TL("Please enter a valid symbol"), MsgBoxStyle.Exclamation, TL("Enter a valid Symbol"))
            Return False
        End If

        If cmbCountry.SelectedIndex = -1 Then
            MsgBox(TL("Please select a country"), MsgBoxStyle.Exclamation, TL("Select Country"))
            Return False
        End If

        If cmbSymbolType.SelectedIndex = -1 Then
            MsgBox(TL("Please select a symbol type"), MsgBoxStyle.Exclamation, TL("Select Symbol Type"))
            Return False
        End If

        If cmbExchange.SelectedIndex = -1 Then
            MsgBox(TL("Please select a valid exchange"), MsgBoxStyle.Exclamation, TL("Select Exchange"))
            Return False
        End If

        If cmbPeriodicity.SelectedIndex = -1 Then
            MsgBox(TL("Please select periodicity"), MsgBoxStyle.Exclamation, TL("Select Periodicity"))
            Return False
        End If

        If txtCompression.Text.Length = 0 Then
            MsgBox(TL("Please enter compression"), MsgBoxStyle.Exclamation, TL("Enter Compression"))
            Return False
        Else
            Try
                ' IsNumeric accepts values like "1.5" or "1e3", which Short.Parse then rejects
                ' with FormatException. Values over 32767 raise OverflowException. Zero and
                ' negatives fail the < 1 test.
                If IsNumeric(txtCompression.Text) = False OrElse Short.Parse(txtCompression.Text) < 1 Then
                    MsgBox(TL("Please enter an integer for compression"), MsgBoxStyle.Exclamation, TL("Enter Valid Compression"))
                    txtCompression.Text = ""
                    Return False
                End If

            Catch err As FormatException
                MsgBox(TL("Please enter an integer for compression"), MsgBoxStyle.Exclamation, TL("Enter Valid Compression"))
                txtCompression.Text = ""
                Return False

            Catch err As OverflowException
                MsgBox(TL("It is over the range of integer"), MsgBoxStyle.Exclamation, TL("Number Overflow"))
                txtCompression.Text = ""
                Return False

            End Try

        End If

        ' Only the path for the selected import mode is required; the other path box may be left
        ' empty.
        If optSingleFile.Checked Then
            If txtFileName.Text.Length = 0 Then
                MsgBox(TL("Please Select a File"), MsgBoxStyle.Exclamation, _
                    TL("Select a Data File to Import Data From"))
                Return False
            End If
        End If

        If optMultipleFiles.Checked Then
            If txtDirectoryName.Text.Length = 0 Then
                MsgBox(TL("Please Select a Directory"), MsgBoxStyle.Exclamation, TL("Please Select a Directory Where the Data Files Are Located"))
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Fills the caller's structure only after a validated OK. After Cancel it returns False and
    ''' leaves tSettings untouched.
    ''' </summary>
    Friend Function GetValue(ByRef tSettings As FileImportSettings) As Boolean
        If mbSaveSettings Then
            ' This does not throw here because ValidateData has already accepted the text as a
            ' positive Short.
            tSettings.nCompression = Short.Parse(txtCompression.Text)
            tSettings.nSymType = GetSymbolType()
            tSettings.sCountry = cmbCountry.SelectedItem
            tSettings.sExchange = cmbExchange.Text
            tSettings.sFileFullName = txtFileName.Text
            tSettings.nPeriod = GetPriodicity()
            ' Stores the zone's enum value, which is -1 when "(Use Global Setting)" is chosen.
            tSettings.nTimeZoneID = DirectCast(DirectCast(cmbTimeZone.Items(cmbTimeZone.SelectedIndex), ListItem).oData, enuNSTimeZone)
            tSettings.sSymbol = txtSymbol.Text
            tSettings.sDirectoryName = txtDirectoryName.Text
            tSettings.bSingleFile = optSingleFile.Checked
            tSettings.bCombineFiles = chkCombineFiles.Checked
            tSettings.bPartialFile = optPartialFile.Checked
            tSettings.dFromDate = dtFrom.Value
            tSettings.dToDate = dtTo.Value
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Matches the selected item's text in lower case, so "Daily" becomes enuPeriodDaily. The start
    ''' value of -100 is returned when no label matches.
    ''' </summary>
    Private Function GetPriodicity() As enuPeriodicity

        Dim nPeriod As enuPeriodicity = CType(-100, enuPeriodicity)

        Select Case CStr(cmbPeriodicity.SelectedItem).ToLower
            Case "minutes"
                nPeriod = enuPeriodicity.enuPeriodMinutes
            Case "daily"
                nPeriod = enuPeriodicity.enuPeriodDaily
            Case "weekly"
                nPeriod = enuPeriodicity.enuPeriodWeekly
            Case "monthly"
                nPeriod = enuPeriodicity.enuPeriodMonthly
        End Select

        Return nPeriod

    End Function

    ''' <summary>
    ''' Matches item text in upper case against the labels added by InitCmbSymbolType, and returns
    ''' -1 when nothing matches.
    ''' </summary>
    Private Function GetSymbolType() As enuSymbolType

        Dim nSymType As enuSymbolType = CType(-1, enuSymbolType)

        Select Case CStr(cmbSymbolType.SelectedItem).ToUpper
            Case "STOCK"
                nSymType = enuSymbolType.enuSymbolTypeStock
            Case "INDEX"
                nSymType = enuSymbolType.enuSymbolTypeIndex
            Case "FUTURE"
                nSymType = enuSymbolType.enuSymbolTypeFuture
            Case "FUND"
                nSymType = enuSymbolType.enuSymbolTypeFund
            Case "FOREX"
                nSymType = enuSymbolType.enuSymbolTypeForex
        End Select

        Return nSymType

    End Function

#End Region

#Region " Control Event Handlers "

    ''' <summary>
    ''' Opens the advanced dialog with the current settings. On OK, the dialog's GetValue receives
    ''' both the settings field and the save flag that SaveSettings later checks.
    ''' </summary>
    Private Sub cmdAdvanced_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAdvanced.Click

        Dim sSource As String = ""

        Try
            Dim frm As New frmFileImportDataAdvanced

            frm.InitForm(moTradePeriodMgr.TimeZoneMgr, moAdvancedSettings)
            If frm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                frm.GetValue(moAdvancedSettings, mbSaveAdvancedSettings)
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try

    End Sub

    ''' <summary>
    ''' Clearing the flag makes GetValue return False and stops SaveSettings writing the main
    ''' section, but any advanced settings already flagged are still written.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        Dim sSource As String = ""

        Try
            mbSaveSettings = False
            Me.Close()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try

    End Sub

    Private Sub cmdOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdOk.Click

        Dim sSource As String = ""

        Try
            ' Cleared before validation so that a failed check leaves the flag False.
            mbSaveSettings = False
            If ValidateData() Then
                mbSaveSettings = True
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try

    End Sub

    ''' <summary>
    ''' Looks up the typed symbol through the data provider. If that fails, it tries to register the
    ''' symbol using the type, country and exchange chosen on the form, then shows the result in the
    ''' controls.
    ''' </summary>
    Private Sub cmdResolveSymbol_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdResolveSymbol.Click

        Dim sSource As String = ""

        Try
            Dim tFilter As tSymbol = Nothing

            If txtSymbol.Text.Length = 0 Then
                MsgBox(TL("Please enter a valid symbol"), MsgBoxStyle.Exclamation, TL("Enter a valid Symbol"))
                mbValidData = False
                Exit Sub
            Else
                tFilter.sSymbol = txtSymbol.Text
            End If

            ' The filter is passed twice, and any match is written into moSymbolResolved.
            If moDPMgr.ResolveSymbol(tFilter, tFilter, moSymbolResolved) = False Then
                ' Registering a new symbol needs a type, so without one the symbol is marked
                ' invalid and nothing is added.
                If cmbSymbolType.SelectedIndex < 0 Then
                    MsgBox(TL("Please select a valid symbol type."), MsgBoxStyle.Information, TL("Invalid Symbol Type"))
                    mbValidData = False
                    Exit Sub
                End If

                ' Uses the first two characters of the country text as the code, so "US - UNITED
                ' STATES" gives "US".
                tFilter.sCountry = cmbCountry.Text.Substring(0, 2)
                tFilter.sExchange = cmbExchange.Text

                ' If registration fails, the controls and mbValidData are left as they were.
                If goOTProcessCallback.AddNewSymbol(GetSymbolType(), tFilter.sSymbol, tFilter.sCountry, tFilter.sExchange) Then
                    moSymbolResolved.sSymbol = tFilter.sSymbol
                    moSymbolResolved.sCountry = tFilter.sCountry
                    moSymbolResolved.sExchange = tFilter.sExchange
                    moSymbolResolved.nSymbolType = GetSymbolType()
                    FillResolvedSymbolInfo()
                End If
            Else
                FillResolvedSymbolInfo()
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try

    End Sub

    Private Sub cmdBrowseFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdBrowseFile.Click

        Dim sFileName As String
        Dim sSource As String = ""

        Try
            ' The file dialog opens in the application folder.
            OpenFileDialog1.InitialDirectory = AppPath
            OpenFileDialog1.Filter = "CSV, TXT files (*.CSV;*.TXT)|*.CSV;*.TXT|All Files(*.*)|*.*"
            OpenFileDialog1.Multiselect = False
            OpenFileDialog1.Title = "Select a data file"

            If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
                sFileName = OpenFileDialog1.FileName
                ' The "All Files" filter lets any file be picked, but only names ending in .CSV or
                ' .TXT in any case are accepted. For example, "data.csv" is accepted, while
                ' "data.dat" shows a message and leaves txtFileName unchanged.
                If sFileName.ToUpper.EndsWith(".CSV") = True OrElse _
                    sFileName.ToUpper.EndsWith(".TXT") = True Then
                    txtFileName.Text = sFileName
                Else
                    MsgBox(TL("Please select a .CSV Or .TXT file"), MsgBoxStyle.Exclamation, TL("Select Data File"))
                End If
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try

    End Sub

    Private Sub cmdBrowseDirectory_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdBrowseDirectory.Click

        Dim sDirectory As String
        Dim sSource As String = ""

        Try
            ' The user can only pick an existing folder, starting from the application folder; the
            ' text box changes only when the dialog returns OK.
            frmFolderBrowser.ShowNewFolderButton = False
            frmFolderBrowser.SelectedPath = AppPath
            If frmFolderBrowser.ShowDialog() = Windows.Forms.DialogResult.OK Then
                sDirectory = frmFolderBrowser.SelectedPath()
                txtDirectoryName.Text = sDirectory
            End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Switching radio buttons raises CheckedChanged on both buttons, and each handler recomputes
    ''' the enabled state from both values.
    ''' </summary>
    Private Sub optSingleFile_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optSingleFile.CheckedChanged

        Dim sSource As String = ""

        Try

            EnableControls()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try

    End Sub

    Private Sub optMultipleFiles_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles optMultipleFiles.CheckedChanged

        Dim sSource As String = ""

        Try

            EnableControls()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the advanced settings as last loaded or edited in the advanced dialog, whether or
    ''' not they will be saved.
    ''' </summary>
    Friend ReadOnly Property AdvancedSettings() As FileImportAdvancedSettings
        Get
            Return moAdvancedSettings
        End Get
    End Property

    ''' <summary>
    ''' Only the inputs for the selected import mode are editable.
    ''' </summary>
    Private Sub EnableControls()

        txtFileName.Enabled = optSingleFile.Checked
        cmdBrowseFile.Enabled = optSingleFile.Checked
        txtDirectoryName.Enabled = optMultipleFiles.Checked
        cmdBrowseDirectory.Enabled = optMultipleFiles.Checked

    End Sub

    ''' <summary>
    ''' Lists every zone from enuTZFirst to enuTZLast that has a non-empty display name, after a
    ''' first entry with value -1. Because unnamed zones are skipped, a zone's combo position can
    ''' differ from its enum value, which is why lookups go through ListItem.oData.
    ''' </summary>
    Private Sub InitCmbTimeZone()

        Dim nIdx As Integer
        Dim nTimeZone As enuNSTimeZone
        Dim sName As String = String.Empty

        Me.cmbTimeZone.Items.Insert(nIdx, New ListItem(CType(-1, enuNSTimeZone), "(Use Global Setting)"))
        ' nIdx starts at 0, so after the sentinel it is 1. It advances only when a zone is
        ' inserted, so it always points at the next free slot.
        nIdx += 1

        nTimeZone = enuNSTimeZone.enuTZFirst
        Do While nTimeZone <= enuNSTimeZone.enuTZLast
            sName = moTradePeriodMgr.TimeZoneMgr.GetTimeZoneDisplayName(nTimeZone)

            If sName.Length > 0 Then
                Me.cmbTimeZone.Items.Insert(nIdx, New ListItem(nTimeZone, sName))

                'Set EST as the default value
                If nTimeZone = enuNSTimeZone.enuTZEastern Then
                    ' Eastern is preselected; if it has no display name, the combo keeps whatever
                    ' selection it had before.
                    Me.cmbTimeZone.SelectedIndex = nIdx
                End If

                nIdx += 1
            End If
            'Increment the Time Zone
            nTimeZone += 1
        Loop
    End Sub

    ''' <summary>
    ''' Scans the list for the first item whose stored zone equals the argument; if none matches,
    ''' the current selection is kept.
    ''' </summary>
    Private Sub SelectTimeZone(ByVal nTimeZone As enuNSTimeZone)
        Dim nIdx As Integer
        Dim oListItem As ListItem

        For nIdx = 0 To cmbTimeZone.Items.Count - 1
            oListItem = DirectCast(cmbTimeZone.Items(nIdx), ListItem)
            If DirectCast(oListItem.oData, enuNSTimeZone) = nTimeZone Then
                cmbTimeZone.SelectedIndex = nIdx
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds the values of the manager's exchange list in the order it returns them, then selects
    ''' the default exchange.
    ''' </summary>
    Private Sub InitCmbExchange()

        cmbExchange.Items.Clear()
        For Each sExchange As String In moTradePeriodMgr.ExchangesList.Values
            cmbExchange.Items.Add(sExchange)
        Next

        SelectExchange(moTradePeriodMgr.DefaultExchange)

    End Sub

    ''' <summary>
    ''' FindString does a case-insensitive prefix match, so text that starts two exchange names
    ''' selects the earlier one. Text that matches nothing gives -1, which clears the selection, and
    ''' ValidateData then rejects the form.
    ''' </summary>
    Private Sub SelectExchange(ByVal sExchange As String)

        cmbExchange.SelectedIndex = cmbExchange.FindString(sExchange)

    End Sub

    ''' <summary>
    ''' Setup happens in InitForm and LoadSettings instead, and this handler does no work.
    ''' </summary>
    Private Sub frmFileImportData_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim sSource As String = ""

        Try
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, True)
        End Try

    End Sub
End Class
