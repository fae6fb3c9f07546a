' Provides a settings and control window for one throttle type. Each subfolder of PrivoTra\<type>
' is a named profile, and the window loads and saves that profile's ini file, using a section
' chosen by msMarketState. InitUI must run first. It stores the collaborators, reads the
' auto-trade timing from the global ini, fills the profile list, loads the settings and starts a
' one-second timer. On each tick the timer decides whether it is trading time and raises
' ThrottleEnterTrades(True) at most once per new last bar, and ThrottleExitTrades(True) when the
' end time is crossed. Overridable hooks let derived forms add fields to the same ini and section.
Imports ZenveLor

Public Class frmThrottleBase

    Public Event ThrottleDisplayMarketState(ByVal sMarketState As String)
    ''' <summary>
    ''' bAutoTrade is True when the timer raises this event and False when the Trade button does;
    ''' the same holds for ThrottleExitTrades.
    ''' </summary>
    Public Event ThrottleEnterTrades(ByVal bAutoTrade As Boolean)
    Public Event ThrottleExitTrades(ByVal bAutoTrade As Boolean)

    ''' <summary>
    ''' Selects the PrivoTra\&lt;type&gt; folder and is the key under which the chosen profile name
    ''' is stored in goProfileIni.
    ''' </summary>
    Public msType As String
    ''' <summary>
    ''' Name of the selected profile folder, persisted in goProfileIni under msIniSection with
    ''' msType as the key.
    ''' </summary>
    Public msSettings As String
    ''' <summary>
    ''' Empty or "Default" selects section "Settings"; any other value selects
    ''' "Settings_&lt;state&gt;", so "Bull" reads and writes "Settings_Bull".
    ''' </summary>
    Public msMarketState As String = ""
    Private msTitle As String
    ''' <summary>
    ''' Section used both in goProfileIni for the profile choice and in goGlobals.goIni for the
    ''' auto-trade timing. Because it is fixed, the timing keys are shared by every throttle type.
    ''' </summary>
    Private msIniSection As String = "GenericThrottleSettings"
    Private msShortName As String
    Dim WithEvents moThrottleBaseTimer As Timer
    Private moOTUtility As ZenveLor.IOTUtility
    Private moDataManager As ZenveLor.IDataManager
    Private moDP As ZenveLor.CNSDPBase

    ''' <summary>
    ''' Last bar for which an entry was raised. It starts in early 1970, so any valid bar that
    ''' arrives later counts as new.
    ''' </summary>
    Private mdLastTradedBarDate As DateTime = New DateTime(1970, 1, 2)
    ''' <summary>
    ''' The timing fields below hold these defaults until InitUI overwrites them from the global
    ''' ini. The auto-trade settings dialog edits them, and the timer reads them on every tick.
    ''' </summary>
    Private mbSubmitBeforeMarketOpen As Boolean = False
    Private mnSubmitMinutesBefore As Integer = 10
    Private mnSubmitMinutesAfter As Integer = 60
    ''' <summary>
    ''' Only TimeOfDay of the start and end values is ever compared, so their date part has no
    ''' effect.
    ''' </summary>
    Private mdStartTime As DateTime
    Private mdEndTime As DateTime
    Private mbCloseRTTrades As Boolean
    Private mnOrderType As ZenveLor.IOrder.enuOrderType
    Private mnOrderTIF As ZenveLor.IOrder.enuTimeInForce


    Public Event GetDebugInfo(ByRef sDebugText As String)

    ''' <summary>
    ''' Must run before the form is used, because the timer tick does nothing while moDP is Nothing.
    ''' Selecting another profile and Save As call it again to rebuild the whole window.
    ''' </summary>
    Public Sub InitUI(ByVal sTitle As String, ByVal sType As String, ByVal sShortName As String, _
                        ByVal oOTUtility As ZenveLor.IOTUtility, ByVal oDataManager As ZenveLor.IDataManager, ByVal oDP As ZenveLor.CNSDPBase)
        Const ksPROCEDURE As String = "InitUI"
        Dim sNativeStack As String = String.Empty

        Dim sName As String
        Dim nStyle As Integer
        Dim sDir As String
        Dim sPath As String
        Dim sFileName As String
        Dim hWnd As IntPtr

        Try
            moOTUtility = oOTUtility
            moDataManager = oDataManager
            moDP = oDP

            ' set class variables
            msTitle = sTitle
            msType = sType
            msShortName = sShortName
            ' The stored profile name is only a wish. If no folder matches it, the selection falls
            ' back to the first folder below.
            msSettings = goProfileIni.LoadData(msIniSection, msType, "")
            mnSubmitMinutesBefore = 10
            mnSubmitMinutesAfter = 60
            ' Defaults are 08:30 start and 14:55 end (15 hours minus 5 minutes) on a fixed date.
            mdStartTime = New DateTime(1970, 1, 2).AddHours(8).AddMinutes(30)
            mdEndTime = New DateTime(1970, 1, 2).AddHours(15).AddMinutes(-5)
            mbCloseRTTrades = False
            mnOrderType = IOrder.enuOrderType.enuMarketOpen
            mnOrderTIF = IOrder.enuTimeInForce.enuDay

            ' Here the default for a missing key is True, so a fresh install submits before the
            ' market opens even though the field starts as False.
            mbSubmitBeforeMarketOpen = modUtilityMain.goGlobals.goIni.LoadData(msIniSection, "SubmitBeforeMarketOpen", True)
            mnSubmitMinutesBefore = modUtilityMain.goGlobals.goIni.LoadData(msIniSection, "SubmitMinutesBefore", mnSubmitMinutesBefore)
            mnSubmitMinutesAfter = modUtilityMain.goGlobals.goIni.LoadData(msIniSection, "SubmitMinutesAfter", mnSubmitMinutesAfter)
            mdStartTime = modUtilityMain.goGlobals.goIni.LoadData(msIniSection, "StartTime", mdStartTime)
            mdEndTime = modUtilityMain.goGlobals.goIni.LoadData(msIniSection, "EndTime", mdEndTime)
            mbCloseRTTrades = modUtilityMain.goGlobals.goIni.LoadData(msIniSection, "CloseRTTrades", mbCloseRTTrades)
            mnOrderType = modUtilityMain.goGlobals.goIni.LoadData(msIniSection, "OrderType", mnOrderType)
            mnOrderTIF = modUtilityMain.goGlobals.goIni.LoadData(msIniSection, "OrderTIF", mnOrderTIF)

            'Get the hWnd that we're going to set the owner window to...
            hWnd = Me.Handle

            'Set the owner by calling SetWindowLongAPI which actually calls the Win32 API function SetWindowLong.
            nStyle = SetWindowLongAPI(hWnd.ToInt32, GWL_HWNDPARENT, goMainWindow.Handle)

            ' Each subfolder of PrivoTra\<type>\ is one settings profile. The folder is created
            ' first so that the enumeration below does not fail on a first run.
            sDir = AppPath() & "\PrivoTra\" & sType & "\"
            If Not IO.Directory.Exists(sDir) Then IO.Directory.CreateDirectory(sDir)

            ' The market-states control receives the type and the profile name as read from the
            ' profile ini.
            ctlPrivoTraMarketStates1.Initialize(msType, msSettings)

            cmbName.Items.Clear()
            ' Assigning SelectedItem fires cmbName_SelectedValueChanged, which writes the name to
            ' the profile ini and, if it differs from msSettings, saves and re-enters InitUI.
            For Each sPath In IO.Directory.EnumerateDirectories(sDir, "*", IO.SearchOption.TopDirectoryOnly)
                sFileName = IO.Path.GetFileName(sPath)
                cmbName.Items.Add(sFileName)
                ' The match ignores case, so a stored "default" selects a folder named "Default".
                If StrComp(sFileName, msSettings, CompareMethod.Text) = 0 Then
                    cmbName.SelectedItem = sFileName
                End If
            Next

            ' With no profile folders at all, a "Default" folder is created so the combo always
            ' has at least one entry.
            If cmbName.Items.Count = 0 Then
                cmbName.Items.Add("Default")
                IO.Directory.CreateDirectory(sDir & "\Default\")
            End If


            ' If no folder matched the stored name, the first listed folder is used; a stored "X"
            ' with folders "A" and "B" selects "A".
            If cmbName.SelectedIndex = -1 Then
                cmbName.SelectedIndex = 0
            End If

            ' msSettings now names a listed folder, which LoadSettings needs to open the right
            ' ini.
            msSettings = CStr(cmbName.SelectedItem)

            ' AutoSIM can only be changed in simulation mode and AutoTrade only outside it. The
            ' timer does nothing in simulation mode, so automatic trading only happens in real
            ' mode.
            chkEnableAutoSIM.Enabled = (goGlobals.Mode = enuMode.SIMULATION_MODE)
            chkEnableAutoTrade.Enabled = (goGlobals.Mode <> enuMode.SIMULATION_MODE)

            If goGlobals.Mode = enuMode.SIMULATION_MODE Then
                lblMode.Text = "Mode: Simulation"
            Else
                lblMode.Text = "Mode: Real Mode"
            End If

            ' Runs after msSettings is final, because LoadSettings reads
            ' CPrivoTraMethodBase.GetIni(msType, msSettings).
            LoadSettings()

            ' Each re-entry of InitUI would otherwise add a second timer, and trades could be
            ' raised twice per second.
            If moThrottleBaseTimer IsNot Nothing Then
                moThrottleBaseTimer.Stop()
                moThrottleBaseTimer.Dispose()
            End If
            moThrottleBaseTimer = New Timer
            ' One tick per 1000 ms drives the trading-time check in moTradeThrottleTimer_Tick.
            moThrottleBaseTimer.Interval = 1000
            moThrottleBaseTimer.Enabled = True

        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            ' Reached only when FilterNativeException returns True; any other exception leaves the
            ' method and goes to the caller.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub


    ''' <summary>
    ''' Hook for derived forms to write their own values into the profile ini and section.
    ''' SaveSettings disposes oIni right after this returns, so an override may use it only during
    ''' the call.
    ''' </summary>
    Public Overridable Sub SaveCustomSettings(ByVal oIni As CIni, ByVal sSection As String)
        Const ksPROCEDURE As String = "TAFO_LoadCustomSettings"
        Dim sNativeStack As String = String.Empty
        Try


        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Hook for derived forms to read their own values. It gets the same ini object and section as
    ''' the shared controls, and LoadSettings disposes oIni afterwards.
    ''' </summary>
    Public Overridable Sub LoadCustomSettings(ByVal oIni As CIni, ByVal sSection As String)
        Const ksPROCEDURE As String = "TAFO_LoadCustomSettings"
        Dim sNativeStack As String = String.Empty
        Try


        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' ValidateData returns this result as its last check, so an override's sErrorMsg appears in
    ''' lblWarnings when it returns False.
    ''' </summary>
    Public Overridable Function ValidateCustomData(ByRef sErrorMsg As String) As Boolean
        Const ksPROCEDURE As String = "TAFO_ValidateCustomData"
        Dim sNativeStack As String = String.Empty
        Try
            sErrorMsg = ""
            ValidateCustomData = True

        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Overridable hook whose base body does nothing.
    ''' </summary>
    Public Overridable Sub EnterTrades()
        Const ksPROCEDURE As String = "TAFO_EnterTrades"
        Dim sNativeStack As String = String.Empty
        Try



        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Sub


    ''' <summary>
    ''' Reads the switching setup from the controls. With no box checked, the method is
    ''' enuSwitchBars. Non-numeric bars give 1. A bar count outside the Integer range throws in
    ''' CInt, which ends the method before the day and periodicity outputs are set.
    ''' </summary>
    Public Sub GetInterval(ByRef nSwitchingMethod As CPrivoTraMethodBase.enuSwitching, ByRef nNumbars As Integer, ByRef nDayOfWeek As DayOfWeek, ByRef nSwitchingPeriodicity As enuPeriodicity, ByRef nSwitchingCompression As Short)
        Const ksPROCEDURE As String = "GetInterval"
        Dim sNativeStack As String = String.Empty
        Try
            Dim sSwitching As String
            Dim nDayOfWeekSetting As Integer
            Dim sDayOfWeek As String
            Dim nTimeFrame As Integer
            Dim sDayOfWeekTimeFrame As String

            ' Builds the flags the same way SaveSettings does, so the value handed out matches the
            ' one persisted.
            nSwitchingMethod = CPrivoTraMethodBase.enuSwitching.enuBars_obsolete
            If chkBars.Checked Then
                nSwitchingMethod = nSwitchingMethod Or CPrivoTraMethodBase.enuSwitching.enuSwitchBars
            End If
            If chkSpecificDay.Checked Then
                nSwitchingMethod = nSwitchingMethod Or CPrivoTraMethodBase.enuSwitching.enuSwitchDayOfWeek
            End If
            If chkMarketState.Checked Then
                nSwitchingMethod = nSwitchingMethod Or CPrivoTraMethodBase.enuSwitching.enuSwitchMarketState
            End If
            If nSwitchingMethod = CPrivoTraMethodBase.enuSwitching.enuBars_obsolete Then
                nSwitchingMethod = CPrivoTraMethodBase.enuSwitching.enuSwitchBars
            End If

            ' IsNumeric accepts decimals and CInt rounds half to even, so "2.5" gives 2 and "3.5"
            ' gives 4.
            If IsNumeric(txtNumBars.Text.Trim) Then
                nNumbars = CInt(txtNumBars.Text.Trim)
            Else
                nNumbars = 1
            End If

            ' DayofWeekValue already returns lower case, and only the five weekdays are matched;
            ' any other text gives Monday.
            Select Case DayofWeekValue.ToLower
                Case "monday"
                    nDayOfWeek = DayOfWeek.Monday
                Case "tuesday"
                    nDayOfWeek = DayOfWeek.Tuesday
                Case "wednesday"
                    nDayOfWeek = DayOfWeek.Wednesday
                Case "thursday"
                    nDayOfWeek = DayOfWeek.Thursday
                Case "friday"
                    nDayOfWeek = DayOfWeek.Friday
                Case Else
                    nDayOfWeek = DayOfWeek.Monday
            End Select

            ' Any other text leaves nSwitchingPeriodicity and nSwitchingCompression at whatever
            ' the caller passed in.
            Select Case TimeframeDayOfWeekValue.ToLower
                Case "weekly"
                    nSwitchingPeriodicity = enuPeriodicity.enuPeriodWeekly
                    nSwitchingCompression = 1
                ' Bi-weekly is expressed as weekly periodicity with a compression of 2.
                Case "bi-weekly"
                    nSwitchingPeriodicity = enuPeriodicity.enuPeriodWeekly
                    nSwitchingCompression = 2
                Case "monthly"
                    nSwitchingPeriodicity = enuPeriodicity.enuPeriodMonthly
                    nSwitchingCompression = 1
            End Select

        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Validates first. On failure it shows the message in lblWarnings and writes nothing. Called
    ''' by Save, by Save As and before switching profiles.
    ''' </summary>
    Public Sub SaveSettings()
        Const ksPROCEDURE As String = "SaveSettings"
        Dim sNativeStack As String = String.Empty
        Try
            Dim sValue As String
            Dim oIni As CIni
            Dim sSection As String
            Dim nSwitchingMethod As CPrivoTraMethodBase.enuSwitching
            Dim nDayOfWeek As DayOfWeek

            Dim sErrorMsg As String = ""
            If Not ValidateData(sErrorMsg) Then
                ' The message is prefixed with the market state, for example "Bull: Interval bars
                ' needs to be a positive number.". An empty message becomes "Unknown Validation
                ' Error.".
                lblWarnings.Text = msMarketState & ": " & _
                                    If(sErrorMsg Is Nothing OrElse sErrorMsg.Trim.Length = 0, _
                                        "Unknown Validation Error.", _
                                        sErrorMsg)
                Exit Sub
            Else
                lblWarnings.Text = ""
            End If

            ' A nonzero length converts to True, so only a non-empty name other than "Default"
            ' gets its own "Settings_<state>" section.
            sSection = "Settings" & If(msMarketState.Length AndAlso StrComp(msMarketState, "Default") <> 0, "_" & msMarketState, "")

            oIni = CPrivoTraMethodBase.GetIni(msType, msSettings)
            ' CSng cannot fail here because ValidateData has just checked the text. MaxPercEquity
            ' is stored per market state, but the switching, day, timeframe and AutoSIM values
            ' below go to the shared "Settings" section for all states.
            oIni.SaveData(sSection, "MaxPercEquity", CSng(txtMaxPercEquity.Text))
            If IsNumeric(txtNumBars.Text) Then
                oIni.SaveData("Settings", "NumBars", CInt(txtNumBars.Text))
            End If

            nSwitchingMethod = CPrivoTraMethodBase.enuSwitching.enuBars_obsolete
            If chkBars.Checked Then
                nSwitchingMethod = nSwitchingMethod Or CPrivoTraMethodBase.enuSwitching.enuSwitchBars
            End If

            If chkSpecificDay.Checked Then
                nSwitchingMethod = nSwitchingMethod Or CPrivoTraMethodBase.enuSwitching.enuSwitchDayOfWeek
            End If

            If chkMarketState.Checked Then
                nSwitchingMethod = nSwitchingMethod Or CPrivoTraMethodBase.enuSwitching.enuSwitchMarketState
            End If

            If nSwitchingMethod = CPrivoTraMethodBase.enuSwitching.enuBars_obsolete Then
                nSwitchingMethod = CPrivoTraMethodBase.enuSwitching.enuSwitchBars
            End If
            ' Stored as an integer so that LoadSettings can read it back and test the bits.
            oIni.SaveData("Settings", "SwitchingMethod", CInt(nSwitchingMethod))
            ' The combo text is stored as shown, for example "Monday", and LoadSettings matches it
            ' back against the items exactly.
            oIni.SaveData("Settings", "DayOfWeek", CStr(cmbDayofWeek.SelectedItem))
            oIni.SaveData("Settings", "DayOfWeekTimeframe", CStr(cmbTimeframeDayOfWeek.SelectedItem))
            oIni.SaveData("Settings", "AutoSIM", chkEnableAutoSIM.Checked)

            ' The settings control writes into the same ini and section. The market-states control
            ' saves on its own, and the derived form writes last, before oIni is disposed.
            ctlThrottleSettings1.SaveSettings(oIni, sSection)
            ctlPrivoTraMarketStates1.SaveSettings()
            ctlPrivoTraMarketStates1.SaveMarketCondition()
            SaveCustomSettings(oIni, sSection)

            ' Disposed only after every writer has used the ini object.
            oIni.Dispose()
        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors SaveSettings section by section but does not validate. A missing key takes the
    ''' default passed to LoadData.
    ''' </summary>
    Public Sub LoadSettings()
        Const ksPROCEDURE As String = "LoadSettings"
        Dim sNativeStack As String = String.Empty
        Try

            Dim oIni As CIni
            Dim nSwitchingMethod As CPrivoTraMethodBase.enuSwitching
            Dim sSection As String
            Dim sValue As String
            Dim nDayOfWeek As DayOfWeek


            Dim sErrorMsg As String = ""
            sSection = "Settings" & If(msMarketState.Length AndAlso StrComp(msMarketState, "Default") <> 0, "_" & msMarketState, "")

            oIni = CPrivoTraMethodBase.GetIni(msType, msSettings)
            ' Defaults are 100 for MaxPercEquity and 1 for the bar count.
            txtMaxPercEquity.Text = oIni.LoadData(sSection, "MaxPercEquity", 100.0F).ToString
            txtNumBars.Text = oIni.LoadData("Settings", "Numbars", 1).ToString
            nSwitchingMethod = (oIni.LoadData("Settings", "SwitchingMethod", 8))
            ' The three _obsolete values are translated to their enuSwitch counterparts before the
            ' bit tests below; any other value passes through unchanged.
            Select Case nSwitchingMethod
                Case CPrivoTraMethodBase.enuSwitching.enuBars_obsolete
                    nSwitchingMethod = CPrivoTraMethodBase.enuSwitching.enuSwitchBars
                Case CPrivoTraMethodBase.enuSwitching.enuDayOfWeek_obsolete
                    nSwitchingMethod = CPrivoTraMethodBase.enuSwitching.enuSwitchDayOfWeek
                Case CPrivoTraMethodBase.enuSwitching.enuMarketState_obsolete
                    nSwitchingMethod = CPrivoTraMethodBase.enuSwitching.enuSwitchMarketState
            End Select


            ' Each box is checked when all bits of its flag are set in the stored value, so a
            ' combined value can check several boxes.
            chkBars.Checked = ((CPrivoTraMethodBase.enuSwitching.enuSwitchBars And nSwitchingMethod) = CPrivoTraMethodBase.enuSwitching.enuSwitchBars)
            chkSpecificDay.Checked = ((CPrivoTraMethodBase.enuSwitching.enuSwitchDayOfWeek And nSwitchingMethod) = CPrivoTraMethodBase.enuSwitching.enuSwitchDayOfWeek)
            chkMarketState.Checked = ((CPrivoTraMethodBase.enuSwitching.enuSwitchMarketState And nSwitchingMethod) = CPrivoTraMethodBase.enuSwitching.enuSwitchMarketState)
            sValue = oIni.LoadData("Settings", "DayOfWeek", "Monday")
            ' Contains compares strings exactly, so a stored value that matches no item, such as
            ' "monday", falls back to "Monday"; the timeframe below falls back to "Weekly" the
            ' same way.
            If cmbDayofWeek.Items.Contains(sValue) Then
                cmbDayofWeek.SelectedItem = sValue
            Else
                cmbDayofWeek.SelectedItem = "Monday"
            End If
            sValue = oIni.LoadData("Settings", "DayOfWeekTimeframe", "Weekly")
            If cmbTimeframeDayOfWeek.Items.Contains(sValue) Then
                cmbTimeframeDayOfWeek.SelectedItem = sValue
            Else
                cmbTimeframeDayOfWeek.SelectedItem = "Weekly"
            End If

            ' AutoSIM defaults to checked when the key is missing.
            chkEnableAutoSIM.Checked = oIni.LoadData("Settings", "AutoSIM", True)

            ctlThrottleSettings1.LoadSettings(oIni, sSection)
            LoadCustomSettings(oIni, sSection)

            oIni.Dispose()
        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try
    End Sub
    ''' <summary>
    ''' Checks run in order and the first failure sets sErrorMsg and returns False. If an exception
    ''' is logged, the function returns False. The market-states control also calls this through its
    ''' ValidateSettings event.
    ''' </summary>
    Public Function ValidateData(ByRef sErrorMsg As String) As Boolean
        Const ksPROCEDURE As String = "ValidateData"
        Dim sNativeStack As String = String.Empty
        Try
            sErrorMsg = ""
            ' AndAlso keeps CInt from running on non-numeric text. "0", "-3" and "0.4" (which
            ' rounds to 0) fail, while "2.4" passes as 2.
            If Not (IsNumeric(txtNumBars.Text.Trim()) AndAlso CInt(txtNumBars.Text.Trim()) > 0) Then
                sErrorMsg = "Interval bars needs to be a positive number."
                Return False
            End If

            ' Zero is allowed: "0" passes and "-1" fails.
            If Not (IsNumeric(txtMaxPercEquity.Text.Trim()) AndAlso CSng(txtMaxPercEquity.Text) >= 0) Then
                sErrorMsg = "Max % of Equity needs to be a non-negative number."
                Return False
            End If

            ' The settings control fills sErrorMsg itself when it rejects its values.
            If Not ctlThrottleSettings1.ValidateData(sErrorMsg) Then
                Return False
            End If

            Return ValidateCustomData(sErrorMsg)
        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, False)
        End Try

    End Function

    ''' <summary>
    ''' Localizes the window title and the button captions; "&amp;" marks the access key letter.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        Me.Text = ZenveLor.modLocalize.TL(msTitle)
        cmdClose.Text = ZenveLor.modLocalize.TL("&Close")
        cmdSave.Text = ZenveLor.modLocalize.TL("&Save")
    End Sub

    Private Sub Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Const ksPROCEDURE As String = "Form_Load"
        Dim sNativeStack As String = String.Empty
        Try

            ' Without the global object the method leaves the warning label as designed.
            If goGlobals Is Nothing Then Exit Sub

            lblWarnings.Text = ""
        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    Private Sub Form_FormClosing(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.FormClosing
        Const ksPROCEDURE As String = "Form_FormClosing"
        Dim sNativeStack As String = String.Empty
        Try


        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub
    ''' <summary>
    ''' Passes the market-state text from the control on to this form's listeners unchanged.
    ''' </summary>
    Private Sub ctlPrivoTraMarketStates1_DisplayMarketState(ByVal sMarketState As String) Handles ctlPrivoTraMarketStates1.DisplayMarketState
        Const ksPROCEDURE As String = "ctlPrivoTraMarketStates1_DisplayMarketState"
        Dim sNativeStack As String = String.Empty
        Try
            RaiseEvent ThrottleDisplayMarketState(sMarketState)
        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' The control asks this form to validate, and the answer returns through bOK; if an exception
    ''' is logged, bOK keeps the value passed in.
    ''' </summary>
    Private Sub ctlPrivoTraMarketStates1_ValidateSettings(ByRef bOK As Boolean, ByRef sErrorMsg As String) Handles ctlPrivoTraMarketStates1.ValidateSettings
        Const ksPROCEDURE As String = "ctlPrivoTraMarketStates1_ValidateSettings"
        Dim sNativeStack As String = String.Empty
        Try
            bOK = ValidateData(sErrorMsg)
        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    Private Sub ctlPrivoTraMarketStates1_DisplayWarning(ByVal sErrorMsg As String) Handles ctlPrivoTraMarketStates1.DisplayWarning
        Const ksPROCEDURE As String = "ctlPrivoTraMarketStates1_DisplayWarning"
        Dim sNativeStack As String = String.Empty
        Try
            ' A warning from the control replaces any text already in the label.
            lblWarnings.Text = sErrorMsg
        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub


    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Const ksPROCEDURE As String = "cmdClose_Click"
        Dim sNativeStack As String = String.Empty
        Try
            ' Nothing is saved here; unsaved edits are written only by Save, Save As or a profile
            ' switch.
            Me.Close()
        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub
    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Const ksPROCEDURE As String = "cmdSave_Click"
        Dim sNativeStack As String = String.Empty
        Try
            SaveSettings()

        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub
    Private Sub cmdSaveAs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSaveAs.Click
        Const ksPROCEDURE As String = "cmdSaveAs_Click"
        Dim sNativeStack As String = String.Empty
        Try
            Dim sNewDirectory As String
            Dim sFullOriginalPath As String
            Dim sFullNewPath As String

            ' Saves current edits first so the copy includes them. If validation fails,
            ' SaveSettings only shows the warning, and the copy below still takes the files as
            ' last stored.
            SaveSettings()
            sNewDirectory = InputBox("Enter the directory name to save the settings.", "Save As", "").Trim
            ' InputBox returns an empty string on Cancel, so both Cancel and a blank name stop
            ' before any copying.
            If sNewDirectory.Length = 0 Then
                Exit Sub
            End If

            sFullOriginalPath = AppPath() & "\PrivoTra\" & msType & "\" & CStr(cmbName.SelectedItem) & "\"
            sFullNewPath = AppPath() & "\PrivoTra\" & msType & "\" & sNewDirectory & "\"
            ' With overwrite set to True, files of the same name already in the target folder are
            ' replaced.
            My.Computer.FileSystem.CopyDirectory(sFullOriginalPath, sFullNewPath, True)

            ' Points the profile ini at the new folder, so the InitUI call lists it and selects
            ' it; copying "Fast" to "Fast2" leaves both listed with "Fast2" selected.
            goProfileIni.SaveData(msIniSection, msType, sNewDirectory)
            InitUI(msTitle, msType, msShortName, moOTUtility, moDataManager, moDP)

        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub
    Private Sub cmdDebug_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDebug.Click
        Const ksPROCEDURE As String = "cmdDebug_Click"
        Dim sNativeStack As String = String.Empty
        Try
            Dim frmDebug As frmThrottleDebugMsg
            Dim sDebugMsg As String = ""

            ' Listeners fill sDebugMsg by reference; with no listener the debug window opens
            ' empty.
            RaiseEvent GetDebugInfo(sDebugMsg)

            frmDebug = New frmThrottleDebugMsg
            frmDebug.txtDebugMsg.Text = sDebugMsg
            ' Show rather than ShowDialog, so the debug window does not block this form.
            frmDebug.Show()

        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    Private Sub cmbName_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbName.SelectedValueChanged
        Const ksPROCEDURE As String = "cmbName_SelectedValueChanged"
        Dim sNativeStack As String = String.Empty
        Try
            Dim sNewName As String

            sNewName = CStr(cmbName.SelectedItem)
            ' The choice is persisted before the comparison, even when the name has not changed.
            goProfileIni.SaveData(msIniSection, msType, sNewName)

            ' Equal names return here, which ends the cycle when InitUI re-selects the profile it
            ' has just loaded.
            If StrComp(msSettings, sNewName) = 0 Then Exit Sub

            ' msSettings still names the old profile, so pending edits are saved to the old
            ' profile before the switch.
            If msSettings.Length Then
                SaveSettings()
            End If
            msSettings = sNewName
            ' Reloads everything, including the auto-trade timing and the combo, for the new
            ' profile.
            InitUI(msTitle, msType, msShortName, moOTUtility, moDataManager, moDP)
        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try

    End Sub

    Private Sub cmdTrade_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdTrade.Click
        Const ksPROCEDURE As String = "cmdTrade_Click"
        Dim sNativeStack As String = String.Empty
        Try
            ' Manual entry: False tells listeners that no timer triggered the trade.
            RaiseEvent ThrottleEnterTrades(False)

        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    Private Sub cmdExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        Const ksPROCEDURE As String = "cmdExit_Click"
        Dim sNativeStack As String = String.Empty
        Try
            ' Manual exit, also passing False for bAutoTrade.
            RaiseEvent ThrottleExitTrades(False)

        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Handles both checkboxes. Outside simulation the Trade button is always enabled. In
    ''' simulation it is disabled while AutoSIM is checked, so checking AutoSIM greys out Trade.
    ''' </summary>
    Private Sub chkEnableAutoSIM_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkEnableAutoSIM.CheckedChanged, chkEnableAutoTrade.CheckedChanged
        Const ksPROCEDURE As String = "chkEnableAutoSIM_CheckedChanged"
        Dim sNativeStack As String = String.Empty
        Try
            If goGlobals.Mode <> enuMode.SIMULATION_MODE Then
                cmdTrade.Enabled = True
                Exit Sub
            End If

            cmdTrade.Enabled = Not chkEnableAutoSIM.Checked

        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub

    Private Sub cmdAutoTradeSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAutoTradeSettings.Click
        Const ksPROCEDURE As String = "cmdAutoTradeSettings_Click"
        Dim sNativeStack As String = String.Empty
        Try
            Dim oForm As frmThrottleAutoTradeSettings

            oForm = New frmThrottleAutoTradeSettings
            ' The dialog receives the current timing values and returns edited ones through
            ' GetData, which is called only when the user presses OK.
            oForm.Init(mbSubmitBeforeMarketOpen, mnSubmitMinutesBefore, mnSubmitMinutesAfter, mdStartTime, mdEndTime, mbCloseRTTrades, mnOrderType, mnOrderTIF)
            If oForm.ShowDialog() = DialogResult.OK Then
                oForm.GetData(mbSubmitBeforeMarketOpen, mnSubmitMinutesBefore, mnSubmitMinutesAfter, mdStartTime, mdEndTime, mbCloseRTTrades, mnOrderType, mnOrderTIF)

                ' Written to the global ini under msIniSection so that InitUI reads them back for
                ' every throttle type. The tick uses the new field values from its next run.
                goGlobals.goIni.SaveData(msIniSection, "SubmitBeforeMarketOpen", mbSubmitBeforeMarketOpen)
                goGlobals.goIni.SaveData(msIniSection, "SubmitMinutesBefore", mnSubmitMinutesBefore)
                goGlobals.goIni.SaveData(msIniSection, "SubmitMinutesAfter", mnSubmitMinutesAfter)
                goGlobals.goIni.SaveData(msIniSection, "StartTime", mdStartTime)
                goGlobals.goIni.SaveData(msIniSection, "EndTime", mdEndTime)
                goGlobals.goIni.SaveData(msIniSection, "CloseRTTrades", mbCloseRTTrades)
                ' Enums are stored as integers.
                goGlobals.goIni.SaveData(msIniSection, "OrderType", CInt(mnOrderType))
                goGlobals.goIni.SaveData(msIniSection, "OrderTIF", CInt(mnOrderTIF))
            End If
            oForm.Dispose()

        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub
    Private Sub moTradeThrottleTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles moThrottleBaseTimer.Tick
        Const ksPROCEDURE As String = "moTradeThrottleTimer_Tick"
        Dim sNativeStack As String = String.Empty
        ' Static locals persist across ticks. dtLastTickTime starts as DateTime.MinValue, whose
        ' time of day is 00:00.
        Static dtLastLogTime As DateTime
        Static dtLastTickTime As DateTime
        Try
            Dim dtNow As DateTime
            Dim bIsIntraday As Boolean
            Dim dtNextRunDate As DateTime
            Dim bIsTradingTime As Boolean
            Dim bShouldHandleIntradayTrades As Boolean
            Dim bIsTrailingExits As Boolean

            ' Ticks do nothing in simulation or game mode, while the form is hidden, without a
            ' trade plan manager, or before InitUI has set moDP.
            If goGlobals.Mode = enuMode.SIMULATION_MODE OrElse goGlobals.Mode = enuMode.GAME_MODE Then Exit Sub
            If Not Me.Visible Then Exit Sub
            If goBrokerManager.TradePlanManager Is Nothing Then Exit Sub
            If moDP Is Nothing Then Exit Sub

            Try
                ' The time is captured once, so every comparison in this tick uses the same
                ' instant; the Finally below stores it as the previous tick.
                dtNow = Now
                ' Minute, tick and invalid periodicities take the bar-timing path; anything else
                ' uses the start/end clock window.
                bIsIntraday = (goGlobals.MainPeriodicity = enuPeriodicity.enuPeriodMinutes OrElse goGlobals.MainPeriodicity = enuPeriodicity.enuPeriodMinutes OrElse goGlobals.MainPeriodicity = enuPeriodicity.enuPeriodInvalid OrElse goGlobals.MainPeriodicity = enuPeriodicity.enuPeriodTicks)

                bIsTradingTime = False

                ' Every check below is based on the date of the last 1-minute bar in the data.
                Dim LastBarInDB As Date = goWorld.DataLastBar(enuPeriodicity.enuPeriodMinutes, 1)
                ' Logging is limited to one message per 30 seconds so the one-second timer does
                ' not flood the log.
                If (Now - dtLastLogTime) > New TimeSpan(0, 0, 30) Then
                    dtLastLogTime = Now
                    If LastBarInDB < New Date(1970, 1, 1) Then
                        modOTError.Log("moTradeThrottleTimer_Tick: goWorld.DataLastBar returned invalid date =>" & LastBarInDB.ToString)
                    Else
                        modOTError.Log("moTradeThrottleTimer_Tick: goWorld.DataLastBar returned VALID date =>" & LastBarInDB.ToString)
                    End If
                End If
                ' Without a valid last bar nothing is traded. Exit Sub still runs the Finally, so
                ' dtLastTickTime is updated.
                If LastBarInDB < New Date(1970, 1, 1) Then Exit Sub
                If (Now - dtLastLogTime) > New TimeSpan(0, 0, 30) Then
                    dtLastLogTime = Now
                    modOTError.Log("moTradeThrottleTimer_Tick: goWorld.DataLastBar returned invalid date =>" & LastBarInDB.ToString)
                End If

                If bIsIntraday Then
                    If mbSubmitBeforeMarketOpen Then
                        ' Submit before open: it is trading time once the next trade date is
                        ' within mnSubmitMinutesBefore. With the next date at 09:30 and 10
                        ' minutes, this is true from 09:20 onward, including after 09:30.
                        dtNextRunDate = goTradePeriodMgr(goGlobals.MainPeriodicity, goGlobals.MainCompression).NextTradeDate(LastBarInDB)
                        bIsTradingTime = ((dtNextRunDate - dtNow) <= New TimeSpan(0, mnSubmitMinutesBefore, 0))
                    Else
                        ' Submit after the bar: it is trading time once mnSubmitMinutesAfter have
                        ' passed since the last bar. With a bar at 10:00 and 60 minutes, this is
                        ' true from 11:00.
                        bIsTradingTime = ((dtNow - LastBarInDB) >= New TimeSpan(0, mnSubmitMinutesAfter, 0))
                    End If
                Else
                    ' When the end is at or after the start, the window is inclusive within one
                    ' day (08:30 to 14:55). Otherwise it wraps past midnight, so 22:00 to 02:00
                    ' includes 23:00 but not 12:00.
                    bIsTradingTime = If(mdEndTime.TimeOfDay >= mdStartTime.TimeOfDay, (dtNow.TimeOfDay >= mdStartTime.TimeOfDay AndAlso dtNow.TimeOfDay <= mdEndTime.TimeOfDay), (dtNow.TimeOfDay >= mdStartTime.TimeOfDay OrElse dtNow.TimeOfDay <= mdEndTime.TimeOfDay))

                    If bIsTradingTime Then
                        ' Trading time also requires goWorld.AnalysisComplete.
                        bIsTradingTime = goWorld.AnalysisComplete
                    End If

                    ' True only on the tick that crosses the end time. With an end of 14:55, a
                    ' tick at 14:54:59 followed by one at 14:55:00 fires once. On the first tick
                    ' after start, the last time is 00:00, so starting after the end time fires at
                    ' once.
                    bIsTrailingExits = (mbCloseRTTrades AndAlso dtNow.TimeOfDay >= mdEndTime.TimeOfDay AndAlso dtLastTickTime.TimeOfDay < mdEndTime.TimeOfDay)
                End If

                ' The intraday path never sets bIsTrailingExits, so automatic exits happen only on
                ' the clock-window path, and only while AutoTrade is checked.
                If bIsTrailingExits AndAlso chkEnableAutoTrade.Checked Then
                    Try
                        ' Cleared while listeners run and restored afterwards. Because this branch
                        ' requires it to be True, the Finally puts back its earlier value, and
                        ' exceptions from handlers are logged rather than passed on.
                        mbCloseRTTrades = False
                        RaiseEvent ThrottleExitTrades(True)
                    Catch ex As System.Exception
                        modOTError.LogError(ex, Err.Number, Err.Description, True)
                    Finally
                        mbCloseRTTrades = True
                    End Try
                End If

                ' Entries fire once per new bar. The bar date is recorded even when AutoTrade is
                ' unchecked, so checking the box later does not fire for a bar that has already
                ' been seen.
                If bIsTradingTime AndAlso LastBarInDB > mdLastTradedBarDate Then
                    mdLastTradedBarDate = LastBarInDB

                    If chkEnableAutoTrade.Checked Then
                        RaiseEvent ThrottleEnterTrades(True)

                    End If
                End If
            Catch ex As System.Exception
                ' Errors inside the tick are logged, and the timer keeps running.
                modOTError.LogError(ex, Err.Number, Err.Description, True)
            Finally
                dtLastTickTime = dtNow
            End Try


        Catch ex As System.Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack, True)
        End Try
    End Sub
    ''' <summary>
    ''' When called from a non-UI thread, the read is repeated on the UI thread through Invoke, so
    ''' GetInterval can run off that thread; the result is lower case.
    ''' </summary>
    Private Function DayofWeekValue() As String
        If cmbDayofWeek.InvokeRequired Then
            Return cmbDayofWeek.Invoke(New Func(Of String)(AddressOf DayofWeekValue)).ToString
        End If

        Return CStr(cmbDayofWeek.SelectedItem).ToLower
    End Function
    ''' <summary>
    ''' Same thread handling as DayofWeekValue, for the timeframe combo.
    ''' </summary>
    Private Function TimeframeDayOfWeekValue() As String
        If cmbTimeframeDayOfWeek.InvokeRequired Then
            Return cmbTimeframeDayOfWeek.Invoke(New Func(Of String)(AddressOf TimeframeDayOfWeekValue)).ToString
        End If

        Return CStr(cmbTimeframeDayOfWeek.SelectedItem).ToLower
    End Function
End Class
