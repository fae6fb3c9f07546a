' Lets the user build a profile symbol list by dragging rows from a source outline into a profile
' outline, and by dragging profile rows out to remove them. Both outlines use two indent levels:
' level one for group headings and level two for symbols. A left-button mouse down calls
' InitDragging to record the source outline. Mouse moves call TestDropCapability to set the
' pointer, and TerminateDragging then either copies rows into the profile and the FocusListEdit
' table (AddDragDropItem) or deletes them (RemoveDragDropItem). Source rows come from the
' load/save object or from database files in mcolListToFile, and every add, remove or rename sets
' mbDirty.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports ZenveLor
Imports ZenveLor.modLocalize
Imports ZenveLor.modMain
Imports VTProcess110.modOSSettings
Imports VelnoMex.modDBUtils
Imports VelnoMex.modUtility
Imports VelnoMex.modUtilityMain
Imports VelnoMex.modGlobals

Partial Public Class frmSymbolList
	Inherits System.Windows.Forms.Form
	
	
	''' <summary>
	''' True only between InitDragging and CancelDragging or a completed TerminateDragging; while it
	''' is False, TerminateDragging ignores the mouse-up.
	''' </summary>
	Private mbDragging As Boolean
	''' <summary>
	''' Outline the current drag started from, or Nothing when no drag is active; the add and remove
	''' routines read its ListIndex as the dragged row.
	''' </summary>
	Private moOutline As AxMSOutl.AxOutline
	''' <summary>
	''' Maps a list display name to the database file that holds it; GetSymbolInfo asks the
	''' load/save object for any list name not found here.
	''' </summary>
	Private mcolListToFile As SortedList(Of String, String)
	Private mbDirty As Boolean
	Private msProfilePath As String
	Private moLoadSave As ZenveLor.INSLoadSave
	Private msDataSource As String
	Private msDataPath As String
	Private mnDisplayType As enuSymbolType
	''' <summary>
	''' Group name to row index, recorded when AddSymbolToControl creates a missing group; a name is
	''' only added after FindGroup failed to find it, so keys stay unique.
	''' </summary>
	Private moSourceGroupList As New SortedList(Of String, Short)
	Public WithEvents otlProfile As AxMSOutl.AxOutline
	Friend WithEvents fraSymbolDB As System.Windows.Forms.GroupBox
	Public WithEvents cmbList As System.Windows.Forms.ComboBox
	Public WithEvents otlSource As AxMSOutl.AxOutline
	
	''' <summary>
	''' Returns -1 for any data source other than Dalriza and for unknown list names. With
	''' bCommAndFutureOnly, stock, index and fund lists also return -1. Names are matched
	''' case-insensitively.
	''' </summary>
	Private Function GetSymbolTypeFromDisplayName(ByVal bCommAndFutureOnly As Boolean) As enuSymbolType
		
		If StrComp(msDataSource, "Dalriza", CompareMethod.Text) <> 0 Then
			GetSymbolTypeFromDisplayName = -1
			Exit Function
		End If
		
		If bCommAndFutureOnly Then
			' Only the five futures and forex list names are accepted here; two different names
			' both map to the future type.
			If StrComp(cmbList.Text, "FOREX Crossrates", CompareMethod.Text) = 0 Then
				GetSymbolTypeFromDisplayName = enuSymbolType.enuSymbolTypeForex
			ElseIf StrComp(cmbList.Text, "Commodities", CompareMethod.Text) = 0 Then 
				GetSymbolTypeFromDisplayName = enuSymbolType.enuSymbolTypeFuture
			ElseIf StrComp(cmbList.Text, "GXTrader", CompareMethod.Text) = 0 Then 
				GetSymbolTypeFromDisplayName = enuSymbolType.enuSymbolTypeFuture
			ElseIf StrComp(cmbList.Text, "FOREX Contracts", CompareMethod.Text) = 0 Then 
				GetSymbolTypeFromDisplayName = enuSymbolType.enuSymbolTypeFutureOption
			ElseIf StrComp(cmbList.Text, "Futures Contracts", CompareMethod.Text) = 0 Then 
				GetSymbolTypeFromDisplayName = enuSymbolType.enuSymbolTypeOption
			Else
				GetSymbolTypeFromDisplayName = -1
			End If
		Else
			If StrComp(cmbList.Text, "FOREX Crossrates", CompareMethod.Text) = 0 Then
				GetSymbolTypeFromDisplayName = enuSymbolType.enuSymbolTypeForex
			ElseIf StrComp(cmbList.Text, "Commodities", CompareMethod.Text) = 0 Then 
				GetSymbolTypeFromDisplayName = enuSymbolType.enuSymbolTypeFuture
			ElseIf StrComp(cmbList.Text, "GXTrader", CompareMethod.Text) = 0 Then 
				GetSymbolTypeFromDisplayName = enuSymbolType.enuSymbolTypeFuture
			ElseIf StrComp(cmbList.Text, "FOREX Contracts", CompareMethod.Text) = 0 Then 
				GetSymbolTypeFromDisplayName = enuSymbolType.enuSymbolTypeFutureOption
			ElseIf StrComp(cmbList.Text, "Futures Contracts", CompareMethod.Text) = 0 Then 
				GetSymbolTypeFromDisplayName = enuSymbolType.enuSymbolTypeOption
			ElseIf StrComp(cmbList.Text, "All Stocks", CompareMethod.Text) = 0 Then 
				GetSymbolTypeFromDisplayName = enuSymbolType.enuSymbolTypeComposite
			ElseIf StrComp(cmbList.Text, "Indexes", CompareMethod.Text) = 0 Then 
				GetSymbolTypeFromDisplayName = enuSymbolType.enuSymbolTypeIndex
			ElseIf StrComp(cmbList.Text, "Funds (A-L)", CompareMethod.Text) = 0 Or StrComp(cmbList.Text, "Funds (M-Z)", CompareMethod.Text) = 0 Then 
				GetSymbolTypeFromDisplayName = enuSymbolType.enuSymbolTypeFund
			Else
				GetSymbolTypeFromDisplayName = -1
			End If
		End If
		
	End Function
	
	''' <summary>
	''' Fills oOutline with the symbols of list sList as level-one headings over level-two symbols,
	''' taking the text from column 0 of the data that moLoadSave.GetSymbols returns.
	''' </summary>
	Private Sub InitializeTreeByDataSource(ByVal sList As String, ByVal oOutline As AxMSOutl.AxOutline)
		Dim SortedArray() As String
		Dim sCountry As String
		Dim sExchange As String
		Dim sName As String
		Dim SortedData(,) As Object
		Dim nSymbols As Integer
		Dim nSortColumn As Short
		Dim save_Renamed As String
		Dim save As String
		Dim lRow As Integer
		Dim bSort As Boolean
		Dim sSymbol As String
		Dim bDev As Boolean
		Dim saData() As String
		Dim naType() As enuFieldType
		
		' The outline is cleared before any check, so every early exit below leaves it empty.
		oOutline.Clear()
		
		'This is a hack to get the Development list to work just like the prod list since the old code here simply
		'sorted the list, this is mimicking the old code the old wrong
		If StrComp(moLoadSave.VendorName, "CSI", CompareMethod.Text) = 0 Then
			' For these file-based vendors the folder must hold the master file; if it does not,
			' the user sees a message and the tree stays empty.
			If System.IO.File.Exists(sList & "\Qmaster") Then
				bDev = True
			Else
				MsgBox(modLocalize.TL("Invalid CSI path"), MsgBoxStyle.Information, modLocalize.TL("Invalid Path"))
				Exit Sub
			End If
		End If
		
		If StrComp(moLoadSave.VendorName, "metastock", CompareMethod.Text) = 0 Then
			If System.IO.File.Exists(sList & "\master") Then
				bDev = True
			Else
				MsgBox(modLocalize.TL("Invalid MetaStock path"), MsgBoxStyle.Information, modLocalize.TL("Invalid Path"))
				Exit Sub
			End If
		End If
		Dim nFields As Integer
		Dim sFieldList As String
		moLoadSave.GetSymbols(sList, nSymbols, nSortColumn, saData, naType, SortedData)
		' An empty or failed symbol fetch leaves the outline cleared.
		If nSymbols <= 0 Then Exit Sub
		
		' At most 16351 symbols are shown; any rows beyond that are dropped.
		If nSymbols > 16351 Then nSymbols = 16351
		ReDim SortedArray(nSymbols - 1)
		For lRow = 0 To nSymbols - 1
			SortedArray(lRow) = SortedData(lRow, 0)
		Next lRow
		
		' Only the two file-based vendors are sorted here; other sources keep the row order
		' GetSymbols returned.
		If bDev Then
			Array.Sort(SortedArray)
		End If
		
		'Loop through the array
		For lRow = 0 To nSymbols - 1
			
			sSymbol = SortedArray(lRow)
			
			'Since we want to show MISC at the end of the CSI/metastock lists
			If nSymbols < 1000 Then
				save_Renamed = sList
			Else
				save_Renamed = VB.Left(sSymbol, 1)
			End If
			
			' An empty symbol, or an empty sList in the small-list case, is grouped under the
			' localized misc heading.
			If Len(save_Renamed) = 0 Then save_Renamed = modLocalize.TL("Misc Group")
			' A heading is emitted only when it differs case-insensitively from the previous one;
			' save starts as Nothing, so the first symbol always gets a heading.
			If StrComp(save, save_Renamed, CompareMethod.Text) <> 0 Then
				sFieldList = save_Renamed
				oOutline.AddItem(sFieldList)
				oOutline.Indent(oOutline.ListCount - 1) = 1
				save = save_Renamed
			End If
			
			' A failing AddItem is swallowed and the loop moves on to the next symbol.
			Try
				oOutline.AddItem(sSymbol)
			Catch ex As Exception
			End Try
			
			oOutline.Indent(oOutline.ListCount - 1) = 2
			
		Next 
		
		'Only do this for smaller list or things will be too slow
		If nSymbols < 1000 Then
			For lRow = 0 To oOutline.ListCount - 1
				oOutline.Expand(lRow) = True
			Next 
		End If
		
		' Selecting the first row gives later drag code a valid ListIndex.
		If oOutline.ListCount > 0 Then oOutline.ListIndex = 0
		
	End Sub
	
	''' <summary>
	''' Collapses every row and selects the row whose symbol matches sSymbol, preferring a match
	''' under group sGroup, then expands that row's heading. Example: "XYZ" under groups "A" and "B"
	''' with sGroup "B" selects the "B" row; with sGroup empty it selects the last "XYZ" row found.
	''' </summary>
	Private Sub FindSymbol(ByVal oOutline As AxMSOutl.AxOutline, ByVal sSymbol As String, ByVal sGroup As String)
		Dim lRow As Short
		Dim sItem As String
		Dim sReturn As String
		Dim bFound As Boolean
		Dim nIndex As Integer
		Dim nItem2 As Integer
		Dim nItem1 As Integer
		
		goMouse.Busy()
		
		nIndex = -1
		sGroup = sGroup.Trim
		
		For lRow = 0 To oOutline.ListCount - 1
			
			' Every row is collapsed while scanning; only the heading of the chosen row is
			' expanded again below.
			oOutline.Expand(lRow) = False
			
			'Get the text
			sItem = oOutline.List(lRow)
			' Unless the list shows groups, text after the first tab is a description and is left
			' out of the compare.
			nItem2 = sItem.IndexOf(vbTab)
			If nItem2 <> -1 And mnDisplayType <> enuSymbolType.enuSymbolTypeGroup Then
				'Compare the symbol with the first part of the string
				'Remember that old lists contain Symbol, description tabs
				sItem = sItem.Substring(0, nItem2)
			End If
			
			sItem = sItem.Trim 'Remove leading/trailing spaces before compare
			
			If StrComp(sItem, sSymbol, CompareMethod.Text) = 0 Then
				
				'Also compare to the saved symbol's group
				If Len(sGroup) > 0 And StrComp(GetGroup(oOutline, lRow), sGroup, CompareMethod.Text) = 0 Then
					nIndex = lRow
					Exit For
				End If
				
				'Store in case there is no group or the group does not match
				nItem1 = lRow
				
			End If
			
		Next 
		
		' When nothing matches at all, nItem1 is still 0, so the first row gets selected.
		If nIndex = -1 Then nIndex = nItem1
		
		If nIndex >= 0 Then
			lRow = nIndex
			' Walks upward from the chosen row to the nearest level-one heading and expands it so
			' the selection is visible.
			Do While lRow >= 0 And Not bFound
				If oOutline.Indent(lRow) = enuOLLevels.olLevelOne Then
					oOutline.Expand(lRow) = True
					bFound = True
				End If
				lRow = lRow - 1
			Loop
		End If
		
		'Select the item in the outline control
		oOutline.ListIndex = nIndex
		
		goMouse.Done()
		
	End Sub
	
	''' <summary>
	''' Returns the top-level heading of a row: the part of its full path before the first
	''' separator. With separator "\", "A\AA" gives "A", and a heading row, having no separator,
	''' returns its own text.
	''' </summary>
	Private Function GetGroup(ByVal oOutline As AxMSOutl.AxOutline, ByVal nIndex As Short) As String
		Dim sPath As String
		Dim lSep As Integer
		
		'Add the group and symbol to the select items collection
		sPath = oOutline.FullPath(nIndex)
		lSep = InStr(sPath, oOutline.PathSeparator)
		If lSep > 0 Then sPath = VB.Left(sPath, lSep - 1)
		
		GetGroup = sPath
		
	End Function
	
	Private Function GetSymbolInfo(ByVal sSymbol As String, ByVal sList As String, ByRef sCountry As String, ByRef sExchange As String, ByRef nType As enuSymbolType, ByRef sName As String, ByRef sBaseSymbol As String, ByRef nTradeSession As Short) As Boolean
		' Same lookup with an empty group.
		Return GetSymbolInfo(sSymbol, sList, sCountry, sExchange, nType, sName, sBaseSymbol, "", nTradeSession)
	End Function
	
	''' <summary>
	''' Returns False when sList is empty or maps to the "Commodities" table, and otherwise returns
	''' what the chosen source returns.
	''' </summary>
	Private Function GetSymbolInfo(ByVal sSymbol As String, ByVal sList As String, ByRef sCountry As String, ByRef sExchange As String, ByRef nType As enuSymbolType, ByRef sName As String, ByRef sBaseSymbol As String, ByRef sGroup As String, ByRef nTradeSession As Short) As Boolean
		Dim dDB As dao.Database
		Dim sTable As String
		Dim oSymbolInfo As ZenveLor.TypeSymbolInfo
		
		If Len(sList) = 0 Then Exit Function
		
		'If the symbol list is being loaded from a different source i.e CSI, River
		'then we ask the load/save object instead of the DAO code just below
		If Not mcolListToFile.ContainsKey(sList) Then
			nTradeSession = 0
			' With no load/save object the result stays False and only nTradeSession is reset.
			If Not moLoadSave Is Nothing Then
				GetSymbolInfo = moLoadSave.GetSymbolInfo(sList, sSymbol, oSymbolInfo)
				sName = oSymbolInfo.sName
				sCountry = oSymbolInfo.sCountry
				sExchange = oSymbolInfo.sExchange
				nType = oSymbolInfo.nSymbolType
				' This path never supplies a base symbol.
				sBaseSymbol = ""
			End If
		Else
			Dim sFile As String
			sFile = mcolListToFile.Item(sList)
			
			' The table name comes from both the database file and the list name.
			sTable = ConvertListToTableName(sFile, sList)
			
			If StrComp(sTable, "Commodities", CompareMethod.Text) = 0 Then Exit Function
			
			'Open the database
			dDB = goDBEngine.OpenDatabase(sFile)
			
			' The database is opened for each call and closed in Finally even when the lookup
			' throws.
			Try
				'Get symbol information
				GetSymbolInfo = GetSymbolInfoFromDBDAO(dDB, sTable, sSymbol, sCountry, sExchange, nType, sName, sBaseSymbol, sGroup, nTradeSession)
			Finally
				dDB.Close()
			End Try
			
		End If
		
	End Function
	
	Private Function AddSymbol(ByVal sItem As String, ByVal bGroup As Boolean) As String
		' Always targets the profile outline with no parent group.
		Return AddSymbolToControl(sItem, bGroup, "", otlProfile)
	End Function
	
	''' <summary>
	''' Inserts sItem as a heading (bGroup) or a symbol next to the current selection of oOutLine,
	''' selects the new row and returns the top-level group that row ends up under.
	''' </summary>
	Private Function AddSymbolToControl(ByVal sItem As String, ByVal bGroup As Boolean, ByVal sGroup As String, ByRef oOutLine As AxMSOutl.AxOutline) As String
		Dim lIndex As Short
		Dim nRow As Short
		Dim bFound As Boolean
		
		goMouse.Busy()
		
		' A symbol with a named group that FindGroup does not know first gets that heading created
		' by a recursive call; the heading's row is then recorded.
		If Not bGroup AndAlso sGroup.Length > 0 Then
			bFound = FindGroup(sGroup, oOutLine, nRow)
			If Not bFound Then
				'If there is no group, add the group first so the symbol is put under it in the profile list
				AddSymbolToControl(sGroup, True, "", oOutLine)
				moSourceGroupList.Add(sGroup, oOutLine.ListIndex)
			End If
		End If
		
		sItem = Trim(sItem)
		
		If bGroup Then
			
			' Moves the selection past the current heading's children so the new heading lands
			' after them. Example: rows A(1), AA(2), AB(2), B(1) with row 0 selected: lIndex stops
			' at 3, a level-one row, so ListIndex becomes 2 and the new heading goes in before B.
			If oOutLine.ListCount > 0 And oOutLine.ListIndex >= 0 And oOutLine.ListIndex < oOutLine.ListCount - 1 Then
				lIndex = oOutLine.ListIndex
				Do 
					lIndex = lIndex + 1
				Loop While oOutLine.Indent(lIndex) = enuOLLevels.olLevelTwo And lIndex < oOutLine.ListCount - 1
				If oOutLine.Indent(lIndex) = enuOLLevels.olLevelOne Then
					oOutLine.ListIndex = lIndex - 1
				Else
					oOutLine.ListIndex = lIndex
				End If
			End If
			
		Else
			' Symbols are stored in upper case; headings keep their case.
			sItem = sItem.ToUpper
			' A symbol added to an empty outline needs a heading first: the source outline uses
			' the symbol's first character, while any other outline gets the misc heading in the
			' profile.
			If oOutLine.ListCount = 0 Then
				If oOutLine Is otlSource Then
					sGroup = sItem.Substring(0, 1)
					oOutLine.AddItem(sGroup, oOutLine.ListIndex + 1)
					oOutLine.Indent(oOutLine.ListIndex + 1) = enuOLLevels.olLevelOne
					oOutLine.ListIndex = oOutLine.ListIndex + 1
				Else
					sGroup = AddSymbol(modLocalize.TL("Misc Group"), True)
				End If
			End If
			If oOutLine.ListIndex = -1 Then
				oOutLine.ListIndex = 0
			End If
		End If
		
		If oOutLine Is otlProfile Then
			
			' When the group was found, the symbol is inserted right below the recorded heading
			' row.
			If bFound Then
				oOutLine.ListIndex = nRow
			End If
			
			oOutLine.AddItem(sItem, oOutLine.ListIndex + 1)
			oOutLine.Indent(oOutLine.ListIndex + 1) = IIf(bGroup, enuOLLevels.olLevelOne, enuOLLevels.olLevelTwo)
			oOutLine.ListIndex = oOutLine.ListIndex + 1
			
		Else
			' Outlines other than the profile insert at the current index rather than after it.
			oOutLine.AddItem(sItem, oOutLine.ListIndex)
			oOutLine.Indent(oOutLine.ListIndex - 1) = IIf(bGroup, enuOLLevels.olLevelOne, enuOLLevels.olLevelTwo)
			oOutLine.ListIndex = oOutLine.ListIndex - 1
		End If
		
		' Callers store this group with the symbol, for example in AddDragDropItem.
		AddSymbolToControl = GetGroup(oOutLine, oOutLine.ListIndex)
		
		mbDirty = True
		
		goMouse.Done()
		
	End Function
	
	''' <summary>
	''' Looks only in moSourceGroupList, not in the outline rows; returns False and leaves nIndex
	''' unchanged when the trimmed name is absent.
	''' </summary>
	Private Function FindGroup(ByVal sGroup As String, ByVal oOutline As AxMSOutl.AxOutline, ByRef nIndex As Short) As Boolean
		sGroup = sGroup.Trim
		If moSourceGroupList.Count > 0 Then
			If moSourceGroupList.ContainsKey(sGroup) Then
				nIndex = moSourceGroupList.Item(sGroup)
				Return True
			End If
		End If
	End Function
	
	''' <summary>
	''' Copies the dragged row into the profile; for a heading it also copies every following deeper
	''' row. Example: dragging heading "A" copies "A", then each level-two child, and stops at the
	''' next level-one row. A dragged symbol makes one pass.
	''' </summary>
	Private Sub AddDragDropItem()
		Dim nChildren As Short
		Dim sGroup As String
		Dim sCountry As String
		Dim sExchange As String
		Dim sName As String
		Dim sBaseSymbol As String
		Dim sKey As String
		Dim nType As enuSymbolType
		Dim bGroup As Boolean
		Dim bSymbolAdded As Boolean
		Dim lRow As Short
		Dim nLevel As Short
		Dim nItem As Short
		Dim sItem As String
		Dim nTradeSession As Short
		
		goMouse.Busy()
		
		nItem = moOutline.ListIndex
		nLevel = moOutline.Indent(nItem)
		' nChildren keeps the starting level; the loop continues only while later rows are deeper
		' than it.
		nChildren = nLevel
		
		Do
			
			'Get values
			bGroup = nLevel = enuOLLevels.olLevelOne
			sItem = moOutline.List(nItem)
			If nLevel = enuOLLevels.olLevelTwo AndAlso mnDisplayType <> enuSymbolType.enuSymbolTypeGroup AndAlso sItem.IndexOf(vbTab) >= 0 Then
				sItem = sItem.Substring(0, sItem.IndexOf(vbTab)).Trim
			End If
			
			' The group returned here is the group the symbol is saved under below.
			sGroup = AddSymbol(sItem, bGroup)
			
			sCountry = ""
			sExchange = ""
			nType = enuSymbolType.enuSymbolTypeInvalid
			' Rows the list has no information for are added to the outline but are not written to
			' the table.
			If GetSymbolInfo(sItem, cmbList.Text, sCountry, sExchange, nType, sName, sBaseSymbol, nTradeSession) Then
				If Len(sCountry) = 0 Then sCountry = goTradePeriodMgr.DefaultCountry
				If (Len(sExchange) = 0) Or (StrComp(sExchange, "N/A", CompareMethod.Text) = 0) Then sExchange = goTradePeriodMgr.DefaultExchange
				' Missing country, exchange or type fall back to the trade-period defaults and the
				' stock type.
				If nType = enuSymbolType.enuSymbolTypeInvalid Or nType = 0 Then nType = enuSymbolType.enuSymbolTypeStock
				
				'Now it is possible to have the same symbol in multiple groups.  As a result we want to also check the group when adding the symbol.
				'Here we need to send the group
				If AddSymbolToDBDAO(goGlobals.gdbProfile, "FocusListEdit", sItem, sCountry, sExchange, nType, sName, sBaseSymbol, sGroup, nTradeSession, msDataSource, msDataPath) Then
					bSymbolAdded = True
				End If
			End If
			
			nItem = nItem + 1
			
			If nItem < moOutline.ListCount Then nLevel = moOutline.Indent(nItem)
			
		Loop While nItem < moOutline.ListCount And nLevel > nChildren
		
		' The profile outline is rebuilt from the database only when at least one row was written.
		If bSymbolAdded Then
			'Reload the profile list
			InitializeTree(msProfilePath, "FocusListEdit", False, otlProfile)
		End If
		
		'Position on the symbol
		FindSymbol(otlProfile, sItem, sGroup)
		
		'Update the symbol count
		UpdateNumberOfSymbols()
		
		mbDirty = True
		
		goMouse.Done()
		
	End Sub
	
	''' <summary>
	''' Deletes the dragged profile row from FocusListEdit and from the outline. It is only called
	''' when the drag started in the profile, so moOutline's index matches otlProfile.
	''' </summary>
	Private Sub RemoveDragDropItem()
		Dim sSQL As String
		Dim nItem As Short
		
		goMouse.Busy()
		
		nItem = moOutline.ListIndex
		' A heading removes every row of that group; a symbol removes only that symbol within its
		' own group. Values go through SQLFixup before being quoted.
		If otlProfile.Indent(nItem) = 1 Then
			sSQL = "DELETE FROM FocusListEdit WHERE NVIndustry='" & SQLFixup(otlProfile.List(nItem)) & "'"
		Else
			sSQL = "DELETE FROM FocusListEdit WHERE Symbol = '" & SQLFixup(otlProfile.List(nItem)) & "' AND NVIndustry='" & SQLFixup(GetGroup(otlProfile, nItem)) & "'"
		End If
		
		goGlobals.gdbProfile.Execute(sSQL)
		otlProfile.RemoveItem(nItem)
		
		'Update the symbol count
		UpdateNumberOfSymbols()
		
		mbDirty = True
		
		goMouse.Done()
		
	End Sub
	
	''' <summary>
	''' Records the source outline and copies its mouse pointer into the global mouse state.
	''' </summary>
	Private Sub InitDragging(ByVal oOutline As AxMSOutl.AxOutline)
		moOutline = oOutline
		mbDragging = True
		goMouse.Pointer = oOutline.MousePointer
	End Sub
	
	Private Sub CancelDragging()
		moOutline = Nothing
		mbDragging = False
		goMouse.Done()
	End Sub
	
	''' <summary>
	''' A drop is allowed over a different outline, or over the recycle bin when dragging from the
	''' profile. Example: dragging from the source outline over the recycle bin gives the no-drop
	''' pointer.
	''' </summary>
	Private Sub TestDropCapability(ByVal fX As Single, ByVal fY As Single)
		Dim oOutline As AxMSOutl.AxOutline
		Dim bCapable As Boolean
		Dim bRecycleBin As Boolean
		
		oOutline = ConvertMouseToControl(fX, fY, bRecycleBin)
		bCapable = ((moOutline IsNot oOutline) And (oOutline IsNot Nothing)) Or (moOutline Is otlProfile) And bRecycleBin
		
		If bCapable Then
			goMouse.Done()
			goMouse.DropSupported = True
			goMouse.Pointer = enuMousePointers.enuArrow
		Else
			goMouse.Done()
			goMouse.Pointer = enuMousePointers.enuNoDrop
			goMouse.DropSupported = False
		End If
		
	End Sub
	
	''' <summary>
	''' Performs the drop: a profile row dropped anywhere but the profile, including the recycle
	''' bin, is removed; a source row dropped on the profile is added. Any other combination does
	''' nothing.
	''' </summary>
	Private Sub TerminateDragging(ByVal fX As Single, ByVal fY As Single)
		Dim bRecycleBin As Boolean
		Dim oOutline As AxMSOutl.AxOutline
		
		If Not mbDragging Then Exit Sub
		goMouse.Done()
		If moOutline Is Nothing Then Exit Sub
		If moOutline.ListIndex = -1 Then Exit Sub
		If moOutline Is oOutline Then Exit Sub
		
		oOutline = ConvertMouseToControl(fX, fY, bRecycleBin)
		' Drops outside both outlines and outside the recycle bin are ignored.
		If oOutline Is Nothing And Not bRecycleBin Then Exit Sub
		
		If moOutline Is otlProfile Then
			If oOutline IsNot otlProfile Then RemoveDragDropItem()
		Else
			If moOutline Is otlSource And oOutline Is otlProfile Then
				AddDragDropItem()
			Else
				Exit Sub
			End If
		End If
		
		moOutline = Nothing
		mbDragging = False
		
	End Sub
	
	Private Function ConvertMouseToControl(ByVal fX As Single, ByVal fY As Single, ByRef bRecycleBin As Boolean) As AxMSOutl.AxOutline
		
		'Converts the mouse coordinates to the outline control that the mouse pointer
		'is currently over.
		
		bRecycleBin = False
		
		' Coordinates are relative to the form. otlSource sits inside fraSymbolDB, so its
		' edges are offset by the frame's Left and Top. Returns Nothing for the recycle bin or any other
		' spot; the profile list is tested first.
		If (fX >= otlProfile.Left) And (fX <= otlProfile.Left + otlProfile.Width) And (fY >= otlProfile.Top) And (fY <= otlProfile.Top + otlProfile.Height) Then
			ConvertMouseToControl = otlProfile
		ElseIf (fX >= otlSource.Left + fraSymbolDB.Left) And (fX <= otlSource.Left + fraSymbolDB.Left + otlSource.Width) And (fY >= otlSource.Top + fraSymbolDB.Top) And (fY <= otlSource.Top + fraSymbolDB.Top + otlSource.Height) Then 
			ConvertMouseToControl = otlSource
		ElseIf (fX >= picRecycleBin.Left) And (fX <= picRecycleBin.Left + picRecycleBin.Width) And (fY >= picRecycleBin.Top) And (fY <= picRecycleBin.Top + picRecycleBin.Height) Then 
			bRecycleBin = True
		End If
		
	End Function
	
	''' <summary>
	''' Renames the selected heading in both the FocusListEdit table and the outline. Empty input,
	''' which is also what Cancel returns, leaves both unchanged.
	''' </summary>
	Public Sub mnuRenameGroup_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
		Const PROC_NAME As String = "mnuRenameGroup_Click"
		Dim strFuncCatch As String = String.Empty
		Try

		Dim sSQL As String
		Dim sGroup As String
		Dim lID As Integer
		sGroup = InputBox(TL("Enter the new name of the group."), TL("Rename Group '%1'", otlProfile.List(otlProfile.ListIndex)))
		If Len(sGroup) = 0 Then Exit Sub
		sSQL = "UPDATE FocusListEdit SET NVIndustry = '" & SQLFixup(sGroup) & "' WHERE NVIndustry = '" & SQLFixup(otlProfile.List(otlProfile.ListIndex)) & "'"
		goGlobals.gdbProfile.Execute(sSQL)
		lID = goGlobals.gdbProfile.RecordsAffected
		otlProfile.List(otlProfile.ListIndex) = sGroup
		mbDirty = True
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strFuncCatch)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & strFuncCatch, True)
		End Try
	End Sub

	''' <summary>
	''' Moves the selection to the collapsed row so later menu and drag actions apply to it.
	''' </summary>
	Private Sub otlProfile_Collapse(ByVal eventSender As System.Object, ByVal eventArgs As AxMSOutl.OutlineEvents_CollapseEvent) Handles otlProfile.Collapse
		Const PROC_NAME As String = "otlProfile_Collapse"
		Dim strFuncCatch As String = String.Empty
		Try

		otlProfile.ListIndex = eventArgs.listIndex
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strFuncCatch)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & strFuncCatch, True)
		End Try
	End Sub

	Private Sub otlSource_Collapse(ByVal eventSender As System.Object, ByVal eventArgs As AxMSOutl.OutlineEvents_CollapseEvent) Handles otlSource.Collapse
		Const PROC_NAME As String = "otlSource_Collapse"
		Dim strFuncCatch As String = String.Empty
		Try

		' Keeps the source selection on the row the user collapsed.
		otlSource.ListIndex = eventArgs.listIndex
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strFuncCatch)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & strFuncCatch, True)
		End Try
	End Sub
	
	''' <summary>
	''' Moves the selection to the expanded row, matching the collapse handler.
	''' </summary>
	Private Sub otlProfile_ExpandEvent(ByVal eventSender As System.Object, ByVal eventArgs As AxMSOutl.OutlineEvents_ExpandEvent) Handles otlProfile.ExpandEvent
		Const PROC_NAME As String = "otlProfile_ExpandEvent"
		Dim strFuncCatch As String = String.Empty
		Try

		otlProfile.ListIndex = eventArgs.listIndex
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strFuncCatch)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & strFuncCatch, True)
		End Try
	End Sub

	Private Sub otlSource_ExpandEvent(ByVal eventSender As System.Object, ByVal eventArgs As AxMSOutl.OutlineEvents_ExpandEvent) Handles otlSource.ExpandEvent
		Const PROC_NAME As String = "otlSource_ExpandEvent"
		Dim strFuncCatch As String = String.Empty
		Try

		otlSource.ListIndex = eventArgs.listIndex
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strFuncCatch)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & strFuncCatch, True)
		End Try
	End Sub
	
	''' <summary>
	''' Only the left button (1) starts a drag from the profile.
	''' </summary>
	Private Sub otlProfile_MouseDownEvent(ByVal eventSender As System.Object, ByVal eventArgs As AxMSOutl.OutlineEvents_MouseDownEvent) Handles otlProfile.MouseDownEvent
		Const PROC_NAME As String = "otlProfile_MouseDownEvent"
		Dim strFuncCatch As String = String.Empty
		Try

		If eventArgs.button = 1 Then
			InitDragging(otlProfile)
		End If
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strFuncCatch)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & strFuncCatch, True)
		End Try
	End Sub
	
	Private Sub otlProfile_MouseMoveEvent(ByVal eventSender As System.Object, ByVal eventArgs As AxMSOutl.OutlineEvents_MouseMoveEvent) Handles otlProfile.MouseMoveEvent
		Const PROC_NAME As String = "otlProfile_MouseMoveEvent"
		Dim strFuncCatch As String = String.Empty
		Try

		' Moving without the left button held ends any pending drag.
		If eventArgs.button <> 1 Then
			CancelDragging()
			Exit Sub
		End If
		' Adding the outline's Left and Top turns control coordinates into the form coordinates
		' that ConvertMouseToControl tests.
		TestDropCapability((otlProfile.Left + eventArgs.x), (otlProfile.Top + eventArgs.y))
		Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strFuncCatch)
			modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & strFuncCatch, True)
		End Try
	End Sub
End Class
