' Hosts the MB Trading panels in one form that keeps its position and Always on Top choice in an
' INI table, hides rather than closes until shut down, and relabels its tabs by mode. A caller
' runs ShowManager, which stores the main window handle and the mode, sets captions and geometry
' through InitForShow, then shows the form. Load then restores saved settings unless the mode is
' TRADES_MODE, and Closing writes them back only if Load read them. Closing only proceeds after
' Shutdown has set mbShutdown; otherwise it hides the form.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports ZenveLor.modMain
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize
Imports VelnoMex.CDBUtils
Imports SyvaNo.CFormUtils

Partial Friend Class frmMBManager

    'Constants
    Private Const INI_SECTION_MB_MANAGER As String = "MB Manager Options"
    ''' <summary>
    ''' Section and item keys are shared by Load and Closing; renaming either leaves earlier saved
    ''' values unread.
    ''' </summary>
    Private Const INI_ITEM_ALWAYS_ON_TOP As String = "Always on Top"

    'Locals
    Private mnCurrentMode As ZenveLor.enuMode
    ''' <summary>
    ''' Set only by Shutdown; while False, every close request becomes a hide.
    ''' </summary>
    Private mbShutdown As Boolean
    ''' <summary>
    ''' True only when Load read the INI settings, so Closing never persists the geometry that
    ''' trades mode forces.
    ''' </summary>
    Private mbLoaded As Boolean

    Private mnParentHandle As Integer    'WinHandle of possible parent mainframe form
    ''' <summary>
    ''' Holds what SetParentWindow returned when Always on Top was checked, so unchecking can
    ''' restore it; it stays 0 until the first check.
    ''' </summary>
    Private mnOrigParent As Integer      'The original parent handle, if any

    ''' <summary>
    ''' The Save button only raises this event, so handlers decide what is saved.
    ''' </summary>
    Friend Event OnSavePrefs()

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("MB Trading Manager")

        cmdSave.Text = TL("Save")
        cmdClose.Text = TL("Close")
        chkAlwaysTop.Text = TL("Always On Top")

        ttMain.SetToolTip(cmdSave, TL("Save preferences set or changed."))
        ttMain.SetToolTip(cmdClose, TL("Close the MB Trading Manager."))

        ttMain.SetToolTip(ctlMBBalances, TL("MB Trading Account Balances Panel."))
        ttMain.SetToolTip(ctlMBOpenOrders, TL("MB Trading Open Orders Panel."))
        ttMain.SetToolTip(ctlMBOrderBook, TL("MB Trading Order Book Panel."))
        ttMain.SetToolTip(ctlMBWatch, TL("MB Trading Watch Panel."))
        ttMain.SetToolTip(ctlMBOpenPositions, TL("MB Trading Positions Panel."))
        ttMain.SetToolTip(ctlMBFXBoard, TL("MB Trading Forex Board Panel."))
    End Sub

    ''' <summary>
    ''' Load runs on the first Show, so ShowManager must set mnCurrentMode beforehand; in trades
    ''' mode the INI restore is skipped to keep the size InitForShow gave.
    ''' </summary>
    Private Sub frmBrokerManager_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ex As Exception
        Dim sNativeStack As String = String.Empty

        Try
            If (mnCurrentMode <> ZenveLor.enuMode.TRADES_MODE) Then
                Dim oIni As VelnoMex.CIni

                oIni = New VelnoMex.CIni(BrokerageDBPath(), INITableName())
                oIni.RestoreFormPosition(Me, Me.Location, Me.Size)
                ' Setting Checked here can raise CheckedChanged, which reparents the window at
                ' load time.
                chkAlwaysTop.Checked = oIni.LoadData(INI_SECTION_MB_MANAGER, INI_ITEM_ALWAYS_ON_TOP, False)
                oIni.Dispose()
                oIni = Nothing

                mbLoaded = True
            End If
            ' The default watchlist is set in every mode, not only when settings were restored.
            ctlMBWatch.SetDefaultWatchlist()

        Catch ex When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, True)
        End Try
    End Sub

    Private Sub frmBrokerManager_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim ex As Exception
        Dim sNativeStack As String = String.Empty

        Try
            ' Cancelling keeps the form and its panels alive for the next ShowManager call.
            If (Not mbShutdown) Then
                Hide()
                e.Cancel = True
                Exit Sub
            End If


            ' The INI object is opened only for this save and disposed right after.
            If (mbLoaded) Then
                Dim oIni As VelnoMex.CIni

                oIni = New VelnoMex.CIni(BrokerageDBPath(), INITableName())

                oIni.SaveFormPosition(Me)

                oIni.SaveData(INI_SECTION_MB_MANAGER, INI_ITEM_ALWAYS_ON_TOP, chkAlwaysTop.Checked)

                oIni.Dispose()
                oIni = Nothing
            End If
        Catch ex When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, True)
        End Try
    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        Dim ex As Exception
        Dim sNativeStack As String = String.Empty

        Try

            ' The busy cursor covers every handler of OnSavePrefs, since RaiseEvent runs them in
            ' turn before Done.
            goMouse.Busy()
            RaiseEvent OnSavePrefs()
            goMouse.Done()

        Catch ex When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, True)
        End Try
    End Sub
    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Dim ex As Exception
        Dim sNativeStack As String = String.Empty

        Try
            ' This goes through Closing, so the form only hides unless Shutdown was called.
            Me.Close()
        Catch ex When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, True)
        End Try
    End Sub

    Private Sub chkAlwaysTop_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkAlwaysTop.CheckedChanged
        Dim ex As Exception
        Dim sNativeStack As String = String.Empty

        Try
            If (chkAlwaysTop.Checked) Then
                ' Checking reparents the form to the main window handle stored by ShowManager and
                ' keeps the previous parent; unchecking sets that previous parent back.
                mnOrigParent = SetParentWindow(mnParentHandle, Me.Handle.ToInt32)
            Else
                SetParentWindow(mnOrigParent, Me.Handle.ToInt32)
            End If
        Catch ex When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, True)
        End Try
    End Sub

    Private Sub txtLevelIISymbol_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtLevelIISymbol.KeyPress
        Dim ex As Exception
        Dim sNativeStack As String = String.Empty

        Try
            ' Only Enter commits the typed symbol to the Level II panel; other keys reach the text
            ' box as usual.
            If Asc(e.KeyChar) = System.Windows.Forms.Keys.Enter Then
                ctlMBLevelII.Symbol = txtLevelIISymbol.Text
            End If
        Catch ex When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, True)
        End Try
    End Sub
    ''' <summary>
    ''' This has no Handles clause, so it runs only if it is wired up elsewhere; it closes the same
    ''' way as cmdClose_Click.
    ''' </summary>
    Private Sub mnuClose_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim ex As Exception
        Dim sNativeStack As String = String.Empty

        Try
            Me.Close()
        Catch ex When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' The mode and handle are stored before Me.Show, because Show triggers Load and Load reads
    ''' mnCurrentMode.
    ''' </summary>
    Friend Sub ShowManager(ByVal nMode As ZenveLor.enuMode, ByVal oMainWindow As ZenveLor.IWindowInfo)

        'If there is a mainframe handle save it; we need to know if the 'Always on Top' task
        'remains checked if the Main Manager is closed; and we also need the mainframe to drop
        'the Manager child window if the mainframe is closed.
        mnParentHandle = oMainWindow.Handle
        mnCurrentMode = nMode
        InitForShow(nMode, oMainWindow)

        Me.Show()
    End Sub

    Friend Sub Shutdown()
        mbShutdown = True
        ' With mbShutdown set first, Closing lets the close go through and saves settings if they
        ' were loaded.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Trades mode uses short tab captions and fills the main window; other modes set only longer
    ''' captions and keep the INI geometry.
    ''' </summary>
    Friend Sub InitForShow(ByVal nMode As ZenveLor.enuMode, ByVal oMainWindow As ZenveLor.IWindowInfo)
        Select Case nMode
            Case ZenveLor.enuMode.TRADES_MODE
                tpAccounts.Text = TL("Account")
                tpOpenOrders.Text = TL("Orders")
                tpOrderHistory.Text = TL("History")
                tpPositions.Text = TL("Positions")
                tpWatch.Text = TL("Watch")

                ' Clearing the minimum size lets a small main window set the size: for a 800x600
                ' main window at (10,20), the form sits at (10,20), is 800x600, and cannot grow
                ' beyond that.
                Me.MinimumSize = New System.Drawing.Size(0, 0)
                Me.MaximumSize = New System.Drawing.Size(oMainWindow.Width, oMainWindow.Height)
                Me.Location = New System.Drawing.Point(oMainWindow.Left, oMainWindow.Top)
                Me.Size = Me.MaximumSize

            Case Else
                tpAccounts.Text = TL("Account Summary")
                tpOpenOrders.Text = TL("Open Orders")
                tpOrderHistory.Text = TL("Order History")
                tpPositions.Text = TL("Positions")
                tpWatch.Text = TL("Watch List")
        End Select
    End Sub

End Class
