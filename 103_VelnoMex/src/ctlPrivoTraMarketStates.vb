' Shows and edits a list of named market states kept in an ini store, each with an indicator
' formula and a market symbol. Initialize must run first: it stores the type and settings strings
' every later ini lookup uses, fills the backing table and selects the first state. The selected
' state's name is held in msMarketState, and its formula and symbol sit in the text boxes. On each
' selection change the old state's text is validated and saved before the new state is loaded. The
' New, Delete, Up and Down buttons write to the ini and then rebuild the grid from the saved
' order.
Imports ZenveLor
Imports ZenveLor.modOTError

Public Class ctlPrivoTraMarketStates
	Public Event DisplayMarketState(ByVal sMarketState As String)
	Public Event DisplayWarning(ByVal sErrorMsg As String)
	Public Event ValidateSettings(ByRef bOK As Boolean, ByRef sErrorMsg As String)

	''' <summary>
	''' Grid helper that manages row selection; its SelectionChanged event drives the save-then-load
	''' cycle.
	''' </summary>
	Private WithEvents moGrid As CGrid
	Private msType As String
	Private msSettings As String
	''' <summary>
	''' Name of the state whose formula and symbol are in the text boxes. Nothing means no state is
	''' current, and SaveMarketCondition then does nothing.
	''' </summary>
	Private msMarketState As String

	''' <summary>
	''' Backing table with Name and Status columns; row order follows the integer keys from
	''' GetMarketStates.
	''' </summary>
	Private mdtMarketStates As DataTable

	Public Sub Initialize(ByVal sType As String, ByVal sSettings As String)

		Const ksPROC_NAME As String = "Initialize"
		Dim sNativeErrors As String = String.Empty

		Try

			' Widths for the Name and Status columns, in that order.
			Dim panGridWidths As Int32() = {200, 60}

			Dim iIni As CIni
			Dim colMarketStates As SortedList(Of Int32, String)

			msType = sType
			msSettings = sSettings
			' The ini is disposed as soon as the state list is read, so no handle stays open
			' between calls.
			iIni = CPrivoTraMethodBase.GetIni(msType, msSettings)
			colMarketStates = CPrivoTraMarketStates.GetMarketStates(iIni)
			iIni.Dispose()

			'Set up the grid 
			mdtMarketStates = New DataTable
			mdtMarketStates.Columns.Add("Name", GetType(String))
			mdtMarketStates.Columns.Add("Status", GetType(String))
			For Each sState As String In colMarketStates.Values
				' Status starts empty until DisplayActiveMarketStates fills it.
				mdtMarketStates.Rows.Add(New Object() {sState, ""})
			Next sState
			tdbMarketStates.DataSource = mdtMarketStates
			CGrid.LoadGrid(modUtilityMain.goGlobals.goIni, tdbMarketStates, panGridWidths)

			moGrid = New CGrid(tdbMarketStates, CGrid.enuMultiSelect.enuMultiSelectSimple, False)
			moGrid.PageOneRow = True

			' With an empty list nothing is selected, msMarketState stays Nothing, and later saves
			' are skipped until a state is chosen.
			If mdtMarketStates.Rows.Count >= 1 Then
				If colMarketStates IsNot Nothing AndAlso colMarketStates.Values.Count > 0 Then
					' Loads the lowest-keyed state into the text boxes; it matches grid row 0
					' because rows were added in key order.
					DisplayCurrentState(colMarketStates.Values(0))
				End If
				moGrid.SelectRow(0)
				moGrid.UpdateRowSelections(True)
			End If

		Catch oEx As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrors)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrors, False)
		End Try

	End Sub

	''' <summary>
	''' Fills the Status column from colActiveStates and reselects the row named sActiveState.
	''' </summary>
	Public Sub DisplayActiveMarketStates(ByVal colActiveStates As SortedList(Of String, Boolean), ByVal sActiveState As String)

		Const ksPROC_NAME As String = "DisplayActiveMarketState"
		Dim sNativeErrors As String = String.Empty

		Try
			Dim lItem As Int32 = -1
			For lRow As Int32 = 0 To mdtMarketStates.Rows.Count - 1
				Dim sName As String = CStr(mdtMarketStates.Rows(lRow).Item("Name"))
				If colActiveStates.ContainsKey(sName) Then
					' Boolean.ToString gives "True" or "False". Rows whose name is not in
					' colActiveStates keep their previous status.
					mdtMarketStates.Rows(lRow).Item("Status") = colActiveStates.Item(sName).ToString
				End If
				If sName = sActiveState Then
					' If no row matches sActiveState, lItem stays -1 and the selection is left
					' cleared.
					lItem = lRow
				End If
			Next lRow
			moGrid.ClearRowSelections()
			tdbMarketStates.Update()
			moGrid.ClearRowSelections()
			If lItem >= 0 Then
				moGrid.SelectRow(lItem)
				moGrid.UpdateRowSelections(True)
			End If

		Catch oEx As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrors)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrors, False)
		End Try
	End Sub

	''' <summary>
	''' Rebuilds every row from colMarketStates in key order. All Status values go back to empty, so
	''' statuses shown earlier are lost until the next DisplayActiveMarketStates call.
	''' </summary>
	Private Sub UpdateGrid(ByVal colMarketStates As SortedList(Of Int32, String))
		tdbMarketStates.BeginInit()
		mdtMarketStates.Rows.Clear()
		For Each sState As String In colMarketStates.Values
			mdtMarketStates.Rows.Add(New Object() {sState, ""})
		Next sState
		tdbMarketStates.EndInit()
		tdbMarketStates.Update()
	End Sub

	Public Sub SaveSettings()

		Const ksPROC_NAME As String = "SaveSettings"
		Dim sNativeErrors As String = String.Empty

		Try
			CGrid.SaveGrid(modUtilityMain.goGlobals.goIni, tdbMarketStates)
		Catch oEx As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrors)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrors, False)
		End Try

	End Sub

	Private Sub tdbMarketStates_HeadClick(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.ColEventArgs) Handles tdbMarketStates.HeadClick

		Const ksPROC_NAME As String = "tdbMarketStates_HeadClick"
		Dim sNativeErrors As String = String.Empty

		Try
			moGrid.SelectRow(-1)
			' Clearing the name makes a later SaveMarketCondition exit early, so a header click
			' cannot write the text boxes into any state.
			msMarketState = Nothing        'No row is selected so clear all other state information
		Catch oEx As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrors)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrors, True)
		End Try

	End Sub

	Private Sub tdbMarketStates_RowColChange(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.RowColChangeEventArgs) Handles tdbMarketStates.RowColChange

		Const ksPROC_NAME As String = "tdbMarketStates_RowColChange"
		Dim sNativeErrors As String = String.Empty

		Try
			' RowColChange can fire before Initialize has built the table; this guard keeps the
			' handler idle until then.
			If mdtMarketStates Is Nothing Then Exit Sub
			moGrid_SelectionChanged()
		Catch oEx As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrors)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrors, True)
		End Try

	End Sub

	''' <summary>
	''' Runs three checks in order on the current text: a condition needs a symbol, the condition
	''' must parse as an indicator formula, and the host's ValidateSettings handler must accept it.
	''' The first failure raises DisplayWarning and skips the rest.
	''' </summary>
	Private Sub moGrid_SelectionChanged() Handles moGrid.SelectionChanged

		Const ksPROC_NAME As String = "moGrid_SelectionChanged"
		Dim sNativeErrors As String = String.Empty

		Try
			Dim bOK As Boolean = True
			Dim sErrorMsg As String = ""

			If txtMarketCondition.Text.Trim.Length > 0 AndAlso txtMarketSymbol.Text.Trim.Length = 0 Then
				bOK = False
				sErrorMsg = "Specify a symbol for your market condition!"
				RaiseEvent DisplayWarning(sErrorMsg)
			End If

			If bOK AndAlso txtMarketCondition.Text.Trim.Length > 0 Then
				Dim sBuy As String = txtMarketCondition.Text.Trim
				Dim sVBAIndicator As String = Nothing
				Dim colInputIndicators As List(Of Single) = Nothing
				bOK = CPrivoTraMethodBase.ParseIndicatorFormula(sBuy, sVBAIndicator, colInputIndicators, sErrorMsg)

				If Not bOK Then
					sErrorMsg = "Market Condition Indicator Error: " & sErrorMsg
					RaiseEvent DisplayWarning(sErrorMsg)
				End If
			End If

			If bOK Then
				' Passed ByRef so the handler can veto by setting bOK to False and supplying the
				' message.
				RaiseEvent ValidateSettings(bOK, sErrorMsg)

				If Not bOK Then
					RaiseEvent DisplayWarning(sErrorMsg)
				End If
			End If

			' On failure nothing is saved and msMarketState is unchanged. The selection is moved
			' back to the state being edited, found by a case-insensitive name match, so the user
			' stays on it to correct the text.
			If bOK = False Then
				Dim iIni As CIni
				Dim colMarketStates As SortedList(Of Int32, String)

				iIni = CPrivoTraMethodBase.GetIni(msType, msSettings)
				colMarketStates = CPrivoTraMarketStates.GetMarketStates(iIni)
				iIni.Dispose()

				For Each lKey As Int32 In colMarketStates.Keys
					If StrComp(colMarketStates.Item(lKey), msMarketState, vbTextCompare) = 0 Then
						tdbMarketStates.SelectedRows.Clear()
						tdbMarketStates.SelectedRows.Add(lKey)
						Exit For
					End If
				Next lKey
				Exit Sub
			End If

			' Order matters: the text boxes still hold the old state's values and msMarketState
			' still names it, so they are saved there first. Loading the new row before saving
			' would overwrite the text and lose the edits.
			SaveMarketCondition()

			Dim lRow As Int32
			' With zero or several selected rows, the text boxes keep the old state's values and
			' msMarketState is not changed.
			If tdbMarketStates.SelectedRows.Count = 1 Then
				lRow = tdbMarketStates.SelectedRows(0)
				DisplayCurrentState(tdbMarketStates.Columns.Item(0).CellText(lRow))
			End If
		Catch oEx As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrors)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrors, True)
		End Try
	End Sub

	''' <summary>
	''' msMarketState is set before the lookup, so an unknown name still becomes current. In that
	''' case the text boxes keep their old text and no DisplayMarketState event is raised.
	''' </summary>
	Private Sub DisplayCurrentState(ByVal sMarketState As String)
		msMarketState = sMarketState
		Dim iIni As CIni = CPrivoTraMethodBase.GetIni(msType, msSettings)
		Dim oCondition As CPrivoTraMarketState = CPrivoTraMarketStates.GetMarketStateCondition(iIni, msMarketState)
		iIni.Dispose()

		If oCondition Is Nothing Then Exit Sub

		txtMarketCondition.Text = oCondition.VBAIndicator
		txtMarketSymbol.Text = oCondition.MarketSymbol

		RaiseEvent DisplayMarketState(msMarketState)
	End Sub

	''' <summary>
	''' Writes the trimmed text box values into the condition for msMarketState. It does nothing
	''' when no state is current or the ini has no condition of that name.
	''' </summary>
	Public Sub SaveMarketCondition()

		Const ksPROC_NAME As String = "SaveMarketCondition"
		Dim sNativeErrors As String = String.Empty

		Try
			If msMarketState Is Nothing Then Exit Sub
			Dim iIni As CIni = CPrivoTraMethodBase.GetIni(msType, msSettings)
			Dim oCondition As CPrivoTraMarketState = CPrivoTraMarketStates.GetMarketStateCondition(iIni, msMarketState)

			If oCondition Is Nothing Then
				iIni.Dispose()
				Exit Sub
			End If

			oCondition.VBAIndicator = txtMarketCondition.Text.Trim
			oCondition.MarketSymbol = txtMarketSymbol.Text.Trim
			CPrivoTraMarketStates.SaveMarketStateCondition(iIni, oCondition)

			iIni.Dispose()

		Catch oEx As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrors)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrors, False)
		End Try
	End Sub

	Private Sub cmdNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNew.Click

		Const ksPROC_NAME As String = "cmdNew_Click"
		Dim sNativeErrors As String = String.Empty

		Try
			'Save the current state of the window so we can temporarily hide it to make room for 
			'the input box. BD would block the user when executing on separate threads.
			Dim bTopMost As Boolean = CType(Parent, frmThrottleBase).TopMost

			'Don’t display two of BD modal at the same time. This would block the user when executing on separate threads.
			CType(Parent, frmThrottleBase).TopMost = False

			Try

				' A cancelled input box returns an empty string, which the next line treats like
				' no input.
				Dim sMarketState As String = InputBox("Enter the Market State name", "New Market State")
				' Exit Sub inside this Try still runs the Finally, so the parent's TopMost setting
				' is restored.
				If sMarketState Is Nothing OrElse sMarketState.Length = 0 Then Exit Sub

				Dim iIni As CIni = CPrivoTraMethodBase.GetIni(msType, msSettings)
				Dim colMarketStates As SortedList(Of String, CPrivoTraMarketState) = CPrivoTraMarketStates.GetMarketStateConditions(iIni)

				' Uniqueness is checked against the keys of the conditions list read from the ini,
				' not against the grid rows.
				If colMarketStates.ContainsKey(sMarketState) Then
					MsgBox("Market State name needs to be unique")
					iIni.Dispose()
					Exit Sub
				End If

				Dim oState As New CPrivoTraMarketState
				' The new index equals the current count. For example, with three states indexed 0
				' to 2 the new one gets 3 and sorts after them.
				oState.StateIndex = colMarketStates.Count
				oState.MarketStateName = sMarketState
				oState.VBAIndicator = ""
				oState.MarketSymbol = ""
				colMarketStates.Add(oState.MarketStateName, oState)
				CPrivoTraMarketStates.SaveMarketStateConditions(iIni, colMarketStates)

				iIni.Dispose()

				' A row is appended directly instead of rebuilding the grid, which matches the
				' saved order only when the new index is the highest.
				mdtMarketStates.Rows.Add(New Object() {sMarketState, ""})
				tdbMarketStates.Update()
				moGrid.ClearRowSelections()
				moGrid.SelectRow(mdtMarketStates.Rows.Count - 1)


			Finally
				'Restore the last topmost state of the window
				CType(Parent, frmThrottleBase).TopMost = bTopMost
			End Try

		Catch oEx As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrors)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrors, True)
		End Try

	End Sub

	Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click

		Const ksPROC_NAME As String = "cmdDelete_Click"
		Dim sNativeErrors As String = String.Empty

		Try
			'Save the current state of the window so we can temporarily hide it to make room for 
			'the input box. BD would block the user when executing on separate threads.
			Dim bTopMost As Boolean = CType(Parent, frmThrottleBase).TopMost

			'Don’t display two of BD modal at the same time. This would block the user when executing on separate threads.
			CType(Parent, frmThrottleBase).TopMost = False

			Try

				' At least one state must always remain. This check runs before the selection is
				' looked at.
				If mdtMarketStates.Rows.Count <= 1 Then
					MsgBox("You can't delete the last market state.")
					Exit Sub
				End If


				If tdbMarketStates.SelectedRows.Count = 1 Then
					Dim lRow As Int32 = tdbMarketStates.SelectedRows(0)
					Dim sMarketState As String = tdbMarketStates.Columns.Item(0).CellText(lRow)
					' Both No and Cancel abort the delete.
					If MsgBox("Do you really want to delete '" & sMarketState & "'", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.Yes Then Exit Sub

					Dim iIni As CIni = CPrivoTraMethodBase.GetIni(msType, msSettings)
					Dim colMarketStates As SortedList(Of String, CPrivoTraMarketState) = CPrivoTraMarketStates.GetMarketStateConditions(iIni)

					colMarketStates.Remove(sMarketState)
					CPrivoTraMarketStates.SaveMarketStateConditions(iIni, colMarketStates)

					' The order is read back after saving so the rebuilt grid reflects what the
					' ini now holds.
					Dim colState As SortedList(Of Int32, String) = CPrivoTraMarketStates.GetMarketStates(iIni)
					iIni.Dispose()

					UpdateGrid(colState)

					' Selects the first remaining row so a state stays highlighted after the
					' deleted one is gone.
					If mdtMarketStates.Rows.Count > 0 Then
						moGrid.ClearRowSelections()
						moGrid.SelectRow(0)
					End If

					'Remove the settings for the current signal section
					iIni = CPrivoTraMethodBase.GetIni(msType, msSettings)
					' An empty name or "Default" maps to "Settings", and any other name to
					' "Settings_" plus the name; for example "Trend" gives "Settings_Trend".
					Dim sSection As String = "Settings" & If(sMarketState.Length > 0 AndAlso sMarketState <> "Default", "_" & sMarketState, "")
					iIni.DeleteSection(sSection)
					iIni.Dispose()
				End If


			Finally
				'Restore the last topmost state of the window
				CType(Parent, frmThrottleBase).TopMost = bTopMost
			End Try


		Catch oEx As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrors)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrors, True)
		End Try

	End Sub

	Private Sub cmdUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUp.Click

		Const ksPROC_NAME As String = "cmdUp_Click"
		Dim sNativeErrors As String = String.Empty

		Try
			Dim iIni As CIni
			Dim colMarketStates As SortedList(Of Int32, String)
			Dim oConditions As New SortedList(Of String, CPrivoTraMarketState)
			Dim lPrev As Int32 = -1
			Dim lNext As Int32 = -1

			If tdbMarketStates.SelectedRows.Count = 1 Then
				Dim lRow As Int32 = tdbMarketStates.SelectedRows(0)
				Dim sMarketState As String = tdbMarketStates.Columns.Item(0).CellText(lRow)

				iIni = CPrivoTraMethodBase.GetIni(msType, msSettings)
				colMarketStates = CPrivoTraMarketStates.GetMarketStates(iIni)

				' Walks keys in ascending order. lPrev ends as the key just before the selected
				' state and lNext as the selected state's key. If the selected state is first,
				' lPrev stays -1 and nothing moves.
				For Each lIndex As Int32 In colMarketStates.Keys
					If colMarketStates(lIndex) = sMarketState Then
						lNext = lIndex
						Exit For
					Else
						lPrev = lIndex
					End If
				Next lIndex

				If lPrev <> -1 AndAlso lNext <> -1 Then
					'Swap the 2 market state indexes

					'Get the current market conditions
					oConditions = CPrivoTraMarketStates.GetMarketStateConditions(iIni)

					' Swaps the StateIndex values of the two conditions. The reread after saving
					' then returns them in the opposite order. For example, with A=0, B=1, C=2 and
					' C selected, B and C swap indices and the order becomes A, C, B.
					Dim lSwap As Int32 = oConditions.Item(colMarketStates.Item(lNext)).StateIndex
					oConditions.Item(colMarketStates.Item(lNext)).StateIndex = oConditions.Item(colMarketStates.Item(lPrev)).StateIndex
					oConditions.Item(colMarketStates.Item(lPrev)).StateIndex = lSwap
					CPrivoTraMarketStates.SaveMarketStateConditions(iIni, oConditions)
					colMarketStates = CPrivoTraMarketStates.GetMarketStates(iIni)

					iIni.Dispose()
					UpdateGrid(colMarketStates)

					'Restore the selection
					moGrid.ClearRowSelections()
					' Counts row positions while walking the sorted keys, because keys are not
					' assumed to equal row numbers.
					lRow = 0
					For Each lIndex As Int32 In colMarketStates.Keys
						If colMarketStates(lIndex) = sMarketState Then
							moGrid.SelectRow(lRow)
							moGrid.UpdateRowSelections(True)
							Exit For
						End If
						lRow += 1
					Next lIndex
				Else
					' Reached when the state is first or its name is not found; only the ini is
					' released.
					iIni.Dispose()
				End If
			End If

		Catch oEx As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrors)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrors, True)
		End Try

	End Sub

	Private Sub cmdDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDown.Click

		Const ksPROC_NAME As String = "cmdDown_Click"
		Dim sNativeErrors As String = String.Empty

		Try
			Dim iIni As CIni
			Dim colMarketStates As SortedList(Of Int32, String)
			Dim oConditions As New SortedList(Of String, CPrivoTraMarketState)
			Dim lPrev As Int32 = -1
			Dim lNext As Int32 = -1

			' With no selection or several selected rows, the ini is never opened and nothing
			' happens.
			If tdbMarketStates.SelectedRows.Count = 1 Then
				Dim lRow As Int32 = tdbMarketStates.SelectedRows(0)
				Dim sMarketState As String = tdbMarketStates.Columns.Item(0).CellText(lRow)

				iIni = CPrivoTraMethodBase.GetIni(msType, msSettings)
				colMarketStates = CPrivoTraMarketStates.GetMarketStates(iIni)

				' Each key is tested against the name held by the previous key, so lPrev ends on
				' the selected state and lNext on the key after it. For example, with A, B, C and
				' A selected, the second pass finds A at lPrev=0 and sets lNext=1. If the last
				' state is selected, lNext stays -1.
				For Each lIndex As Int32 In colMarketStates.Keys
					If lPrev <> -1 AndAlso colMarketStates(lPrev) = sMarketState Then
						lNext = lIndex
						Exit For
					Else
						lPrev = lIndex
					End If
				Next lIndex

				If lPrev <> -1 AndAlso lNext <> -1 Then
					'Swap the 2 market state indexes

					'Get the current market conditions
					oConditions = CPrivoTraMarketStates.GetMarketStateConditions(iIni)

					' Same index swap as in cmdUp, applied here to the selected state and the one
					' after it, so A, B, C with A selected becomes B, A, C.
					Dim lSwap As Int32 = oConditions.Item(colMarketStates.Item(lNext)).StateIndex
					oConditions.Item(colMarketStates.Item(lNext)).StateIndex = oConditions.Item(colMarketStates.Item(lPrev)).StateIndex
					oConditions.Item(colMarketStates.Item(lPrev)).StateIndex = lSwap
					CPrivoTraMarketStates.SaveMarketStateConditions(iIni, oConditions)
					colMarketStates = CPrivoTraMarketStates.GetMarketStates(iIni)
					iIni.Dispose()
					UpdateGrid(colMarketStates)

					'Restore the selection
					moGrid.ClearRowSelections()
					' Finds the moved state's new row position by counting through the reread key
					' order, then selects it.
					lRow = 0
					For Each lIndex As Int32 In colMarketStates.Keys
						If colMarketStates(lIndex) = sMarketState Then
							moGrid.SelectRow(lRow)
							moGrid.UpdateRowSelections(True)
							Exit For
						End If
						lRow += 1
					Next lIndex
				Else
					iIni.Dispose()
				End If
			End If

		Catch oEx As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrors)
			LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeErrors, True)
		End Try

	End Sub
End Class
