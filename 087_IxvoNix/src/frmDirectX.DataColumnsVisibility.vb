' Connects frmDirectX's right-click popup menu to the shared goConverted object in both
' directions. Each column menu item's Click handler passes the click straight on to a matching
' goConverted method. Any exception that modOTError.FilterNativeException accepts is logged
' through modOTError.LogError, with native exception details appended, instead of propagating;
' other exceptions propagate. The IVTMDIMainUIPopup members let code that holds only the interface
' read and set the Visible, Enabled or Checked state of the popup items. Several setters also
' toggle neighbouring separators, and one separator is shared by two properties, so the order of
' those setter calls decides its final state.
Imports ZenveLor

Partial Public Class frmDirectX
    Inherits ZenveLor.frmBase
    Implements ZenveLor.IVTMDIMainUIPopup


    ''' <summary>
    ''' Sends the first High column item to goConverted.mnuPopupColumnsHighClick. Every Click
    ''' handler below follows this same shape and differs only in the control named in Handles and
    ''' the goConverted method it calls.
    ''' </summary>
    Private Sub HighToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HighToolStripMenuItem.Click
        ' Starts empty so the log text built in the Catch is always a valid string; whatever text
        ' the filter leaves in this variable becomes the NATIVE EXCEPTION INFO/STACK section of
        ' the log entry.
        Dim sEXMsg As String = String.Empty

        ' The When clause runs before the stack unwinds, which is why Marshal.GetExceptionPointers
        ' is called inside it: the native exception record is still current while the filter runs.
        ' If FilterNativeException returns False, the exception is not caught here and continues
        ' to the caller.
        Try
            ' No sender or event data is passed on, so the call depends only on which item was
            ' clicked.
            goConverted.mnuPopupColumnsHighClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            ' VB fills Err from the caught exception on entry to a Catch block, so Err.Number and
            ' Err.Description describe ex. The managed stack trace and the filter's native text
            ' are joined with blank lines into one message. Every click handler passes True as the
            ' last argument, while the option-chain getter at the end of the file passes False.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' This is the first Low item; it is distinct from LowToolStripMenuItem1 further down, which
    ''' calls a different goConverted method.
    ''' </summary>
    Private Sub LowToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LowToolStripMenuItem.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsLowClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    Private Sub OpenToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenToolStripMenuItem.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsOpenClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    Private Sub VolumeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VolumeToolStripMenuItem.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsVolumeClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    Private Sub ATRToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ATRToolStripMenuItem.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsATRClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' Exchange and Name are separate menu entries, each with its own goConverted method, so adding
    ''' a column means adding both a handler and a matching call.
    ''' </summary>
    Private Sub ExchangeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExchangeToolStripMenuItem.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsExchangeClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    Private Sub NameToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NameToolStripMenuItem.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsNameClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub


    ''' <summary>
    ''' The handler and control names begin with mnuPopupColumn, but the target method uses
    ''' mnuPopupColumns. The Handles clause, not the name, ties a handler to its control.
    ''' </summary>
    Private Sub mnuPopupColumnDaysToEarnings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnDaysToEarnings.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsDaysToEarningsClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    Private Sub mnuPopupColumnEarningsDate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnEarningsDate.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsEarningsDateClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    Private Sub mnuPopupColumnConsensusEstimate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnConsensusEstimate.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsConsensusEstimateClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' Ask and Bid each have a price entry here and a size entry further down (AskSize, BidSize),
    ''' and each of the four is routed to its own goConverted method.
    ''' </summary>
    Private Sub AskToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AskToolStripMenuItem.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsAskClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    Private Sub BidToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BidToolStripMenuItem.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsBidClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' Net and NetPct are separate items that call separate methods, so toggling one does not pass
    ''' through the other's handler.
    ''' </summary>
    Private Sub NetToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NetToolStripMenuItem.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsNetClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    Private Sub NetPctToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NetPctToolStripMenuItem.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsNetPctClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' The second High item, with suffix 1, calls mnuPopupColumns52HighClick rather than
    ''' mnuPopupColumnsHighClick, so the two High entries drive different goConverted methods.
    ''' </summary>
    Private Sub HighToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HighToolStripMenuItem1.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumns52HighClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' As with High, the suffix-1 Low item calls the 52 variant, mnuPopupColumns52LowClick.
    ''' </summary>
    Private Sub LowToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LowToolStripMenuItem1.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumns52LowClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    Private Sub AskSizeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AskSizeToolStripMenuItem.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsAskSizeClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    Private Sub BidSizeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BidSizeToolStripMenuItem.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsBidSizeClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    Private Sub PrevCloseToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrevCloseToolStripMenuItem.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsPrevCloseClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' The control mnuPopupColumnsSig maps to mnuPopupColumnsSignalClick, so when renaming either
    ''' side, match them by the Handles clause and the call rather than by name.
    ''' </summary>
    Private Sub mnuPopupColumnsSig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsSig.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsSignalClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' This entry sits among the column toggles but calls mnuPopupColumnsEditWidthClick; like the
    ''' rest, it passes nothing about which column or width.
    ''' </summary>
    Private Sub mnuPopupColumnsEditWidth_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnsEditWidth.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsEditWidthClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub


    Private Sub mnuPopupColumnSTS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupColumnSTS.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsSTSClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    ''' <summary>
    ''' The method name ends in 1, but its Handles clause binds it to OVSignalToolStripMenuItem. The
    ''' OVShares and OVStrategy handlers that follow have the same name mismatch.
    ''' </summary>
    Private Sub OVSignalToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OVSignalToolStripMenuItem.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsOVSignalClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    Private Sub OVSharesToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OVSharesToolStripMenuItem.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsOVSharesClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try

    End Sub

    Private Sub OVStrategyToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OVStrategyToolStripMenuItem.Click
        Dim sEXMsg As String = String.Empty
        Try
            goConverted.mnuPopupColumnsOVStrategyClick()
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, True)
        End Try
    End Sub

#Region "IVTMDIMainUIPopup Get/Set Property Overloads"

    ''' <summary>
    ''' This member is Private but still reachable through IVTMDIMainUIPopup: code holding the form
    ''' as that interface reads and writes the paste item's visibility here.
    ''' </summary>
    Private Property IVTMDIMainUIPopup_mnuPopupPasteSymbolsThisGroupVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupPasteSymbolsThisGroupVisible
        Get
            ' ToolStripItem.Visible reads back whether the item is actually displayed. This getter
            ' can therefore return False while the popup is closed, even after True was set, and
            ' the other Visible getters below behave the same way.
            Return (Me.mnuPopupPasteSymbolsThisGroup.Visible)
        End Get
        Set(ByVal Value As Boolean)
            Me.mnuPopupPasteSymbolsThisGroup.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupPlotVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupPlotVisible
        Get
            Return (Me.mnuPopupFLPlot.Visible)
        End Get
        Set(ByVal Value As Boolean)
            ' One flag shows or hides the docked plot item, its floating counterpart and
            ' Separator01 together. The getter reads only mnuPopupFLPlot, so changing the other
            ' two directly is not reflected in it.
            Me.mnuPopupFLPlot.Visible = Value
            Me.mnuPopupFLPlotFloating.Visible = Value
            Me.mnuPopupSeparator01.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupAddAlertVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupAddAlertVisible
        Get
            Return (Me.mnuPopupFLAddAlert.Visible)
        End Get
        Set(ByVal Value As Boolean)
            ' Separator02 is switched with the add-alert item, so the divider is hidden along with
            ' it.
            Me.mnuPopupFLAddAlert.Visible = Value
            Me.mnuPopupSeparator02.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupAddOptionsVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupAddOptionsVisible
        Get
            Return (Me.mnuPopupViewOptionChain.Visible)
        End Get
        Set(ByVal Value As Boolean)
            ' One flag controls both option-chain entries, but the getter reports only
            ' mnuPopupViewOptionChain.
            Me.mnuPopupViewOptionChain.Visible = Value
            Me.mnuPopupAddOptionGroup.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupRenameGroupVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupRenameGroupVisible
        Get
            Return (Me.mnuPopupRenameGroup.Visible)
        End Get
        Set(ByVal Value As Boolean)
            Me.mnuPopupRenameGroup.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupRemoveSymbolVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupRemoveSymbolVisible
        Get
            Return (Me.mnuRemoveGroupOrSymbol.Visible)
        End Get
        Set(ByVal Value As Boolean)
            ' Hiding the remove item also hides Separator04, and showing it shows Separator04
            ' again.
            Me.mnuRemoveGroupOrSymbol.Visible = Value
            Me.mnuPopupSeparator04.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupBuildGroupForSymbolVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupBuildGroupForSymbolVisible
        Get
            Return (Me.mnuPopupAddCorrelatedGroup.Visible)
        End Get
        Set(ByVal Value As Boolean)
            Me.mnuPopupAddCorrelatedGroup.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupShowDataSourceVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupShowDataSourceVisible
        Get
            Return (Me.mnuPopupShowDataSource.Visible)
        End Get
        Set(ByVal Value As Boolean)
            ' Separator06 is also written by the AddToWatchListVisible setter, so whichever setter
            ' runs last decides its state. For example, ShowDataSource True then AddToWatchList
            ' False leaves the data-source item visible with Separator06 hidden.
            Me.mnuPopupShowDataSource.Visible = Value
            Me.mnuPopupSeparator06.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupReloadDataVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupReloadDataVisible
        Get
            Return (Me.mnuPopupReload.Visible)
        End Get
        Set(ByVal Value As Boolean)
            Me.mnuPopupReload.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupAddToWatchListVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupAddToWatchListVisible
        Get
            Return (Me.mnuPopupAddToWatchList.Visible)
        End Get
        Set(ByVal Value As Boolean)
            ' This writes the same Separator06 as the ShowDataSourceVisible setter, so calling
            ' these two in the reverse order gives a different separator state.
            Me.mnuPopupAddToWatchList.Visible = Value
            Me.mnuPopupSeparator06.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupVisible
        Get
            Return (Me.mnuPopupFL.Visible)
        End Get
        Set(ByVal Value As Boolean)
            ' Reads and writes mnuPopupFL directly; no other property in this region touches it.
            Me.mnuPopupFL.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupColumnsVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupColumnsVisible
        Get
            Return (Me.mnuPopupColumns.Visible)
        End Get
        Set(ByVal Value As Boolean)
            ' The column click handlers above do not consult this flag; it only shows or hides
            ' mnuPopupColumns itself.
            Me.mnuPopupColumns.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupPositionsClosePositionVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupPositionsClosePositionVisible
        Get
            Return (Me.mnuPopupPositionsClosePosition.Visible)
        End Get
        Set(ByVal Value As Boolean)
            Me.mnuPopupPositionsClosePosition.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupPositionsPlotAllFloatingChartsVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupPositionsPlotAllFloatingChartsVisible
        Get
            Return (Me.mnuPopupPositionsPlotAllFloatingCharts.Visible)
        End Get
        Set(ByVal Value As Boolean)
            Me.mnuPopupPositionsPlotAllFloatingCharts.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupAlertsVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupAlertsVisible
        Get
            Return (Me.mnuPopupAlerts.Visible)
        End Get
        Set(ByVal Value As Boolean)
            Me.mnuPopupAlerts.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupChartBookVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupChartBookVisible
        Get
            Return (Me.mnuPopupChartBook.Visible)
        End Get
        Set(ByVal Value As Boolean)
            Me.mnuPopupChartBook.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupLeadingIndicatorVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupLeadingIndicatorVisible
        Get
            Return (Me.mnuPopupLeadingIndicator.Visible)
        End Get
        Set(ByVal Value As Boolean)
            Me.mnuPopupLeadingIndicator.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupPlaybackVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupPlaybackVisible
        Get
            Return (Me.mnuPopupPlayback.Visible)
        End Get
        Set(ByVal Value As Boolean)
            Me.mnuPopupPlayback.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupTransformMultiplierVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupTransformMultiplierVisible
        Get
            Return (Me.mnuPopupTransformMultiplier.Visible)
        End Get
        Set(ByVal Value As Boolean)
            Me.mnuPopupTransformMultiplier.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupPositionsVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupPositionsVisible
        Get
            Return (Me.mnuPopupPositions.Visible)
        End Get
        Set(ByVal Value As Boolean)
            Me.mnuPopupPositions.Visible = Value
        End Set
    End Property

    ''' <summary>
    ''' This is the only property here that maps to Checked rather than Visible or Enabled. Checked
    ''' is stored on the item, so unlike Visible it reads back the value last set.
    ''' </summary>
    Private Property IVTMDIMainUIPopup_mnuPopupPlaybackLabmodeChecked As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupPlaybackLabmodeChecked
        Get
            Return (Me.mnuPopupPlaybackLabmode.Checked)
        End Get
        Set(ByVal Value As Boolean)
            Me.mnuPopupPlaybackLabmode.Checked = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupPlaybackSeparator2Visible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupPlaybackSeparator2Visible
        Get
            Return (Me.mnuPopupPlaybackSeparator2.Visible)
        End Get
        Set(ByVal Value As Boolean)
            ' Unlike the setters above that pair an item with its separator, Separator2 and the
            ' lab-mode item are controlled by two separate flags, so each has to be set on its
            ' own.
            Me.mnuPopupPlaybackSeparator2.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupPlaybackLabmodeVisible As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupPlaybackLabmodeVisible
        Get
            Return (Me.mnuPopupPlaybackLabmode.Visible)
        End Get
        Set(ByVal Value As Boolean)
            Me.mnuPopupPlaybackLabmode.Visible = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupAddToWatchListEnabled As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupAddToWatchListEnabled
        Get
            Return (Me.mnuPopupAddToWatchList.Enabled)
        End Get
        Set(ByVal Value As Boolean)
            ' Enabled here is independent of the Visible flag that mnuPopupAddToWatchListVisible
            ' writes on the same item, so a hidden item can still be enabled and the two can be
            ' set in any order.
            Me.mnuPopupAddToWatchList.Enabled = Value
        End Set
    End Property

    Private Property IVTMDIMainUIPopup_mnuPopupRenameGroupEnabled As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupRenameGroupEnabled
        Get
            Return (Me.mnuPopupRenameGroup.Enabled)
        End Get
        Set(ByVal Value As Boolean)
            ' As with the watch-list item, the rename item's Enabled and Visible are set through
            ' separate properties and do not affect each other.
            Me.mnuPopupRenameGroup.Enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' This property is Public as well as an interface member, so it can also be called directly on
    ''' frmDirectX. It is the only accessor in the region that wraps its body in the filter-and-log
    ''' pattern.
    ''' </summary>
    Public Property IVTMDIMainUIPopup_mnuPopupViewOptionChainEnabled As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupViewOptionChainEnabled
        Get
            Dim sEXMsg As String = String.Empty
            Try
                Return (Me.mnuPopupViewOptionChain.Enabled)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sEXMsg)
                ' If the read throws and the filter accepts the exception, the Get ends without
                ' reaching a Return, so VB yields the default Boolean, False. This call passes
                ' False as the last LogError argument, where the click handlers pass True.
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEXMsg, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' The setter has no Try, so an exception here reaches the caller unlogged.
            Me.mnuPopupViewOptionChain.Enabled = Value
        End Set
    End Property

#End Region

End Class
