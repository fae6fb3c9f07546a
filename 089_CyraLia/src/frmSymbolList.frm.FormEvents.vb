' Runs the modal symbol-list editor. ShowForm shows the dialog and calls UpdateMap only when it
' ends with OK. Initialize copies the profile's FocusList table into a FocusListEdit working
' table, records the starting symbol count and clears the dirty flag. The Load handler opens the
' exchange database, picks the data source from the INI file with a fallback, and builds the
' source list and popup menus. Saving enforces symbol limits before marking the list clean and
' closing; the Closing handler asks about unsaved changes, and the Closed handler writes the last
' data source and country to the INI file.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modDBUtils
Imports C1.Win.C1TrueDBGrid
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports ZenveLor.modGeneralLibrary
Imports ZenveLor.modMain

Partial Public Class frmSymbolList
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Declared WithEvents so that Handles clauses elsewhere in the class can bind to the events
    ''' this context menu raises.
    ''' </summary>
    Private WithEvents mnuPopupDataSources As New VelnoMex.CContextMenu

    ''' <summary>
    ''' Returns True only when the dialog ends with DialogResult.OK, after UpdateMap has run. A
    ''' Cancel close, or a caught exception, returns the default False.
    ''' </summary>
    Public Function ShowForm() As Boolean
        Dim eResult As System.Windows.Forms.DialogResult
        Dim sNativeInfo As String = String.Empty

        Try
            ' Blocks until the form closes, so the Load, Closing and Closed handlers all run
            ' inside this call.
            eResult = ShowDialog()
            Me.Dispose(True)

            If (eResult = System.Windows.Forms.DialogResult.OK) Then
                UpdateMap()
                Return True
            End If

            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Thin wrapper over the form's Height. Only the getter is guarded by the logging Catch; the
    ''' setter assigns directly.
    ''' </summary>
    Public Property FormHeight() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                FormHeight = Me.Height
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            Me.Height = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs once when ShowDialog first displays the form. The order matters: the exchange
    ''' connection must be open before frmCommodity receives it, and maColAllLoadSave must be filled
    ''' before IsDataSourceInCollection reads it.
    ''' </summary>
    Public Sub frmSymbolList_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim sNativeInfo As String = String.Empty

        Try
            Dim tmpMenuItem As VelnoMex.CMenuItem = New VelnoMex.CMenuItem

            ' Shows the busy cursor for the whole setup. goMouse.Done is called only on the normal
            ' path at the end.
            goMouse.Busy()

            ' Keys are compared case-insensitively under the current culture, so two keys that
            ' differ only in letter case count as the same key.
            mcolListToFile = New SortedList(Of String, String)(System.StringComparer.CurrentCultureIgnoreCase)

            ' set all the strings on screen to the correct language
            TranslateForm()

            ' Opens an OLE DB connection to ExchangeInfo.otd in the Database folder under the
            ' application path, with shared (deny-none) access.
            mConnExchange = New VelnoMex.CADOConnection("Provider=""Microsoft.Jet.OLEDB.4.0"";Jet OLEDB:Engine Type=5;Jet OLEDB:Compact Without Replica Repair=False;Jet OLEDB:Create System Database=False;Jet OLEDB:Database Locking Mode=1;Jet OLEDB:Don't Copy Locale on Compact=False;Jet OLEDB:Encrypt Database=False;Jet OLEDB:Global Bulk Transactions=1;Jet OLEDB:Global Partial Bulk Ops=2;Jet OLEDB:Registry Path=;Jet OLEDB:SFP=False;Jet OLEDB:System database=;Extended Properties=;Mode=Share Deny None;Persist Security Info=False;Data Source=" & AppPath() & "\Database\ExchangeInfo.otd")
            mConnExchange.Open()

            mfrmSymbol = New frmSymbol()
            ' frmCommodity shares this form's already opened exchange connection.
            mfrmCommodity = New frmCommodity(mConnExchange)

            'Get data sources from data manager
            maColAllLoadSave = goOTProcessCallback.GetLoadSaveDataSources()

            'Add RealTime data source manually for display in the UI
            msDisplayDataSource = "(RealTime)"
            'Add OmniData EOD Datasource manually for display in the UI
            msDisplayOmniDataEODSource = "OmniData EOD"

            'Determine the selected datasource to use for the specified profile
            Dim sSelectedDS As String
            ' Dalriza is the default when the key is missing. It is also the fallback when the
            ' stored source is no longer offered by the data manager.
            sSelectedDS = goGlobals.goIni.LoadData("General", "DataSourceEditList", "Dalriza")
            ' A stored source that the data manager no longer offers falls back to "Dalriza". The
            ' check is case-insensitive, so "dalriza" stored in the INI file still counts as
            ' present.
            If (Not IsDataSourceInCollection(sSelectedDS)) Then
                sSelectedDS = "Dalriza"
            End If

            'The user selected datasource may be a translated string
            'So use GetDisplayDataSource to provide the translated text
            sSelectedDS = GetDisplayDataSource(sSelectedDS, True)

            'Now initialize datasource list with the selected profile datasource
            InitializeDataSourceList(sSelectedDS)

            'setup menu
            tmpMenuItem.Initialize("RenameGroup", "RenameGroup", False)
            ' The item's key "RenameGroup0" is the identifier the menu reports when the item is
            ' chosen. The caption is not passed through TL.
            tmpMenuItem.AddItem("Rename Group", "RenameGroup0", False)

            ' Builds the groups popup from the one-item menu assembled above.
            mnuPopupGroups.Initialize(tmpMenuItem)

            ' Cleared on every load and set only by a successful save in cmdSave_Click.
            mbSymbolSaved = False

            ' Restores the cursor. This is reached only when every setup step above succeeded.
            goMouse.Done()

            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the add-future popup for the given symbol type. The item keys are built by
    ''' concatenation, for example "AddFuture_" &amp; 6 gives "AddFuture_6".
    ''' </summary>
    Private Sub InitPopupAddButton(ByVal nType As enuSymbolType)
        Dim oMenu As CMenuItem


        oMenu = New CMenuItem

        oMenu.Initialize("AddFuture", "AddFuture", False)

        ' Commodities get keys 6 and 7, futures get 1, 3 and 5. Any other type leaves the menu
        ' with only its "AddFuture" header and no items.
        If nType = enuSymbolType.enuSymbolTypeCommodity Then
            oMenu.AddItem("Spot Contract, Composite", "AddFuture_" & 6, False)
            oMenu.AddItem("Specific Contract", "AddFuture_" & 7, False)
        ElseIf nType = enuSymbolType.enuSymbolTypeFuture Then
            oMenu.AddItem("Next Contract", "AddFuture_" & 1, False)
            oMenu.AddItem("Specific Contract", "AddFuture_" & 3, False)
            oMenu.AddItem("Continuous Contract", "AddFuture_" & 5, False)
        End If

        ' Replaces the popup's contents each time it is called, so the menu always reflects the
        ' latest nType.
        mnuAddFutures.Initialize(oMenu)


    End Sub

    ''' <summary>
    ''' Linear search of the data manager's load/save sources. It returns False for an empty array
    ''' and needs maColAllLoadSave to have been assigned first, since reading Length on Nothing
    ''' throws.
    ''' </summary>
    Private Function IsDataSourceInCollection(ByVal sDataSource As String) As Boolean
        'Returns True if dataSource is in the collection of data manager data sources

        Dim i As Integer

        For i = 0 To maColAllLoadSave.Length - 1
            ' CompareMethod.Text makes the match case-insensitive, so a stored value that differs
            ' from the list only in case is still found.
            If StrComp(maColAllLoadSave(i), sDataSource, CompareMethod.Text) = 0 Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Lays out the controls relative to the bottom edge. Sizes below 7800 wide or 6800 high leave
    ''' the layout untouched, so the controls keep their last positions.
    ''' </summary>
    Public Sub frmSymbolList_Resize(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Resize
        Dim sNativeInfo As String = String.Empty

        Try
            ' Either dimension being too small is enough to skip the whole layout.
            If Width < 7800 Or Height < 6800 Then
                Exit Sub
            End If


            'move command buttons to bottom of screen
            cmdCancel.Top = Height - cmdCancel.Height - GetCaptionHeight(FormBorderStyle) - 40
            cmdSave.Top = cmdCancel.Top
            lblNumSymbols.Top = cmdCancel.Top

            ' The frame ends 100 above the buttons. For example, Height 8000, button height 400
            ' and caption height 300 put the buttons at 7260; a frame Top of 500 then gives a
            ' frame height of 6660.
            fraSymbolList.Height = cmdCancel.Top - fraSymbolList.Top - 100

            'Adjust find controls to be at the same place relative to the bottom
            txtFindProfileSymbol.Top = fraSymbolList.Height - 375
            ' Keeps both find boxes and their labels 375 above the frame's height. With the
            ' example frame height of 6660 they sit at 6285.
            txtFindSourceSymbol.Top = fraSymbolList.Height - 375
            lblFind1.Top = fraSymbolList.Height - 375
            lblFind2.Top = fraSymbolList.Height - 375

            'adjust listbox height
            otlProfile.Height = fraSymbolList.Height - 2160

            ' Both lists shrink with the frame and stay 2160 shorter, so the example frame height
            ' of 6660 gives lists 4500 high.
            otlSource.Height = fraSymbolList.Height - 2160

            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Starts from the incoming Cancel value and only ever sets it to True, so a cancel requested
    ''' elsewhere is kept.
    ''' </summary>
    Public Sub frmSymbolList_Closing(ByVal eventSender As System.Object, ByVal eventArgs As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim sNativeInfo As String = String.Empty

        Try
            Dim bCancel As Boolean

            ' If dirty, validate exit
            bCancel = eventArgs.Cancel

            ' Asks only when there are unsaved edits. No closes and discards the changes; Cancel
            ' keeps the form open.
            If mbDirty Then
                Select Case MsgBox(TL("The profile has been modified. Do you want to save your changes?"), MsgBoxStyle.Exclamation + MsgBoxStyle.YesNoCancel, TL("Save changes?"))
                    Case MsgBoxResult.Yes
                        cmdSave_Click(cmdSave, New System.EventArgs())
                        ' cmdSave_Click leaves mbDirty True when it stops at a symbol-limit check
                        ' or a declined prompt, so the close is cancelled and the user can trim
                        ' the list.
                        If mbDirty Then bCancel = True

                    ' Keeps the dialog open with the edits intact.
                    Case MsgBoxResult.Cancel
                        bCancel = True
                End Select
            End If

            ' Written back once at the end so every branch above feeds the single result.
            eventArgs.Cancel = bCancel

            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Runs after the close is final. It hides the window first so the slower INI writes are not
    ''' seen as a hung dialog.
    ''' </summary>
    Public Sub frmSymbolList_Closed(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Closed
        Dim sNativeInfo As String = String.Empty

        Try
            Dim sDataSource As String
            Dim sCountryFoc As String

            'disable buttons so user cannot interfere
            cmdSave.Enabled = False
            ' Disabling both buttons stops another click from re-entering save or cancel while the
            ' work below runs.
            cmdCancel.Enabled = False

            'hide the window so it appears as if it is closing as it may take a while
            Me.Hide()

            'shadows, okay
            goOTProcessCallback.PreventShadows(True)

            'save the last data source used
            sDataSource = GetDisplayDataSource(cmbDataSource.Text, False)
            ' GetDisplayDataSource is called with False before saving, the opposite of the True
            ' used when the value is loaded for display.
            goGlobals.goIni.SaveData("General", "DataSourceEditList", sDataSource)

            'save the last country used
            sCountryFoc = cmbCountry.Text
            ' The country is stored exactly as the combo shows it, with no conversion.
            goGlobals.goIni.SaveData("General", "CountryEditList", sCountryFoc)

            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Sets every caption and tooltip through TL. Load calls it before any data is loaded, so all
    ''' text is localized before the form appears.
    ''' </summary>
    Public Sub TranslateForm()
        Dim sNativeInfo As String = String.Empty

        Try
            Me.Text = TL("Edit Symbol List")
            Me.fraSymbolList.Text = TL("Edit your symbol list")
            Me.lblAddSymbol.Text = TL("Symbol:")
            Me.lblAddGroup.Text = TL("Group:")
            Me.lblFind1.Text = TL("Find:")
            Me.lblFind2.Text = TL("Find:")
            Me.lblAdd.Text = TL("Add")
            Me.lblRemove.Text = TL("Remove")
            Me.lblAddAll.Text = TL("Add All")
            Me.lblRemoveAll.Text = TL("Remove All")
            Me.fraListSelection.Text = TL("List Selection")
            Me.lblDataSource.Text = TL("Data source:")
            Me.lblList.Text = TL("List:")

            cmdCancel.Text = TL("&Cancel")
            cmdSave.Text = TL("&Save")

            'tooltips
            cmdAddGroup.Text = TL("Add")
            cmdAddSymbol.Text = TL("Add")
            cmdAddListSymbol.Text = TL("Add")
            cmdEditListSymbol.Text = TL("Edit")
            cmdRemoveListSym.Text = TL("Remove")
            Me.ToolTip1.SetToolTip(txtAddSymbol, TL("Type the symbol you would like to add, and then press the 'Enter' key."))
            Me.ToolTip1.SetToolTip(txtAddGroup, TL("Type the group you would like to add, and then press the 'Enter' key."))
            Me.ToolTip1.SetToolTip(cmbDataSource, TL("Select the datasource to load data from."))
            Me.ToolTip1.SetToolTip(cmbCountry, TL("Select the country which you would like to see group classifications for."))
            Me.ToolTip1.SetToolTip(cmbList, TL("Select a list of groups to view."))
            Me.ToolTip1.SetToolTip(cmdSave, TL("Save the changes you made."))
            Me.ToolTip1.SetToolTip(cmdCancel, TL("Cancel any changes you made."))
            Me.ToolTip1.SetToolTip(txtFindProfileSymbol, TL("Type the symbol you would like to find in your list, and then press the 'Enter' key."))
            Me.ToolTip1.SetToolTip(txtFindSourceSymbol, TL("Type the symbol you would like to find in the source list, and then press the 'Enter' key."))
            Me.ToolTip1.SetToolTip(cmdAdd, TL("Adds the currently selected symbol or group to your list."))
            Me.ToolTip1.SetToolTip(cmdRemove, TL("Removes the currently selected symbol or group from your list."))
            Me.ToolTip1.SetToolTip(cmdAddAll, TL("Adds all symbols and groups to your list."))
            Me.ToolTip1.SetToolTip(cmdRemoveAll, TL("Removes all symbols and groups from your list."))

            Me.ToolTip1.SetToolTip(otlProfile, TL("Displays the groups and symbols in your list."))
            Me.ToolTip1.SetToolTip(otlSource, TL("Displays the groups and symbols you can add to your list."))
            Me.ToolTip1.SetToolTip(picRecycleBin, TL("To remove symbols from your list, drag and drop them from your list into the Recycle Bin."))

            Me.ToolTip1.SetToolTip(cmdRemoveListSym, TL("To remove symbols from your source list."))
            Me.ToolTip1.SetToolTip(cmdEditListSymbol, TL("To edit symbols from your source list."))
            Me.ToolTip1.SetToolTip(cmdAddListSymbol, TL("To add symbols into your source list."))
            Me.ToolTip1.SetToolTip(cmdAddSymbol, TL("To add symbols into your  list."))
            Me.ToolTip1.SetToolTip(cmdAddGroup, TL("To add group into your list."))

            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Close still passes through frmSymbolList_Closing, so unsaved edits still prompt there.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        Dim sNativeInfo As String = String.Empty

        Try
            'close without saving changes
            Me.Close()

            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Checks the symbol count against three limits in order: a hard cap of 2000, the INI
    ''' MAXSYMBOLS value (1000 when missing), and a one-time 500 warning. Any refusal re-enables
    ''' both buttons and exits with mbDirty unchanged.
    ''' </summary>
    Private Sub cmdSave_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdSave.Click
        Dim sNativeInfo As String = String.Empty

        Try
            Dim iMaxSymbols As Integer
            Dim iNumSymbols As Integer

            Dim oMsgRetval As MsgBoxResult
            Dim sDataSource As String


            'disable both buttons so they can't click them again
            cmdSave.Enabled = False
            cmdCancel.Enabled = False


            'don't allow user to save if they have too many symbols
            iNumSymbols = UpdateNumberOfSymbols

            ' The hard cap is checked first and offers no override, so a list of 2500 never
            ' reaches the MAXSYMBOLS prompt.
            If iNumSymbols > 2000 Then
                ' %1 is filled with the product name read from the running assembly's file version
                ' info, and %2 with 2000.
                MsgBox(TL("%1 is limited to %2 symbols. Please limit the number of symbols in your list before continuing.", System.Diagnostics.FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).ProductName, 2000), MsgBoxStyle.OkOnly, TL("Too many symbols"))
                'reenable buttons so they can fix list
                cmdCancel.Enabled = True
                cmdSave.Enabled = True

                Exit Sub
            End If


            ' Don't allow the user to save if they have too many symbols.
            iMaxSymbols = CInt(goGlobals.goIni.LoadData(INI_SECT_DATA, "MAXSYMBOLS", 1000))
            ' Unlike the hard cap, this limit can be overridden. With MAXSYMBOLS at 1000 and 1200
            ' symbols, Yes continues, while No or Cancel returns the user to the list.
            If iNumSymbols > iMaxSymbols Then
                oMsgRetval = MsgBox(TL("Your datafeed is limited to %1 symbols. Your have %2 symbols in your list. Do you really want to continue?", iMaxSymbols, iNumSymbols), MsgBoxStyle.Exclamation + MsgBoxStyle.YesNoCancel, TL("Too many symbols"))

                'reenable buttons so they can fix list if we aren't allowing them to add the symbol
                If oMsgRetval <> MsgBoxResult.Yes Then
                    cmdCancel.Enabled = True
                    cmdSave.Enabled = True

                    Exit Sub
                End If
            End If

            'if they already have above 500 symbols and are adding more, warn them that this may affect performance
            If mnInitSymbolCount <= 500 AndAlso iNumSymbols > 500 Then
                ' Fires only when a save crosses 500. Initial 450 and now 600 warns; initial 600
                ' and now 700 does not, because mnInitSymbolCount was already above 500.
                oMsgRetval = MsgBox(TL("You are about to add more than 500 symbols to your map. This may impact the performance of the program & your machine. Would you like to proceed?"), vbYesNo + MsgBoxStyle.Exclamation, TL("Too many symbols"))

                'reenable buttons so they can fix list if we aren't allowing them to add the symbol
                If oMsgRetval <> MsgBoxResult.Yes Then
                    cmdCancel.Enabled = True
                    cmdSave.Enabled = True

                    Exit Sub
                End If
            End If

            'save the last data source used
            sDataSource = GetDisplayDataSource(cmbDataSource.Text, False)
            ' Stores the same INI key that frmSymbolList_Closed writes, in the same undisplayed
            ' form.
            goGlobals.goIni.SaveData("General", "DataSourceEditList", sDataSource)

            ' Clearing mbDirty before Close lets the Closing handler pass without prompting again.
            mbSymbolSaved = True
            mbDirty = False


            ' Close goes through the Closing and then the Closed handlers.
            Me.Close()

            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Stores the world manager reference for later use by the form. Only the reference is
    ''' assigned, even though the parameter is ByRef.
    ''' </summary>
    Public Sub SetInterfaceInstances(ByRef oWorldMgr As ZenveLor.IWorldManager)
        Dim sNativeInfo As String = String.Empty
        Try
            moWorldManager = oWorldMgr
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the FocusListEdit working table from FocusList and records the starting symbol count
    ''' and the previous symbol list. The mnInitSymbolCount set here is the baseline for the 500
    ''' warning in cmdSave_Click.
    ''' </summary>
    Public Sub Initialize(ByVal sProfilePath As String)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim nSQL As String
            Dim sFields(4) As String


            ' Busy cursor for the table work. goMouse.Done runs only if every step succeeds.
            goMouse.Busy()
            ' Setup the forms initial parameters


            msProfilePath = sProfilePath

            'shadows, okay
            goOTProcessCallback.UpdateProfile(msProfilePath)


            'initialiize our symbol tree with symbols.
            InitializeTree(sProfilePath, "FocusList", False, otlProfile)

            'delete the temp db table if it exists
            If DAOTableExists(goGlobals.gdbProfile, "FocusListEdit") Then
                ' Drops any FocusListEdit left by an earlier session so that SELECT INTO can
                ' create it fresh; SELECT INTO fails if the target table already exists.
                nSQL = "DROP TABLE FocusListEdit"
                goGlobals.gdbProfile.Execute(nSQL)
            End If


            ' Copies every row and column of FocusList into the new working table.
            nSQL = "SELECT * INTO FocusListEdit FROM FocusList"

            goGlobals.gdbProfile.Execute(nSQL)

            'because of the "select into" method, the field lengths and constraints are set poorly, so mod them
            ModifyProfileDBField("FocusListEdit", "Symbol", "Text(255)", True, False)
            ' Country is narrowed to two characters. A longer value already present in FocusList
            ' may make this alteration fail.
            ModifyProfileDBField("FocusListEdit", "Country", "Text(2)", True, False)
            ModifyProfileDBField("FocusListEdit", "Exchange", "Text(255)", True, False)
            ModifyProfileDBField("FocusListEdit", "Type", "Short", True, False)
            ModifyProfileDBField("FocusListEdit", "NVIndustry", "Text(255)", True, False)
            ModifyProfileDBField("FocusListEdit", "TradeSession", "Short", True, False)
            ModifyProfileDBField("FocusListEdit", "WatchList", "Bit", True, False)
            ' Name and DataPath are the only fields called with True as the last argument; every
            ' other field passes False.
            ModifyProfileDBField("FocusListEdit", "Name", "Text(255)", True, True)
            ModifyProfileDBField("FocusListEdit", "DataSource", "Text(255)", True, False)
            ModifyProfileDBField("FocusListEdit", "DataPath", "Text(255)", True, True)

            sFields(0) = "Symbol"
            sFields(1) = "Country"
            sFields(2) = "Exchange"
            sFields(3) = "Type"
            sFields(4) = "NVIndustry"

            ' The key spans Symbol, Country, Exchange, Type and NVIndustry, so duplicate rows on
            ' that combination are rejected from now on.
            CreatePrimaryKey(goGlobals.gdbProfile, "FocusListEdit", sFields)

            ' Refreshes the DAO TableDefs collection so it reflects the newly created table and
            ' key.
            goGlobals.gdbProfile.TableDefs.Refresh()

            'save the initial number of symbols
            mnInitSymbolCount = UpdateNumberOfSymbols

            'set flag
            mbDirty = False

            'create previous symbol listing
            mcolPrevSymbols = New System.Collections.Specialized.StringCollection
            ' Snapshot of the symbols taken from the original FocusList, not the working copy, so
            ' it keeps the pre-edit contents.
            PopulateSymbolsFromTable(mcolPrevSymbols, "FocusList")

            goMouse.Done()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub


    Private Sub cmbList_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmbList.TextChanged
        Dim sNativeInfo As String = String.Empty

        Try

            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub


    ''' <summary>
    ''' Each change of the selected list refreshes the source list through DisplaySourceList.
    ''' </summary>
    Private Sub cmbList_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmbList.SelectedIndexChanged
        Dim sNativeInfo As String = String.Empty

        Try
            DisplaySourceList()

            Exit Sub
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

End Class
