' Part of the pattern settings form that gathers pattern statistics, counts the enabled pattern
' types, and fills the pattern, custom pattern, subpattern and statistics grids.
' CalculatePatternStatistics rebuilds mcolPatternStatResults, keyed by subpattern description,
' with a four-slot array per key: slot 0 is the total over all terms and slots 1 to 3 hold one
' term each. It sums raw values first and then turns them into averages. DisplayPatternStatistics
' reads the counts from that collection, so it relies on CalculatePatternStatistics having run.
' The grid fillers rebuild DataTables from matPatterns, with a hidden Index column holding each
' row's position in matPatterns, and they dispose the old table and view only after binding the
' new ones.
Option Strict Off
Option Explicit On


Imports CyvoVio
Imports CyvoVio.modNNHelpers
Imports C1.Win.C1TrueDBGrid
Imports ZenveLor
Imports VelnoMex
Imports VTReportingEngine110
Imports VTPatternsThree110
Imports VTPatternsFour110
Imports VTStops110

Partial Friend Class frmPatternsCPRM3
	Inherits ZenveLor.frmBase
	
	''' <summary>
	''' Walks the results from goPatternMgr for the given periodicity and compression, keeps formed
	''' results that are custom or enabled, and adds each one to its own term slot and to slot 0. A
	''' second pass then divides by the count. Every call starts a fresh collection, so statistics
	''' from an earlier call are discarded.
	''' </summary>
	Private Sub CalculatePatternStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
		Dim matStats() As CPatternResults.TypePatternStatResults
		Dim nNumPatterns As Integer
		Dim nPattern As Integer
		Dim tResult As CPatternBase.TypePatternResult
		Dim oPatternResult As CPatternResult
		Dim nTerm As Integer
		Dim i As Integer
		Dim alPatterns As ArrayList
		Dim nMaxTerms As Integer
		
		mcolPatternStatResults = New SortedList(Of String, CPatternResults.TypePatternStatResults())
		alPatterns = goPatternMgr.GetPatternsForStats(nPeriodicity, nCompression)
		
		If Not alPatterns Is Nothing Then
			
            For nPattern = 0 To alPatterns.Count - 1
                oPatternResult = CType(alPatterns.Item(nPattern), CPatternResult)
                If Not oPatternResult.Results Is Nothing Then
                    For Each tResult In oPatternResult.Results
                        ' Custom results skip the enable lookup, so they are counted even if
                        ' IsPatternEnabled would return False for them.
                        If tResult.bCustom OrElse IsPatternEnabled(tResult.sPatternName, tResult.sDescription, tResult.nTerm) Then 'Only gather stats if this patterns are enabled 
                            ' Results of any other type (for example, forming patterns) add
                            ' nothing to any slot.
                            If tResult.nType = CPatternBase.enuPatternType.enuPatternFormed Then 'Only completed patterns
                                ' Four slots, index 0 to 3; the averaging pass finds the upper
                                ' bound again from the array length.
                                nMaxTerms = 3

                                If mcolPatternStatResults.ContainsKey(tResult.sDescription) Then
                                    matStats = mcolPatternStatResults.Item(tResult.sDescription)
                                Else
                                    ' The first formed result for a description creates its array;
                                    ' later results with the same description add to that array.
                                    ReDim matStats(nMaxTerms)

                                    For i = 0 To nMaxTerms
                                        ' Each slot is tagged with its index minus one, so slot 0
                                        ' carries -1 and slot 3 carries 2, matching the nTerm + 1
                                        ' indexing used below.
                                        matStats(i).mnTerm = CType(i - 1, enuTerm)
                                    Next i


                                    mcolPatternStatResults.Add(tResult.sDescription, matStats)
                                End If

                                If (nMaxTerms > 0) Then
                                    ' The slot is the result's term plus one, e.g. nTerm 1 goes to
                                    ' slot 2. DisplayPatternStatistics reads slots 1, 2 and 3 for
                                    ' the short, medium and long flags.
                                    With matStats(tResult.nTerm + 1)
                                        .mtStats.mnNumPatterns = .mtStats.mnNumPatterns + 1
                                        ' mfHR holds a count of winning results (profit above
                                        ' zero) until the averaging pass turns it into a
                                        ' percentage.
                                        .mtStats.mfHR = .mtStats.mfHR + CInt(IIf(tResult.fProfit > 0, 1, 0)) 'Add 1 for win \fail
                                        .mtStats.mfPPT = .mtStats.mfPPT + tResult.fProfit
                                        .mtStats.mnTotBIT = .mtStats.mnTotBIT + tResult.nBarsInTrade
                                        ' mfAPR starts as the same profit sum as mfPPT; the two
                                        ' differ only after averaging, where PPT is divided by
                                        ' count and APR is annualised by bars in trade.
                                        .mtStats.mfAPR = .mtStats.mfAPR + tResult.fProfit
                                        .mtStats.mfWDD = .mtStats.mfWDD + tResult.fWDD
                                    End With
                                End If

                                ' Slot 0 is the all-terms total, so each accepted result is
                                ' counted twice: once here and once in its term slot.
                                With matStats(0)
                                    .mtStats.mnNumPatterns = .mtStats.mnNumPatterns + 1
                                    .mtStats.mfHR = .mtStats.mfHR + CInt(IIf(tResult.fProfit > 0, 1, 0)) 'Add 1 for win \fail
                                    .mtStats.mfPPT = .mtStats.mfPPT + tResult.fProfit
                                    .mtStats.mnTotBIT = .mtStats.mnTotBIT + tResult.nBarsInTrade
                                    .mtStats.mfAPR = .mtStats.mfAPR + tResult.fProfit
                                    .mtStats.mfWDD = .mtStats.mfWDD + tResult.fWDD
                                End With

                                If mcolPatternStatResults.ContainsKey(tResult.sDescription) Then
                                    mcolPatternStatResults.Item(tResult.sDescription) = matStats
                                End If
                            End If
                        End If
                    Next tResult

                End If

            Next nPattern
		End If
		
		'Average the values
        For Each matStats In mcolPatternStatResults.Values
            ' Slots with a count of zero are left untouched at their zero values, which also
            ' avoids dividing by zero.
            nMaxTerms = matStats.Length - 1
            For nTerm = 0 To nMaxTerms
                With matStats(nTerm)
                    nNumPatterns = .mtStats.mnNumPatterns
                    If nNumPatterns > 0 Then


                        ' Example: 3 winners out of 4 gives 3 / 4 * 100 = 75.
                        .mtStats.mfHR = .mtStats.mfHR / nNumPatterns * 100 'Set Hit Rate as Percentage
                        .mtStats.mfPPT = .mtStats.mfPPT / nNumPatterns
                        If .mtStats.mnTotBIT > 0 Then
                            ' Profit is scaled per year by bars in trade: a profit sum of 10 over
                            ' 50 total bars, with 250 bars per year, gives 10 * 250 / 50 = 50.
                            ' When no bars were in trade, mfAPR keeps the raw profit sum.
                            .mtStats.mfAPR = .mtStats.mfAPR * CProfile.GetDefaultTP(nPeriodicity, nCompression).NumBarsPerYear / .mtStats.mnTotBIT
                        End If
                        .mtStats.mfWDD = .mtStats.mfWDD / nNumPatterns
                       
                    End If
                End With
            Next nTerm

        Next matStats

	End Sub
	
	''' <summary>
	''' Searches matPatterns for the pattern whose UniqueID matches, then for the subpattern with
	''' that name. The first match decides the answer: disabled gives False, a pattern that does not
	''' use terms gives True, and a pattern that uses terms tests its term bit. With no match the
	''' function returns False.
	''' </summary>
	Private Function IsPatternEnabled(ByVal sPattern As String, ByVal sSubPattern As String, ByVal nTerm As enuTerm) As Boolean

        For Each oPattern As CPatternSettings In matPatterns
            If oPattern.Pattern.UniqueID = sPattern Then
                For Each Subpattern As CSubPatternSettings In oPattern.colSubPatterns.Values
                    If Subpattern.Name = sSubPattern Then
                        If Subpattern.Enabled Then
                            If oPattern.Pattern.UsesTerm Then
                                ' A term value outside the three cases falls through the Select.
                                ' The search then goes on, and it ends at the default False unless
                                ' a later subpattern returns a value.
                                Select Case nTerm
                                    Case enuTerm.enuTermShort
                                        ' With Option Strict Off, the masked flag value becomes a
                                        ' Boolean, so any nonzero bit gives True.
                                        Return (Subpattern.PatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermShort)
                                    Case enuTerm.enuTermMedium
                                        Return (Subpattern.PatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermMedium)
                                    Case enuTerm.enuTermLong
                                        Return (Subpattern.PatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermLong)
                                End Select
                            Else
                                Return True
                            End If
                        Else
                            Return False
                        End If
                    End If
                Next
            End If
        Next

        'Default
		Return False
	End Function
	
	''' <summary>
	''' Does nothing without CPRM4 authorisation. It counts one pattern type per enabled term flag,
	''' or one per subpattern that does not use terms, across enabled CPRM3 patterns. It also adds
	''' up the matching pattern counts from mcolPatternStatResults, looked up by subpattern name.
	''' </summary>
	Private Sub DisplayPatternStatistics()
		If Not goSecurity.AuthorizedCPRM4 Then Exit Sub
		Dim nNumPatterns As Integer
		Dim nNumPatternTypes As Integer
		Dim oPattern As CPatternSettings
		Dim oSubPattern As CSubPatternSettings
		
		
        For Each oPattern In matPatterns
            If oPattern.bCPRM3 AndAlso oPattern.bEnabled Then
                For Each oSubPattern In oPattern.colSubPatterns.Values
                    If oSubPattern.Enabled Then
                        If oPattern.Pattern.UsesTerm Then
                            ' Example: a subpattern with the short and long flags set adds two
                            ' types and adds the counts from slots 1 and 3.
                            If (oSubPattern.PatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermShort) Then
                                nNumPatternTypes = nNumPatternTypes + 1
                                ' A subpattern with no formed results has no key, so it adds to
                                ' the type count but not to the found count.
                                If mcolPatternStatResults.ContainsKey(oSubPattern.Name) Then
                                    nNumPatterns = nNumPatterns + mcolPatternStatResults.Item(oSubPattern.Name)(1).mtStats.mnNumPatterns
                                End If
                            End If
                            If (oSubPattern.PatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermMedium) Then
                                nNumPatternTypes = nNumPatternTypes + 1
                                If mcolPatternStatResults.ContainsKey(oSubPattern.Name) Then
                                    nNumPatterns = nNumPatterns + mcolPatternStatResults.Item(oSubPattern.Name)(2).mtStats.mnNumPatterns
                                End If
                            End If
                            If (oSubPattern.PatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermLong) Then
                                nNumPatternTypes = nNumPatternTypes + 1
                                If mcolPatternStatResults.ContainsKey(oSubPattern.Name) Then
                                    nNumPatterns = nNumPatterns + mcolPatternStatResults.Item(oSubPattern.Name)(3).mtStats.mnNumPatterns
                                End If
                            End If
                        Else
                            ' Patterns that do not use terms read slot 0, the all-terms total.
                            nNumPatternTypes = nNumPatternTypes + 1
                            If mcolPatternStatResults.ContainsKey(oSubPattern.Name) Then
                                nNumPatterns = nNumPatterns + mcolPatternStatResults.Item(oSubPattern.Name)(0).mtStats.mnNumPatterns
                            End If
                        End If
                    End If
                Next
            End If
        Next
       


		
		lblNumPatterns.Text = TL("Patterns Types: " & nNumPatternTypes.ToString)
		lblPatternsFound.Text = TL("Patterns Found: " & nNumPatterns.ToString)
	End Sub
	
	''' <summary>
	''' Sets the translated captions and tooltips for the form's controls.
	''' </summary>
	Protected Overrides Sub TranslateForm()
        Me.Text = TL("Edit Pattern Settings")

        ' With CPRM5 authorisation, the report button becomes a Show All button.
        If goSecurity.AuthorizedCPRM5 Then
            cmdReport.Text = TL("&Show All")
        Else
            cmdReport.Text = TL("&Report")
        End If


		cmdApply.Text = TL("&Apply")
		cmdRestore.Text = TL("Restore")
		cmdEnableAll.Text = TL("Enable All")
		cmdEditPattern.Text = TL("&Edit")
		cmdClose.Text = TL("&Close")
		
		fraPatterns.Text = TL("Patterns to Display")
		optPatternVisibilityAll.Text = TL("&All")
		optPatternVisibilityRightEdge.Text = TL("&Right Edge Only")
		optPatternVisibilityMostRecent.Text = TL("&Most Recent")
		optPatternVisibilityNone.Text = TL("&None")
		
		fraTags.Text = TL("Tags to Display")
		optTagVisibilityAll.Text = TL("&All")
		optTagVisibilityRightEdge.Text = TL("&Right Edge Only")
		optTagVisibilityMostRecent.Text = TL("&Most Recent")
		optTagVisibilityNone.Text = TL("&None")
		
		fraAssistantDisplay.Text = TL("Assistant Display Settings")
		lblAssistantText.Text = TL("Assistant Text Color:")
		cmdChangeTextColor.Text = TL("&Change..")
		
		fraAnalyzeSettings.Text = TL("Analyze Settings")
		lblNumBarsToAnalyze.Text = TL("Number of Bars to Analyze:")
		lblAnalyzeBars.Text = TL("bars")
		
		fraRightEdge.Text = TL("Focus List && Charts Display Tolerance (Right Edge Only)")
		lblRightEdge.Text = TL("Display Patterns&&Tags Found Within Last:")
		chkDisplayForming.Text = TL("&Display Forming Patterns")
		lblDisplayBars.Text = TL("bars")
		
		fraFibonacci.Text = TL("Fibonacci Indicators to Display")
		chkFibST.Text = TL("S&hort")
		chkFibMT.Text = TL("M&edium")
		chkFibLT.Text = TL("L&ong")
		
		ToolTip1.SetToolTip(Me.cmdEditPattern, TL("Edit the line styles of the selected pattern"))
		ToolTip1.SetToolTip(Me.cmdApply, TL("Apply the filter to disable subpatterns."))
		ToolTip1.SetToolTip(Me.cmdReport, TL("Show the full pattern report."))
		ToolTip1.SetToolTip(Me.cmdRestore, TL("Restore enabled patterns."))
		ToolTip1.SetToolTip(Me.cmdEnableAll, TL("Enable all subpatterns."))
		ToolTip1.SetToolTip(Me.cmdClose, TL("Close the form"))
		ToolTip1.SetToolTip(Me.chkPivotsST, TL("Display short term pivots in all charts."))
		ToolTip1.SetToolTip(Me.chkPivotsMT, TL("Display medium term pivots in all charts."))
		ToolTip1.SetToolTip(Me.chkPivotsLT, TL("Display long term pivots in all charts."))
		ToolTip1.SetToolTip(Me.optPatternVisibilityAll, TL("Display all enabled patterns in the chart"))
		ToolTip1.SetToolTip(Me.optPatternVisibilityRightEdge, TL("Display all patterns within the right edge of the chart."))
		ToolTip1.SetToolTip(Me.optPatternVisibilityMostRecent, TL("Display the most recent occurrence of the pattern."))
		ToolTip1.SetToolTip(Me.optPatternVisibilityNone, TL("Display the pattern only, when the mouse hovers over an a tag."))
		ToolTip1.SetToolTip(Me.optTagVisibilityAll, TL("Display all tags for the enabled patterns in the chart"))
		ToolTip1.SetToolTip(Me.optTagVisibilityRightEdge, TL("Display all tags within the right edge of the chart."))
		ToolTip1.SetToolTip(Me.optTagVisibilityMostRecent, TL("Display the tag of the most recent occurrence of the pattern."))
		ToolTip1.SetToolTip(Me.optTagVisibilityNone, TL("Don't display tags"))
		ToolTip1.SetToolTip(Me.lblAssistantTextColor, TL("Color of assistant text."))
		ToolTip1.SetToolTip(Me.txtRightEdge, TL("Enter the number of bars, which define the 'right edge'."))
		ToolTip1.SetToolTip(Me.chkDisplayForming, TL("Check to display forming patterns."))
		ToolTip1.SetToolTip(Me.chkFibST, TL("Turn on\off Fibonacci short term indicator."))
		ToolTip1.SetToolTip(Me.chkFibMT, TL("Turn on\off Fibonacci medium term indicator."))
		ToolTip1.SetToolTip(Me.chkFibLT, TL("Turn on\off Fibonacci long term indicator."))
	End Sub
	
	''' <summary>
	''' Sets up the four grids in turn. For each, it calls CGrid.InitGrid, locks the name and
	''' bookkeeping columns, hides the columns used only to map rows back to matPatterns, and then
	''' calls CGrid.LoadGrid with the ini and an integer array for that grid.
	''' </summary>
	Private Sub InitPatternsGrid(ByVal oIni As CIni)
		CGrid.InitGrid(Me.tdbPatterns)
        ' The pattern grids allow extended multi-select, which the Edit buttons rely on when they
        ' check for exactly one selected row.
        moGridPatterns = New VelnoMex.CGrid(Me.tdbPatterns, VelnoMex.CGrid.enuMultiSelect.enuMultiSelectExtended, False)
		Me.tdbPatterns.Splits(0).DisplayColumns("Pattern").Locked = True
		Me.tdbPatterns.Splits(0).DisplayColumns("ProgID").Locked = True
		Me.tdbPatterns.Splits(0).DisplayColumns("Index").Locked = True
		Me.tdbPatterns.Splits(0).DisplayColumns("FL").Visible = False
		Me.tdbPatterns.Splits(0).DisplayColumns("ProgID").Visible = False
		Me.tdbPatterns.Splits(0).DisplayColumns("Index").Visible = False
		CGrid.LoadGrid(oIni, Me.tdbPatterns, New Integer() {50, 120, 50, 50, 1, 1})

        CGrid.InitGrid(Me.tdbCustomPatterns)
        moGridCustomPatterns = New VelnoMex.CGrid(Me.tdbCustomPatterns, VelnoMex.CGrid.enuMultiSelect.enuMultiSelectExtended, False)
        Me.tdbCustomPatterns.Splits(0).DisplayColumns("Pattern").Locked = True
        Me.tdbCustomPatterns.Splits(0).DisplayColumns("ProgID").Locked = True
        Me.tdbCustomPatterns.Splits(0).DisplayColumns("Index").Locked = True
        Me.tdbCustomPatterns.Splits(0).DisplayColumns("FL").Visible = False
        Me.tdbCustomPatterns.Splits(0).DisplayColumns("ProgID").Visible = False
        Me.tdbCustomPatterns.Splits(0).DisplayColumns("Index").Visible = False
        CGrid.LoadGrid(oIni, Me.tdbCustomPatterns, New Integer() {50, 120, 50, 50, 1, 1})

		
		CGrid.InitGrid(Me.tdbSubPatterns)
        ' The subpattern grid uses simple multi-select instead of extended.
        moGridSubPatterns = New VelnoMex.CGrid(Me.tdbSubPatterns, VelnoMex.CGrid.enuMultiSelect.enuMultiSelectSimple, False)
		Me.tdbSubPatterns.Splits(0).DisplayColumns("Pattern").Locked = True
		Me.tdbSubPatterns.Splits(0).DisplayColumns("ProgID").Locked = True
		Me.tdbSubPatterns.Splits(0).DisplayColumns("Index").Locked = True
		Me.tdbSubPatterns.Splits(0).DisplayColumns("Code").Locked = True
		Me.tdbSubPatterns.Splits(0).DisplayColumns("ProgID").Visible = False
		Me.tdbSubPatterns.Splits(0).DisplayColumns("Index").Visible = False
		Me.tdbSubPatterns.Splits(0).DisplayColumns("SubIndex").Visible = False
		Me.tdbSubPatterns.Splits(0).DisplayColumns("Code").Visible = False
		CGrid.LoadGrid(oIni, Me.tdbSubPatterns, New Integer() {50, 25, 140, 50, 50, 50, 1, 1, 1, 1})
		
		
		' The statistics grid gets no CGrid wrapper. All of its shown columns are locked, so it is
		' read-only, and the Description key is hidden.
		CGrid.InitGrid(Me.tdbStatistics)
		Me.tdbStatistics.Splits(0).DisplayColumns("Description").Locked = True
		Me.tdbStatistics.Splits(0).DisplayColumns("Term").Locked = True
		Me.tdbStatistics.Splits(0).DisplayColumns("#").Locked = True
		Me.tdbStatistics.Splits(0).DisplayColumns("HR").Locked = True
		Me.tdbStatistics.Splits(0).DisplayColumns("PPT").Locked = True
		Me.tdbStatistics.Splits(0).DisplayColumns("APR").Locked = True
		Me.tdbStatistics.Splits(0).DisplayColumns("ADD").Locked = True
		Me.tdbStatistics.Splits(0).DisplayColumns("Description").Visible = False
		CGrid.LoadGrid(oIni, Me.tdbStatistics, New Integer() {50, 50, 40, 50, 50, 50, 50})
	End Sub
	
	''' <summary>
	''' Rebuilds the standard and custom pattern tables from matPatterns, binds them sorted by name,
	''' and disposes the tables they replace. It then restores the pattern grid's row position and
	''' updates which edit controls are enabled or visible.
	''' </summary>
	Private Sub DisplayPatternsDataInGrid()
		Dim oDt As DataTable
		Dim oDv As DataView
		Dim nRow As Integer
		Dim i As Integer
		Dim nCurRow As Integer
		
		'Set our local copies to reference the module level datatable and dataview
		oDt = mdtPatterns
		' The old table and view are kept until the new ones are bound, so the grid never holds a
		' disposed source.
		oDv = mdvPatterns
		nCurRow = -1
		' On the first call there is no table, so nCurRow stays -1 and no row is restored.
		If Not mdtPatterns Is Nothing Then
			nCurRow = Me.tdbPatterns.Row
		End If
		
		mdtPatterns = New DataTable
		mdvPatterns = New DataView(mdtPatterns)
		
		
		mdtPatterns.Columns.Add("Enabled", System.Type.GetType("System.Boolean"))
		mdtPatterns.Columns.Add("Pattern", System.Type.GetType("System.String"))
		mdtPatterns.Columns.Add("FL", System.Type.GetType("System.Boolean"))
		mdtPatterns.Columns.Add("ProgID", System.Type.GetType("System.String"))
		mdtPatterns.Columns.Add("Index", System.Type.GetType("System.Int32"))

        ' The custom table is rebuilt only with CPRM5 authorisation. Without it, mdtCustomPatterns
        ' keeps whatever it held before, possibly Nothing.
        If goSecurity.AuthorizedCPRM5 Then
            mdtCustomPatterns = New DataTable
            mdvCustomPatterns = New DataView(mdtCustomPatterns)
            mdtCustomPatterns.Columns.Add("Enabled", System.Type.GetType("System.Boolean"))
            mdtCustomPatterns.Columns.Add("Pattern", System.Type.GetType("System.String"))
            mdtCustomPatterns.Columns.Add("FL", System.Type.GetType("System.Boolean"))
            mdtCustomPatterns.Columns.Add("ProgID", System.Type.GetType("System.String"))
            mdtCustomPatterns.Columns.Add("Index", System.Type.GetType("System.Int32"))

            mdtCustomPatterns.BeginLoadData()
        End If


        mdtPatterns.BeginLoadData()
        For i = 0 To matPatterns.Length - 1
            ' Only CPRM3 patterns are listed. Custom ones go to the custom table, and the rest go
            ' to the standard table.
            If matPatterns(i).bCPRM3 Then
                If matPatterns(i).bCustom Then
                    ' When no custom table exists, custom patterns are dropped rather than added
                    ' to the standard grid.
                    If mdtCustomPatterns IsNot Nothing Then mdtCustomPatterns.Rows.Add(New Object() {matPatterns(i).bEnabled, matPatterns(i).Pattern.CustomName, matPatterns(i).bDisplayInFL, matPatterns(i).oPlotInfo.ProgID, i})
                Else
                    ' The last value, i, fills the hidden Index column, which links the grid row
                    ' back to its matPatterns entry after sorting.
                    mdtPatterns.Rows.Add(New Object() {matPatterns(i).bEnabled, matPatterns(i).oPlotInfo.Plottable.Name, matPatterns(i).bDisplayInFL, matPatterns(i).oPlotInfo.ProgID, i})
                End If
            End If
        Next i
        mdtPatterns.EndLoadData()

        ' The sort makes grid row numbers follow pattern names, not matPatterns order.
        mdvPatterns.Sort = "Pattern ASC"
        Me.tdbPatterns.SetDataBinding(mdvPatterns, "", True)

        If goSecurity.AuthorizedCPRM5 Then
            mdtCustomPatterns.EndLoadData()

            mdvCustomPatterns.Sort = "Pattern ASC"
            Me.tdbCustomPatterns.SetDataBinding(mdvCustomPatterns, "", True)
        End If


		If Not oDt Is Nothing Then oDt.Dispose()
		If Not oDv Is Nothing Then oDv.Dispose()


        ' The row is restored by position in the sorted view, so if the list changed it may point
        ' at a different pattern.
        If (nCurRow >= 0) Then
            Me.tdbPatterns.Row = nCurRow
        End If


        ' Editing is offered only when exactly one row is selected. The custom name, type and
        ' default-parameter controls follow the same rule for the custom grid.
        cmdEditPattern.Enabled = Me.tdbPatterns.SelectedRows.Count = 1
        cmdEditCustom.Enabled = Me.tdbCustomPatterns.SelectedRows.Count = 1

        lblCustomName.Visible = Me.tdbCustomPatterns.SelectedRows.Count = 1
        txtCustomName.Visible = Me.tdbCustomPatterns.SelectedRows.Count = 1
        lblPatternType.Visible = Me.tdbCustomPatterns.SelectedRows.Count = 1
        cmdDefaultParams.Visible = Me.tdbCustomPatterns.SelectedRows.Count = 1
        cmdHelp.Visible = False

	End Sub
	
	''' <summary>
	''' Fills the subpattern grid for the pattern at position nIndex in matPatterns. A negative
	''' index binds an empty table and hides the term columns and check boxes.
	''' </summary>
	Private Sub DisplaySubPatternsDataInGrid(ByVal nIndex As Integer)
		Dim nRow As Integer
		Dim bShowTerm As Boolean
		Dim nCurRow As Integer
		Dim nCurSubPatternRow As Integer
		Dim oDt As DataTable
		Dim oDv As DataView
		Dim oSubPattern As CSubPatternSettings
		
		'Save a copy of our datatable and dataview
		oDt = mdtSubPatterns
		oDv = mdvSubPatterns
		
		'If our CurrentPassed Pattern is the same as what is already loaded (and the user has not changed selections)
		If Not mdtSubPatterns Is Nothing Then
			If mdtSubPatterns.Rows.Count > 0 Then
				' A call for the pattern already shown returns without rebuilding, so changes to
				' that pattern's subpatterns are not re-read here. An empty table always leads to
				' a rebuild.
				If CInt(mdtSubPatterns.Rows(0).Item("Index")) = nIndex Then
					Exit Sub
				End If
			End If
			' When a table already exists, the current row is saved. On the first call nCurRow
			' stays 0, so the first row is selected later if one exists.
			nCurRow = Me.tdbSubPatterns.Row
		End If
		
		nCurSubPatternRow = -1
		mdtSubPatterns = New DataTable
		mdvSubPatterns = New DataView(mdtSubPatterns)
		
		
		mdtSubPatterns.Columns.Add("Enabled", System.Type.GetType("System.Boolean"))
		mdtSubPatterns.Columns.Add("Pattern", System.Type.GetType("System.String"))
		mdtSubPatterns.Columns.Add("FL", System.Type.GetType("System.Boolean"))
		mdtSubPatterns.Columns.Add("Short", System.Type.GetType("System.Boolean"))
		mdtSubPatterns.Columns.Add("Medium", System.Type.GetType("System.Boolean"))
		mdtSubPatterns.Columns.Add("Long", System.Type.GetType("System.Boolean"))
		mdtSubPatterns.Columns.Add("ProgID", System.Type.GetType("System.String"))
		mdtSubPatterns.Columns.Add("Index", System.Type.GetType("System.Int32"))
		mdtSubPatterns.Columns.Add("SubIndex", System.Type.GetType("System.Int32"))
		mdtSubPatterns.Columns.Add("Code", System.Type.GetType("System.String"))
		
		'Determine if we should display the different term - short, medium and long
		If nIndex >= 0 Then bShowTerm = matPatterns(nIndex).Pattern.UsesTerm
		Me.tdbSubPatterns.Splits(0).DisplayColumns("Short").Visible = bShowTerm
		Me.tdbSubPatterns.Splits(0).DisplayColumns("Medium").Visible = bShowTerm
		Me.tdbSubPatterns.Splits(0).DisplayColumns("Long").Visible = bShowTerm
		Me.chkShort.Visible = bShowTerm
		Me.chkMedium.Visible = bShowTerm
		Me.chkLong.Visible = bShowTerm
		
		'If a valid index is returned
		If nIndex >= 0 Then
			Dim nSubPatternIndex As Integer
			
			mdtSubPatterns.BeginLoadData()
			For Each oSubPattern In matPatterns(nIndex).colSubPatterns.Values
				If matPatterns(nIndex).Pattern.SubPatternVisible(oSubPattern.PatternCode) Then
					' Because And binds more loosely than =, each term cell is False only when
					' terms are shown and the bit is clear. For a pattern without terms every term
					' cell is True, but those columns are hidden.
					mdtSubPatterns.Rows.Add(New Object() {oSubPattern.Enabled, oSubPattern.Name, oSubPattern.DisplayInFL, IIf(bShowTerm And CInt(oSubPattern.PatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermShort) = False, False, True), IIf(bShowTerm And CInt(oSubPattern.PatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermMedium) = False, False, True), IIf(bShowTerm And CInt(oSubPattern.PatternTerm And CPatternPlotManager.enuPatternTerm.enuPatternTermLong) = False, False, True), matPatterns(nIndex).oPlotInfo.ProgID, nIndex, nSubPatternIndex, oSubPattern.PatternCode})
					' SubIndex counts only visible subpatterns, so it is a position among the
					' visible ones, not in colSubPatterns.
					nSubPatternIndex = nSubPatternIndex + 1
				End If
			Next oSubPattern
			mdtSubPatterns.EndLoadData()
		End If
		mdvSubPatterns.Sort = "Pattern ASC"
		Me.tdbSubPatterns.SetDataBinding(mdvSubPatterns, "", True)
		
		If Not oDt Is Nothing Then oDt.Dispose()
		If Not oDv Is Nothing Then oDv.Dispose()
		If nCurRow >= 0 Then
			' The saved row is restored only if it still fits, since the new pattern may have
			' fewer subpatterns.
			If nCurRow < Me.tdbSubPatterns.RowCount Then
				Me.tdbSubPatterns.Row = nCurRow
			End If
		End If
	End Sub
	
End Class
