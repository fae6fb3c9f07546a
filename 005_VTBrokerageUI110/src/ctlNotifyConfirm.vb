' Keeps order notifications and order confirmations in two in-memory DataTables and shows each
' table through two DataViews, one for open rows and one for historical rows, each bound to its
' own grid on a tab page. User actions on the grids (double-click, editing a notification cell,
' confirm, delete) are turned into events for the host, while the host pushes data in through the
' Add and Remove methods. Initialize must run first to build the tables, views, sort helpers and
' grid wrappers. Terminate saves layout and sorts to the ini store and releases them. The default
' account and the Open column decide which view shows a row.
Option Compare Text

''' <summary>
''' User requests never change the tables directly: confirm and delete actions only raise events,
''' and rows disappear only when the host calls one of the Remove methods. Option Compare Text above
''' makes every StrComp call in this class case-insensitive, so a DataField of "date" would also
''' match "Date" in the FormatText handlers.
''' </summary>
Friend Class ctlNotifyConfirm
	'local variable(s) to hold property value(s)

	Friend Event OnGridDoubleClick(sender As Object, e As GridClickEventArgs)
	Friend Event OnGridColUpdate(ByVal sender As Object, ByVal e As GridColUpdateEventArgs)
	Friend Event OnConfirmOrder(sOrderNumber As String)
	Friend Event OnDeleteOrderConfirmation(sOrderNum As String)
	''' <summary>
	''' Raised once per selected historical notification row by cmdDeleteRecord_Click. It carries
	''' only account, symbol, country, exchange, symbol type and date, not periodicity, compression
	''' or stop levels.
	''' </summary>
	Friend Event OnDeleteOrderNotification(sAccountName As String, sSymbol As String, sCountry As String, sExchange As String, nSymbolType As ZenveLor.enuSymbolType, dDate As DateTime)
	''' <summary>
	''' Raised by the open notifications grid's AfterColUpdate with a freshly built
	''' SyvaNo.COrderNotification. Only the identifying fields of the row are copied into it, not
	''' the stop levels or the Acknowledged value.
	''' </summary>
	Friend Event OnNotificationAcknowledged(ByVal oNotification As ZenveLor.IOrderNotification)

	''' <summary>
	''' Section and item names in the ini store under which Terminate saves and Initialize reloads
	''' each view's Sort string. Renaming any of them makes previously saved sorts fall back to the
	''' defaults given in Initialize.
	''' </summary>
	Private Const INI_SECTION_SETTINGS As String = "Notification Confirmation Control Settings"
	Private Const INI_ITEM_OPEN_NOTIFICATIONS_SORT As String = "Open Notifications Sort"
	Private Const INI_ITEM_HIST_NOTIFICATIONS_SORT As String = "Historical Notifications Sort"
	Private Const INI_ITEM_OPEN_CONFIRMATIONS_SORT As String = "Open Confirmations Sort"
	Private Const INI_ITEM_HIST_CONFIRMATIONS_SORT As String = "Historical Confirmations Sort"

	''' <summary>
	''' Wrappers are created in InitGrids only after LoadGrid has run. The open grids get simple
	''' multi-select and the historical grids get extended multi-select. The HeadClick handlers call
	''' SelectRow(-1) on them before re-sorting.
	''' </summary>
	Private WithEvents moGridOpenNotifications As VelnoMex.CGrid
	Private WithEvents moGridHistNotifications As VelnoMex.CGrid
	Private WithEvents moGridOpenConfirmations As VelnoMex.CGrid
	Private WithEvents moGridHistConfirmations As VelnoMex.CGrid

	''' <summary>
	''' One sort helper per view, created in Initialize and disposed in Terminate. In a HeadClick
	''' handler, GetSort turns the clicked display column into a DataView Sort string, which is then
	''' passed back to SetSort together with all display columns.
	''' </summary>
	Private moOpenNotificationsCustomSort As SyvaNo.CCustomSort
	Private moHistNotificationsCustomSort As SyvaNo.CCustomSort
	Private moOpenConfirmationsCustomSort As SyvaNo.CCustomSort
	Private moHistConfirmationsCustomSort As SyvaNo.CCustomSort
	''' <summary>
	''' The two backing tables. The account column is "AccountName" in notifications but "Account
	''' Name" in confirmations, so every filter string has to use the name that belongs to its
	''' table.
	''' </summary>
	Private mdtNotifications As System.Data.DataTable
	Private mdtConfirmations As System.Data.DataTable
	''' <summary>
	''' Each pair of views shares one table, and their RowFilters split rows by the Open column and
	''' the default account. The grids index these views directly with bookmarks and selected-row
	''' numbers, so a grid row number is only meaningful against the view that grid is bound to.
	''' </summary>
	Private mdvOpenNotifications As System.Data.DataView
	Private mdvHistNotifications As System.Data.DataView
	Private mdvOpenConfirmations As System.Data.DataView
	Private mdvHistConfirmations As System.Data.DataView

	'**************************************************************************************
	'Wrappers to the inherited functions in System.Windows.Form
	'**************************************************************************************

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call

	End Sub

	''' <summary>
	''' Every visible caption and tooltip is passed through ZenveLor.modLocalize.TL with its English
	''' text as the lookup key. The ampersand in "&amp;Confirm" makes C the button's access key.
	''' </summary>
	Protected Overrides Sub TranslateForm()

		tpOpenNotifications.Text = ZenveLor.modLocalize.TL("Open Notifications")
		tpHistNotifications.Text = ZenveLor.modLocalize.TL("Historical Notifications")
		tpOpenConfirmations.Text = ZenveLor.modLocalize.TL("Open Confirmations")
		tpHistConfirmations.Text = ZenveLor.modLocalize.TL("Historical Confirmations")
		cmdConfirm.Text = ZenveLor.modLocalize.TL("&Confirm")
		ttMain.SetToolTip(tdbOpenConfirmations, ZenveLor.modLocalize.TL("Open Order Confirmations"))
		ttMain.SetToolTip(tdbHistConfirmations, ZenveLor.modLocalize.TL("Historical Order Confirmations"))

	End Sub

	'**************************************************************************************
	'End of Wrappers
	'**************************************************************************************

	Private Sub tdbOpenNotifications_AfterColUpdate(sender As Object, e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbOpenNotifications.AfterColUpdate

		' Runs after a cell in the open notifications grid is edited. That grid is the only one
		' with AllowUpdate set, and InitGrids leaves Acknowledged as the only unlocked column
		' among those it names, so the expected edit is to Acknowledged. The handler never reads
		' the edited value; it rebuilds the row's identifying fields and hands them to the host.
		Dim sErrorStack As String = String.Empty

		Try

			' Bookmark is negative when there is no current row. Otherwise it is used as a row
			' index into mdvOpenNotifications, which matches the grid because the grid is bound to
			' that view.
			If tdbOpenNotifications.Bookmark >= 0 Then
				Dim bm As Integer = tdbOpenNotifications.Bookmark
				' Example: a row with Symbol "ABC" and Compression 5 yields a notification with
				' Symbol "ABC" and Compression 5. Its LossStopLevel, ProfitStopLevel and
				' Acknowledged keep whatever values the new object starts with.
				Dim oNotification As ZenveLor.IOrderNotification = New SyvaNo.COrderNotification

				oNotification.AccountName = CStr(mdvOpenNotifications(bm)("AccountName"))
				oNotification.Symbol = CStr(mdvOpenNotifications(bm)("Symbol"))
				oNotification.Country = CStr(mdvOpenNotifications(bm)("Country"))
				oNotification.Exchange = CStr(mdvOpenNotifications(bm)("Exchange"))
				oNotification.SymbolType = CType(mdvOpenNotifications(bm)("SymbolType"), ZenveLor.enuSymbolType)
				oNotification.Periodicity = CType(mdvOpenNotifications(bm)("Periodicity"), ZenveLor.enuPeriodicity)
				oNotification.Compression = CShort(mdvOpenNotifications(bm)("Compression"))
				oNotification.Date = CDate(mdvOpenNotifications(bm)("Date"))

				RaiseEvent OnNotificationAcknowledged(oNotification)

			End If


		Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorStack)
			' The When filter runs before the stack unwinds and is given sErrorStack, whose
			' contents are appended to the logged stack trace. Only exceptions the filter accepts
			' are caught and logged here; any others keep propagating to the caller. Every event
			' handler in this class uses the same pattern.
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStack, True)
		End Try

	End Sub

	''' <summary>
	''' Reports the first selected row of the open notifications view, which is not necessarily the
	''' row under the pointer. The last constructor argument repeats the selection test, so inside
	''' this branch it is always True. With nothing selected, no event is raised at all.
	''' </summary>
	Private Sub tdbOpenNotifications_DoubleClick(sender As Object, e As EventArgs) Handles tdbOpenNotifications.DoubleClick

		Dim sSymbol As String
		Dim sCountry As String
		Dim sExchange As String
		Dim nSymbolType As ZenveLor.enuSymbolType
		Dim nPeriodicity As ZenveLor.enuPeriodicity
		Dim nCompression As Short
		Dim sErrorStack As String = String.Empty

		Try

			If tdbOpenNotifications.SelectedRows.Count > 0 Then

				' SelectedRows stores row indices of the bound view, so nRow addresses
				' mdvOpenNotifications directly.
				Dim nRow As Integer = tdbOpenNotifications.SelectedRows(0)

				sSymbol = CStr(mdvOpenNotifications(nRow)("Symbol"))
				sCountry = CStr(mdvOpenNotifications(nRow)("Country"))
				sExchange = CStr(mdvOpenNotifications(nRow)("Exchange"))
				nSymbolType = CType(mdvOpenNotifications(nRow)("SymbolType"), ZenveLor.enuSymbolType)
				nPeriodicity = CType(mdvOpenNotifications(nRow)("Periodicity"), ZenveLor.enuPeriodicity)
				nCompression = CShort(mdvOpenNotifications(nRow)("Compression"))

				RaiseEvent OnGridDoubleClick(Me, New GridClickEventArgs(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, (tdbOpenNotifications.SelectedRows.Count > 0)))

			End If

		Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorStack)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStack, True)
		End Try

	End Sub

	''' <summary>
	''' Same as the open notifications double-click but reads from mdvHistNotifications. This grid
	''' allows extended multi-select, so when several rows are selected only the first one is
	''' reported.
	''' </summary>
	Private Sub tdbHistNotifications_DoubleClick(sender As Object, e As EventArgs) Handles tdbHistNotifications.DoubleClick

		Dim sSymbol As String
		Dim sCountry As String
		Dim sExchange As String
		Dim nSymbolType As ZenveLor.enuSymbolType
		Dim nPeriodicity As ZenveLor.enuPeriodicity
		Dim nCompression As Short
		Dim sErrorStack As String = String.Empty

		Try

			If tdbHistNotifications.SelectedRows.Count > 0 Then

				Dim nRow As Integer = tdbHistNotifications.SelectedRows(0)

				sSymbol = CStr(mdvHistNotifications(nRow)("Symbol"))
				sCountry = CStr(mdvHistNotifications(nRow)("Country"))
				sExchange = CStr(mdvHistNotifications(nRow)("Exchange"))
				nSymbolType = CType(mdvHistNotifications(nRow)("SymbolType"), ZenveLor.enuSymbolType)
				nPeriodicity = CType(mdvHistNotifications(nRow)("Periodicity"), ZenveLor.enuPeriodicity)
				nCompression = CShort(mdvHistNotifications(nRow)("Compression"))

				RaiseEvent OnGridDoubleClick(Me, New GridClickEventArgs(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, (tdbHistNotifications.SelectedRows.Count > 0)))

			End If

		Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorStack)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStack, True)
		End Try

	End Sub

	''' <summary>
	''' Confirmation rows have the same symbol, country, exchange, symbol type, periodicity and
	''' compression columns as notification rows, so the same GridClickEventArgs and event serve
	''' both kinds of grid.
	''' </summary>
	Private Sub tdbOpenConfirmations_DoubleClick(sender As Object, e As EventArgs) Handles tdbOpenConfirmations.DoubleClick

		Dim sSymbol As String
		Dim sCountry As String
		Dim sExchange As String
		Dim nSymbolType As ZenveLor.enuSymbolType
		Dim nPeriodicity As ZenveLor.enuPeriodicity
		Dim nCompression As Short
		Dim sErrorStack As String = String.Empty

		Try

			If tdbOpenConfirmations.SelectedRows.Count > 0 Then

				Dim nRow As Integer = tdbOpenConfirmations.SelectedRows(0)

				sSymbol = CStr(mdvOpenConfirmations(nRow)("Symbol"))
				sCountry = CStr(mdvOpenConfirmations(nRow)("Country"))
				sExchange = CStr(mdvOpenConfirmations(nRow)("Exchange"))
				nSymbolType = CType(mdvOpenConfirmations(nRow)("SymbolType"), ZenveLor.enuSymbolType)
				nPeriodicity = CType(mdvOpenConfirmations(nRow)("Periodicity"), ZenveLor.enuPeriodicity)
				nCompression = CShort(mdvOpenConfirmations(nRow)("Compression"))

				RaiseEvent OnGridDoubleClick(Me, New GridClickEventArgs(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, (tdbOpenConfirmations.SelectedRows.Count > 0)))

			End If

		Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorStack)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStack, True)
		End Try

	End Sub

	''' <summary>
	''' Historical confirmations counterpart; only the first of possibly several selected rows is
	''' reported.
	''' </summary>
	Private Sub tdbHistConfirmations_DoubleClick(sender As Object, e As EventArgs) Handles tdbHistConfirmations.DoubleClick

		Dim sSymbol As String
		Dim sCountry As String
		Dim sExchange As String
		Dim nSymbolType As ZenveLor.enuSymbolType
		Dim nPeriodicity As ZenveLor.enuPeriodicity
		Dim nCompression As Short
		Dim sErrorStack As String = String.Empty

		Try

			If tdbHistConfirmations.SelectedRows.Count > 0 Then

				Dim nRow As Integer = tdbHistConfirmations.SelectedRows(0)

				sSymbol = CStr(mdvHistConfirmations(nRow)("Symbol"))
				sCountry = CStr(mdvHistConfirmations(nRow)("Country"))
				sExchange = CStr(mdvHistConfirmations(nRow)("Exchange"))
				nSymbolType = CType(mdvHistConfirmations(nRow)("SymbolType"), ZenveLor.enuSymbolType)
				nPeriodicity = CType(mdvHistConfirmations(nRow)("Periodicity"), ZenveLor.enuPeriodicity)
				nCompression = CShort(mdvHistConfirmations(nRow)("Compression"))

				RaiseEvent OnGridDoubleClick(Me, New GridClickEventArgs(sSymbol, sCountry, sExchange, nSymbolType, nPeriodicity, nCompression, (tdbHistConfirmations.SelectedRows.Count > 0)))

			End If

		Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorStack)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStack, True)
		End Try

	End Sub

	''' <summary>
	''' Rewrites the displayed text of stop-level and date cells. Cells of any other column keep the
	''' grid's own text.
	''' </summary>
	Private Sub tdbOpenNotifications_FormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbOpenNotifications.FormatText

		Dim dtDate As DateTime
		Dim sColName As String
		Dim sErrorStack As String = String.Empty

		Try

			sColName = e.Column.DataField

			' Row values are read from mdvOpenNotifications by e.Row, so an index outside the view
			' ends the handler and leaves the grid's own text.
			If e.Row < 0 Or e.Row >= mdvOpenNotifications.Count Then Exit Sub

			' A stop level of zero or less is shown as "N/A". Any other value is shown with four
			' decimals, so 12.5 becomes 12.5000.
			If StrComp(e.Column.DataField, "LossStopLevel") = 0 Or StrComp(e.Column.DataField, "ProfitStopLevel") = 0 Then

				If CDbl(e.Value) <= 0.0 Then
					e.Value = "N/A"
				Else
					e.Value = FormatNumber(e.Value, 4)
				End If

			ElseIf StrComp(e.Column.DataField, "Date") = 0 Then

				' The date is read from the underlying row rather than from e.Value. Only a value
				' at exactly 00:00:00 is rewritten, to CStr of its date part, which drops the
				' time; any other time of day keeps the grid's default text. Fractions of a second
				' are not tested, so 00:00:00.5 is also shown as a bare date.
				dtDate = CDate(mdvOpenNotifications(e.Row)(sColName))

				Select Case Hour(dtDate)

					Case 0
						If Minute(dtDate) = 0 And Second(dtDate) = 0 Then
							e.Value = CStr(dtDate.Date)
						End If

				End Select

			End If

		Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorStack)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStack, True)
		End Try

	End Sub

	''' <summary>
	''' Same formatting as the open notifications handler, applied to mdvHistNotifications rows.
	''' </summary>
	Private Sub tdbHistNotifications_FormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbHistNotifications.FormatText

		Dim dtDate As DateTime
		Dim sColName As String
		Dim sErrorStack As String = String.Empty

		Try

			sColName = e.Column.DataField

			If e.Row < 0 Or e.Row >= mdvHistNotifications.Count Then Exit Sub

			If StrComp(e.Column.DataField, "LossStopLevel") = 0 Or StrComp(e.Column.DataField, "ProfitStopLevel") = 0 Then

				If CDbl(e.Value) <= 0.0 Then
					e.Value = "N/A"
				Else
					e.Value = FormatNumber(e.Value, 4)
				End If

			ElseIf StrComp(e.Column.DataField, "Date") = 0 Then

				dtDate = CDate(mdvHistNotifications(e.Row)(sColName))

				Select Case Hour(dtDate)

					Case 0
						If Minute(dtDate) = 0 And Second(dtDate) = 0 Then
							e.Value = CStr(dtDate.Date)
						End If

				End Select

			End If

		Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorStack)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStack, True)
		End Try


	End Sub

	''' <summary>
	''' Order Action and Order Type are stored as enum values and shown as text from
	''' VelnoMex.COrderUtils. DirectCast needs the boxed cell value to be exactly that enum type,
	''' which holds because InitData gave those columns that type. Dates follow the same midnight
	''' rule as in the notification grids.
	''' </summary>
	Private Sub tdbOpenConfirmations_FormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbOpenConfirmations.FormatText

		Dim dtDate As DateTime
		Dim sColName As String
		Dim sErrorStack As String = String.Empty

		Try

			sColName = e.Column.DataField

			If e.Row < 0 Or e.Row >= mdvOpenConfirmations.Count Then Exit Sub

			If StrComp(e.Column.DataField, "Order Action") = 0 Then

				e.Value = VelnoMex.COrderUtils.OrderActionToString(DirectCast(mdvOpenConfirmations(e.Row)("Order Action"), ZenveLor.IOrder.enuOrderAction))

			ElseIf StrComp(e.Column.DataField, "Order Type") = 0 Then

				e.Value = VelnoMex.COrderUtils.OrderTypeToString(DirectCast(mdvOpenConfirmations(e.Row)("Order Type"), ZenveLor.IOrder.enuOrderType))

			ElseIf StrComp(e.Column.DataField, "Date") = 0 Then

				dtDate = CDate(mdvOpenConfirmations(e.Row)(sColName))

				Select Case Hour(dtDate)

					Case 0
						If Minute(dtDate) = 0 And Second(dtDate) = 0 Then
							e.Value = CStr(dtDate.Date)
						End If

				End Select

			End If

		Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorStack)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStack, True)
		End Try

	End Sub

	''' <summary>
	''' Historical confirmations counterpart of the handler above, reading from
	''' mdvHistConfirmations.
	''' </summary>
	Private Sub tdbHistConfirmations_FormatText(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.FormatTextEventArgs) Handles tdbHistConfirmations.FormatText

		Dim dtDate As DateTime
		Dim sColName As String
		Dim sErrorStack As String = String.Empty

		Try

			sColName = e.Column.DataField

			If e.Row < 0 Or e.Row >= mdvHistConfirmations.Count Then Exit Sub

			If StrComp(e.Column.DataField, "Order Action") = 0 Then

				e.Value = VelnoMex.COrderUtils.OrderActionToString(DirectCast(mdvHistConfirmations(e.Row)("Order Action"), ZenveLor.IOrder.enuOrderAction))

			ElseIf StrComp(e.Column.DataField, "Order Type") = 0 Then

				e.Value = VelnoMex.COrderUtils.OrderTypeToString(DirectCast(mdvHistConfirmations(e.Row)("Order Type"), ZenveLor.IOrder.enuOrderType))

			ElseIf StrComp(e.Column.DataField, "Date") = 0 Then

				dtDate = CDate(mdvHistConfirmations(e.Row)(sColName))

				Select Case Hour(dtDate)

					Case 0
						If Minute(dtDate) = 0 And Second(dtDate) = 0 Then
							e.Value = CStr(dtDate.Date)
						End If

				End Select

			End If

		Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorStack)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStack, True)
		End Try


	End Sub

	''' <summary>
	''' Both confirmation grids share the mnuConfirmations menu, and each shows a different item
	''' from it. Here Delete is hidden and Confirm appears only when a row is selected. Both items
	''' end in cmdConfirm_Click, which chooses its action by the selected tab, not by the menu item
	''' clicked. An empty view gets no menu at all.
	''' </summary>
	Private Sub tdbOpenConfirmations_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles tdbOpenConfirmations.MouseUp

		Dim sErrorStack As String = String.Empty

		Try

			If mdvOpenConfirmations.Count = 0 Then Exit Sub

			If e.Button = System.Windows.Forms.MouseButtons.Right Then
				mnuConfirmationDelete.Visible = False
				mnuConfirmationConfirm.Visible = (tdbOpenConfirmations.SelectedRows.Count > 0)
				mnuConfirmations.Show(tdbOpenConfirmations, New Point(e.X, e.Y))
			End If

		Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorStack)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStack, True)
		End Try

	End Sub

	''' <summary>
	''' Mirror of the open confirmations menu: only Delete can show, and only when at least one row
	''' is selected.
	''' </summary>
	Private Sub tdbHistConfirmations_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles tdbHistConfirmations.MouseUp

		Dim sErrorStack As String = String.Empty

		Try

			If mdvHistConfirmations.Count = 0 Then Exit Sub

			If e.Button = System.Windows.Forms.MouseButtons.Right Then
				mnuConfirmationDelete.Visible = (tdbHistConfirmations.SelectedRows.Count > 0)
				mnuConfirmationConfirm.Visible = False
				mnuConfirmations.Show(tdbHistConfirmations, New Point(e.X, e.Y))
			End If

		Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorStack)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStack, True)
		End Try

	End Sub

	''' <summary>
	''' The historical notifications grid is the only one that opens mnuNotifications in this class.
	''' Acknowledge is always hidden here, and Delete leads to cmdDeleteRecord_Click.
	''' </summary>
	Private Sub tdbHistNotifications_MouseUp(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles tdbHistNotifications.MouseUp

		Dim sErrorStack As String = String.Empty

		Try

			If mdvHistNotifications.Count = 0 Then Exit Sub

			If e.Button = System.Windows.Forms.MouseButtons.Right Then
				mnuNotificationDelete.Visible = (tdbHistNotifications.SelectedRows.Count > 0)
				mnuNotificationAcknowledge.Visible = False
				mnuNotifications.Show(tdbHistNotifications, New Point(e.X, e.Y))
			End If

		Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorStack)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStack, True)
		End Try

	End Sub

	''' <summary>
	''' Selection is cleared before re-sorting because SelectedRows holds view indices, and after a
	''' new sort the same indices would point at other rows. GetSort receives the clicked display
	''' column and returns the new Sort string. That string is assigned to the view and then handed
	''' to SetSort with all display columns, so the helper sees the sort actually applied.
	''' </summary>
	Private Sub tdbOpenNotifications_HeadClick(sender As Object, e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbOpenNotifications.HeadClick

		Dim sErrorStack As String = String.Empty

		Try

			moGridOpenNotifications.SelectRow(-1)

			mdvOpenNotifications.Sort = moOpenNotificationsCustomSort.GetSort(tdbOpenNotifications.Splits(0).DisplayColumns(e.ColIndex))
			moOpenNotificationsCustomSort.SetSort(tdbOpenNotifications.Splits(0).DisplayColumns, mdvOpenNotifications.Sort)

		Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorStack)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStack, True)
		End Try

	End Sub

	''' <summary>
	''' Same clear-then-sort sequence for the historical notifications grid and its own sort helper.
	''' </summary>
	Private Sub tdbHistNotifications_HeadClick(sender As Object, e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbHistNotifications.HeadClick

		Dim sErrorStack As String = String.Empty

		Try

			moGridHistNotifications.SelectRow(-1)

			mdvHistNotifications.Sort = moHistNotificationsCustomSort.GetSort(tdbHistNotifications.Splits(0).DisplayColumns(e.ColIndex))
			moHistNotificationsCustomSort.SetSort(tdbHistNotifications.Splits(0).DisplayColumns, mdvHistNotifications.Sort)

		Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorStack)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStack, True)
		End Try


	End Sub

	''' <summary>
	''' Same clear-then-sort sequence for the open confirmations grid and its own sort helper.
	''' </summary>
	Private Sub tdbOpenConfirmations_HeadClick(sender As Object, e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbOpenConfirmations.HeadClick

		Dim sErrorStack As String = String.Empty

		Try

			moGridOpenConfirmations.SelectRow(-1)

			mdvOpenConfirmations.Sort = moOpenConfirmationsCustomSort.GetSort(tdbOpenConfirmations.Splits(0).DisplayColumns(e.ColIndex))
			moOpenConfirmationsCustomSort.SetSort(tdbOpenConfirmations.Splits(0).DisplayColumns, mdvOpenConfirmations.Sort)

		Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorStack)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStack, True)
		End Try


	End Sub

	''' <summary>
	''' Same clear-then-sort sequence for the historical confirmations grid and its own sort helper.
	''' </summary>
	Private Sub tdbHistConfirmations_HeadClick(sender As Object, e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbHistConfirmations.HeadClick

		Dim sErrorStack As String = String.Empty

		Try

			moGridHistConfirmations.SelectRow(-1)

			mdvHistConfirmations.Sort = moHistConfirmationsCustomSort.GetSort(tdbHistConfirmations.Splits(0).DisplayColumns(e.ColIndex))
			moHistConfirmationsCustomSort.SetSort(tdbHistConfirmations.Splits(0).DisplayColumns, mdvHistConfirmations.Sort)

		Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorStack)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStack, True)
		End Try


	End Sub

	''' <summary>
	''' Handles the Confirm button and both confirmation menu items. The branch depends only on
	''' which tab page is selected. On the open confirmations tab, the first selected order is
	''' confirmed. On any other tab, the code asks the user and then takes the
	''' historical-confirmation delete path.
	''' </summary>
	Private Sub cmdConfirm_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdConfirm.Click, mnuConfirmationConfirm.Click, mnuConfirmationDelete.Click
		'submit the confirmation order

		Dim nResponse As Microsoft.VisualBasic.MsgBoxResult
		Dim nBookMark As Integer
		Dim sOrderNum() As String
		Dim nCount As Integer
		Dim sErrorStack As String = String.Empty

		Try

			If tabNotifications.SelectedTab Is tpOpenConfirmations Then

				If tdbOpenConfirmations.SelectedRows.Count > 0 Then
					nBookMark = tdbOpenConfirmations.SelectedRows(0)
					' Only the first selected row's order number is raised, even though the open
					' grid allows several selected rows. The cell value is converted to String
					' implicitly.
					Dim sOrderNumber As String = mdvOpenConfirmations(nBookMark)("Order Number")

					RaiseEvent OnConfirmOrder(sOrderNumber)

				Else
					MsgBox(ZenveLor.modLocalize.TL("Select an order confirmation to submit."), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Submit Order Confirmation"))
				End If


			Else 'hist confirmations delete has been clicked
				If tdbHistConfirmations.SelectedRows.Count > 0 Then
					nResponse = MsgBox(ZenveLor.modLocalize.TL("Are you sure you want to delete the selected order confirmation?"), _
					                   MsgBoxStyle.YesNo, _
					                   ZenveLor.modLocalize.TL("Confirm Removal of Order Confirmation Record"))

					' Order numbers are gathered in one loop and events are raised in a second, so
					' a handler that removes rows from the table cannot shift selected indices
					' still waiting to be read. With rows 2 and 5 selected, both order numbers are
					' captured before the first OnDeleteOrderConfirmation is raised.
					If nResponse = MsgBoxResult.Yes Then
						ReDim sOrderNum(tdbHistConfirmations.SelectedRows.Count - 1)

						For nCount = 0 To tdbHistConfirmations.SelectedRows.Count - 1
							nBookMark = tdbHistConfirmations.SelectedRows(nCount)
							sOrderNum(nCount) = mdvHistConfirmations(nBookMark)("Order Number")
						Next

						For nCount = 0 To sOrderNum.Length - 1
							RaiseEvent OnDeleteOrderConfirmation(sOrderNum(nCount))
						Next
					End If
				Else
					MsgBox(ZenveLor.modLocalize.TL("Select an order confirmation to delete."), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Delete Order Confirmation"))
				End If
			End If

		Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorStack)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStack, True)
		End Try

	End Sub

	''' <summary>
	''' Works on the historical notifications grid whatever tab is shown. For each selected row the
	''' identifying fields are copied into parallel arrays, one per event argument, before any event
	''' is raised, for the same reason as in the confirmation delete.
	''' </summary>
	Private Sub cmdDeleteRecord_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuNotificationDelete.Click
		'delete the selected notification from the All Notification grid
		Dim nBookMark As Integer
		Dim nResponse As Microsoft.VisualBasic.MsgBoxResult
		Dim sOrderDate() As DateTime
		Dim nSymbolType() As ZenveLor.enuSymbolType
		Dim sAccount() As String
		Dim sSymbol() As String
		Dim sCountry() As String
		Dim sExchange() As String
		Dim nCount As Integer
		Dim sErrorStack As String = String.Empty

		Try

			If tdbHistNotifications.SelectedRows.Count > 0 Then
				nResponse = MsgBox(ZenveLor.modLocalize.TL("Are you sure you want to delete the selected notifications?"), _
				                   MsgBoxStyle.YesNo, _
				                   ZenveLor.modLocalize.TL("Confirm Removal of Notification Record"))

				If nResponse = MsgBoxResult.Yes Then
					' ReDim takes an upper bound, so each array gets SelectedRows.Count elements;
					' three selected rows give bounds 0 to 2.
					ReDim sAccount(tdbHistNotifications.SelectedRows.Count - 1)
					ReDim sSymbol(tdbHistNotifications.SelectedRows.Count - 1)
					ReDim sCountry(tdbHistNotifications.SelectedRows.Count - 1)
					ReDim sExchange(tdbHistNotifications.SelectedRows.Count - 1)
					ReDim nSymbolType(tdbHistNotifications.SelectedRows.Count - 1)
					ReDim sOrderDate(tdbHistNotifications.SelectedRows.Count - 1)

					For nCount = 0 To tdbHistNotifications.SelectedRows.Count - 1

						nBookMark = tdbHistNotifications.SelectedRows(nCount)

						sAccount(nCount) = CStr(mdvHistNotifications(nBookMark)("AccountName"))
						sSymbol(nCount) = CStr(mdvHistNotifications(nBookMark)("Symbol"))
						sCountry(nCount) = CStr(mdvHistNotifications(nBookMark)("Country"))
						sExchange(nCount) = CStr(mdvHistNotifications(nBookMark)("Exchange"))
						nSymbolType(nCount) = CType(mdvHistNotifications(nBookMark)("SymbolType"), ZenveLor.enuSymbolType)
						sOrderDate(nCount) = CDate(mdvHistNotifications(nBookMark)("Date"))

					Next

					For nCount = 0 To tdbHistNotifications.SelectedRows.Count - 1
						RaiseEvent OnDeleteOrderNotification(sAccount(nCount), sSymbol(nCount), sCountry(nCount), sExchange(nCount), nSymbolType(nCount), sOrderDate(nCount))
					Next

					' Clearing the selection afterwards stops old row indices from standing for
					' whatever rows remain once handlers have acted.
					moGridHistNotifications.SelectRow(-1)

				End If
			Else
				MsgBox(ZenveLor.modLocalize.TL("Select an order to delete."), MsgBoxStyle.Information, ZenveLor.modLocalize.TL("Delete Order"))
			End If

		Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrorStack)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrorStack, True)
		End Try

	End Sub

	''' <summary>
	''' Must be called before any other member that touches the tables or views. InitData must run
	''' before the sorts are read because it creates the views. The sorts must be read before
	''' InitGrids, because InitGrids disposes oIni. When nothing was saved, notifications default to
	''' "[Date] Desc" and confirmations to an empty sort, which leaves table order.
	''' </summary>
	Friend Sub Initialize(ByVal oDefaultAccount As ZenveLor.IAccount)

		Dim oIni As VelnoMex.CIni = New VelnoMex.CIni(VelnoMex.CDBUtils.BrokerageDBPath, VelnoMex.CDBUtils.INITableName)

		InitData(oIni, oDefaultAccount)

		moOpenNotificationsCustomSort = New SyvaNo.CCustomSort
		moHistNotificationsCustomSort = New SyvaNo.CCustomSort
		moOpenConfirmationsCustomSort = New SyvaNo.CCustomSort
		moHistConfirmationsCustomSort = New SyvaNo.CCustomSort

		mdvOpenNotifications.Sort = oIni.LoadData(INI_SECTION_SETTINGS, INI_ITEM_OPEN_NOTIFICATIONS_SORT, "[Date] Desc")
		mdvHistNotifications.Sort = oIni.LoadData(INI_SECTION_SETTINGS, INI_ITEM_HIST_NOTIFICATIONS_SORT, "[Date] Desc")
		mdvOpenConfirmations.Sort = oIni.LoadData(INI_SECTION_SETTINGS, INI_ITEM_OPEN_CONFIRMATIONS_SORT, "")
		mdvHistConfirmations.Sort = oIni.LoadData(INI_SECTION_SETTINGS, INI_ITEM_HIST_CONFIRMATIONS_SORT, "")

		InitGrids(oIni)

		oIni.Dispose()

	End Sub

	''' <summary>
	''' Builds both tables, their primary keys and the four views. The key arrays are declared with
	''' upper bounds 8 and 11, so they hold 9 and 12 columns. The notification key leaves out the
	''' stop levels and Acknowledged, so two notifications differing only in those share a key;
	''' AddNotification removes the old row first.
	''' </summary>
	Private Sub InitData(ByVal oIni As VelnoMex.CIni, ByVal oDefaultAccount As ZenveLor.IAccount)

		Dim oNotificationsKeyCols(8) As System.Data.DataColumn
		Dim oConfirmationsKeyCols(11) As System.Data.DataColumn

		mdtNotifications = New System.Data.DataTable("Notifications")

		mdtNotifications.Columns.Add("AccountName", GetType(String))
		mdtNotifications.Columns.Add("Symbol", GetType(String))
		mdtNotifications.Columns.Add("Country", GetType(String))
		mdtNotifications.Columns.Add("Exchange", GetType(String))
		mdtNotifications.Columns.Add("SymbolType", GetType(ZenveLor.enuSymbolType))
		mdtNotifications.Columns.Add("Periodicity", GetType(ZenveLor.enuPeriodicity))
		mdtNotifications.Columns.Add("Compression", GetType(Short))
		mdtNotifications.Columns.Add("Date", GetType(DateTime))
		mdtNotifications.Columns.Add("ProfitStopLevel", GetType(Double))
		mdtNotifications.Columns.Add("LossStopLevel", GetType(Double))
		mdtNotifications.Columns.Add("Acknowledged", GetType(Boolean))
		mdtNotifications.Columns.Add("Open", GetType(Boolean))

		oNotificationsKeyCols(0) = mdtNotifications.Columns("AccountName")
		oNotificationsKeyCols(1) = mdtNotifications.Columns("Symbol")
		oNotificationsKeyCols(2) = mdtNotifications.Columns("Country")
		oNotificationsKeyCols(3) = mdtNotifications.Columns("Exchange")
		oNotificationsKeyCols(4) = mdtNotifications.Columns("SymbolType")
		oNotificationsKeyCols(5) = mdtNotifications.Columns("Periodicity")
		oNotificationsKeyCols(6) = mdtNotifications.Columns("Compression")
		oNotificationsKeyCols(7) = mdtNotifications.Columns("Date")
		oNotificationsKeyCols(8) = mdtNotifications.Columns("Open")

		mdtNotifications.PrimaryKey = oNotificationsKeyCols

		mdvOpenNotifications = New System.Data.DataView(mdtNotifications)
		mdvHistNotifications = New System.Data.DataView(mdtNotifications)

		' Without a default account no RowFilter is set, so the open and historical views each
		' show every row of the table until DefaultAccountChanged runs. The account name goes
		' through SQLFixup before being placed inside the quoted filter literal.
		If Not oDefaultAccount Is Nothing Then

			mdvOpenNotifications.RowFilter = "[Open] = True And [AccountName] = '" & VelnoMex.modDBUtils.SQLFixup(oDefaultAccount.AccountName) & "'"
			mdvHistNotifications.RowFilter = "[Open] = False And [AccountName] = '" & VelnoMex.modDBUtils.SQLFixup(oDefaultAccount.AccountName) & "'"

		End If

		' The confirmation key has 12 columns. Quantity and the three prices are not part of it,
		' so a confirmation that differs only in those replaces the old row through
		' AddConfirmation.
		mdtConfirmations = New System.Data.DataTable("Confirmations")

		mdtConfirmations.Columns.Add("Account Name", GetType(String))
		mdtConfirmations.Columns.Add("Symbol", GetType(String))
		mdtConfirmations.Columns.Add("Country", GetType(String))
		mdtConfirmations.Columns.Add("Exchange", GetType(String))
		mdtConfirmations.Columns.Add("SymbolType", GetType(ZenveLor.enuSymbolType))
		mdtConfirmations.Columns.Add("Date", GetType(DateTime))
		mdtConfirmations.Columns.Add("Quantity", GetType(Single))
		mdtConfirmations.Columns.Add("Order Action", GetType(ZenveLor.IOrder.enuOrderAction))
		mdtConfirmations.Columns.Add("Order Type", GetType(ZenveLor.IOrder.enuOrderType))
		mdtConfirmations.Columns.Add("Last Price", Type.GetType("System.Double"))
		mdtConfirmations.Columns.Add("Limit Price", Type.GetType("System.Double"))
		mdtConfirmations.Columns.Add("Stop Price", Type.GetType("System.Double"))
		mdtConfirmations.Columns.Add("Open", GetType(Boolean))
		mdtConfirmations.Columns.Add("Periodicity", GetType(ZenveLor.enuPeriodicity))
		mdtConfirmations.Columns.Add("Compression", GetType(Short))
		mdtConfirmations.Columns.Add("Order Number", GetType(String))

		oConfirmationsKeyCols(0) = mdtConfirmations.Columns("Account Name")
		oConfirmationsKeyCols(1) = mdtConfirmations.Columns("Order Number")
		oConfirmationsKeyCols(2) = mdtConfirmations.Columns("Date")
		oConfirmationsKeyCols(3) = mdtConfirmations.Columns("Symbol")
		oConfirmationsKeyCols(4) = mdtConfirmations.Columns("Country")
		oConfirmationsKeyCols(5) = mdtConfirmations.Columns("Exchange")
		oConfirmationsKeyCols(6) = mdtConfirmations.Columns("SymbolType")
		oConfirmationsKeyCols(7) = mdtConfirmations.Columns("Periodicity")
		oConfirmationsKeyCols(8) = mdtConfirmations.Columns("Compression")
		oConfirmationsKeyCols(9) = mdtConfirmations.Columns("Order Action")
		oConfirmationsKeyCols(10) = mdtConfirmations.Columns("Order Type")
		oConfirmationsKeyCols(11) = mdtConfirmations.Columns("Open")

		mdtConfirmations.PrimaryKey = oConfirmationsKeyCols

		mdvOpenConfirmations = New System.Data.DataView(mdtConfirmations)
		mdvHistConfirmations = New System.Data.DataView(mdtConfirmations)

		If Not oDefaultAccount Is Nothing Then

			mdvOpenConfirmations.RowFilter = "[Open] = True And [Account Name] = '" & VelnoMex.modDBUtils.SQLFixup(oDefaultAccount.AccountName) & "'"
			mdvHistConfirmations.RowFilter = "[Open] = False And [Account Name] = '" & VelnoMex.modDBUtils.SQLFixup(oDefaultAccount.AccountName) & "'"

		End If

	End Sub

	''' <summary>
	''' Prepares all four grids in a fixed order: basic setup, layout load from the ini store,
	''' wrapper creation, formatting and locking, data binding, and finally the sort call. The two
	''' width arrays are passed to LoadGrid per table kind, with six entries for notification grids
	''' and nine for confirmation grids.
	''' </summary>
	Private Sub InitGrids(ByVal oIni As VelnoMex.CIni)

		Dim nNotificationsColWidths() As Integer
		Dim nConfirmationsColWidths() As Integer

		nNotificationsColWidths = New Integer() {130, 65, 156, 136, 130, 80}
		nConfirmationsColWidths = New Integer() {100, 60, 130, 60, 80, 80, 60, 60, 60}

		VelnoMex.CGrid.InitGrid(tdbOpenNotifications)
		VelnoMex.CGrid.InitGrid(tdbHistNotifications)
		VelnoMex.CGrid.InitGrid(tdbOpenConfirmations)
		VelnoMex.CGrid.InitGrid(tdbHistConfirmations)

		VelnoMex.CGrid.LoadGrid(oIni, tdbOpenNotifications, nNotificationsColWidths)
		VelnoMex.CGrid.LoadGrid(oIni, tdbHistNotifications, nNotificationsColWidths)
		VelnoMex.CGrid.LoadGrid(oIni, tdbOpenConfirmations, nConfirmationsColWidths)
		VelnoMex.CGrid.LoadGrid(oIni, tdbHistConfirmations, nConfirmationsColWidths)

		' oIni is disposed here, so the caller must not read from it after this call.
		oIni.Dispose()

		' The wrappers are created only after InitGrid and LoadGrid, and the HeadClick handlers
		' rely on them existing.
		moGridOpenNotifications = New VelnoMex.CGrid(tdbOpenNotifications, VelnoMex.CGrid.enuMultiSelect.enuMultiSelectSimple, True)
		moGridHistNotifications = New VelnoMex.CGrid(tdbHistNotifications, VelnoMex.CGrid.enuMultiSelect.enuMultiSelectExtended, True)
		moGridOpenConfirmations = New VelnoMex.CGrid(tdbOpenConfirmations, VelnoMex.CGrid.enuMultiSelect.enuMultiSelectSimple, True)
		moGridHistConfirmations = New VelnoMex.CGrid(tdbHistConfirmations, VelnoMex.CGrid.enuMultiSelect.enuMultiSelectExtended, True)

		tdbOpenNotifications.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
		tdbHistNotifications.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
		tdbOpenConfirmations.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
		tdbHistConfirmations.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee

		' Only the open notifications grid accepts edits. Together with the Locked settings below,
		' this is what lets AfterColUpdate fire for the Acknowledged column.
		tdbOpenNotifications.AllowUpdate = True
		tdbHistNotifications.AllowUpdate = False
		tdbOpenConfirmations.AllowUpdate = False
		tdbHistConfirmations.AllowUpdate = False

		' Setting NumberFormat to "FormatText Event" makes the grid raise FormatText for these
		' columns. That handler is where stop levels get "N/A" or four decimals and order enums
		' get their text.
		tdbOpenNotifications.Splits(0).DisplayColumns("Closest Loss Stop Level").DataColumn.NumberFormat = "FormatText Event"
		tdbOpenNotifications.Splits(0).DisplayColumns("Closest Profit Stop Level").DataColumn.NumberFormat = "FormatText Event"
		tdbHistNotifications.Splits(0).DisplayColumns("Closest Loss Stop Level").DataColumn.NumberFormat = "FormatText Event"
		tdbHistNotifications.Splits(0).DisplayColumns("Closest Profit Stop Level").DataColumn.NumberFormat = "FormatText Event"

		tdbOpenConfirmations.Splits(0).DisplayColumns("Order Action").DataColumn.NumberFormat = "FormatText Event"
		tdbHistConfirmations.Splits(0).DisplayColumns("Order Action").DataColumn.NumberFormat = "FormatText Event"

		tdbOpenConfirmations.Splits(0).DisplayColumns("Order Type").DataColumn.NumberFormat = "FormatText Event"
		tdbHistConfirmations.Splits(0).DisplayColumns("Order Type").DataColumn.NumberFormat = "FormatText Event"

		tdbOpenConfirmations.Splits(0).DisplayColumns("Last Price").DataColumn.NumberFormat = "Currency"
		tdbOpenConfirmations.Splits(0).DisplayColumns("Limit Price").DataColumn.NumberFormat = "Currency"
		tdbOpenConfirmations.Splits(0).DisplayColumns("Stop Price").DataColumn.NumberFormat = "Currency"

		tdbHistConfirmations.Splits(0).DisplayColumns("Last Price").DataColumn.NumberFormat = "Currency"
		tdbHistConfirmations.Splits(0).DisplayColumns("Limit Price").DataColumn.NumberFormat = "Currency"
		tdbHistConfirmations.Splits(0).DisplayColumns("Stop Price").DataColumn.NumberFormat = "Currency"

		' Every named column except Acknowledged is read-only in the open notifications grid.
		tdbOpenNotifications.Splits(0).DisplayColumns("Account Name").Locked = True
		tdbOpenNotifications.Splits(0).DisplayColumns("Symbol").Locked = True
		tdbOpenNotifications.Splits(0).DisplayColumns("Date").Locked = True
		tdbOpenNotifications.Splits(0).DisplayColumns("Closest Profit Stop Level").Locked = True
		tdbOpenNotifications.Splits(0).DisplayColumns("Closest Loss Stop Level").Locked = True
		tdbOpenNotifications.Splits(0).DisplayColumns("Acknowledged").Locked = False

		' Binding happens after the views have their filters and sorts. The final True keeps the
		' column layout set up above instead of rebuilding columns from the view's schema.
		tdbOpenNotifications.SetDataBinding(mdvOpenNotifications, "", True)
		tdbHistNotifications.SetDataBinding(mdvHistNotifications, "", True)
		tdbOpenConfirmations.SetDataBinding(mdvOpenConfirmations, "", True)
		tdbHistConfirmations.SetDataBinding(mdvHistConfirmations, "", True)

		VelnoMex.CGrid.SetSort(mdvOpenNotifications, tdbOpenNotifications)
		VelnoMex.CGrid.SetSort(mdvHistNotifications, tdbHistNotifications)
		VelnoMex.CGrid.SetSort(mdvOpenConfirmations, tdbOpenConfirmations)
		VelnoMex.CGrid.SetSort(mdvHistConfirmations, tdbHistConfirmations)

	End Sub

	''' <summary>
	''' Saves layout and sorts into the caller's ini store, then disposes and clears all tables,
	''' views and sort helpers. The guard makes a call before Initialize, or a second call, do
	''' nothing, since the fields are Nothing then. oIni is not disposed here, so the caller keeps
	''' ownership. After this, any Add, Remove or DefaultAccountChanged call would hit Nothing
	''' fields.
	''' </summary>
	Friend Sub Terminate(ByVal oIni As VelnoMex.CIni)

		If Not mdvOpenNotifications Is Nothing AndAlso Not mdvOpenConfirmations Is Nothing Then

			VelnoMex.CGrid.SaveGrid(oIni, tdbOpenNotifications)
			VelnoMex.CGrid.SaveGrid(oIni, tdbHistNotifications)
			VelnoMex.CGrid.SaveGrid(oIni, tdbOpenConfirmations)
			VelnoMex.CGrid.SaveGrid(oIni, tdbHistConfirmations)

			' Sorts are saved before the views are disposed, because the Sort strings are read
			' from the live views.
			oIni.SaveData(INI_SECTION_SETTINGS, INI_ITEM_OPEN_NOTIFICATIONS_SORT, mdvOpenNotifications.Sort)
			oIni.SaveData(INI_SECTION_SETTINGS, INI_ITEM_HIST_NOTIFICATIONS_SORT, mdvHistNotifications.Sort)
			oIni.SaveData(INI_SECTION_SETTINGS, INI_ITEM_OPEN_CONFIRMATIONS_SORT, mdvOpenConfirmations.Sort)
			oIni.SaveData(INI_SECTION_SETTINGS, INI_ITEM_HIST_CONFIRMATIONS_SORT, mdvHistConfirmations.Sort)

			moOpenNotificationsCustomSort.Dispose()
			moHistNotificationsCustomSort.Dispose()
			moOpenConfirmationsCustomSort.Dispose()
			moHistConfirmationsCustomSort.Dispose()

			mdtNotifications.Dispose()
			mdtConfirmations.Dispose()

			mdvOpenNotifications.Dispose()
			mdvHistNotifications.Dispose()
			mdvOpenConfirmations.Dispose()
			mdvHistConfirmations.Dispose()

			moOpenNotificationsCustomSort = Nothing
			moHistNotificationsCustomSort = Nothing
			moOpenConfirmationsCustomSort = Nothing
			moHistConfirmationsCustomSort = Nothing

			mdtNotifications = Nothing
			mdtConfirmations = Nothing

			mdvOpenNotifications = Nothing
			mdvHistNotifications = Nothing
			mdvOpenConfirmations = Nothing
			mdvHistConfirmations = Nothing

		End If

	End Sub

	''' <summary>
	''' Replaces the filters on all four views, switching every grid to the given account. oAccount
	''' must not be Nothing and Initialize must have run. For a fixed-up name ACC1, the open
	''' notifications filter reads [Open] = True And [AccountName] = 'ACC1', while the confirmation
	''' filters use [Account Name] instead.
	''' </summary>
	Friend Sub DefaultAccountChanged(ByVal oAccount As ZenveLor.IAccount)

		mdvOpenNotifications.RowFilter = "[Open] = True And [AccountName] = '" & VelnoMex.modDBUtils.SQLFixup(oAccount.AccountName) & "'"
		mdvHistNotifications.RowFilter = "[Open] = False And [AccountName] = '" & VelnoMex.modDBUtils.SQLFixup(oAccount.AccountName) & "'"

		mdvOpenConfirmations.RowFilter = "[Open] = True And [Account Name] = '" & VelnoMex.modDBUtils.SQLFixup(oAccount.AccountName) & "'"
		mdvHistConfirmations.RowFilter = "[Open] = False And [Account Name] = '" & VelnoMex.modDBUtils.SQLFixup(oAccount.AccountName) & "'"

	End Sub

	''' <summary>
	''' Adds or replaces one notification. Removing first with the same key and Open flag keeps the
	''' new row from clashing with the primary key. Adding the same notification twice as open
	''' leaves one row, while adding it once as open and once as historical leaves two rows, because
	''' Open is part of the key.
	''' </summary>
	Friend Sub AddNotification(ByVal oNotification As ZenveLor.IOrderNotification, ByVal bOpen As Boolean)

		Dim oRow As DataRowView

		RemoveNotification(oNotification, bOpen)

		' The view chosen only decides where AddNew is called. The row goes into the shared table,
		' and which view shows it depends on the Open value and account set below.
		If bOpen Then
			oRow = mdvOpenNotifications.AddNew
		Else
			oRow = mdvHistNotifications.AddNew
		End If

		oRow("AccountName") = oNotification.AccountName
		oRow("Symbol") = oNotification.Symbol
		oRow("Country") = oNotification.Country
		oRow("Exchange") = oNotification.Exchange
		oRow("SymbolType") = oNotification.SymbolType
		oRow("Periodicity") = oNotification.Periodicity
		oRow("Compression") = oNotification.Compression
		oRow("Date") = oNotification.Date
		oRow("LossStopLevel") = oNotification.LossStopLevel
		oRow("ProfitStopLevel") = oNotification.ProfitStopLevel
		oRow("Acknowledged") = oNotification.Acknowledged
		oRow("Open") = bOpen

		' EndEdit commits the new row to the table, where a duplicate key would raise a
		' ConstraintException. AcceptChanges then marks the row unchanged.
		oRow.EndEdit()

		mdtNotifications.AcceptChanges()

	End Sub

	''' <summary>
	''' Confirmation counterpart of AddNotification, with the same remove-then-add rule over its
	''' 12-column key. Quantity and the three prices are simply overwritten on replacement.
	''' </summary>
	Friend Sub AddConfirmation(ByVal oConfirmation As ZenveLor.IOrder, ByVal bOpen As Boolean)

		Dim oRow As DataRowView

		RemoveConfirmation(oConfirmation, bOpen)

		If bOpen Then
			oRow = mdvOpenConfirmations.AddNew
		Else
			oRow = mdvHistConfirmations.AddNew
		End If

		oRow("Date") = oConfirmation.OrderDate
		oRow("Account Name") = oConfirmation.AccountName
		oRow("Order Number") = oConfirmation.OrderNumber
		oRow("Symbol") = oConfirmation.Symbol
		oRow("Country") = oConfirmation.Country
		oRow("Exchange") = oConfirmation.Exchange
		oRow("SymbolType") = oConfirmation.SymbolType
		oRow("Periodicity") = oConfirmation.Periodicity
		oRow("Compression") = oConfirmation.Compression
		oRow("Quantity") = oConfirmation.Quantity
		oRow("Order Action") = oConfirmation.OrderAction
		oRow("Order Type") = oConfirmation.OrderType
		oRow("Last Price") = oConfirmation.LastPrice
		oRow("Limit Price") = oConfirmation.LimitPrice
		oRow("Stop Price") = oConfirmation.StopPrice
		oRow("Open") = bOpen

		oRow.EndEdit()

		mdtConfirmations.AcceptChanges()

	End Sub

	''' <summary>
	''' Deletes the row whose key matches the notification and the Open flag. The temporary view
	''' covers the whole table, not just the default account. Its filter names all 9 key columns, so
	''' at most one row matches.
	''' </summary>
	Friend Sub RemoveNotification(ByVal oNotification As ZenveLor.IOrderNotification, ByVal bOpen As Boolean)

		Dim oTempView As DataView

		oTempView = New DataView(mdtNotifications)

		With oTempView

			' String values pass through SQLFixup inside quotes, and enums and Compression are
			' written as numbers by CStr. The date is written with the round-trip "o" pattern so
			' the comparison keeps fractions of a second. bOpen turns into True or False when
			' concatenated.
			.RowFilter = "[AccountName] = '" & VelnoMex.modDBUtils.SQLFixup(oNotification.AccountName) & _
				"' AND [Symbol] = '" & VelnoMex.modDBUtils.SQLFixup(oNotification.Symbol) & _
				"' AND [Country] = '" & VelnoMex.modDBUtils.SQLFixup(oNotification.Country) & _
				"' AND [Exchange] = '" & VelnoMex.modDBUtils.SQLFixup(oNotification.Exchange) & _
				"' AND [SymbolType] = " & CStr(oNotification.SymbolType) & _
				" AND [Periodicity] = " & CStr(oNotification.Periodicity) & _
				" AND [Compression] = " & CStr(oNotification.Compression) & _
				" AND [Date] = '" & String.Format(mdtNotifications.Locale, "{0:o}", oNotification.Date) & "'" & _
				" AND [Open] = " & bOpen

			' Delete removes the row from the view's current rows, so index 0 always refers to the
			' next match and Count falls to zero.
			Do While .Count > 0
				.Delete(0)
			Loop

			' AcceptChanges commits every pending change in the table, not only these deletions.
			mdtNotifications.AcceptChanges()

			.Dispose()

		End With

	End Sub

	''' <summary>
	''' Same procedure as RemoveNotification over all 12 confirmation key columns, so again at most
	''' one row is removed.
	''' </summary>
	Friend Sub RemoveConfirmation(ByVal oConfirmation As ZenveLor.IOrder, ByVal bOpen As Boolean)

		Dim oTempView As DataView

		oTempView = New DataView(mdtConfirmations)

		With oTempView

			.RowFilter = "[Date] = '" & _
				String.Format(mdtConfirmations.Locale, "{0:o}", oConfirmation.OrderDate) & _
				"' AND [Account Name] = '" & VelnoMex.modDBUtils.SQLFixup(oConfirmation.AccountName) & _
				"' AND [Order Number] = '" & VelnoMex.modDBUtils.SQLFixup(oConfirmation.OrderNumber) & _
				"' AND [Symbol] = '" & VelnoMex.modDBUtils.SQLFixup(oConfirmation.Symbol) & _
				"' AND [Country] = '" & VelnoMex.modDBUtils.SQLFixup(oConfirmation.Country) & _
				"' AND [Exchange] = '" & VelnoMex.modDBUtils.SQLFixup(oConfirmation.Exchange) & _
				"' AND [SymbolType] = " & CStr(oConfirmation.SymbolType) &
				" AND [Periodicity] = " & CStr(oConfirmation.Periodicity) &
				" AND [Compression] = " & CStr(oConfirmation.Compression) &
				" AND [Order Action] = " & CStr(oConfirmation.OrderAction) &
				" AND [Order Type] = " & CStr(oConfirmation.OrderType) &
				" AND [Open] = " & bOpen

			Do While .Count > 0
				.Delete(0)
			Loop

			mdtConfirmations.AcceptChanges()

			.Dispose()

		End With

	End Sub

	''' <summary>
	''' Broader removal: the filter ignores periodicity, compression and date. Every notification
	''' with that account, symbol, country, exchange, symbol type and Open flag is deleted.
	''' </summary>
	Friend Sub RemoveNotifications(ByVal sAccountName As String, ByVal sOrderNumber As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String,
	                               ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal bOpen As Boolean)

		Dim oTempView As DataView

		oTempView = New DataView(mdtNotifications)

		With oTempView

			.RowFilter = "[AccountName] = '" & VelnoMex.modDBUtils.SQLFixup(sAccountName) & _
				"' AND [Symbol] = '" & VelnoMex.modDBUtils.SQLFixup(sSymbol) & _
				"' AND [Country] = '" & VelnoMex.modDBUtils.SQLFixup(sCountry) & _
				"' AND [Exchange] = '" & VelnoMex.modDBUtils.SQLFixup(sExchange) & _
				"' AND [SymbolType] = " & CStr(nSymbolType) & _
				" AND [Open] = " & bOpen

			Do While .Count > 0
				.Delete(0)
			Loop

			mdtNotifications.AcceptChanges()

			.Dispose()

		End With

	End Sub

	''' <summary>
	''' Matches on order number, account, symbol, country, exchange, symbol type, periodicity,
	''' compression and Open flag. Rows differing only in date, action or type are removed together.
	''' </summary>
	Friend Sub RemoveConfirmations(ByVal sAccountName As String, ByVal sOrderNumber As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String,
	                               ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal bOpen As Boolean)

		Dim oTempView As DataView

		oTempView = New DataView(mdtConfirmations)

		With oTempView

			.RowFilter = "[Account Name] = '" & VelnoMex.modDBUtils.SQLFixup(sAccountName) & _
				"' AND [Order Number] = '" & VelnoMex.modDBUtils.SQLFixup(sOrderNumber) & _
				"' AND [Symbol] = '" & VelnoMex.modDBUtils.SQLFixup(sSymbol) & _
				"' AND [Country] = '" & VelnoMex.modDBUtils.SQLFixup(sCountry) & _
				"' AND [Exchange] = '" & VelnoMex.modDBUtils.SQLFixup(sExchange) & _
				"' AND [SymbolType] = " & CStr(nSymbolType) & _
				" AND [Periodicity] = " & CStr(nPeriodicity) &
				" AND [Compression] = " & CStr(nCompression) &
				" AND [Open] = " & bOpen

			Do While .Count > 0
				.Delete(0)
			Loop

			mdtConfirmations.AcceptChanges()

			.Dispose()

		End With

	End Sub

	''' <summary>
	''' Clears every open or every historical notification across all accounts; CStr(True) puts True
	''' into the filter.
	''' </summary>
	Friend Sub RemoveAllNotifications(ByVal bOpen As Boolean)

		Dim oTempView As DataView

		oTempView = New DataView(mdtNotifications)

		With oTempView

			.RowFilter = "[Open] = " & CStr(bOpen)

			Do While .Count > 0
				.Delete(0)
			Loop

			mdtNotifications.AcceptChanges()

			.Dispose()

		End With

	End Sub

	''' <summary>
	''' Confirmation counterpart that clears rows by Open flag regardless of account.
	''' </summary>
	Friend Sub RemoveAllConfirmations(ByVal bOpen As Boolean)

		Dim oTempView As DataView

		oTempView = New DataView(mdtConfirmations)

		With oTempView

			.RowFilter = "[Open] = " & CStr(bOpen)

			Do While .Count > 0
				.Delete(0)
			Loop

			mdtConfirmations.AcceptChanges()

			.Dispose()

		End With

	End Sub

	''' <summary>
	''' Deletes all notifications of one account with the given Open flag, whatever their symbol or
	''' date.
	''' </summary>
	Friend Sub RemoveNotificationsByAccount(ByVal sAccountName As String, ByVal bOpen As Boolean)

		Dim oTempView As DataView

		oTempView = New DataView(mdtNotifications)

		With oTempView

			.RowFilter = "[AccountName] = '" & VelnoMex.modDBUtils.SQLFixup(sAccountName) & "'" &
				" AND [Open] = " & CStr(bOpen)

			Do While .Count > 0
				.Delete(0)
			Loop

			mdtNotifications.AcceptChanges()

			.Dispose()

		End With

	End Sub

	''' <summary>
	''' Same as RemoveNotificationsByAccount but for confirmations, filtering on the spaced column
	''' name Account Name.
	''' </summary>
	Friend Sub RemoveConfirmationsByAccount(ByVal sAccountName As String, ByVal bOpen As Boolean)

		Dim oTempView As DataView

		oTempView = New DataView(mdtConfirmations)

		With oTempView

			.RowFilter = "[Account Name] = '" & VelnoMex.modDBUtils.SQLFixup(sAccountName) & "'" &
				" AND [Open] = " & CStr(bOpen)

			Do While .Count > 0
				.Delete(0)
			Loop

			mdtConfirmations.AcceptChanges()

			.Dispose()

		End With

	End Sub

	'EventArgs for Grid click events
	Friend Structure GridClickEventArgs
		''' <summary>
		''' Immutable carrier for the double-click events: all fields are ReadOnly and set only in
		''' the constructor. bValidClick is the first field but comes last in the constructor's
		''' parameter list.
		''' </summary>
		Public ReadOnly bValidClick As Boolean
		Public ReadOnly sSymbol As String
		Public ReadOnly sCountry As String
		Public ReadOnly sExchange As String
		Public ReadOnly nSymbolType As ZenveLor.enuSymbolType
		Public ReadOnly nPeriodicity As ZenveLor.enuPeriodicity
		Public ReadOnly nCompression As Short

		Friend Sub New(ByVal sSymbol As String, _
				  ByVal sCountry As String, _
		 ByVal sExchange As String, _
		ByVal nSymbolType As ZenveLor.enuSymbolType, _
	   ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
	   ByVal nCompression As Short, _
	   ByVal bValidClick As Boolean)

			Me.sSymbol = sSymbol
			Me.sCountry = sCountry
			Me.sExchange = sExchange
			Me.nSymbolType = nSymbolType
			Me.nPeriodicity = nPeriodicity
			Me.nCompression = nCompression
			Me.bValidClick = bValidClick

		End Sub

	End Structure

	''' <summary>
	''' Immutable carrier declared for OnGridColUpdate. It holds one order's bar date, symbol
	''' fields, quantity, action, type and prices, and every field is ReadOnly and assigned in the
	''' constructor in parameter order.
	''' </summary>
	Friend Structure GridColUpdateEventArgs
		Public ReadOnly dBarDate As DateTime
		Public ReadOnly sAccountName As String
		Public ReadOnly sSymbol As String
		Public ReadOnly sCountry As String
		Public ReadOnly sExchange As String
		Public ReadOnly nSymbolType As ZenveLor.enuSymbolType
		Public ReadOnly nPeriodicity As ZenveLor.enuPeriodicity
		Public ReadOnly nCompression As Short
		Public ReadOnly fQuantity As Single
		Public ReadOnly nOrderAction As ZenveLor.IOrder.enuOrderAction
		Public ReadOnly nOrderType As ZenveLor.IOrder.enuOrderType
		Public ReadOnly dOrderPrice As Double
		Public ReadOnly dStopPrice As Double

		Friend Sub New(ByVal dBarDate As DateTime, _
			  ByVal sAccountName As String, _
			 ByVal sSymbol As String, _
		   ByVal sCountry As String, _
			   ByVal sExchange As String, _
			  ByVal nSymbolType As ZenveLor.enuSymbolType, _
			 ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
			 ByVal nCompression As Short, _
				  ByVal fQuantity As Single, _
			  ByVal nOrderAction As ZenveLor.IOrder.enuOrderAction, _
			 ByVal nOrderType As ZenveLor.IOrder.enuOrderType, _
			ByVal dOrderPrice As Double, _
		   ByVal dStopPrice As Double)

			Me.dBarDate = dBarDate
			Me.sAccountName = sAccountName
			Me.sSymbol = sSymbol
			Me.sCountry = sCountry
			Me.sExchange = sExchange
			Me.nSymbolType = nSymbolType
			Me.nPeriodicity = nPeriodicity
			Me.nCompression = nCompression
			Me.fQuantity = fQuantity
			Me.nOrderAction = nOrderAction
			Me.nOrderType = nOrderType
			Me.dOrderPrice = dOrderPrice
			Me.dStopPrice = dStopPrice

		End Sub

	End Structure

End Class
