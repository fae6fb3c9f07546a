' Adds symbols and groups to the focus-list outline otlProfile and its FocusListEdit table, and
' checks how they are placed. The add-symbol button runs AddSymbolToFL, which looks up the typed
' symbol, falls back to the mfrmSymbol dialog, places it with AddSymbol, writes it with
' AddSymbolToDBDAO and reloads the outline with InitializeTree. AddGroup appends a group at the
' end of the outline, and a data-source menu rewrites the DataSource of every stored row.
' TestAddSymbolsGroups drives AddSymbol against the dow30 profile and counts mismatches in row
' order and indent.
Imports System.Collections.Generic
Imports VTPatternEngine110
Imports C1.Win.C1TrueDBGrid
Imports System.Data.OleDb
Imports VelnoMex
Imports ZenveLor
Imports AxMSOutl

Partial Public Class frmSymbolList
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Checks where AddSymbol places rows; in the outline indent 1 marks a group row and indent 2 a
    ''' symbol row under the group above it. Each case adds one to lNumTests and, when its expected
    ''' order or indents differ, one to lNumFailed, raising error -1 only when bErrorOnFailure is
    ''' set. Later cases build on the rows left by earlier ones, so their order matters.
    ''' </summary>
    Private Sub TestAddSymbolsGroups(ByVal bErrorOnFailure As Boolean, ByRef lNumTests As Integer, ByRef lNumFailed As Integer)
        lNumTests += 1

        Dim nTradeSession As Short
        Dim nType As enuSymbolType
        Dim sSector As String
        Dim sIndustry As String
        Dim sCountry As String
        Dim sName As String
        Dim sSymbol As String
        cmbCountry.Text = "United States"
        Initialize(AppPath & "\Profiles\dow30.vtp")

        ' The first row's text is kept because the checks expect that group row to stay in place
        ' while new rows go beneath it.
        Dim sListText As String = otlProfile.List(0)
        otlProfile.ListIndex = 0
        sSymbol = AddSymbol("$COMPQ", False)
        ' Rebuilds otlProfile from the profile's FocusListEdit table before the check.
        InitializeTree(msProfilePath, "FocusListEdit", False, otlProfile)

        ' With group row 0 selected, $COMPQ should become the group's first child at row 1, and
        ' the former first child $DJI should move to row 2.
        If otlProfile.List(0) <> sListText Or otlProfile.List(1) <> "$COMPQ" Or otlProfile.List(2) <> "$DJI" Or _
                otlProfile.Indent(0) <> 1 Or otlProfile.Indent(1) <> 2 Or otlProfile.Indent(2) <> 2 Then
            lNumFailed += 1
            If bErrorOnFailure Then
                Err.Raise(-1)
            End If
        End If

        lNumTests += 1
        Initialize(AppPath & "\Profiles\dow30.vtp")
        sListText = otlProfile.List(7)
        otlProfile.ListIndex = 7
        sSymbol = AddSymbol("$COMPQ", False)
        ' This case stores the symbol itself: its details come from the Indexes list, and
        ' sListText, the text of the selected group row 7, is passed as the group it belongs to.
        If GetSymbolInfo("$COMPQ", "Indexes", sCountry, sSector, nType, sName, sIndustry, nTradeSession) Then
			AddSymbolToDBDAO(goGlobals.gdbProfile, "FocusListEdit", "$COMPQ", sCountry, sSector, nType, sName, sIndustry, sListText, nTradeSession, Me.msDataSource, Me.msDataPath)
        End If
        InitializeTree(msProfilePath, "FocusListEdit", False, otlProfile)

        ' After the reload $COMPQ should be the first child of group row 7, while rows 0 to 3 of
        ' the first group keep their indents.
        If otlProfile.List(7) <> sListText Or otlProfile.List(8) <> "$COMPQ" Or otlProfile.List(2) <> "$DJI" Or _
                otlProfile.Indent(7) <> 1 Or otlProfile.Indent(8) <> 2 Or otlProfile.Indent(0) <> 1 Or _
                otlProfile.Indent(2) <> 2 Or otlProfile.Indent(3) <> 2 Then
            lNumFailed += 1
            If bErrorOnFailure Then
                Err.Raise(-1)
            End If
        End If

        Initialize(AppPath & "\Profiles\dow30.vtp")
        sListText = otlProfile.List(0)

        lNumTests += 1
        ' With no row selected the symbol goes under the first group as its first child.
        otlProfile.ListIndex = -1
        sSymbol = AddSymbol("SSSS1", False)
        If otlProfile.List(0) <> sListText Or otlProfile.List(1) <> "SSSS1" Or _
                otlProfile.Indent(0) <> 1 Or otlProfile.Indent(1) <> 2 Then

            lNumFailed += 1
            If bErrorOnFailure Then
                Err.Raise(-1)
            End If
        End If

        lNumTests += 1
        ' Selecting a group row inserts the symbol as that group's first child, so SSSS1 moves
        ' down to row 2.
        otlProfile.ListIndex = 0
        sSymbol = AddSymbol("SSSS2", False)
        If otlProfile.List(0) <> sListText Or otlProfile.List(1) <> "SSSS2" Or _
                otlProfile.List(2) <> "SSSS1" Or otlProfile.Indent(0) <> 1 Or _
                otlProfile.Indent(1) <> 2 Or otlProfile.Indent(2) <> 2 Then

            lNumFailed += 1
            If bErrorOnFailure Then
                Err.Raise(-1)
            End If
        End If

        lNumTests += 1
        ' Selecting a symbol row inserts the new one right after it: SSSS3 lands at row 2, between
        ' SSSS2 and SSSS1.
        otlProfile.ListIndex = 1
        sSymbol = AddSymbol("SSSS3", False)
        If otlProfile.List(0) <> sListText Or otlProfile.List(1) <> "SSSS2" Or _
                otlProfile.List(2) <> "SSSS3" Or otlProfile.List(3) <> "SSSS1" Or _
                otlProfile.Indent(0) <> 1 Or otlProfile.Indent(1) <> 2 Or _
                otlProfile.Indent(2) <> 2 Or otlProfile.Indent(3) <> 2 Then

            lNumFailed += 1
            If bErrorOnFailure Then
                Err.Raise(-1)
            End If
        End If

        lNumTests += 1
        ' Selecting the last row appends the symbol as the final child of the last group.
        otlProfile.ListIndex = otlProfile.ListCount - 1
        sSymbol = AddSymbol("SSSS4", False)
        If otlProfile.List(otlProfile.ListCount - 1) <> "SSSS4" Or _
                otlProfile.Indent(otlProfile.ListCount - 1) <> 2 Then

            lNumFailed += 1
            If bErrorOnFailure Then
                Err.Raise(-1)
            End If
        End If

        lNumTests += 1
        ' AXP is expected at row 1 like any other name added with group row 0 selected, pushing
        ' SSSS2 to row 2.
        otlProfile.ListIndex = 0
        sSymbol = AddSymbol("AXP", False)
        If otlProfile.List(0) <> sListText Or otlProfile.List(1) <> "AXP" Or _
                otlProfile.List(2) <> "SSSS2" Or otlProfile.Indent(0) <> 1 Or _
                otlProfile.Indent(1) <> 2 Or otlProfile.Indent(2) <> 2 Then

            lNumFailed += 1
            If bErrorOnFailure Then
                Err.Raise(-1)
            End If
        End If


        lNumTests += 1
        sListText = otlProfile.List(0)
        ' Group cases: with no row selected, AddSymbol with True puts the new group at row 0 ahead
        ' of the old first group, and both stay at indent 1.
        otlProfile.ListIndex = -1
        sSymbol = AddSymbol("GGGG1", True)
        If otlProfile.List(0) <> "GGGG1" Or otlProfile.List(1) <> sListText Or _
                otlProfile.Indent(0) <> 1 Or otlProfile.Indent(1) <> 1 Then

            lNumFailed += 1
            If bErrorOnFailure Then
                Err.Raise(-1)
            End If
        End If

        lNumTests += 1
        ' Selecting the empty group GGGG1 gives it SSSS4B as its only child at row 1.
        otlProfile.ListIndex = 0
        sSymbol = AddSymbol("SSSS4B", False)
        If otlProfile.List(0) <> "GGGG1" Or otlProfile.List(1) <> "SSSS4B" Or _
                otlProfile.List(2) <> sListText Or otlProfile.Indent(0) <> 1 Or _
                otlProfile.Indent(1) <> 2 Or otlProfile.Indent(2) <> 1 Then

            lNumFailed += 1
            If bErrorOnFailure Then
                Err.Raise(-1)
            End If
        End If

        lNumTests += 1
        ' With group row 0 selected, the new group goes after that group's children: GGGG2 lands
        ' at row 2 below SSSS4B, not at row 1.
        otlProfile.ListIndex = 0
        sSymbol = AddSymbol("GGGG2", True)
        If otlProfile.List(0) <> "GGGG1" Or otlProfile.List(1) <> "SSSS4B" Or _
                otlProfile.List(2) <> "GGGG2" Or otlProfile.List(3) <> sListText Or _
                otlProfile.Indent(0) <> 1 Or otlProfile.Indent(1) <> 2 Or otlProfile.Indent(2) <> 1 Or _
                otlProfile.Indent(3) <> 1 Then

            lNumFailed += 1
            If bErrorOnFailure Then
                Err.Raise(-1)
            End If
        End If

        lNumTests += 1
        ' GGGG2 has no children, so GGGG3 follows it directly at row 3.
        otlProfile.ListIndex = 2
        sSymbol = AddSymbol("GGGG3", True)
        If otlProfile.List(0) <> "GGGG1" Or otlProfile.List(1) <> "SSSS4B" Or _
                otlProfile.List(2) <> "GGGG2" Or otlProfile.List(3) <> "GGGG3" Or _
                otlProfile.List(4) <> sListText Or otlProfile.Indent(0) <> 1 Or _
                otlProfile.Indent(1) <> 2 Or otlProfile.Indent(2) <> 1 Or _
                otlProfile.Indent(3) <> 1 Or otlProfile.Indent(4) <> 1 Then

            lNumFailed += 1
            If bErrorOnFailure Then
                Err.Raise(-1)
            End If
        End If

        lNumTests += 1
        ' A symbol added with the group GGGG2 selected goes under it at row 3, pushing GGGG3 to
        ' row 4.
        otlProfile.ListIndex = 2
        sSymbol = AddSymbol("SSSS5", False)
        If otlProfile.List(0) <> "GGGG1" Or otlProfile.List(1) <> "SSSS4B" Or _
                otlProfile.List(2) <> "GGGG2" Or otlProfile.List(3) <> "SSSS5" Or _
                otlProfile.List(4) <> "GGGG3" Or otlProfile.List(5) <> sListText Or _
                otlProfile.Indent(0) <> 1 Or otlProfile.Indent(1) <> 2 Or _
                otlProfile.Indent(2) <> 1 Or otlProfile.Indent(3) <> 2 Or _
                otlProfile.Indent(4) <> 1 Then

            lNumFailed += 1
            If bErrorOnFailure Then
                Err.Raise(-1)
            End If
        End If


        lNumTests += 1
        ' The second-to-last row is a symbol in the last group, so the new group goes after that
        ' group's last child, SSSS4, and GGGG4A ends the list.
        otlProfile.ListIndex = otlProfile.ListCount - 2
        sSymbol = AddSymbol("GGGG4A", True)
        If otlProfile.List(otlProfile.ListCount - 2) <> "SSSS4" Or _
                otlProfile.List(otlProfile.ListCount - 1) <> "GGGG4A" Or _
                otlProfile.Indent(otlProfile.ListCount - 2) <> 2 Or _
                otlProfile.Indent(otlProfile.ListCount - 1) <> 1 Then

            lNumFailed += 1
            If bErrorOnFailure Then
                Err.Raise(-1)
            End If
        End If

        lNumTests += 1
        ' The last row is now the group GGGG4A, so SSSS5B becomes its child.
        otlProfile.ListIndex = otlProfile.ListCount - 1
        sSymbol = AddSymbol("SSSS5B", False)
        If otlProfile.List(otlProfile.ListCount - 2) <> "GGGG4A" Or _
                otlProfile.List(otlProfile.ListCount - 1) <> "SSSS5B" Or _
                otlProfile.Indent(otlProfile.ListCount - 2) <> 1 Or _
                otlProfile.Indent(otlProfile.ListCount - 1) <> 2 Then

            lNumFailed += 1
            If bErrorOnFailure Then
                Err.Raise(-1)
            End If
        End If

        lNumTests += 1
        ' With the child SSSS5B selected, the group GGGG4B still goes after the whole group, at
        ' the end.
        otlProfile.ListIndex = otlProfile.ListCount - 1
        sSymbol = AddSymbol("GGGG4B", True)
        If otlProfile.List(otlProfile.ListCount - 1) <> "GGGG4B" Or _
                otlProfile.Indent(otlProfile.ListCount - 2) <> 2 Or _
                otlProfile.Indent(otlProfile.ListCount - 1) <> 1 Then

            lNumFailed += 1
            If bErrorOnFailure Then
                Err.Raise(-1)
            End If
        End If

        lNumTests += 1
        otlProfile.ListIndex = otlProfile.ListCount - 1
        sSymbol = AddSymbol("SSSS6", False)
        If otlProfile.List(otlProfile.ListCount - 2) <> "GGGG4B" Or _
                otlProfile.List(otlProfile.ListCount - 1) <> "SSSS6" Or _
                otlProfile.Indent(otlProfile.ListCount - 3) <> 2 Or _
                otlProfile.Indent(otlProfile.ListCount - 2) <> 1 Or _
                otlProfile.Indent(otlProfile.ListCount - 1) <> 2 Then

            lNumFailed += 1
            If bErrorOnFailure Then
                Err.Raise(-1)
            End If
        End If

        lNumTests += 1
        ' The last four cases add a group and a symbol to an empty outline, alone and in both
        ' orders. They make no checks, so they count as passed unless AddSymbol raises, which
        ' leaves this method.
        otlProfile.Clear()
        sSymbol = AddSymbol("TestGroup", True)

        lNumTests += 1
        otlProfile.Clear()
        sSymbol = AddSymbol("DELL", False)

        lNumTests += 1
        otlProfile.Clear()
        AddSymbol("TestGroup", True)
        sSymbol = AddSymbol("DELL", False)

        lNumTests += 1
        otlProfile.Clear()
        sSymbol = AddSymbol("DELL", False)
        sSymbol = AddSymbol("TestGroup", True)

    End Sub

''' <summary>
''' Switches the data source of every stored symbol at once: the chosen menu item's text becomes a
''' display name, and after confirmation each row of FocusListEdit gets that DataSource and an empty
''' DataPath.
''' </summary>
Private Sub mnuPopupDataSources_Click(ByVal sParentID As String, ByVal sID As String) Handles mnuPopupDataSources.Click

	Dim sProcName As String = "mnuPopupDataSources_Click"
	Dim lRecordsAffected As Integer
	Dim sSQL As String
	Dim lResult As MsgBoxResult
	Dim sDisplayDatasource As String
	Dim sError As String = String.Empty

	Try

		sDisplayDatasource = mnuPopupDataSources.Menu(sID).Text
		sDisplayDatasource = GetDisplayDataSource(sDisplayDatasource, False)
		' OkCancel (1) Or AbortRetryIgnore (2) gives style 3, the Yes/No/Cancel button set; only a
		' Yes answer applies the change.
		lResult = MsgBox(TL("Do you really want to change all symbols in this map to %1 data?", sDisplayDatasource), CType(MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, MsgBoxStyle), TL("Change DataSource"))
		If lResult = MsgBoxResult.Yes Then
			' There is no WHERE clause, so all rows change; single quotes in the name are doubled
			' so the SQL literal stays intact.
			sSQL = "UPDATE FocusListEdit SET DataSource='" & Replace(sDisplayDatasource, "'", "''") & "',DataPath=''"
			goMouse.Busy()
			goGlobals.gdbProfile.Execute(sSQL)
			' RecordsAffected is read right after Execute, giving the count shown in the message
			' below.
			lRecordsAffected = goGlobals.gdbProfile.RecordsAffected
			goMouse.Done()
			mbDirty = True
			MsgBox(TL("%1 Symbols were updated to %2 data.", lRecordsAffected, sDisplayDatasource), MsgBoxStyle.Information, sDisplayDatasource)
		End If

	Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
		' The filter writes native exception details into sError, which are appended to the stack
		' trace in the log entry.
		modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError), True)
	End Try

End Sub

''' <summary>
''' Adds the group typed in txtAddGroup; errors go through the same native-exception filter and log
''' as the other handlers.
''' </summary>
Private Sub cmdAddGroup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddGroup.Click
	Dim sProcName As String = "cmdAddGroup_Click"
	Dim sError As String = String.Empty

	Try

		AddGroup()

	Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
		modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError), True)
	End Try

End Sub

''' <summary>
''' Starts with enuSymbolTypeInvalid; AddSymbolToFL takes the type by value and replaces it from the
''' lookup or the dialog.
''' </summary>
Private Sub cmdAddSymbol_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddSymbol.Click
	Dim sProcName As String = "cmdAddSymbol_Click"
	Dim sError As String = String.Empty

	Try

		AddSymbolToFL(enuSymbolType.enuSymbolTypeInvalid)

	Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
		modOTError.LogError(ex, Err.Number, Err.Description, (ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError), True)
	End Try

End Sub

''' <summary>
''' Adds the group named in txtAddGroup and then selects it in the outline.
''' </summary>
Private Sub AddGroup()
	Dim sProcName As String = "AddGroup"

	txtAddGroup.Text = Trim(txtAddGroup.Text)
	' Selecting the whole trimmed text lets the next name typed replace it.
	txtAddGroup.SelectionStart = 0
	txtAddGroup.SelectionLength = Len(txtAddGroup.Text)
	' Selecting the last row makes AddSymbol put the group after the last group's children, that
	' is at the end, as the group cases in TestAddSymbolsGroups expect.
	otlProfile.ListIndex = otlProfile.ListCount - 1
	AddSymbol(txtAddGroup.Text, True)
	FindSymbol(otlProfile, txtAddGroup.Text, "")
End Sub

''' <summary>
''' Adds the symbol typed in txtAddSymbol. The first lookup depends on mnDisplayType, then every
''' list in cmbList is tried, a match in the commodity tables is refused, and missing details are
''' asked for in the mfrmSymbol dialog. A found symbol is placed in the outline, written to
''' FocusListEdit, and the outline is reloaded with the symbol selected.
''' </summary>
Private Sub AddSymbolToFL(ByVal nType As enuSymbolType)

	Dim sProcName As String = "AddSymbolToFL"
	Dim bAdded As Boolean
	Dim bFound As Boolean
	Dim nTradeSession As Short
	Dim sCountry As String
	Dim sExchange As String
	Dim sName As String
	Dim sIndustry As String
	Dim sList As String
	Dim sNewSymbol As String
	Dim Symb As SymbolList
	Dim tComm As Commodity

	goMouse.Busy()

	If txtAddSymbol.Text.Length = 0 Then
		MsgBox(TL("Please enter a valid symbol"), MsgBoxStyle.Information, TL("Enter a Valid Symbol"))
		Exit Sub
	End If

	' Trimmed after the length check, so the lookups and the stored symbol use the trimmed text.
	txtAddSymbol.Text = Trim(txtAddSymbol.Text)
	txtAddSymbol.SelectionStart = 0
	txtAddSymbol.SelectionLength = Len(txtAddSymbol.Text)
	Select Case Me.mnDisplayType
		Case enuSymbolType.enuSymbolTypeInvalid, enuSymbolType.enuSymbolTypeStock, enuSymbolType.enuCorp, enuSymbolType.enuSymbolTypeIndex
			' The list chosen in cmbList is tried first.
			bFound = GetSymbolInfo(txtAddSymbol.Text, cmbList.Text, sCountry, sExchange, nType, sName, sIndustry, nTradeSession)
		Case enuSymbolType.enuSymbolTypeFuture, enuSymbolType.enuSymbolTypeOption
			' GetFutureInfo returns the base symbol in the slot that stocks use for industry.
			bFound = GetFutureInfo(txtAddSymbol.Text, cmbList.Text, sCountry, sExchange, nType, sName, sIndustry, nTradeSession)
		Case enuSymbolType.enuSymbolTypeCommodity
			' In commodity and forex views a symbol found in the commodity tables stops the add
			' with a message; otherwise bFound stays False and the general search below runs.
			If GetCommodityFromDB(txtAddSymbol.Text, tComm, enuSymbolType.enuSymbolTypeCommodity, True) Then
				MsgBox("This symbol '" & txtAddSymbol.Text & "' can't be automatically added or charted", MsgBoxStyle.Information, TL("Add Symbol Failure"))
				Exit Sub
			End If
		Case enuSymbolType.enuSymbolTypeForex
			If GetCommodityFromDB(txtAddSymbol.Text, tComm, enuSymbolType.enuSymbolTypeForex, True) Then
				MsgBox("This symbol '" & txtAddSymbol.Text & "' can't be automatically added or charted", MsgBoxStyle.Information, TL("Add Symbol Failure"))
				Exit Sub
			End If
	End Select

	If Not bFound Then
		Dim nCount As Short
		nCount = 0

		' Tries each entry of cmbList in order and stops at the first match; the body runs once
		' before the test, so cmbList needs at least one item.
		Do
			bFound = GetSymbolInfo(txtAddSymbol.Text, CStr(cmbList.Items(nCount)), sCountry, sExchange, nType, sName, sIndustry, nTradeSession)
			nCount = nCount + 1
		Loop While Not bFound And nCount < cmbList.Items.Count
	End If

	If Not bFound Then
		'Now look for a commodity from spot, futures, or forex
		If GetCommodityFromDB(txtAddSymbol.Text, tComm, enuSymbolType.enuSymbolTypeInvalid, True) Then
			MsgBox("This symbol '" & txtAddSymbol.Text & "' can't be automatically added or charted", MsgBoxStyle.Information, TL("Add Symbol Failure"))
			Exit Sub
		End If
	End If

	goMouse.Done()

	sNewSymbol = txtAddSymbol.Text

	' Missing country, exchange or type counts as not found, so the user completes the details in
	' the dialog, seeded with the typed text and the current display type.
	If Not bFound Or Len(sCountry) = 0 Or Len(sExchange) = 0 Or nType = enuSymbolType.enuSymbolTypeInvalid Then
		mfrmSymbol.ReSet()
		mfrmSymbol.InitSymbol(txtAddSymbol.Text)
		mfrmSymbol.SymbolType = Me.mnDisplayType
		If CType(mfrmSymbol, Form).ShowDialog() = Windows.Forms.DialogResult.OK Then

			' On OK the dialog's values replace the lookup's, including the symbol text itself;
			' sIndustry keeps whatever the lookup set.
			mfrmSymbol.GetValues(Symb)
			bFound = True
			sCountry = Symb.sCountry
			sExchange = Symb.sExchange
			nType = Symb.nType
			sName = Symb.sName
			sNewSymbol = Symb.sSymbol
		End If
		' The trade session is reset to 0 whenever the dialog path is taken, even when it was
		' cancelled.
		nTradeSession = 0
	End If

	If bFound Then
		' AddSymbol places the symbol at the selected row; its result goes where the test passes
		' the group row's text to AddSymbolToDBDAO, and to FindSymbol.
		sList = AddSymbol(sNewSymbol, False)
		' bAdded starts False, so it is just the write's result; the symbol is stored upper-cased.
		bAdded = bAdded Or AddSymbolToDBDAO(goGlobals.gdbProfile, "FocusListEdit", sNewSymbol.ToUpper(), sCountry, sExchange, nType, sName, sIndustry, sList, nTradeSession, Me.msDataSource, Me.msDataPath)
		If bAdded Then
			' Only a successful write reloads the outline from the table.
			InitializeTree(msProfilePath, "FocusListEdit", False, otlProfile)
		End If
		' Selects the new symbol within its group, then refreshes the symbol count.
		FindSymbol(otlProfile, sNewSymbol, sList)
		UpdateNumberOfSymbols()
	End If

End Sub

	''' <summary>
	''' Looks up a symbol in the database behind list sList and returns True when found, filling the
	''' ByRef fields. An empty list name returns False. For a list mapped to a file in
	''' mcolListToFile, ConvertListToTableName gives the table; the shared Symbols32 database goes
	''' through the future lookup and any other file through the general symbol lookup.
	''' </summary>
	Private Function GetFutureInfo(ByVal sSymbol As String, ByVal sList As String, ByRef sCountry As String, ByRef sExchange As String, ByRef nType As enuSymbolType, _
	 ByRef sName As String, ByRef sBaseSymbol As String, ByRef nTradeSession As Short) As Boolean

		Dim sProcName As String = "GetFutureInfo"
		Dim dbCurr As DAO.Database
		Dim sFileName As String = ""
		Dim bFound As Boolean
		Dim sTableName As String
		Dim Symb As SymbolList
		Dim sInstToUse As String

		If Len(sList) = 0 Then
			Exit Function
		End If

		' A list with no file mapping returns False when moLoadSave is Nothing.
		If Not mcolListToFile.ContainsKey(sList) Then
			If moLoadSave Is Nothing Then
				'This is not implemented yet.
				Exit Function
			Else
				bFound = GetFutureInfoFromDBDAO(dbCurr, sTableName, sSymbol, Symb)
				sName = Symb.sName
				sCountry = Symb.sCountry
				sExchange = Symb.sExchange
				nType = Symb.nType
				sBaseSymbol = ""
			End If
		Else
			sFileName = mcolListToFile.Item(sList)
			sTableName = ConvertListToTableName(sFileName, sList)
			' InStr with CompareMethod.Text matches Symbols32 in any letter case; 0 means the path
			' lacks it.
			If InStr(sFileName, "Symbols32", CompareMethod.Text) = 0 Then
				' Other files are opened with the DAO engine for this lookup and closed right
				' after.
				dbCurr = goDBEngine.OpenDatabase(sFileName)
				bFound = GetSymbolInfoFromDBDAO(dbCurr, sTableName, sSymbol, sCountry, sExchange, nType, sName, sBaseSymbol, sInstToUse, nTradeSession)
				dbCurr.Close()
			Else
				' The shared symbols database is used as it is and left open.
				dbCurr = goGlobals.gdbSymbols
				bFound = GetFutureInfoFromDBDAO(dbCurr, sTableName, sSymbol, Symb)
				sName = Symb.sName
				sCountry = Symb.sCountry
				sExchange = Symb.sExchange
				nType = Symb.nType
				' The future lookup gives no base symbol, so it is cleared.
				sBaseSymbol = ""
			End If
		End If
		Return bFound
	End Function

End Class
