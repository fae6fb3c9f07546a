' Lets outside code drive the form's popup menus through the IVTMDIMainUIPopup interface: it reads
' and sets the Checked, Enabled and Visible flags of individual menu items, and opens a chosen
' popup at the current mouse position. Callers set item state through the properties, then call a
' Popup* method to show the menu. The Popup* methods for the symbol list and alerts menus set
' their own item state right before showing. Click handlers pass each command on to goConverted.
' The public getters and the handlers put the call in a Try whose filter records native exception
' details, and log anything the filter accepts.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

Partial Public Class frmDirectX
    Inherits ZenveLor.frmBase
    Implements ZenveLor.IVTMDIMainUIPopup

#Region "Popup Menu Event Handlers"

    ''' <summary>
    ''' Reports and sets the check mark on the leading-indicator "enable all" item. Reading is
    ''' guarded the same way as the handlers below; writing is not guarded.
    ''' </summary>
    Public Property mnuPopupLeadingIndicatorEnableAllChecked() As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupLeadingIndicatorEnableAllChecked
        Get
            ' Starts as False, so False is what the getter returns when a caught exception skips
            ' the assignment.
            Dim bResult As Boolean
            Dim sNativeStack As String = String.Empty
            Try
                bResult = mnuPopupLeadingIndicatorEnableAll.Checked
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                ' The filter runs before the stack unwinds, while Marshal.GetExceptionPointers
                ' still describes the fault. The logged text is the managed stack trace followed
                ' by whatever native detail is in sNativeStack. If the filter returns False,
                ' nothing is caught here and the exception propagates to the caller.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
            End Try
            Return bResult
        End Get
        Set(ByVal Value As Boolean)
            mnuPopupLeadingIndicatorEnableAll.Checked = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter reads only the trade-basket item, but the setter also switches the close-basket
    ''' item. The two are meant to be enabled or disabled together; the getter assumes they stay in
    ''' step.
    ''' </summary>
    Public Property mnuPopupTradeBasketEnabled() As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupTradeBasketEnabled
        Get
            Dim bResult As Boolean
            Dim sNativeStack As String = String.Empty
            Try
                bResult = mnuPopupTradeBasket.Enabled
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
            End Try
            Return bResult
        End Get
        Set(ByVal bValue As Boolean)
            mnuPopupTradeBasket.Enabled = bValue
            ' Keeps close-basket in step with trade-basket, so a caller that sets this property
            ' once controls both items.
            mnuPopupCloseBasket.Enabled = bValue
        End Set
    End Property

    ''' <summary>
    ''' Hides or shows the basket block as one unit: the trade item, the close item and separator
    ''' 07. The getter reflects only the trade item.
    ''' </summary>
    Public Property mnuPopupTradeBasketVisible() As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupTradeBasketVisible
        Get
            Dim bResult As Boolean
            Dim sNativeStack As String = String.Empty
            Try
                bResult = mnuPopupTradeBasket.Visible
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
            End Try
            Return bResult
        End Get
        Set(ByVal bValue As Boolean)
            mnuPopupTradeBasket.Visible = bValue
            mnuPopupCloseBasket.Visible = bValue
            ' The separator goes with the two basket items, so hiding them doesn't leave an orphan
            ' divider line in the menu.
            mnuPopupSeparator07.Visible = bValue
        End Set
    End Property

    ''' <summary>
    ''' The interface member mnuPopupAddoptionsEnabled maps onto the mnuPopupAddOptionGroup item.
    ''' The item name differs from the property name, so search for the item name when tracing who
    ''' enables it.
    ''' </summary>
    Public Property IVTMDIMainUIPopup_mnuPopupAddoptionsEnabled() As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupAddoptionsEnabled
        Get
            Dim bResult As Boolean
            Dim sNativeStack As String = String.Empty
            Try
                bResult = mnuPopupAddOptionGroup.Enabled
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
            End Try
            Return bResult
        End Get
        Set(ByVal Value As Boolean)
            mnuPopupAddOptionGroup.Enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Menu handlers hold no logic of their own: each one forwards to a goConverted method. They
    ''' differ from the getters only in passing True as LogError's last argument.
    ''' </summary>
    Public Sub mnuPopupPlaybackStartGameMode_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuPopupStartGameMode.Click
        Dim sNativeStack As String = String.Empty
        Try
            goConverted.mnuPopupPlaybackStartGameModeClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, True)
        End Try
    End Sub

    Public Sub mnuPopupPlaybackStartGameModeAsStudent_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuStartGameModeStudent.Click
        Dim sNativeStack As String = String.Empty
        Try
            goConverted.mnuPopupPlaybackStartGameModeAsStudentClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' The transform-multiplier "start as student" item calls the same goConverted method as the
    ''' playback menu's student item. Both menus therefore run the same action.
    ''' </summary>
    Public Sub mnuPopupTransformMultiplierStartGameAsStudent_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuPopupTransformMultiplierStartGameAsStudent.Click
        Dim sNativeStack As String = String.Empty
        Try
            goConverted.mnuPopupPlaybackStartGameModeAsStudentClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Ending the game from the transform-multiplier menu goes to goConverted's "end simulation"
    ''' method.
    ''' </summary>
    Public Sub mnuPopupTransformMultiplierEndGame_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles mnuPopupTransformMultiplierEndGame.Click
        Dim sNativeStack As String = String.Empty
        Try
            goConverted.mnuPopupTransformMultiplierEndSimulationClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, True)
        End Try
    End Sub

    ''' <summary>
    ''' Plots the position under the popup as a floating chart. The next handler plots every
    ''' position in one action.
    ''' </summary>
    Private Sub mnuPopupPositionsPlotFloatingChart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupPositionsPlotFloatingChart.Click
        Dim sNativeStack As String = String.Empty
        Try
            goConverted.mnuPopupPositionsPlotPositionAsFloatingChartClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, True)
        End Try
    End Sub

    Private Sub mnuPopupPositionsPlotAllFloatingCharts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuPopupPositionsPlotAllFloatingCharts.Click
        Dim sNativeStack As String = String.Empty
        Try
            goConverted.mnuPopupPositionsPlotAllFloatingChartsClick()
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, True)
        End Try
    End Sub

#End Region
#Region "Interface Methods"

    ''' <summary>
    ''' Each Popup* method opens its menu at MousePosition, which is given in screen coordinates, so
    ''' the menu appears where the user clicked whatever control raised it. These members are
    ''' Private but implement the interface, so outside code can reach them only through an
    ''' IVTMDIMainUIPopup reference.
    ''' </summary>
    Private Sub PopupTransformMultiplierMenu() Implements ZenveLor.IVTMDIMainUIPopup.PopupTransformMultiplierMenu
        mnuPopupTransformMultiplier.Show(MousePosition)
    End Sub

    Private Sub PopupPositionsMenu() Implements ZenveLor.IVTMDIMainUIPopup.PopupPositionsMenu
        mnuPopupPositions.Show(MousePosition)
    End Sub

    Private Sub PopupPlaybackMenu() Implements ZenveLor.IVTMDIMainUIPopup.PopupPlaybackMenu
        mnuPopupPlayback.Show(MousePosition)
    End Sub

    Private Sub PopupFLMenu() Implements ZenveLor.IVTMDIMainUIPopup.PopupFLMenu
        ' The Nothing check applies only to the editability flag. If goWorld is missing,
        ' bIsEditable becomes False, so the add, rename and remove items are disabled.
        Dim bIsEditable As Boolean = CBool(goWorld IsNot Nothing AndAlso goWorld.IsSymbolsListEditable())
        mnuPopupAddSymbol.Enabled = bIsEditable
        mnuPopupAddGroup.Enabled = bIsEditable
        mnuPopupRenameGroup.Enabled = bIsEditable
        ' Relabels one shared item to match the current selection. With a group selected it reads
        ' "Remove Group"; otherwise "Remove Symbol". Both labels pass through TL for translation.
        mnuRemoveGroupOrSymbol.Text = TIIf(goWorld.IsGroupSelected, TL("Remove Group"), TL("Remove Symbol"))
        mnuRemoveGroupOrSymbol.Enabled = bIsEditable
        ' Chart-book creation and plot-all-floating depend on a group being selected, not on
        ' editability, so they can stay enabled for a list that can't be edited.
        mnuPopupFLCreateChartBook.Enabled = goWorld.IsGroupSelected()
        mnuPopupFLPlotAllFloating.Enabled = goWorld.IsGroupSelected()
        ' Add, rename and remove follow the list's editability every time before showing. Whatever
        ' state they were left in by other code does not carry into this display.
        mnuPopupFL.Show(MousePosition)
    End Sub

    Private Sub PopupColumnsMenu() Implements ZenveLor.IVTMDIMainUIPopup.PopupColumnsMenu
        mnuPopupColumns.Show(MousePosition)
    End Sub

    Private Sub PopupChartBookMenu() Implements ZenveLor.IVTMDIMainUIPopup.PopupChartBookMenu
        mnuPopupChartBook.Show(MousePosition)
    End Sub

    Private Sub PopupLeadingIndicatorMenu() Implements ZenveLor.IVTMDIMainUIPopup.PopupLeadingIndicatorMenu
        mnuPopupLeadingIndicator.Show(MousePosition)
    End Sub

    ''' <summary>
    ''' The caller supplies all item states as arguments, so every call fully sets the alerts menu
    ''' before it is shown and no earlier state carries over.
    ''' </summary>
    Private Sub PopupAlertsMenu(ByVal bDeleteEnabled As Boolean, ByVal bDeleteAllVisible As Boolean, ByVal bDeleteAllEnabled As Boolean, ByVal bDeleteAllAcknowledgedVisible As Boolean, ByVal bDeleteAllAcknowledgedEnabled As Boolean, ByVal bDeleteAllUnAcknowledgedVisible As Boolean, ByVal bDeleteAllUnAcknowledgedEnabled As Boolean, ByVal bDeleteAllWatchlistItemsVisible As Boolean, ByVal bDeleteAllWatchlistItemsEnabled As Boolean) Implements ZenveLor.IVTMDIMainUIPopup.PopupAlertsMenu
        ' Edit and Delete share one flag: both are available exactly when a single alert can be
        ' deleted.
        mnuPopupAlertsEdit.Enabled = bDeleteEnabled
        mnuPopupAlertsDelete.Enabled = bDeleteEnabled
        mnuPopupAlertsDeleteAll.Visible = bDeleteAllVisible
        mnuPopupAlertsDeleteAll.Enabled = bDeleteAllEnabled
        ' The "delete all fired" parent is visible if either child is, and enabled if either child
        ' is enabled. For example, acknowledged visible True and unacknowledged visible False
        ' gives a visible parent with only the acknowledged child showing.
        mnupopupAlertsDeleteAllFired.Visible = (bDeleteAllAcknowledgedVisible OrElse bDeleteAllUnAcknowledgedVisible)
        mnupopupAlertsDeleteAllFired.Enabled = (bDeleteAllAcknowledgedEnabled OrElse bDeleteAllUnAcknowledgedEnabled)
        mnuPopupAlertsDeleteAllAcknowledged.Visible = bDeleteAllAcknowledgedVisible
        mnuPopupAlertsDeleteAllAcknowledged.Enabled = bDeleteAllAcknowledgedEnabled
        mnuPopupAlertsDeleteAllUnacknowledged.Visible = bDeleteAllUnAcknowledgedVisible
        mnuPopupAlertsDeleteAllUnacknowledged.Enabled = bDeleteAllUnAcknowledgedEnabled
        mnuPopupAlertsDeleteAllWatchlistItems.Visible = bDeleteAllWatchlistItemsVisible
        mnuPopupAlertsDeleteAllWatchlistItems.Enabled = bDeleteAllWatchlistItemsEnabled
        mnuPopupAlerts.Show(MousePosition)
    End Sub

#End Region
#Region "Properties Exposed To Conversion Layer"

    ''' <summary>
    ''' Unlike the public getters above, these accessors read and write the item directly with no
    ''' exception guard. Being Private interface implementations, they are reached only through the
    ''' interface.
    ''' </summary>
    Private Property mnuPopupLeadingIndicatorEnableAllEnabled() As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupLeadingIndicatorEnableAllEnabled
        Get
            Return mnuPopupLeadingIndicatorEnableAll.Enabled
        End Get
        Set(ByVal Value As Boolean)
            mnuPopupLeadingIndicatorEnableAll.Enabled = Value
        End Set
    End Property

    Private Property mnuPopupLeadingIndicatorSilenceAllEnabled() As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupLeadingIndicatorSilenceAllEnabled
        Get
            Return mnuPopupLeadingIndicatorSilenceAll.Enabled
        End Get
        Set(ByVal Value As Boolean)
            mnuPopupLeadingIndicatorSilenceAll.Enabled = Value
        End Set
    End Property

    Private Property mnuPopupDeleteSectorVisible() As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupDeleteSectorVisible
        Get
            Return mnuPopupDeleteSector.Visible
        End Get
        Set(ByVal Value As Boolean)
            mnuPopupDeleteSector.Visible = Value
        End Set
    End Property

    Private Property mnuPopupRenameSectorVisible() As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupRenameSectorVisible
        Get
            Return mnuPopupRenameSector.Visible
        End Get
        Set(ByVal Value As Boolean)
            mnuPopupRenameSector.Visible = Value
        End Set
    End Property

    Private Property mnuPopupLeadingIndicatorEnableEnabled() As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupLeadingIndicatorEnableEnabled
        Get
            Return mnuPopupLeadingIndicatorEnable.Enabled
        End Get
        Set(ByVal Value As Boolean)
            mnuPopupLeadingIndicatorEnable.Enabled = Value
        End Set
    End Property

    Private Property mnuPopupLeadingIndicatorSilenceEnabled() As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupLeadingIndicatorSilenceEnabled
        Get
            Return mnuPopupLeadingIndicatorSilence.Enabled
        End Get
        Set(ByVal Value As Boolean)
            mnuPopupLeadingIndicatorSilence.Enabled = Value
        End Set
    End Property

    Private Property mnuPopupLeadingIndicatorPropertiesEnabled() As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupLeadingIndicatorPropertiesEnabled
        Get
            Return mnuPopupLeadingIndicatorProperties.Enabled
        End Get
        Set(ByVal Value As Boolean)
            mnuPopupLeadingIndicatorProperties.Enabled = Value
        End Set
    End Property

    Private Property mnuPopupLeadingIndicatorRemoveClockEnabled() As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupLeadingIndicatorRemoveClockEnabled
        Get
            Return mnuPopupLeadingIndicatorRemoveClock.Enabled
        End Get
        Set(ByVal Value As Boolean)
            mnuPopupLeadingIndicatorRemoveClock.Enabled = Value
        End Set
    End Property

    Private Property mnuPopupLeadingIndicatorEnableChecked() As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupLeadingIndicatorEnableChecked
        Get
            Return mnuPopupLeadingIndicatorEnable.Checked
        End Get
        Set(ByVal Value As Boolean)
            mnuPopupLeadingIndicatorEnable.Checked = Value
        End Set
    End Property

    ''' <summary>
    ''' The enable- and disable-geometry-server items have separate visibility properties. Keeping
    ''' exactly one of them shown is up to the caller; nothing here ties the two together.
    ''' </summary>
    Private Property mnuPopupLeadingIndicatorEnableGeometryServerVisible() As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupLeadingIndicatorEnableGeometryServerVisible
        Get
            Return mnuPopupLeadingIndicatorEnableGeometryServer.Visible
        End Get
        Set(ByVal Value As Boolean)
            mnuPopupLeadingIndicatorEnableGeometryServer.Visible = Value
        End Set
    End Property

    Private Property mnuPopupLeadingIndicatorDisableGeometryServerVisible() As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupLeadingIndicatorDisableGeometryServerVisible
        Get
            Return mnuPopupLeadingIndicatorDisableGeometryServer.Visible
        End Get
        Set(ByVal Value As Boolean)
            mnuPopupLeadingIndicatorDisableGeometryServer.Visible = Value
        End Set
    End Property

    ''' <summary>
    ''' The chart-book rename, delete and copy-layout items are enabled or disabled one at a time.
    ''' The chart-book popup method does not change them before showing.
    ''' </summary>
    Private Property mnuPopupChartBookRenameEnabled() As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupChartBookRenameEnabled
        Get
            Return mnuPopupChartBookRename.Enabled
        End Get
        Set(ByVal Value As Boolean)
            mnuPopupChartBookRename.Enabled = Value
        End Set
    End Property

    Private Property mnuPopupChartBookDeleteEnabled() As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupChartBookDeleteEnabled
        Get
            Return mnuPopupChartBookDelete.Enabled
        End Get
        Set(ByVal Value As Boolean)
            mnuPopupChartBookDelete.Enabled = Value
        End Set
    End Property

    Private Property mnuPopupChartBookCopyLayoutEnabled() As Boolean Implements ZenveLor.IVTMDIMainUIPopup.mnuPopupChartBookCopyLayoutEnabled
        Get
            Return mnuPopupChartBookCopyLayout.Enabled
        End Get
        Set(ByVal Value As Boolean)
            mnuPopupChartBookCopyLayout.Enabled = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Decides whether the clipboard text looks like a list of symbols. Every line must be at most
    ''' 12 characters with no space or tab; lines beginning with "MarketScans" are skipped without
    ''' checks.
    ''' </summary>
    Private Function IsSymbolsClipboardContent() As Boolean
        Dim asContents() As String

        ' Trim drops surrounding whitespace, so a clipboard that is empty or holds only whitespace
        ' returns False straight away.
        Dim sClip As String = Clipboard.GetText.Trim
        If sClip = "" Then Return (False)

        ' Splitting on CR and LF as separate characters leaves an empty entry between them in a
        ' CRLF pair. Empty entries pass every check. For example, "AAPL" CRLF "MSFT" gives "AAPL",
        ' "" and "MSFT", and returns True.
        asContents = sClip.Split(ControlChars.CrLf.ToCharArray)
        For i As Integer = 0 To asContents.Length - 1
            ' Lines starting with "MarketScans" are exempt from the length and whitespace limits,
            ' so they never make the result False.
            If asContents(i).StartsWith("MarketScans") Then Continue For
            ' The length limit is checked first: a 13-character line fails here even if it has no
            ' spaces, and "BRK B" fails on the next check because of its space.
            If asContents(i).Length > 12 Then Return (False)
            If asContents(i).Contains(" ") OrElse asContents(i).Contains(ControlChars.Tab) Then Return (False)
        Next

        Return (True)
    End Function

    ''' <summary>
    ''' Overrides the base form's translation hook. The only item relabelled here is the
    ''' option-chain entry, shown as "Add Options..." after passing through TL.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        mnuPopupViewOptionChain.Text = TL("Add Options...")
    End Sub

End Class
