' Keeps the pattern settings array matPatterns in step with the grid-bound DataTables and the
' global pattern manager, and fills the statistics grid. The Update routines read the Enabled, FL
' and term checkbox values from mdtPatterns, mdtCustomPatterns or mdtSubPatterns and write them
' into the matPatterns entry named by each row's Index column, then call DisplayPatternStatistics
' to refresh. DisplayPatternStatsDataInGrid rebuilds the statistics table for one description from
' mcolPatternStatResults. The menu handlers add custom patterns through AddCustomPattern and
' cmdDelete removes them; both grow or shrink matPatterns and matPatternsCopy together so the two
' arrays keep the same length and index alignment.
Option Strict Off
Option Explicit On

Imports ZenveLor.modConstants
Imports ZenveLor.modEnumerations
Imports ZenveLor.modMain
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports VelnoMex.modFileIO
Imports VelnoMex.modStatistics
Imports VelnoMex.modUtility
Imports C1.Win.C1TrueDBGrid

Partial Friend Class frmPatternsCPRM3
	Inherits ZenveLor.frmBase
	
	
	''' <summary>
	''' Rebuilds the statistics table for one description from mcolPatternStatResults and rebinds
	''' tdbStatistics to it. It skips all work when the current table already shows that
	''' description, which the first row's Description column reveals.
	''' </summary>
	Private Sub DisplayPatternStatsDataInGrid(sDescription As String)
		
        Dim tatResults() As CPatternResults.TypePatternStatResults
		Dim datatableOld As System.Data.DataTable
		Dim dataViewOld As System.Data.DataView
		Dim nCurRow As Integer
		
		' The old table and view are held so they can be disposed only after the grid is rebound
		' to the new table at the end; disposing them first would leave the grid bound to a
		' disposed table.
		datatableOld = mdtStatistics
		dataViewOld = mdvStatistics
        nCurRow = -1
		If Not mdtStatistics Is Nothing Then
			If mdtStatistics.Rows.Count > 0 Then
                ' Every row added below carries the same sDescription, so checking row 0 is
                ' enough. An empty or missing table falls through to a full rebuild.
                If CStr(mdtStatistics.Rows(0).Item("Description")) = sDescription Then
                    'There is nothing to update - the grid is already displaying these descriptions.
                    Exit Sub
                End If
            End If
        End If
        If Not mdtStatistics Is Nothing Then
            nCurRow = tdbStatistics.Row
        End If

        mdtStatistics = New DataTable()
		mdvStatistics = New DataView(mdtStatistics)

        ' Column order must match the argument order of the Rows.Add calls below: term, count,
        ' PPT, HR, APR, ADD, description. The ADD column is filled from mfWDD.
        mdtStatistics.Columns.Add("Term", Type.GetType("System.String"))
        mdtStatistics.Columns.Add("#", Type.GetType("System.Int32"))
        mdtStatistics.Columns.Add("PPT", Type.GetType("System.Double"))
        mdtStatistics.Columns.Add("HR", Type.GetType("System.Double"))
        mdtStatistics.Columns.Add("APR", Type.GetType("System.Double"))
        mdtStatistics.Columns.Add("ADD", Type.GetType("System.Double"))
        mdtStatistics.Columns.Add("Description", Type.GetType("System.String"))

        ' An empty description or one with no stored results leaves a table with columns but no
        ' rows, so the grid shows headers only.
        If sDescription.Length = 0 OrElse Not mcolPatternStatResults.ContainsKey(sDescription) Then
            mdtStatistics.Rows.Clear()
        Else
            tatResults = mcolPatternStatResults.Item(sDescription)

            ' BeginLoadData suspends notifications and index upkeep while rows are added;
            ' EndLoadData below turns them back on.
            mdtStatistics.BeginLoadData()

            ' Entry 0 of the results holds the combined "All" figures and is shown only while
            ' chkLong is visible. Values are rounded to two places, so 12.3456 becomes 12.35.
            If chkLong.Visible Then
                mdtStatistics.Rows.Add("All", tatResults(0).mtStats.mnNumPatterns, Math.Round(tatResults(0).mtStats.mfPPT, 2), Math.Round(tatResults(0).mtStats.mfHR, 2), Math.Round(tatResults(0).mtStats.mfAPR, 2), Math.Round(tatResults(0).mtStats.mfWDD, 2), sDescription)
            End If

            ' When the array has more than one entry, entries 1, 2 and 3 are read as Short, Medium
            ' and Long, so it must then hold at least four. A term with zero patterns gets no row.
            If tatResults.Length > 1 Then
                If tatResults(1).mtStats.mnNumPatterns > 0 Then mdtStatistics.Rows.Add("Short", tatResults(1).mtStats.mnNumPatterns, Math.Round(tatResults(1).mtStats.mfPPT, 2), Math.Round(tatResults(1).mtStats.mfHR, 2), Math.Round(tatResults(1).mtStats.mfAPR, 2), Math.Round(tatResults(1).mtStats.mfWDD, 2), sDescription)
                If tatResults(2).mtStats.mnNumPatterns > 0 Then mdtStatistics.Rows.Add("Medium", tatResults(2).mtStats.mnNumPatterns, Math.Round(tatResults(2).mtStats.mfPPT, 2), Math.Round(tatResults(2).mtStats.mfHR, 2), Math.Round(tatResults(2).mtStats.mfAPR, 2), Math.Round(tatResults(2).mtStats.mfWDD, 2), sDescription)
                If tatResults(3).mtStats.mnNumPatterns > 0 Then mdtStatistics.Rows.Add("Long", tatResults(3).mtStats.mnNumPatterns, Math.Round(tatResults(3).mtStats.mfPPT, 2), Math.Round(tatResults(3).mtStats.mfHR, 2), Math.Round(tatResults(3).mtStats.mfAPR, 2), Math.Round(tatResults(3).mtStats.mfWDD, 2), sDescription)
            End If

            mdtStatistics.EndLoadData()

        End If

        'Bind the datatable to the data grid.
        tdbStatistics.SetDataBinding(mdtStatistics, "", True)

        'Get rid of the old datatable and dataview - we don't need the memory hanging around
        If Not datatableOld Is Nothing Then
            datatableOld.Dispose()
        End If
        If Not dataViewOld Is Nothing Then
            dataViewOld.Dispose()
        End If
		
	End Sub
	
	''' <summary>
	''' Copies the Enabled and FL checkboxes of each standard pattern row into matPatterns, enables
	''' the edit button only for a single selection, and refreshes the statistics.
	''' </summary>
	Private Sub UpdatePatternsTab()
		
		'Change the active pattern settings with the new values in the datatable
		
        Dim lRow As Integer
        Dim nIndex As Integer

        goMouse.Busy()

        For lRow = 0 To mdtPatterns.Rows.Count - 1
            ' The Index column maps a table row to its matPatterns slot, so table order need not
            ' match array order.
            nIndex = CInt(mdtPatterns.Rows(lRow).Item("Index"))
            matPatterns(nIndex).bEnabled = CBool(mdtPatterns.Rows(lRow).Item("Enabled"))
            matPatterns(nIndex).bDisplayInFL = CBool(mdtPatterns.Rows(lRow).Item("FL"))
        Next lRow

        cmdEditPattern.Enabled = tdbPatterns.SelectedRows.Count = 1

        DisplayPatternStatistics()

        goMouse.Done()
		
	End Sub
	
	''' <summary>
	''' Like UpdatePatternsTab for custom patterns, but it also pushes each row's enabled state to
	''' goPatternMgr by pattern name and refreshes the charts only when some enabled flag actually
	''' changed.
	''' </summary>
	Private Sub UpdateCustomPatternsTab()
        Dim lRow As Integer
		Dim bEnabled As Boolean
		Dim nIndex As Integer
		Dim bEnabledChanged As Boolean
		
        goMouse.Busy()

        bEnabledChanged = False
        For lRow = 0 To mdtCustomPatterns.Rows.Count - 1
            nIndex = CInt(mdtCustomPatterns.Rows(lRow).Item("Index"))
            bEnabled = CBool(mdtCustomPatterns.Rows(lRow).Item("Enabled"))
            ' The comparison is made before the array is overwritten on the next line. For
            ' example, an array value of False and a row value of True sets the flag, and OrElse
            ' keeps it True for the remaining rows.
            bEnabledChanged = bEnabledChanged OrElse (matPatterns(nIndex).bEnabled <> bEnabled)
            matPatterns(nIndex).bEnabled = bEnabled
			matPatterns(nIndex).bDisplayInFL = CBool(mdtCustomPatterns.Rows(lRow).Item("FL"))

            ' The manager is told the enabled state for every row, whether or not it changed.
            goPatternMgr.EnableCustomPattern(CStr(mdtCustomPatterns.Rows(lRow).Item("Pattern")), matPatterns(nIndex).bEnabled)
        Next lRow

        cmdEditCustom.Enabled = tdbCustomPatterns.SelectedRows.Count = 1

        'If custompatterns status is changed, update the charts
        If bEnabledChanged Then ctlPlottableSettings_ParamChanged(ePatternChartType.enuCustomPatterns)
        ' Statistics are refreshed whether or not any enabled flag changed, since FL values may
        ' have changed.
        DisplayPatternStatistics()

        goMouse.Done()
		
	End Sub
	
	Private Sub UpdateSubPatterns()
		
		'This sub reads the required information from the subpatterns datatable
		'and updates the section in matPatterns for each pattern, including the
		'pattern term.
        Dim lRow As Integer
		Dim nIndex As Integer
		Dim sPatternCode As String
		Dim nTerm As CPatternPlotManager.enuPatternTerm
		
        goMouse.Busy()

        For lRow = 0 To mdtSubPatterns.Rows.Count - 1
            nIndex = CInt(mdtSubPatterns.Rows(lRow).Item("Index"))
            sPatternCode = CStr(mdtSubPatterns.Rows(lRow).Item("Code"))
            ' Sub-pattern settings are found in the pattern's colSubPatterns by the row's Code
            ' value.
            matPatterns(nIndex).colSubPatterns(sPatternCode).Enabled = CBool(mdtSubPatterns.Rows(lRow).Item("Enabled"))
            matPatterns(nIndex).colSubPatterns(sPatternCode).DisplayInFL = CBool(mdtSubPatterns.Rows(lRow).Item("FL"))
            ' The three term checkboxes are summed with weights 1, 2 and 4 and cast to the term
            ' enum; for example, Short and Long checked give 1 + 4 = 5, and none checked gives 0.
            ' TermToString reads the same values back as bit flags.
            nTerm = CType(TIIf(CBool(mdtSubPatterns.Rows(lRow).Item("Short")), 1, 0) + TIIf(CBool(mdtSubPatterns.Rows(lRow).Item("Medium")), 2, 0) + TIIf(CBool(mdtSubPatterns.Rows(lRow).Item("Long")), 4, 0), CPatternPlotManager.enuPatternTerm)
            matPatterns(nIndex).colSubPatterns(sPatternCode).PatternTerm = nTerm
        Next lRow

        goMouse.Done()

	End Sub
	
	''' <summary>
	''' Sets one checkbox column to bChecked on every selected sub-pattern row, writes the result
	''' into matPatterns, and refreshes the statistics. It returns at once when no sub-pattern table
	''' has been built.
	''' </summary>
	Private Sub UpdateCheckboxInRow(sField As String, bChecked As Boolean)
		
		If mdtSubPatterns Is Nothing Then Exit Sub
		
        Dim nRowInGrid As Integer
        Dim lIndex As Integer
		
		For nRowInGrid = 0 To tdbSubPatterns.SelectedRows.Count - 1
			' The grid's SubIndex column holds the DataTable row position, so the grid's own row
			' numbers are not used to address the table.
			lIndex = CInt(tdbSubPatterns.Columns("SubIndex").CellValue(tdbSubPatterns.SelectedRows(nRowInGrid)))
			mdtSubPatterns.Rows(lIndex).Item(sField) = bChecked
		Next nRowInGrid
		
		'Just in case
		mdtSubPatterns.AcceptChanges()

        ' The table is only a view of the settings; without this call the change would not reach
        ' matPatterns.
        UpdateSubPatterns()

		DisplayPatternStatistics()
		
	End Sub
	
	''' <summary>
	''' Renders a term as letters in the fixed order S, M, L, one for each flag set; short plus long
	''' gives "SL", and no flags give "(none)".
	''' </summary>
	Private Function TermToString(nTerm As CPatternPlotManager.enuPatternTerm) As String

        Dim sText As String

        sText = ""
        If (nTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermShort) = CPatternPlotManager.enuPatternTerm.enuPatternTermShort Then sText = sText & "S"
        If (nTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermMedium) = CPatternPlotManager.enuPatternTerm.enuPatternTermMedium Then sText = sText & "M"
        If (nTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermLong) = CPatternPlotManager.enuPatternTerm.enuPatternTermLong Then sText = sText & "L"

        If sText.Length = 0 Then sText = "(none)"

        TermToString = sText

    End Function
	
	''' <summary>
	''' Reverses TermToString by trying every enum value from Off to SML and comparing its rendering
	''' case-insensitively, so "sl" matches the short-plus-long value. Letters out of order, such as
	''' "LS", match nothing and fall back to SML.
	''' </summary>
	Private Function StringToTerm(sTerm As String) As CPatternPlotManager.enuPatternTerm

        Dim nTerm As CPatternPlotManager.enuPatternTerm

        For nTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermOff To CPatternPlotManager.enuPatternTerm.enuPatternTermSML
            If StrComp(TermToString(nTerm), sTerm, CompareMethod.Text) = 0 Then
                StringToTerm = nTerm
                Exit Function
            End If
        Next

        'Just in case
        StringToTerm = CPatternPlotManager.enuPatternTerm.enuPatternTermSML

    End Function
	
	''' <summary>
	''' Each handler in this file wraps its work the same way: the When filter runs
	''' FilterNativeException while the stack is still intact so it can fill sNativeError, and only
	''' exceptions it accepts are caught and logged; others propagate.
	''' </summary>
	Private Sub cmdStrength_Click(sender As Object, e As EventArgs) Handles cmdStrength.Click
        Dim sNativeError As String = String.Empty

        Try
            EditStrength()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub
	
	Private Sub cmdEditPattern_Click(sender As Object, e As EventArgs) Handles cmdEditPattern.Click
        Dim sNativeError As String = String.Empty

        Try
            EditPattern()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try
		
	End Sub
	
	Private Sub cmdEditCustom_Click(sender As Object, e As EventArgs) Handles cmdEditCustom.Click
        Dim sNativeError As String = String.Empty

        Try
            EditCustomPattern()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub
	
	''' <summary>
	''' Only the cmdAdd button is acted on here; clicks on other toolbar buttons are ignored.
	''' </summary>
	Private Sub ToolBar1_ButtonClick(sender As Object, e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles ToolBar1.ButtonClick
        Dim sNativeError As String = String.Empty

        Try
            If e.Button Is cmdAdd Then cmdAdd_Click(sender, e)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub
	
	Private Sub cmdAdd_Click(sender As Object, e As EventArgs)
        Dim sNativeError As String = String.Empty

        Try
            ' The add menu opens at the toolbar's left edge, two pixels below the button row, in
            ' form coordinates; with the toolbar top at 0 and a button height of 22 it appears at
            ' y = 24.
            mnuAdd.Show(Me, New System.Drawing.Point(ToolBar1.Left, ToolBar1.Top + ToolBar1.ButtonSize.Height + 2))
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub
	
	''' <summary>
	''' Deletes one custom pattern, acting only when exactly one grid row is selected. The row is
	''' matched to a matPatterns entry by comparing the grid's Pattern cell with CustomName,
	''' ignoring case, and the loop stops at the first match whether or not the user confirms.
	''' </summary>
	Private Sub cmdDelete_Click(sender As Object, e As EventArgs) Handles cmdDelete.Click
        Dim sNativeError As String = String.Empty

        Try
		    Dim lRow As Integer
		    Dim j As Integer
		    Dim nRow As Integer
		    Dim nIndex As Integer
		
		    If tdbCustomPatterns.SelectedRows.Count = 1 Then
			    nRow = tdbCustomPatterns.SelectedRows(0)
			    nIndex = CInt(tdbCustomPatterns.Columns("Index").CellValue(nRow))
			    For lRow = 0 To matPatterns.Length - 1
				    If matPatterns(lRow).bCustom Then
					    If String.Compare(CStr(tdbCustomPatterns.Columns("Pattern").CellValue(nRow)), matPatterns(lRow).Pattern.CustomName, True) = 0 Then
						    If MsgBox(TL("Do you want to delete the '" & matPatterns(lRow).Pattern.CustomName & "' custom pattern?"), MsgBoxStyle.YesNo, TL("Delete Custom Pattern")) = MsgBoxResult.Yes Then
							    ' The arrays are changed only if the manager reports the delete
							    ' succeeded, so a refused delete leaves the grid and arrays
							    ' untouched.
							    If goPatternMgr.DeleteCustomPattern(matPatterns(lRow).Pattern) Then
								    ' Later entries move left by one in both arrays; with length 5
								    ' and a match at 2, entries 3 and 4 move to 2 and 3.
								    For j = lRow To (matPatterns.Length - 2)
									    matPatterns(j) = matPatterns(j + 1)
									    matPatternsCopy(j) = matPatternsCopy(j + 1)
								    Next j
								    ' ReDim takes an upper bound, so Length - 2 leaves one fewer
								    ' element; the duplicated last entry is dropped.
								    ReDim Preserve matPatterns(matPatterns.Length - 2)
								    ReDim Preserve matPatternsCopy(matPatternsCopy.Length - 2)
								    ' The grid is rebuilt from the shortened arrays and the
								    ' selection handler rerun so the button states match the new
								    ' rows.
								    Call DisplayPatternsDataInGrid()
								    Call moGridCustomPatterns_SelectionChanged()
							    End If
						    End If
						    Exit For
					    End If
				    End If
			    Next lRow
		    End If
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub
	
	''' <summary>
	''' The manager decides whether a name is a duplicate by returning False from AddCustomPattern;
	''' only after it accepts one are new entries appended to both arrays.
	''' </summary>
	Private Sub AddCustomPattern(sCustomName As String, sPatternClass As String, oPattern As ZenveLor.CPatternBase)
		
		'This function adds a new custom pattern from the pattern class
		'specified by sPatternClass. oPattern is a generic instance of that
		'class used to store the custom data, etc.
		
        Dim nCnt As Integer
		Dim bSuccess As Boolean
		
		'Initialize the new custom pattern to System Run
		oPattern.SystemRun = True
		
		'Start with a number 1, append that at end of customname, if a duplicate exists. Increase by 1 till new custom pattern added successfully.
		For nCnt = 1 To 1000
			' Names tried are "Name", "Name 2", "Name 3" and so on up to "Name 1000"; the first
			' one the manager accepts is kept. If all fail, bSuccess stays False and nothing is
			' added.
			If nCnt > 1 Then
				oPattern.CustomName = sCustomName & " " & nCnt.ToString
			Else
				oPattern.CustomName = sCustomName
			End If
			bSuccess = goPatternMgr.AddCustomPattern(sPatternClass, oPattern)
			If bSuccess Then Exit For
		Next nCnt
		
        If bSuccess Then
            ' ReDim Preserve with the old Length as the upper bound adds exactly one slot. Both
            ' arrays grow together to keep their indexes aligned.
            ReDim Preserve matPatterns(matPatterns.Length)
            ReDim Preserve matPatternsCopy(matPatternsCopy.Length)
            matPatterns(matPatterns.Length - 1) = New CPatternSettings
            With matPatterns(matPatterns.Length - 1)
                .bCustom = True
                .bCPRM3 = True
                .oPlotInfo = New VelnoMex.CPlotTemplate(ZenveLor.enuPlotType.enuPlotTypePatterns)
                ' Only this entry holds the live pattern instance; the matching matPatternsCopy
                ' entry gets the class name but no Plottable.
                .oPlotInfo.Plottable = oPattern
                .oPlotInfo.ProgID = sPatternClass
            End With

            matPatternsCopy(matPatternsCopy.Length - 1) = New CPatternSettings
            With matPatternsCopy(matPatternsCopy.Length - 1)
                .bCustom = True
                .bCPRM3 = True
                .oPlotInfo = New VelnoMex.CPlotTemplate(ZenveLor.enuPlotType.enuPlotTypePatterns)
                .oPlotInfo.ProgID = sPatternClass
            End With
            ' The grid is rebuilt and the selection handler rerun so the new pattern appears and
            ' the edit and delete buttons are updated.
            Call DisplayPatternsDataInGrid()
            Call moGridCustomPatterns_SelectionChanged()
        End If

	End Sub
	
	''' <summary>
	''' Each add-menu handler passes a default display name, a class name string and a new instance
	''' of that class; the string becomes the plot template's ProgID and is given to the manager, so
	''' it must name the same class as the instance.
	''' </summary>
	Private Sub mnuChannels_Click(sender As Object, e As EventArgs) Handles mnuChannels.Click
        Dim sNativeError As String = String.Empty

        Try
            Call AddCustomPattern("Custom Channels", "VTPatternsFour110.CPatternChannels", New VTPatternsFour110.CPatternChannels)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

	End Sub
	
	Private Sub mnuConsolidations_Click(sender As Object, e As EventArgs) Handles mnuConsolidations.Click
        Dim sNativeError As String = String.Empty

        Try
            Call AddCustomPattern("Custom Consolidations", "VTPatternsThree110.CPatternConsolidations3", New VTPatternsThree110.CPatternConsolidations3)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

	End Sub
	
	Private Sub mnuCupHandle_Click(sender As Object, e As EventArgs) Handles mnuCupHandle.Click
        Dim sNativeError As String = String.Empty

        Try
            Call AddCustomPattern("Custom Cup and Handle", "VTPatternsFour110.CPatternCupHandle", New VTPatternsFour110.CPatternCupHandle)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub
	
	Private Sub mnuFibonacci_Click(sender As Object, e As EventArgs) Handles mnuFibonacci.Click
        Dim sNativeError As String = String.Empty

        Try
            Call AddCustomPattern("Custom Fibonacci Retracements", "VTPatternsThree110.CPatternFibonacci3", New VTPatternsThree110.CPatternFibonacci3)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub
	
	Private Sub mnuGaps_Click(sender As Object, e As EventArgs) Handles mnuGaps.Click
        Dim sNativeError As String = String.Empty

        Try
            Call AddCustomPattern("Custom Gaps", "VTPatternsThree110.CPatternGap3", New VTPatternsThree110.CPatternGap3)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub
	
	Private Sub mnuHeadShoulders_Click(sender As Object, e As EventArgs) Handles mnuHeadShoulders.Click
        Dim sNativeError As String = String.Empty

        Try
            Call AddCustomPattern("Custom Head and Shoulders", "VTPatternsFour110.CPatternHeadShoulders", New VTPatternsFour110.CPatternHeadShoulders)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub
	
	Private Sub mnuRanges_Click(sender As Object, e As EventArgs) Handles mnuRanges.Click
        Dim sNativeError As String = String.Empty

        Try
            Call AddCustomPattern("Custom Ranges", "VTPatternsFour110.CPatternRanges", New VTPatternsFour110.CPatternRanges)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub
	
	Private Sub mnuSaucers_Click(sender As Object, e As EventArgs) Handles mnuSaucers.Click
        Dim sNativeError As String = String.Empty

        Try
            Call AddCustomPattern("Custom Saucers", "VTPatternsThree110.CPatternSaucer3", New VTPatternsThree110.CPatternSaucer3)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub
	
	Private Sub mnuScallops_Click(sender As Object, e As EventArgs) Handles mnuScallops.Click
        Dim sNativeError As String = String.Empty

        Try
            Call AddCustomPattern("Custom Scallops", "VTPatternsFour110.CPatternScallops", New VTPatternsFour110.CPatternScallops)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub
	
	Private Sub mnuSupportResistance_Click(sender As Object, e As EventArgs) Handles mnuSupportResistance.Click
        Dim sNativeError As String = String.Empty

        Try
            Call AddCustomPattern("Custom Support and Resistance", "VTPatternsThree110.CPatternSupportResistance3", New VTPatternsThree110.CPatternSupportResistance3)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub
	
	''' <summary>
	''' Last of the add-menu handlers; it follows the same name, class string and instance pattern
	''' as the others.
	''' </summary>
	Private Sub mnuTopsBottoms_Click(sender As Object, e As EventArgs) Handles mnuTopsBottoms.Click
        Dim sNativeError As String = String.Empty

        Try
            Call AddCustomPattern("Custom Tops and Bottoms", "VTPatternsFour110.CPatternTopBottom", New VTPatternsFour110.CPatternTopBottom)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, True)
        End Try

    End Sub
End Class
