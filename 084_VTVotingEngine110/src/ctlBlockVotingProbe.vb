' Shows how block voting decided at one bar. A grid lists each voting source with the signals that
' fell inside a lookback window, and text plus icons summarise the voting method and conflict
' resolution outcomes. SetupVoteProbe drives the steps in a fixed order: bind the grid columns,
' load the icons, fill the rows, then build the two summary sections, which reuse the same icons.
' The Signal column holds the text "1" or "-1", which the OwnerDrawCell handler paints as the long
' or short icon. The image fields are state shared by the loader, the summaries and the cell
' painter.
Option Strict Off
Option Explicit On

Imports VelnoMex
Imports C1.Win.C1TrueDBGrid
Imports VTVotingEngineResource110
Imports ZenveLor
Imports System.IO
Imports System.Runtime.InteropServices

Friend Class ctlBlockVotingProbe
	Inherits ZenveLor.ctlBase
	'---------------------------------------------------------------------------------------
	' Module    : ctlBlockVotingProbe
	' Date      : 11/30/2009
	' Purpose   : This control drive the voting probe
	'---------------------------------------------------------------------------------------

    Friend Structure tVotingProbe
        ''' <summary>
        ''' LoadGrid reads atData from index 0 to nSources - 1, so atData must hold at least
        ''' nSources entries. SetupVotingMethod also divides by this count.
        ''' </summary>
        Dim nSources As Integer 'number of voting routines
        ''' <summary>
        ''' The long and short counts are used as given, not recounted from atData. Their sum is
        ''' shown as the total number of signals.
        ''' </summary>
        Dim nLongs As Short
        Dim nShorts As Integer
        ''' <summary>
        ''' When this is enuNone while longs or shorts exist, the voting method shows the X icon.
        ''' The conflict resolution section shows its X only when this is not enuNone.
        ''' </summary>
        Dim nVoteMethodSig As enuSigSign ' recommedation from voting method (-1 sell, +1 buy)
        Dim nConflictResSig As enuSigSign  'recommondation from conflict resolution (-1 sell, +1 buy)
        ''' <summary>
        ''' LoadGrid stops scanning an entry's signals at the first record past nRec, so each
        ''' entry's anRec is expected in ascending order.
        ''' </summary>
        Dim atData() As CBlockVoting.TypeVoteData
    End Structure


	'The images that represent the different signals
	Private moCheckImage As Image
	''' <summary>
	''' These stay Nothing until SetupGridDrawing loads them, so the summary sections and the cell
	''' painter rely on it having run first.
	''' </summary>
	Private moXImage As Image
	Private moLongImage As Image
	Private moShortImage As Image

	'----------------------------------------------------------------------------
	' Procedure : ctlBlockVotingProbe_New
	' Date      : 12/3/2009
	' Purpose   : Sets up the control
	'----------------------------------------------------------------------------
	Public Sub New()
		MyBase.New()
		
		'This call is required by the Windows Form Designer.
		InitializeComponent()
		
	End Sub

	'----------------------------------------------------------------------------
	' Procedure : TranslateForm
	' Date      : 8/4/2011
	' Purpose   : Translate the text on the control
	'----------------------------------------------------------------------------
	Protected Overrides Sub TranslateForm()
		' Captions go through TL so the base class's translation is applied to them.
		fraSignals.Text = TL("Signals")
		fraVotingMethod.Text = TL("Voting Method")
		fraConflictResolution.Text = TL("Conflict Resolution")
	End Sub

	'----------------------------------------------------------------------------
	' Procedure : SetupVoteProbe
	' Date      : 12/8/2009
	' Purpose   : Loads the grid with information
	'----------------------------------------------------------------------------
	Friend Sub SetupVoteProbe(ByVal tVotingProbe As tVotingProbe, _
							  ByVal oDP As CNSDPBase, _
							  ByVal nRec As Integer, _
							  ByVal nTolerance As Integer, _
							  ByVal nVoteMethod As CBlockVoting.enuVoteMethod, _
							  ByVal fVotePct As Single, _
							  ByVal nConflictRes As CBlockVoting.enuConflictResolution, _
							  ByVal fConflictPct As Single)

		' The table is only held locally; once SetupGridColumns binds it as the grid's DataSource,
		' the grid keeps the reference.
		Dim oSystemsData As New DataTable
		
		'set up grid columns
		Call SetupGridColumns(oSystemsData, tdbVotedSignals)
		
		'set up grid drawing
		Call SetupGridDrawing(tdbVotedSignals)
		
		'load the grid
		Call LoadGrid(tVotingProbe, oDP, oSystemsData, nRec, nTolerance)
		
		'set up voting method section
		Call SetupVotingMethod(tVotingProbe, nVoteMethod, fVotePct)
		
		'set up conflict resolution section
		Call SetupConflictRes(tVotingProbe, nConflictRes, fConflictPct)
		
		' The number is joined to the text before TL is called, so the lookup receives the whole
		' string, number included.
		lblLookbackPeriod.Text = TL("Lookback Period: " & nTolerance)
	End Sub

	'----------------------------------------------------------------------------
	' Procedure : SetupGridColumns
	' Date      : 12/8/2009
	' Purpose   : Sets up the grid
	'----------------------------------------------------------------------------
	Public Sub SetupGridColumns(ByRef oSystemsData As DataTable, ByRef tdbSystems As C1.Win.C1TrueDBGrid.C1TrueDBGrid)
		
		' Create columns in the table
		oSystemsData.Columns.Add(TL("Block"), System.Type.GetType("System.String"))
		' Columns are later used by position: 0 Block, 1 System, 2 Advisor, 3 Signal, 4 Date.
		' LoadGrid fills them by index and SetupGridDrawing owner-draws index 3, so their order
		' must not change.
		oSystemsData.Columns.Add(TL("System"), System.Type.GetType("System.String"))
		oSystemsData.Columns.Add(TL("Advisor"), System.Type.GetType("System.Int32"))
		oSystemsData.Columns.Add(TL("Signal"), System.Type.GetType("System.String"))
		oSystemsData.Columns.Add(TL("Date"), System.Type.GetType("System.DateTime"))
		
		'this will add the new columns to the grid.
		tdbSystems.DataSource = oSystemsData
		
		'make sure that all the columns are visible
		tdbSystems.Splits(0).DisplayColumns(0).Width = 87
		' Display columns exist only after the DataSource is assigned, so these widths must be set
		' after the binding.
		tdbSystems.Splits(0).DisplayColumns(1).Width = 87
		tdbSystems.Splits(0).DisplayColumns(2).Width = 54
		tdbSystems.Splits(0).DisplayColumns(3).Width = 51
		tdbSystems.Splits(0).DisplayColumns(4).Width = 45
	End Sub

	'----------------------------------------------------------------------------
	' Procedure : SetupGridDrawing
	' Date      : 12/16/2009
	' Purpose   : sets up the column to display images instead of text
	'----------------------------------------------------------------------------
	Public Sub SetupGridDrawing(ByRef tdbSystems As C1.Win.C1TrueDBGrid.C1TrueDBGrid)
		Dim oStream As Stream
		' This instance is only a way to reach the assembly that holds the embedded icon
		' resources.
		Dim oResources As New VotingEngineResource
		
		'determines whether images ar drawn by grid as opposed to text data
		tdbSystems.Splits(0).DisplayColumns(3).OwnerDraw = True
		
		'load up the images we'll be drawing in the grid
		oStream = oResources.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.Check.ico")
		' The same stream variable is reused for each of the four icons, each looked up by its
		' full manifest resource name.
		moCheckImage = Image.FromStream(oStream)
		oStream = oResources.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.X.ico")
		moXImage = Image.FromStream(oStream)
		oStream = oResources.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.Long.ico")
		moLongImage = Image.FromStream(oStream)
		oStream = oResources.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.Short.ico")
		moShortImage = Image.FromStream(oStream)
	End Sub

	'----------------------------------------------------------------------------
	' Procedure : LoadGrid
	' Date      : 12/8/2009
	' Purpose   : Loads all the information
	'----------------------------------------------------------------------------
	Private Sub LoadGrid(ByVal tVotingProbe As tVotingProbe, _
						 ByVal oDP As CNSDPBase, _
						 ByRef oSystemsData As DataTable, _
						 ByVal nRec As Integer, _
						 ByVal nTolerance As Integer)
		Dim oDr As DataRow
		Dim nSource As Integer
		Dim nSignal As Integer
		
		' Each source gets exactly one row, even when none of its signals fall inside the window.
		For nSource = 0 To tVotingProbe.nSources - 1
			oDr = oSystemsData.NewRow
			oDr.Item(0) = tVotingProbe.atData(nSource).sBlock
			
			' A source with no score array shows its source name in System. One with scores leaves
			' System blank and puts the score in Advisor instead.
			If tVotingProbe.atData(nSource).anLongScore Is Nothing Then
				oDr.Item(1) = tVotingProbe.atData(nSource).sSource
			End If
			
			For nSignal = 0 To tVotingProbe.atData(nSource).nNumSig - 1
				' A signal qualifies when its record lies in the inclusive range nRec - nTolerance
				' to nRec. For example, nRec 100 and tolerance 5 accept records 95 through 100.
				' Each qualifying signal overwrites the same cells, so the row ends up showing the
				' last one in the window.
				If (tVotingProbe.atData(nSource).anRec(nSignal) >= (nRec - nTolerance) And tVotingProbe.atData(nSource).anRec(nSignal) <= nRec) Then
					
					'show score (if possible)
					If Not tVotingProbe.atData(nSource).anLongScore Is Nothing Then
						' The score array is indexed by signal position, in step with anRec and
						' anSig.
						oDr.Item(2) = tVotingProbe.atData(nSource).anLongScore(nSignal)
					End If
					
					'sig mark
					If SigSign(tVotingProbe.atData(nSource).anSig(nSignal)) = enuSigSign.enuLong Then
						'the grid knows how to draw this
						oDr.Item(3) = "1"
					End If
					' A signal that is neither long nor short leaves the Signal cell empty, so the
					' painter draws nothing special for it.
					If SigSign(tVotingProbe.atData(nSource).anSig(nSignal)) = enuSigSign.enuShort Then
						'the grid knows how draw draw this
						oDr.Item(3) = "-1"
					End If
					
					'date
					oDr.Item(4) = oDP.Date(tVotingProbe.atData(nSource).anRec(nSignal))
				ElseIf tVotingProbe.atData(nSource).anRec(nSignal) > nRec Then
					' The records are taken as ascending, so nothing after this one can fall
					' inside the window.
					Exit For
				End If
			Next nSignal
			
			'add the row to our table
			oSystemsData.Rows.Add(oDr)
		Next nSource
		
		'load the count info
		lblNumSignals.Text = TL("# of Signals: " & tVotingProbe.nLongs + tVotingProbe.nShorts)
		lblNumLongs.Text = TL("# of Long Signals: " & tVotingProbe.nLongs)
		lblNumShorts.Text = TL("# of Short Signals: " & tVotingProbe.nShorts)
		' These labels come from the counts in the structure, not from the rows added above.
		LblNumSources.Text = TL("# of Sources: " & tVotingProbe.nSources)
	End Sub

	'----------------------------------------------------------------------------
	' Procedure : SetupVotingMethod
	' Date      : 12/9/2009
	' Purpose   : set up info pertaining to the voting method section
	'----------------------------------------------------------------------------
	Private Sub SetupVotingMethod(ByVal tVotingProbe As tVotingProbe, _
								  ByVal nVoteMethod As CBlockVoting.enuVoteMethod, _
								  ByVal fVotePct As Single)
		' If neither side has any signals, the percentage stays 0 and the dominant side stays
		' empty, so the bracketed part is left out.
		Dim fPct As Single = 0.0!
		Dim sDominantSig As String = ""
		
		If nVoteMethod = CBlockVoting.enuVoteMethod.enuAll Then
			lblVotingMethod.Text = TL("All inputs below Signal Line must fire Long (or Short)")
		ElseIf nVoteMethod = CBlockVoting.enuVoteMethod.enuPercent Then
			
			' Long is checked first and Short replaces it only when strictly larger, so a tie
			' shows Long. For example, 10 sources with 3 longs and 3 shorts show "(30% Long)".
			If tVotingProbe.nLongs > 0 Then
				sDominantSig = "Long"
				fPct = tVotingProbe.nLongs / tVotingProbe.nSources
			End If
			
			If fPct < (tVotingProbe.nShorts / tVotingProbe.nSources) Then
				sDominantSig = "Short"
				fPct = tVotingProbe.nShorts / tVotingProbe.nSources
			End If
			
			' fVotePct is a fraction, so 0.6 is shown as "At Least 60%", rounded to two decimals.
			lblVotingMethod.Text = TL("At Least " & System.Math.Round(fVotePct * 100, 2) & "% ")
			If sDominantSig <> "" Then
				lblVotingMethod.Text = lblVotingMethod.Text & TL("(" & System.Math.Round(fPct * 100, 2) & "% " & sDominantSig & ") ")
			End If
			lblVotingMethod.Text = lblVotingMethod.Text & TL("of all inputs below the Signal Line must fire Long (or Short)")
			
		ElseIf nVoteMethod = CBlockVoting.enuVoteMethod.enuBestRank Then
			lblVotingMethod.Text = TL("Best signal according to Rank")
		ElseIf nVoteMethod = CBlockVoting.enuVoteMethod.enuBestScore Then
			lblVotingMethod.Text = TL("Best signal according to Score")
		ElseIf nVoteMethod = CBlockVoting.enuVoteMethod.enuAny Then
			lblVotingMethod.Text = TL("Majority of Longs (or Shorts)")
		End If
		
		'set up the image showing signal direction
		If tVotingProbe.nVoteMethodSig = enuSigSign.enuLong Then
			picVotingMethod.Image = moLongImage
		ElseIf tVotingProbe.nVoteMethodSig = enuSigSign.enuShort Then
			picVotingMethod.Image = moShortImage
		ElseIf tVotingProbe.nVoteMethodSig = enuSigSign.enuNone And _
			   (tVotingProbe.nLongs <> 0 Or tVotingProbe.nShorts <> 0) Then
			' The X means signals existed but the vote reached no direction. With no signals at
			' all, the picture is left unchanged.
			picVotingMethod.Image = moXImage
		End If
		
	End Sub

	'----------------------------------------------------------------------------
	' Procedure : SetupConflictRes
	' Date      : 12/9/2009
	'----------------------------------------------------------------------------
	Private Sub SetupConflictRes(ByVal tVotingProbe As tVotingProbe, _
								 ByVal nConflictRes As CBlockVoting.enuConflictResolution, _
								 ByVal fConflictPct As Single)
		Dim fPct As Single = 0.0!
		Dim sDominantSig As String = ""
		
		If nConflictRes = CBlockVoting.enuConflictResolution.enuIgnore Then
			lblConflictResolution.Text = TL("Generate signals anyway (ignore the conflict)")
		ElseIf nConflictRes = CBlockVoting.enuConflictResolution.enuNoSignal Then
			lblConflictResolution.Text = TL("Do not generate a signal")
		ElseIf nConflictRes = CBlockVoting.enuConflictResolution.enuPercent Then
			If tVotingProbe.nConflictResSig = enuSigSign.enuLong Then
				' Here the share is taken of all signals, not of all sources. For example, 3 longs
				' and 1 short give 3 / 4, shown as "(75% Long)".
				fPct = tVotingProbe.nLongs / (tVotingProbe.nLongs + tVotingProbe.nShorts)
				sDominantSig = "Long"
			End If
			If tVotingProbe.nConflictResSig = enuSigSign.enuShort Then
				fPct = tVotingProbe.nShorts / (tVotingProbe.nLongs + tVotingProbe.nShorts)
				sDominantSig = "Short"
			End If
			
			lblConflictResolution.Text = TL("At least " & System.Math.Round(fConflictPct * 100, 2) & "% ")
			If sDominantSig <> "" Then
				lblConflictResolution.Text = lblConflictResolution.Text & TL("(" & System.Math.Round(fPct * 100, 2) & "% " & sDominantSig & ") ")
			End If
			lblConflictResolution.Text = lblConflictResolution.Text & TL("of all signals below the Signal Line must fire Long (or Short) in the direction of the signal")
		End If
		
		'set up the image showing signal direction
		If tVotingProbe.nConflictResSig = enuSigSign.enuLong Then
			picConflictResolution.Image = moLongImage
		ElseIf tVotingProbe.nConflictResSig = enuSigSign.enuShort Then
			picConflictResolution.Image = moShortImage
		ElseIf tVotingProbe.nConflictResSig = enuSigSign.enuNone And _
			   tVotingProbe.nVoteMethodSig <> enuSigSign.enuNone Then
			' The X appears only when the voting method produced a direction that conflict
			' resolution then cancelled.
			picConflictResolution.Image = moXImage
		End If
	End Sub

	'----------------------------------------------------------------------------
	' Procedure : tdbSystems_OwnerDrawCell
	' Date      : 12/9/2009
	' Purpose   : draws the custom cells
	'----------------------------------------------------------------------------
	Private Sub tdbSystems_OwnerDrawCell(ByVal sender As Object, ByVal e As OwnerDrawCellEventArgs) Handles tdbVotedSignals.OwnerDrawCell
		
		Dim oBrs As SolidBrush
		Dim oFore As SolidBrush
		Dim oImage As Image
		
		Dim sSubKey As String = String.Empty
		
		Try
			
			' Both brushes take their colours from the cell's own style, so the custom cell
			' matches the grid's normal look.
			oBrs = New SolidBrush(e.Style.BackColor)
			oFore = New SolidBrush(e.Style.ForeColor)
			
			oImage = Nothing
			' These strings are the exact values LoadGrid writes into the Signal column.
			If e.Text = "1" Then
				oImage = moLongImage
				' Setting Handled stops the grid's default drawing, so the raw "1" or "-1" text is
				' not painted.
				e.Handled = True
			ElseIf e.Text = "-1" Then
				oImage = moShortImage
				e.Handled = True
			End If
			
			If e.Handled Then
				' The background is filled first so it covers the cell before the icon is drawn on
				' top.
				e.Graphics.FillRectangle(oBrs, e.CellRect.Left, e.CellRect.Top, e.CellRect.Width, e.CellRect.Height)
				If oImage IsNot Nothing Then
					' The icon is offset 2 pixels from the cell's top-left corner.
					e.Graphics.DrawImage(oImage, e.CellRect.Left + 2, e.CellRect.Top + 2)
				End If
			End If
			oBrs.Dispose()
			oFore.Dispose()
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sSubKey)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSubKey, True)
		End Try
	End Sub
End Class
