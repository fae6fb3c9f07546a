' Event handlers for a symbol-list editor form that moves symbols from a source outline
' (otlSource) into a profile outline (otlProfile), which is backed by the FocusListEdit table in
' the profile database. Mouse events on the two outlines drive one drag sequence: InitDragging on
' mouse-down, TestDropCapability on move, and TerminateDragging or CancelDragging on release. Text
' boxes start a search or an add when Enter is pressed, and the buttons add or remove single items
' or whole lists in FocusListEdit. UpdateMap diffs the rows recorded in mcolPrevSymbols against
' the current table and pushes the changes to goWorld. Each handler runs inside a Try whose Catch
' filter, FilterNativeException, fills sNativeError so that LogError can append native exception
' details.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports dao
Imports ZenveLor
Imports ZenveLor.modMain
Imports VelnoMex.modStringsVB
Imports ZenveLor.modForms
Imports ZenveLor.modLocalize
Imports ZenveLor.VTBase
Imports ZenveLor.XForms_enum
Imports ZenveLor.UI.XForms
Imports ZenveLor.modCurrencySymbols
Imports ZenveLor.modWorldDB
Imports ZenveLor.modOTError
Imports VelnoMex.modUtilityMain
Imports VelnoMex.CContextMenu
Imports VelnoMex.modDBUtils
Imports VelnoMex.CCurrencySymbol
Imports VelnoMex.modStatusLog
Imports VelnoMex.Utils
Imports VelnoMex.modSecurity

Partial Public Class frmSymbolList
	Inherits System.Windows.Forms.Form
	
	'the outline currently being modified
	
	'list that stores symbols to be written to the profile database upon exit
	
	'record the symbols present when the list was opened
	Private mcolPrevSymbols As System.Collections.Specialized.StringCollection
	
	Public WithEvents txtAddSymbol As System.Windows.Forms.TextBox
	Public WithEvents txtAddGroup As System.Windows.Forms.TextBox
	Public WithEvents txtFindProfileSymbol As System.Windows.Forms.TextBox
	Public WithEvents txtFindSourceSymbol As System.Windows.Forms.TextBox
	''' <summary>
	''' Context menu shown on a right-click in the profile outline; its "RenameGroup0" item is
	''' enabled or disabled for each click, depending on what is selected.
	''' </summary>
	Private WithEvents mnuPopupGroups As New VelnoMex.CContextMenu
	''' <summary>
	''' Menu shown by cmdAdd instead of adding directly when futures or CDS symbols are displayed,
	''' so the user picks how the selected item is added.
	''' </summary>
	Private WithEvents mnuAddFutures As New VelnoMex.CContextMenu
	
#Region "Form events"

	''' <summary>
	''' Ends or cancels a drag over the profile outline. A left-button release hands the drop point
	''' to TerminateDragging. A right-button release cancels any drag and opens the group menu. Any
	''' other button only cancels.
	''' </summary>
	Private Sub otlProfile_MouseUpEvent(ByVal eventSender As Object, ByVal eventArgs As AxMSOutl.OutlineEvents_MouseUpEvent) Handles otlProfile.MouseUpEvent
		
		Dim xAdjust As Integer
		Dim yAdjust As Integer
		Dim oPos As System.Drawing.Point
		
		Dim sNativeError As String = String.Empty
		
		Try
			If eventArgs.button = 1 Then 'left button
				' Outline-relative mouse coordinates are shifted by the outline's Left and Top
				' into form coordinates. No frame offset is added here, unlike in the
				' source-outline handlers.
				xAdjust = eventArgs.x + otlProfile.Left
				yAdjust = eventArgs.y + otlProfile.Top
				TerminateDragging(xAdjust, yAdjust)
				
			ElseIf eventArgs.button = 2 Then 'right button
				CancelDragging()
				' Renaming is allowed only for a selected item at indent 1 or less, which is a
				' top-level row. With no selection (ListIndex -1) or a nested row such as indent
				' 2, the item is disabled.
				If otlProfile.ListIndex = -1 Then
					mnuPopupGroups.Menu("RenameGroup0").Enabled = False
				Else
					If (otlProfile.Indent(otlProfile.ListIndex) > 1) Then
						mnuPopupGroups.Menu("RenameGroup0").Enabled = False
					Else
						mnuPopupGroups.Menu("RenameGroup0").Enabled = True
					End If
				End If
				' Cursor.Position is in screen coordinates, so it is converted to form client
				' coordinates before it is passed to the menu's Show.
				oPos = Me.PointToClient(System.Windows.Forms.Cursor.Position)
				mnuPopupGroups.Show(Me, oPos.X, oPos.Y)
			Else
				CancelDragging()
			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)
		End Try
	End Sub
	
	''' <summary>
	''' Only a left-button press starts a drag from the source outline; other buttons leave the drag
	''' state unchanged.
	''' </summary>
	Private Sub otlSource_MouseDownEvent(ByVal eventSender As Object, ByVal eventArgs As AxMSOutl.OutlineEvents_MouseDownEvent) Handles otlSource.MouseDownEvent
		
		Dim sNativeError As String = String.Empty
		
		Try
			If eventArgs.button = 1 Then 'left button
				'cache the index of the pressed item
				InitDragging(otlSource)
			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)
		End Try
	End Sub
	
	''' <summary>
	''' While the left button is held, asks TestDropCapability whether the point under the cursor
	''' accepts a drop. A move reporting any other button value cancels the drag at once.
	''' </summary>
	Private Sub otlSource_MouseMoveEvent(ByVal eventSender As Object, ByVal eventArgs As AxMSOutl.OutlineEvents_MouseMoveEvent) Handles otlSource.MouseMoveEvent
		
		Dim xAdjust As Integer
		Dim yAdjust As Integer
		
		Dim sNativeError As String = String.Empty
		
		Try
			If eventArgs.button <> 1 Then 'left button
				CancelDragging()
				Exit Sub
			End If
			
			' The source outline sits inside fraSymbolDB, so the frame's Left is added as well.
			' For example, x=10 with otlSource.Left=5 and fraSymbolDB.Left=300 gives 315, while y
			' adds only otlSource.Top.
			xAdjust = eventArgs.x + otlSource.Left + fraSymbolDB.Left
			yAdjust = eventArgs.y + otlSource.Top
			
			TestDropCapability(xAdjust, yAdjust)

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)
		End Try
	End Sub
	
	''' <summary>
	''' Completes a drag that started in the source outline. It uses the same coordinate translation
	''' as the MouseMove handler, so the drop lands where the last drop test was made. Non-left
	''' releases cancel the drag.
	''' </summary>
	Private Sub otlSource_MouseUpEvent(ByVal eventSender As Object, ByVal eventArgs As AxMSOutl.OutlineEvents_MouseUpEvent) Handles otlSource.MouseUpEvent
		
		Dim xAdjust As Integer
		Dim yAdjust As Integer
		
		Dim sNativeError As String = String.Empty
		
		Try
			If eventArgs.button = 1 Then 'left button
				xAdjust = eventArgs.x + otlSource.Left + fraSymbolDB.Left
				yAdjust = eventArgs.y + otlSource.Top
				
				TerminateDragging(xAdjust, yAdjust)
			Else
				CancelDragging()
			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)
		End Try
	End Sub
	
	''' <summary>
	''' Selecting all the text on focus means the next typed search replaces the previous one
	''' instead of appending to it.
	''' </summary>
	Private Sub txtFindProfileSymbol_Enter(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles txtFindProfileSymbol.Enter
		
		Dim sNativeError As String = String.Empty
		
		Try
			txtFindProfileSymbol.SelectionStart = 0
			txtFindProfileSymbol.SelectionLength = Len(txtFindProfileSymbol.Text)

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)
		End Try
	End Sub
	
	''' <summary>
	''' On Enter, selects the whole search text and calls FindSymbol on the profile outline with
	''' that text and an empty third argument; all other keys pass through unchanged.
	''' </summary>
	Private Sub txtFindProfileSymbol_KeyPress(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtFindProfileSymbol.KeyPress
		
		Dim nKeyAscii As Short
		
		Dim sNativeError As String = String.Empty
		
		Try
			nKeyAscii = Asc(eventArgs.KeyChar)
			' The character is uppercased before the Select; this leaves carriage return (13)
			' unchanged, so Enter is still detected.
			nKeyAscii = Asc(UCase(Chr(nKeyAscii)))
			Select Case nKeyAscii
				Case 13 'enter
					'select everything on 'enter'
					txtFindProfileSymbol.SelectionStart = 0
					txtFindProfileSymbol.SelectionLength = Len(txtFindProfileSymbol.Text)
					FindSymbol(otlProfile, txtFindProfileSymbol.Text, "")
			End Select
			If nKeyAscii = 0 Then
				eventArgs.Handled = True
			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)
		End Try
	End Sub
	
	Private Sub txtFindSourceSymbol_Enter(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles txtFindSourceSymbol.Enter
		
		Dim sNativeError As String = String.Empty
		
		Try
			txtFindSourceSymbol.SelectionStart = 0
			txtFindSourceSymbol.SelectionLength = Len(txtFindSourceSymbol.Text)

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)
		End Try
	End Sub
	
	''' <summary>
	''' Same behaviour as the profile search box, but the search runs against the source outline.
	''' </summary>
	Private Sub txtFindSourceSymbol_KeyPress(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtFindSourceSymbol.KeyPress
		
		Dim nKeyAscii As Short
		
		Dim sNativeError As String = String.Empty
		
		Try
			nKeyAscii = Asc(eventArgs.KeyChar)
			nKeyAscii = Asc(UCase(Chr(nKeyAscii)))
			Select Case nKeyAscii
				Case 13 'enter
					'select everything on 'enter'
					txtFindSourceSymbol.SelectionStart = 0
					txtFindSourceSymbol.SelectionLength = Len(txtFindSourceSymbol.Text)
					FindSymbol(otlSource, txtFindSourceSymbol.Text, "")
			End Select
			
			If nKeyAscii = 0 Then
				eventArgs.Handled = True
			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)
		End Try
	End Sub
	
	''' <summary>
	''' Selects the existing text on focus so a new symbol can be typed over it.
	''' </summary>
	Private Sub txtAddSymbol_Enter(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles txtAddSymbol.Enter
		
		Dim sNativeError As String = String.Empty
		
		Try
			txtAddSymbol.SelectionStart = 0
			txtAddSymbol.SelectionLength = Len(txtAddSymbol.Text)

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)
		End Try
	End Sub
	
	''' <summary>
	''' On Enter, adds the typed symbol through AddSymbolToFL, passing enuSymbolTypeInvalid as the
	''' type.
	''' </summary>
	Private Sub txtAddSymbol_KeyPress(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtAddSymbol.KeyPress
		
		Dim nKeyAscii As Short
		
		Dim sNativeError As String = String.Empty
		
		Try
			nKeyAscii = Asc(eventArgs.KeyChar)
			nKeyAscii = Asc(UCase(Chr(nKeyAscii)))
			
			Dim nType As enuSymbolType = enuSymbolType.enuSymbolTypeInvalid
			' Keys.Enter is 13, the carriage-return code. Text that trims to empty, such as "   ",
			' is ignored, so blank symbols are never submitted.
			If nKeyAscii = Keys.Enter And Len(Trim(txtAddSymbol.Text)) > 0 Then
				AddSymbolToFL(nType)
			End If
			
			If nKeyAscii = 0 Then
				eventArgs.Handled = True
			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)
		End Try
	End Sub
	
	''' <summary>
	''' Selects the existing group name on focus so it can be replaced by typing.
	''' </summary>
	Private Sub txtAddGroup_Enter(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles txtAddGroup.Enter
		
		Dim sNativeError As String = String.Empty
		
		Try
			txtAddGroup.SelectionStart = 0
			txtAddGroup.SelectionLength = Len(txtAddGroup.Text)

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)
		End Try
	End Sub
	
	''' <summary>
	''' Calls AddGroup on Enter when the trimmed text is not empty. Unlike the symbol box, the key
	''' is not uppercased first.
	''' </summary>
	Private Sub txtAddGroup_KeyPress(ByVal eventSender As Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtAddGroup.KeyPress
		
		Dim nKeyAscii As Short
		
		Dim sNativeError As String = String.Empty
		
		Try
			nKeyAscii = Asc(eventArgs.KeyChar)
			If nKeyAscii = Keys.Enter And Len(Trim(txtAddGroup.Text)) > 0 Then
				AddGroup()
			End If
			
			If nKeyAscii = 0 Then
				eventArgs.Handled = True
			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)
		End Try
	End Sub
	
#End Region
	
#Region "Button Events"

	''' <summary>
	''' Adds the selected source item to the profile. For futures and CDS display types, the user
	''' must select an item inside a group rather than the group row, and is then shown
	''' mnuAddFutures instead of adding directly.
	''' </summary>
	Private Sub cmdAdd_Click(ByVal Sender As Object, ByVal eventArgs As System.EventArgs) Handles cmdAdd.Click
		
		Dim oPos As System.Drawing.Point
		Dim nIndent As Short
		
		Dim sNativeError As String = String.Empty
		
		Try
			' nIndent stays 0 when nothing is selected, so the group check below passes and the
			' no-selection message further down is shown instead.
			If otlSource.ListIndex >= 0 Then nIndent = otlSource.Indent(otlSource.ListIndex)
			If mnDisplayType = enuSymbolType.enuSymbolTypeFuture OrElse mnDisplayType = enuSymbolType.enuCDS Then
				' Indent 1 is a group row; for futures and CDS the user is told to choose a
				' commodity or crossrate within it, and nothing is added.
				If nIndent = 1 Then
					Dim nResponse As MsgBoxResult = MsgBox(TL("Please select a Commodity/Crossrate in this group"), MsgBoxStyle.Information, "Select Commodity/Crossrate")
					Exit Sub
				End If
			End If
			
			oPos = Me.PointToClient(System.Windows.Forms.Cursor.Position)
			If otlSource.ListIndex >= 0 Then
				' moOutline tells the shared add and remove routines, and the handlers of the
				' add-futures menu, which outline to act on; it must be set before those run.
				moOutline = otlSource
				If mnDisplayType = enuSymbolType.enuSymbolTypeFuture OrElse mnDisplayType = enuSymbolType.enuCDS Then
					mnuAddFutures.Show(Me, oPos.X, oPos.Y)
				Else
					AddDragDropItem()
				End If
			Else
				MsgBox(TL("No symbol or group has been selected! First select the item you want to add. Then click the 'Add' button."), MsgBoxStyle.Exclamation, TL("No symbol or group selected."))
			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)
		End Try
	End Sub
	
	''' <summary>
	''' Removes the selected profile item. moOutline is pointed at otlProfile first, so
	''' RemoveDragDropItem works on the profile side.
	''' </summary>
	Private Sub cmdRemove_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles cmdRemove.Click
		
		Dim sNativeError As String = String.Empty
		
		Try
			If otlProfile.ListIndex >= 0 Then
				moOutline = otlProfile
				RemoveDragDropItem()
			Else
				MsgBox(TL("No symbol or group has been selected! First select the item you want to remove. Then click the 'Remove' button."), MsgBoxStyle.Exclamation, TL("No symbol or group selected."))
			End If

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)
		End Try
	End Sub
	
	''' <summary>
	''' Copies a whole list into FocusListEdit. The list chosen in cmbList is mapped to a database
	''' file via mcolListToFile, and that file's table is linked into the profile database as
	''' SourceData. Matching rows are deleted and all source rows are inserted, then the link is
	''' dropped and the outline and count are rebuilt.
	''' </summary>
	Private Sub cmdAddAll_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles cmdAddAll.Click
		
		Dim sFilePath As String
		Dim sTableName As String
		Dim nNumSymbolsAffected As Integer
		
		Dim sNativeError As String = String.Empty
		
		Try
			'get the db file path and table for this selection
			If Not mcolListToFile.ContainsKey(cmbList.Text) Then Exit Sub
			
			sFilePath = mcolListToFile(cmbList.Text)
			sTableName = ConvertListToTableName(sFilePath, cmbList.Text)
			' An unknown list, empty path or empty table name returns before goMouse.Busy, so no
			' busy cursor is left behind.
			If VB.Len(sFilePath) = 0 Or VB.Len(sTableName) = 0 Then
				Exit Sub
			End If
			
			' Busy is paired with goMouse.Done on the success path and again in the Catch block.
			goMouse.Busy()
			'clear the profile outline control
			otlProfile.Clear()
			
			'create a Source Data table based on the sFilePath passed in
			If DAOTableExists(goGlobals.gdbProfile, "SourceData") Then
				' A SourceData link left from an earlier run is removed so the new link can be
				' created under the same name.
				Call DAODeleteTable(goGlobals.gdbProfile, "SourceData")
			End If
			Call DAOCreateLinkedTable(goGlobals.gdbProfile, "SourceData", sTableName, sFilePath)
			
			Dim sSQL As String
			'delete any symbols for industries not currently selected
			sSQL = "DELETE FROM FocusListEdit WHERE Symbol IN (SELECT Symbol FROM SourceData WHERE SourceData.nvindustry = focuslistedit.nvindustry)"
			' Deletes FocusListEdit rows whose Symbol and NVIndustry both match a source row. The
			' insert that follows then re-adds them once instead of duplicating them, while rows
			' from other lists are kept.
			goGlobals.gdbProfile.Execute(sSQL)
			nNumSymbolsAffected = goGlobals.gdbProfile.RecordsAffected
			'add new symbols for this market
			sSQL = "INSERT INTO FocusListEdit " & "SELECT [SourceData].[Symbol], [SourceData].[Country], [SourceData].[Exchange], " & "      [SourceData].[Type], [SourceData].[Name], [SourceData].[NVIndustry], " & "      [SourceData].[TradeSession], '" & SQLFixup(msDataSource) & "' AS [DataSource], " & "                                    '" & SQLFixup(msDataPath) & "' AS [DataPath] " & "FROM [SourceData]"
			goGlobals.gdbProfile.Execute(sSQL)
			nNumSymbolsAffected = goGlobals.gdbProfile.RecordsAffected
			
			'clean up
			Call DAODeleteTable(goGlobals.gdbProfile, "SourceData")
			
			'populate the profile outline
			Call InitializeTree(msProfilePath, "FocusListEdit", False, otlProfile)
			' The outline is rebuilt from FocusListEdit and the count label refreshed, so both
			' reflect the table after the delete and insert.
			UpdateNumberOfSymbols()
			
			' Marks the edit as unsaved so later code can tell the list changed.
			mbDirty = True
			
			goMouse.Done()

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)
			goMouse.Done()
		End Try
	End Sub
	
	''' <summary>
	''' Empties the profile: clears the outline and deletes every row of FocusListEdit, then
	''' refreshes the count label and marks the list dirty.
	''' </summary>
	Private Sub cmdRemoveAll_Click(ByVal eventSender As Object, ByVal eventArgs As System.EventArgs) Handles cmdRemoveAll.Click
		
		Dim sSQL As String
		
		Dim sNativeError As String = String.Empty
		
		Try
			goMouse.Busy()
			'clear the profile outline control
			otlProfile.Clear()
			
			sSQL = "DELETE FROM FocusListEdit"
			goGlobals.gdbProfile.Execute(sSQL)
			
			UpdateNumberOfSymbols()
			
			mbDirty = True
			
			goMouse.Done()

		Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeError, True)
		End Try
	End Sub

	''' <summary>
	''' Counts the rows of FocusListEdit with COUNT(*), shows the result in lblNumSymbols through
	''' the localized "%1" template, and returns it. It returns 0 without querying when no profile
	''' path is set. A missing database connection is only traced, and the query still runs.
	''' </summary>
	Private Function UpdateNumberOfSymbols() As Integer

		If (goGlobals.gdbProfile Is Nothing) Then Trace.WriteLine("DB connection is nothing in frmSymbolEdit.updateNumberOfSymbols")

		If (msProfilePath = "") Then
			Trace.WriteLine("No profile path set")
			Return 0
		End If

		Dim nNumSymbols As Integer
		Dim sSQL As String = "SELECT COUNT(*) As NumSymbols FROM FocusListEdit"
		Dim rs As dao.Recordset = goGlobals.gdbProfile.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)
		nNumSymbols = rs.Fields("NumSymbols").Value
		rs.Close()
		UpdateNumberOfSymbols = nNumSymbols
		lblNumSymbols.Text = TL("Number of symbols: %1", nNumSymbols)

	End Function
	
	''' <summary>
	''' Syncs goWorld with the edits. Each key is a tab-joined row from PopulateSymbolsFromTable. A
	''' key in mcolPrevSymbols but missing from the table is removed, and a key only in the table is
	''' added. goWorld is reinitialised only when at least one change was made.
	''' </summary>
	Private Sub UpdateMap()
		
		Dim rgsParts() As Object

		Dim colNewSymbols As New System.Collections.Specialized.StringCollection
		PopulateSymbolsFromTable(colNewSymbols, "FocusListEdit")

		Dim bChanged As Boolean = False

		Dim sKey As String
		' mcolPrevSymbols must already hold keys built in the same format, because membership is
		' tested on the whole string. A change to any field, for example Name, counts as one
		' removal plus one addition.
		For Each sKey In mcolPrevSymbols
			If Not colNewSymbols.Contains(sKey) Then
				'this item was removed
				rgsParts = sKey.Split(vbTab.ToCharArray)
				' Key parts are 0 NVIndustry, 1 Symbol, 2 Country, 3 Exchange, 4 Type; removal
				' needs only these five, with Type converted back to an integer.
				goWorld.RemoveSymbol(CStr(rgsParts(1)), CStr(rgsParts(2)), CStr(rgsParts(3)), CInt(rgsParts(4)), CStr(rgsParts(0)), False)
				bChanged = True
			End If
		Next
		For Each sKey In colNewSymbols
			If Not mcolPrevSymbols.Contains(sKey) Then
				'this item was added
				rgsParts = sKey.Split(vbTab.ToCharArray)
				' Addition also uses 5 Name, 6 BaseSymbol, 7 TradeSession (an integer), 8
				' DataSource and 9 DataPath.
				goWorld.AddSymbol(CStr(rgsParts(1)), CStr(rgsParts(2)), CStr(rgsParts(3)), CInt(rgsParts(4)), CStr(rgsParts(5)), CStr(rgsParts(6)), CStr(rgsParts(0)), CInt(rgsParts(7)), CStr(rgsParts(8)), CStr(rgsParts(9)), False, False, False)
				bChanged = True
			End If
		Next

		If bChanged Then
			goWorld.ReInitialize()
		End If

	End Sub

	''' <summary>
	''' Appends one tab-separated key per row of sTable to colSymbols without clearing it first.
	''' Fields are trimmed, in the order NVIndustry, Symbol, Country, Exchange, Type, Name,
	''' BaseSymbol, TradeSession, DataSource, DataPath.
	''' </summary>
	Private Sub PopulateSymbolsFromTable(ByVal colSymbols As System.Collections.Specialized.StringCollection, ByVal sTable As String)

		Dim sSQL As String
		sSQL = "SELECT * FROM [" & sTable & "]"
		Dim rs As dao.Recordset = goGlobals.gdbProfile.OpenRecordset(sSQL, dao.RecordsetTypeEnum.dbOpenDynaset)
		Try
			While Not rs.EOF
				' Nullable fields go through ScreenForNull, which supplies "" or, for
				' TradeSession, "0"; Symbol, Country, Exchange and Type are read directly. Type
				' and TradeSession are written as integer text, so 2 becomes "2".
				colSymbols.Add((CStr(ScreenForNull(rs.Fields("NVIndustry").Value, "")).Trim) & vbTab & CStr(rs.Fields("Symbol").Value).Trim & vbTab & CStr(rs.Fields("Country").Value).Trim & vbTab & CStr(rs.Fields("Exchange").Value).Trim & vbTab & CInt(rs.Fields("Type").Value).ToString & vbTab & CStr(ScreenForNull(rs.Fields("Name").Value, "")).Trim & vbTab & CStr(ScreenForNull(rs.Fields("BaseSymbol").Value, "")).Trim & vbTab & CStr(CInt(ScreenForNull(rs.Fields("TradeSession").Value, "0"))) & vbTab & CStr(ScreenForNull(rs.Fields("DataSource").Value, "")).Trim & vbTab & CStr(ScreenForNull(rs.Fields("DataPath").Value, "")).Trim)
				rs.MoveNext()
			End While
		Finally
			' The recordset is closed in Finally, so a conversion error partway through still
			' releases it before the exception propagates.
			rs.Close()
		End Try
	End Sub

#End Region

End Class
