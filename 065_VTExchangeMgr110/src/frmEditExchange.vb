' Edits one exchange record (name, country, time zone, tick size, price modifier, weekend
' daily-bar rule and its trading sessions) in a form that writes each control change straight into
' a CExchange object. Initialize builds that object, fills the controls through PopulateData, and
' only then sets mbInitialized, which lets the change handlers start copying values back. The
' sessions grid shows a DataTable that LoadData rebuilds from the exchange after every add, edit
' or delete. Save checks the required fields, calls WriteData and then makes sure the trade period
' manager has the exchange loaded; Cancel calls PurgeChanges before closing.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex.modAppUtils
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError

Friend Class frmEditExchange

	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Exchange being edited; created in each Initialize call and read by callers through the
	''' Exchange property after the form closes.
	''' </summary>
	Private moExchange As CExchange

	''' <summary>
	''' False while Initialize fills the controls, so the change handlers ignore the text and
	''' selection changes that population itself raises.
	''' </summary>
	Private mbInitialized As Boolean
	Private moTPMgr As CTradePeriodMgr

	''' <summary>
	''' Declared WithEvents only so moGridSessions_SelectionChanged can keep the Edit and Delete
	''' buttons in step with the grid selection.
	''' </summary>
	Private WithEvents moGridSessions As VelnoMex.CGrid
	''' <summary>
	''' Rebuilt by LoadData from the exchange; its "#" column holds the one-based session index,
	''' since the sorted view can show rows in an order that differs from the index.
	''' </summary>
	Private mdtSessions As DataTable
	Private mdvSessions As DataView
	

	Public ReadOnly Property Exchange() As CExchange
		Get
			Exchange = moExchange
		End Get
	End Property
	
	Private Sub cmdAdd_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdAdd.Click
		Dim sNativeInfo As String = String.Empty
		Try
			Dim oFrmSession As frmSessionEdit
			oFrmSession = New frmSessionEdit
			' The add path passes index 0 and True, where cmdEdit passes the chosen session's
			' index and False.
			Call oFrmSession.Initialize(moExchange, 0, True)
			Call oFrmSession.ShowDialog()
			' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
			Call oFrmSession.Dispose()
			lblNumSessions.Text = moExchange.SessionCount.ToString
			' The dialog changes the exchange directly, so the count label and grid are refreshed
			' from it afterwards.
			LoadData()
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	Private Sub cmdCancel_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdCancel.Click
		Dim sNativeInfo As String = String.Empty
		Try
			' Field edits reach moExchange as the user types, so PurgeChanges is called on it
			' before the form closes.
			Call moExchange.PurgeChanges()
			Me.Close()
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	Private Sub cmdDelete_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdDelete.Click
		Dim sNativeInfo As String = String.Empty
		Try
			Dim iRowNum As Integer
			Dim i As Integer
			Dim aSessionIdx As New System.Collections.Generic.List(Of Integer)
			If tdbSessions.SelectedRows.Count = 0 Then Exit Sub
			
			' Remembers the first selected grid position so a row at the same position can be
			' selected again after the reload.
			iRowNum = tdbSessions.SelectedRows.Item(0)
			
			For i = tdbSessions.SelectedRows.Count - 1 To 0 Step -1
				' Grid positions follow the sorted view, so each session index comes from the "#"
				' cell less one; selected rows showing # 2 and # 4 give indices 1 and 3.
				aSessionIdx.Add(CInt(tdbSessions.Item(tdbSessions.SelectedRows.Item(i), 0)) - 1)
			Next i 
			
			' Deleting from the highest index down keeps the lower indices valid: with 1 and 3,
			' session 3 goes first and then session 1.
			aSessionIdx.Sort()
			For i = aSessionIdx.Count - 1 To 0 Step -1
				moExchange.DeleteSession(aSessionIdx(i))
			Next i
			LoadData()
			
			' The position is selected again only if it still exists; deleting position 3 of four
			' rows leaves three rows, so nothing is selected.
			If iRowNum < mdtSessions.Rows.Count Then tdbSessions.Row = iRowNum : tdbSessions.SelectedRows.Add(iRowNum)

			lblNumSessions.Text = moExchange.SessionCount.ToString
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	Private Sub cmdEdit_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdEdit.Click
		Dim sNativeInfo As String = String.Empty
		Try
			If tdbSessions.SelectedRows.Count > 0 Then
				Dim oFrmSession As frmSessionEdit
				oFrmSession = New frmSessionEdit
				' Reads the "#" cell of the grid's current row and makes it zero-based, so a row
				' showing 3 edits session 2.
				Call oFrmSession.Initialize(moExchange, Integer.Parse(tdbSessions.Columns.Item(0).Text) - 1, False)
				oFrmSession.ShowDialog(Me)
				Call oFrmSession.Dispose()
				LoadData()
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	Private Sub cmdSave_Click(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmdSave.Click
		Dim sNativeInfo As String = String.Empty
		Try
			Dim oItem As ListItem
			' Checks run in the order of the form's fields, and each failure focuses its control
			' and returns before anything is written.
			If Len(Trim(txtName.Text)) = 0 Then
				MsgBox("Please enter a name for the exchange.", MsgBoxStyle.Exclamation)
				txtName.Focus()
				Exit Sub
			End If
			
			If cmbCountry.SelectedIndex < 0 Then
				MsgBox("Please select a country.", MsgBoxStyle.Exclamation)
				cmbCountry.Focus()
				Exit Sub
			End If
			
			If cmbTimeZone.SelectedIndex < 0 Then
				MsgBox("Please select a time zone.", MsgBoxStyle.Exclamation)
				cmbTimeZone.Focus()
				Exit Sub
			End If
			
			If cmbDailyBarsInWeekend.SelectedIndex < 0 Then
				MsgBox("Please select a valid value.", MsgBoxStyle.Exclamation)
				cmbDailyBarsInWeekend.Focus()
				Exit Sub
			End If
			
			' Country and the two combo values are copied again here because their change handlers
			' only write them when an item is selected; the country is the first two characters of
			' the item text.
			moExchange.Country = CStr(cmbCountry.Items(cmbCountry.SelectedIndex)).Substring(0, 2)
			
			oItem = CType(cmbTimeZone.Items(cmbTimeZone.SelectedIndex), ListItem)
			moExchange.TimeZoneId = DirectCast(oItem.oData, enuNSTimeZone)
			
			oItem = CType(cmbDailyBarsInWeekend.Items(cmbDailyBarsInWeekend.SelectedIndex), ListItem)
			moExchange.DailyBarsInWeekend = DirectCast(oItem.oData, enuDailyBarsInWeekend)
			
			Call moExchange.WriteData()
			
			' The form closes before the trade period check; the check uses only moTPMgr and
			' moExchange, not the form's controls.
			Me.Close()
			
			' The trading period for the saved country and name is loaded only when the manager
			' does not already have it.
			If Not moTPMgr.TradePeriodExists(moExchange.Country, moExchange.Name) Then Call moTPMgr.LoadTradingPeriod(moExchange.Country, moExchange.Name)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	''' <summary>
	''' Opens an existing exchange when both sCountry and sExchange are non-empty, and locks its
	''' name and country; if either is empty, a new exchange is started through AddExchange with
	''' both fields editable.
	''' </summary>
	Public Sub Initialize(ByVal oTPMgr As CTradePeriodMgr, ByVal sCountry As String, ByVal sExchange As String)
		' Cleared first so the change handlers stay off during PopulateData, even when the form is
		' initialized a second time.
		mbInitialized = False
		moTPMgr = oTPMgr
		moExchange = New CExchange
		
		moExchange.Initialize(gdbExchanges)
		
		' And evaluates both sides; a country given without an exchange name still takes the
		' new-exchange branch.
		If sCountry <> "" And sExchange <> "" Then 
			txtName.ReadOnly = True
			txtName.Enabled = False
			cmbCountry.Enabled = False
			moExchange.Country = sCountry
			moExchange.Name = sExchange
			moExchange.SetNewExchange()
		Else
			txtName.ReadOnly = False
			txtName.Enabled = True
			cmbCountry.Enabled = True
			moExchange.AddExchange()
		End If
		
		PopulateData()
		
		' Set only after every control holds the exchange's values, so from here on user edits are
		' written back into moExchange.
		mbInitialized = True
	End Sub
	
	''' <summary>
	''' Exchange Information (CTradePeriodMgr.DoExchangeSettings): with bEditSymbolsDBCountry the
	''' country of the symbols database is chosen first. Opens the exchange picked in
	''' frmExchangeSelect, or a new exchange when none is picked.
	''' </summary>
	Public Sub Initialize(ByVal oTPMgr As CTradePeriodMgr, ByVal bEditSymbolsDBCountry As Boolean)
		' Both start empty, so when DoExchangeSelect leaves them unchanged the other Initialize
		' overload starts a new exchange.
		Dim sCountry As String = String.Empty, sExchange As String = String.Empty
		If bEditSymbolsDBCountry Then
			' The Using block disposes the country dialog as soon as SelectCountry returns.
			Using oForm As New frmSelectCountryDB
				oForm.SelectCountry(oTPMgr.SymbolsDBCountry)
			End Using
		End If
		oTPMgr.DoExchangeSelect(sCountry, sExchange)
		Initialize(oTPMgr, sCountry, sExchange)
	End Sub
	
	Private Sub txtDescription_TextChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles txtDescription.TextChanged
		Dim sNativeInfo As String = String.Empty
		Try
			If Not mbInitialized Then Exit Sub

			moExchange.Description = txtDescription.Text
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	Private Sub txtItemsTraded_TextChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles txtItemsTraded.TextChanged
		Dim sNativeInfo As String = String.Empty
		Try
			If Not mbInitialized Then Exit Sub

			moExchange.ItemsTraded = txtItemsTraded.Text
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	Private Sub txtTickSize_TextChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles txtTickSize.TextChanged
		Dim sNativeInfo As String = String.Empty
		Try
			If Not mbInitialized Then Exit Sub
			
			' Text that is not numeric, such as "abc" or a half-typed value, is ignored without a
			' message and the previous tick size is kept.
			If Not IsNumeric(txtTickSize.Text) Then Exit Sub
			
			' Negative values are skipped as well, so "-1" leaves TickSize unchanged while "0" is
			' accepted.
			If CDbl(txtTickSize.Text) >= 0 Then moExchange.TickSize = CDbl(txtTickSize.Text)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	Private Sub txtPriceModifier_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles txtPriceModifier.Validating
		Dim sNativeInfo As String = String.Empty
		Try
			' Validating runs when focus leaves the box; setting e.Cancel keeps focus in it, so
			' the user cannot leave until the value is accepted.
			If Not mbInitialized Then
				Beep()
				e.Cancel = True
				Exit Sub
			End If
			
			If Not IsNumeric(txtPriceModifier.Text) Then
				Beep()
				e.Cancel = True
				' Selecting the whole text lets the user type over the rejected value.
				txtPriceModifier.Select(0, txtPriceModifier.Text.Length)
				Exit Sub
			End If
			
			' The exchange decides the allowed range through IsValidPriceModifier; only a value
			' that passes is stored.
			If moExchange Is Nothing OrElse Not moExchange.IsValidPriceModifier(CDbl(txtPriceModifier.Text)) Then
				Beep()
				e.Cancel = True
				txtPriceModifier.Select(0, txtPriceModifier.Text.Length)
				Exit Sub
			End If
			
			moExchange.PriceModifier = CDbl(txtPriceModifier.Text)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	Private Sub txtName_TextChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles txtName.TextChanged
		Dim sNativeInfo As String = String.Empty
		Try
			If Not mbInitialized Then Exit Sub
			
			moExchange.Name = txtName.Text
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	Private Sub txtSymbolSuffix_TextChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles txtSymbolSuffix.TextChanged
		Dim sNativeInfo As String = String.Empty
		Try
			If Not mbInitialized Then Exit Sub
			
			moExchange.SymbolSuffix = txtSymbolSuffix.Text
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	Private Sub cmbCountry_TextChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmbCountry.TextChanged
		Dim sNativeInfo As String = String.Empty
		Try
			If Not mbInitialized Then Exit Sub
			
			' Stores the two-character country code taken from the start of the selected item, the
			' same rule cmdSave and PopulateData use.
			moExchange.Country = CStr(cmbCountry.Items(cmbCountry.SelectedIndex)).Substring(0, 2)
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	Private Sub cmbTimeZone_SelectedIndexChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmbTimeZone.SelectedIndexChanged
		Dim sNativeInfo As String = String.Empty
		Try
			Dim oItem As ListItem
			If Not mbInitialized Then Exit Sub
			
			' An index of -1 means the list has no selection, and the stored time zone is left as
			' it is.
			If cmbTimeZone.SelectedIndex >= 0 Then
				oItem = CType(cmbTimeZone.Items(cmbTimeZone.SelectedIndex), ListItem)
				moExchange.TimeZoneId = DirectCast(oItem.oData, enuNSTimeZone)
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub

	Private Sub cmbDailyBarsInWeekend_TextChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles cmbDailyBarsInWeekend.TextChanged
		Dim sNativeInfo As String = String.Empty
		Try
			Dim oItem As ListItem
			If Not mbInitialized Then Exit Sub
			
			' Items are ListItem objects whose oData holds the enum value, so the enum is read
			' from the item and not from the shown text.
			If cmbDailyBarsInWeekend.SelectedIndex >= 0 Then
				oItem = CType(cmbDailyBarsInWeekend.Items(cmbDailyBarsInWeekend.SelectedIndex), ListItem)
				moExchange.DailyBarsInWeekend = DirectCast(oItem.oData, enuDailyBarsInWeekend)
			End If
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	Private Sub txtType_TextChanged(ByVal eventSender As Object, ByVal eventArgs As EventArgs) Handles txtType.TextChanged
		Dim sNativeInfo As String = String.Empty
		Try
			If Not mbInitialized Then Exit Sub
			
			moExchange.ExchangeType = txtType.Text
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	Private Sub PopulateData()
		' Order matters: the table must exist before LoadData fills it, and it must hold rows
		' before InitializeGrid binds the view and applies the column settings.
		InitializeDataObjects()
		LoadData()
		InitializeGrid(goIni)

		Dim iPos As Integer
		Dim i As Integer
		Dim oItem As ListItem

		' Selects the first grid row when there are sessions so Edit and Delete have a target at
		' once.
		If mdtSessions.Rows.Count > 0 Then tdbSessions.SelectedRows.Add(0)
		
		txtName.Text = moExchange.Name
		For iPos = 0 To cmbCountry.Items.Count - 1
			' Items are matched on their first two characters, ignoring case, against the
			' exchange's country code.
			If StrComp(CStr(cmbCountry.Items(iPos)).Substring(0, 2), moExchange.Country, CompareMethod.Text) = 0 Then
				cmbCountry.SelectedIndex = iPos
				Exit For
			End If
		Next iPos
		' Select default country if this is a new exchange
		If cmbCountry.SelectedIndex < 0 Then
			For iPos = 0 To cmbCountry.Items.Count - 1
				If StrComp(CStr(cmbCountry.Items(iPos)).Substring(0, 2), moTPMgr.DefaultCountry, CompareMethod.Text) = 0 Then
					cmbCountry.SelectedIndex = iPos
					Exit For
				End If
			Next iPos
		End If
		
		txtDescription.Text = moExchange.Description
		txtType.Text = moExchange.ExchangeType
		txtItemsTraded.Text = moExchange.ItemsTraded
		lblNumSessions.Text = moExchange.SessionCount.ToString
		' The time zone list is filled and its selection made by goTZManager from the stored time
		' zone id.
		goTZManager.FillControl(cmbTimeZone, moExchange.TimeZoneId)
		txtTickSize.Text = moExchange.TickSize.ToString
		txtPriceModifier.Text = moExchange.PriceModifier.ToString
		txtSymbolSuffix.Text = moExchange.SymbolSuffix
		
		' The four weekend choices are added in a fixed order, each carrying its enum value in
		' oData and a text passed through TL.
		oItem = New ListItem(enuDailyBarsInWeekend.enuNoDailyBarsInWeekend, TL("No"))
		cmbDailyBarsInWeekend.Items.Add(oItem)
		oItem = New ListItem(enuDailyBarsInWeekend.enuDailyBarsSaturday, TL("Saturday Only"))
		cmbDailyBarsInWeekend.Items.Add(oItem)
		oItem = New ListItem(enuDailyBarsInWeekend.enuDailyBarsSunday, TL("Sunday Only"))
		cmbDailyBarsInWeekend.Items.Add(oItem)
		oItem = New ListItem(enuDailyBarsInWeekend.enuDailyBarsBothSundaySaturday, TL("Both Saturday/Sunday"))
		cmbDailyBarsInWeekend.Items.Add(oItem)
		
		' Starts on "No" so a value not in the list still leaves a valid selection.
		cmbDailyBarsInWeekend.SelectedIndex = 0
		
		For i = 0 To cmbDailyBarsInWeekend.Items.Count - 1
			oItem = CType(cmbDailyBarsInWeekend.Items.Item(i), ListItem)
			If DirectCast(oItem.oData, enuDailyBarsInWeekend) = moExchange.DailyBarsInWeekend Then
				cmbDailyBarsInWeekend.SelectedIndex = i
				Exit For
			End If
		Next i
	End Sub
	
	''' <summary>
	''' Clears the selection first, so a time zone not found in the list leaves the combo with
	''' nothing selected.
	''' </summary>
	Private Sub SelectTimeZone(ByVal nTimeZone As enuNSTimeZone)
		Dim i As Integer
		cmbTimeZone.SelectedIndex = -1
		For i = 0 To cmbTimeZone.Items.Count - 1
			If DirectCast(CType(cmbTimeZone.Items.Item(i), ListItem).oData, enuNSTimeZone) = nTimeZone Then
				cmbTimeZone.SelectedIndex = i
				Exit For
			End If
		Next i
	End Sub
	
	Private Sub InitializeDataObjects()
		Dim oCols(1) As DataColumn
		
		mdtSessions = New DataTable("Sessions")
		
		mdtSessions.Columns.Add("#", Type.GetType("System.Int32"))
		mdtSessions.Columns.Add("Start Day", Type.GetType("System.Int16"))
		mdtSessions.Columns.Add("Start Time", Type.GetType("System.DateTime"))
		mdtSessions.Columns.Add("End Day", Type.GetType("System.Int16"))
		mdtSessions.Columns.Add("End Time", Type.GetType("System.DateTime"))
		
		' Start day and start time together form the primary key, so two sessions with the same
		' start would make Rows.Add in LoadData throw.
		oCols(0) = mdtSessions.Columns.Item("Start Day")
		oCols(1) = mdtSessions.Columns.Item("Start Time")
		mdtSessions.PrimaryKey = oCols
		
		mdvSessions = New DataView(mdtSessions)
		' The view sorts sessions by start day and time, the order the grid shows them in.
		mdvSessions.Sort = "[Start Day] ASC, [Start Time] ASC"
	End Sub
	
	Private Sub InitializeGrid(ByVal oINI As VelnoMex.CIni)
		Dim aColWidthDef(4) As Integer
		Dim aColWidth() As Integer
		
		' Default widths for the five table columns in order: #, Start Day, Start Time, End Day,
		' End Time.
		aColWidthDef(0) = 15
		aColWidthDef(1) = 70
		aColWidthDef(2) = 55
		aColWidthDef(3) = 70
		aColWidthDef(4) = 55
		aColWidth = aColWidthDef
		VelnoMex.CGrid.InitGrid(tdbSessions)
		' Simple multi-select lets several sessions be selected for one delete.
		moGridSessions = New VelnoMex.CGrid(tdbSessions, VelnoMex.CGrid.enuMultiSelect.enuMultiSelectSimple, True)
		moGridSessions.PageOneRow = True
		tdbSessions.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
		tdbSessions.AllowColSelect = False 
		tdbSessions.FetchRowStyles = False
		tdbSessions.AllowSort = True
		' The grid is bound to the sorted view, not to the table, so its row positions follow the
		' sort.
		tdbSessions.SetDataBinding(mdvSessions, "", False)
		SetColumnDayOfWeek(tdbSessions.Columns.Item("Start Day"))
		tdbSessions.Splits(0).DisplayColumns.Item("Start Time").DataColumn.NumberFormat = "Short Time"
		SetColumnDayOfWeek(tdbSessions.Columns.Item("End Day"))
		tdbSessions.Splits(0).DisplayColumns.Item("End Time").DataColumn.NumberFormat = "Short Time"
		
		' The default widths are handed to CGrid.LoadGrid along with the INI object.
		VelnoMex.CGrid.LoadGrid(oINI, tdbSessions, aColWidth)
	End Sub
	
	Private Sub LoadData()
		Dim i As Integer
		Dim oRow As DataRow
		
		' Every call rebuilds the table from the exchange, so the grid always shows the exchange's
		' current sessions.
		mdtSessions.Clear()
		
		For i = 0 To moExchange.SessionCount - 1
			oRow = mdtSessions.NewRow
			' The one-based number kept here is what cmdEdit and cmdDelete turn back into a
			' session index by taking one away.
			oRow.Item("#") = i + 1
			oRow.Item("Start Day") = moExchange.GetSessionStartWDay(i)
			oRow.Item("Start Time") = moExchange.GetSessionStartTime(i)
			oRow.Item("End Day") = moExchange.GetSessionEndWDay(i)
			oRow.Item("End Time") = moExchange.GetSessionEndTime(i)
			mdtSessions.Rows.Add(oRow)
		Next i
		
	End Sub
	
	Private Sub SetColumnDayOfWeek(ByVal oColumn As C1.Win.C1TrueDBGrid.C1DataColumn)
		' With Translate on, the grid shows the day name for the stored number, so a start day of
		' 2 shows as "Monday"; the numbers run 1 for Sunday to 7 for Saturday.
		oColumn.ValueItems.Translate = True
		oColumn.ValueItems.Values.Add(New C1.Win.C1TrueDBGrid.ValueItem("1", "Sunday"))
		oColumn.ValueItems.Values.Add(New C1.Win.C1TrueDBGrid.ValueItem("2", "Monday"))
		oColumn.ValueItems.Values.Add(New C1.Win.C1TrueDBGrid.ValueItem("3", "Tuesday"))
		oColumn.ValueItems.Values.Add(New C1.Win.C1TrueDBGrid.ValueItem("4", "Wednesday"))
		oColumn.ValueItems.Values.Add(New C1.Win.C1TrueDBGrid.ValueItem("5", "Thursday"))
		oColumn.ValueItems.Values.Add(New C1.Win.C1TrueDBGrid.ValueItem("6", "Friday"))
		oColumn.ValueItems.Values.Add(New C1.Win.C1TrueDBGrid.ValueItem("7", "Saturday"))
	End Sub

	' =======================================================================
	' =======================================================================
	'   EVENT SINKS
	' =======================================================================
	' =======================================================================
	
	
	' ===========================================================================
	'   moGridSessions_SelectionChanged
	' ===========================================================================
	Private Sub moGridSessions_SelectionChanged() Handles moGridSessions.SelectionChanged
		Dim sNativeInfo As String = String.Empty
		Try
			' The same enable rule is repeated for the grid wrapper's selection event and the
			' grid's own SelChange and RowColChange, so the buttons follow whichever of these
			' fires.
			cmdEdit.Enabled = tdbSessions.SelectedRows.Count <> 0
			cmdDelete.Enabled = tdbSessions.SelectedRows.Count <> 0
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	Private Sub tdbSessions_SelChange(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.CancelEventArgs) Handles tdbSessions.SelChange
		Dim sNativeInfo As String = String.Empty
		Try
			cmdEdit.Enabled = tdbSessions.SelectedRows.Count <> 0
			cmdDelete.Enabled = tdbSessions.SelectedRows.Count <> 0
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
	
	Private Sub tdbSessions_RowColChange(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.RowColChangeEventArgs) Handles tdbSessions.RowColChange
		Dim sNativeInfo As String = String.Empty
		Try
			cmdEdit.Enabled = tdbSessions.SelectedRows.Count <> 0
			cmdDelete.Enabled = tdbSessions.SelectedRows.Count <> 0
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
		End Try
	End Sub
End Class
