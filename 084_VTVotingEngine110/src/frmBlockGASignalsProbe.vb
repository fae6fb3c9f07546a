' Shows the outcome of one genetic-algorithm probe: a grid of the genes that apply to the probe's
' signal direction, with each gene's result, value range and required bin, plus labels for the
' fitness function, the exit target, the run summary and the rule's statistics. The constructor
' fills the form in a fixed order. The table is created first, then the icons are loaded, then the
' view is bound before SetupChromosome adds rows through it. SetupInfo hands the bSamples flag
' back by reference so that SetupRule can use it. Grid clicks map the chosen row back to its
' position in the probe's AIResults to open the bins dialog. The rule info button rebuilds a
' solver from the stored settings to show the rule in detail.
Imports ZenveLor.modLocalize
Imports C1.Win.C1TrueDBGrid

Friend Class frmBlockGASignalsProbe
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Long and short icons, loaded once from the resource assembly; they are shared by the
    ''' owner-drawn grid cells and by picResult.
    ''' </summary>
    Private moLongImage As System.Drawing.Image
    Private moShortImage As System.Drawing.Image

    Private msUniqueID As String
    Private msPath As String
    ''' <summary>
    ''' Source of every per-gene result (AIResults, RuleReqBin) and of the rule statistics; its
    ''' arrays are indexed by the count of genes shown, not by position in mcolGenes.
    ''' </summary>
    Private moProbe As VelnoMex.CAIProbe
    Private mdtGenes As DataTable
    Private mdvGenes As DataView
    ''' <summary>
    ''' Collection of gene inputs, 1-based as a VB Collection; it can hold genes for either signal
    ''' direction, and SetupChromosome filters them.
    ''' </summary>
    Private mcolGenes As Collection
    ''' <summary>
    ''' Not read by this form itself; it is only passed on to DisplayRuleInfo.
    ''' </summary>
    Private manSigTypes As Integer()

    Public Sub New(ByVal colGenes As Collection, ByVal oProbe As VelnoMex.CAIProbe, ByVal nFitnessType As VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType, _
                        ByVal sPath As String, ByVal sUniqueID As String, ByVal oStopNBar As ZenveLor.CStopBase, ByVal oStopNPP As ZenveLor.CStopBase, _
                        ByVal anSigTypes As Integer())
        ' Set by SetupInfo through its ByRef parameter from CheckKBs, then read by SetupRule to
        ' decide whether cmdRuleInfo is enabled.
        Dim bSamples As Boolean

        Me.InitializeComponent()

        Me.Icon = New System.Drawing.Icon(VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico")

        mcolGenes = colGenes

        moProbe = oProbe

        msPath = sPath
        msUniqueID = sUniqueID
        manSigTypes = anSigTypes

        ' The view in BindDataTables wraps this table and SetupChromosome adds rows through that
        ' view, so these calls must stay in this order.
        Me.InitializeDataTable()

        Me.SetupGridDrawing()

        Me.BindDataTables()

        Me.SetupChromosome()

        Me.SetupFitness(nFitnessType, oStopNBar, oStopNPP)
        Me.SetupInfo(sPath, sUniqueID, bSamples)
        Me.SetupRule(bSamples)

    End Sub

    Private Sub InitializeDataTable()
        '
        ' Description
        '   Initializes the data table to be used to feed the chromosome grid.
        '
        ' Parameters
        '
        ' Return Value
        '   None
        '

        mdtGenes = New DataTable()

        'Number, Gene, Symbol, Timeframe, Dynamic, Required, Result
        'Min, Max, Bin, Bin req, 

        mdtGenes.Columns.Add("Number", Type.GetType("System.Int16"))
        ' Min, Max and Bin Req are strings so they can hold empty text, "Don't Care" or a boundary
        ' value; Result is a string because system-based genes show "Long" or "Short" there, which
        ' the owner-draw handler turns into icons.
        mdtGenes.Columns.Add("Gene", Type.GetType("System.String"))
        mdtGenes.Columns.Add("Symbol", Type.GetType("System.String"))
        mdtGenes.Columns.Add("Timeframe", Type.GetType("System.String"))
        mdtGenes.Columns.Add("Dynamic", Type.GetType("System.Boolean"))
        mdtGenes.Columns.Add("Req", Type.GetType("System.Boolean"))
        mdtGenes.Columns.Add("Result", Type.GetType("System.String"))
        mdtGenes.Columns.Add("Bin", Type.GetType("System.Int16"))
        mdtGenes.Columns.Add("Min", Type.GetType("System.String"))
        mdtGenes.Columns.Add("Max", Type.GetType("System.String"))
        mdtGenes.Columns.Add("Bin Req", Type.GetType("System.String"))

    End Sub

    Private Sub BindDataTables()
        '
        ' Description
        '   Extracts the datatable from the dataset for each selected series
        '   and binds it to a dataview.  It then binds the dataview to the
        '   C1TrueDBGrid.
        '
        ' Parameters
        '
        ' Return Value
        '   None
        '

        'Create the Genes DataView
        mdvGenes = New DataView(mdtGenes)
        ' Sorting by Number lets the display order differ from the insertion order; GeneBinsForm
        ' relies on this difference when it maps a grid row back to the table.
        mdvGenes.Sort = "Number"

        'Binds the the C1TrueDBGrid to the DataView
        tdbChromosome.SetDataBinding(mdvGenes, "", True)

    End Sub

    Private Sub SetupGridDrawing()
        Dim oVotingEngineResource As VTVotingEngineResource110.VotingEngineResource
        Dim oIconStream As System.IO.Stream

        oVotingEngineResource = New VTVotingEngineResource110.VotingEngineResource()

        ' Only these two columns raise OwnerDrawCell, because they are the ones that can contain
        ' "Long" or "Short" text.
        tdbChromosome.Splits(0).DisplayColumns("Result").OwnerDraw = True
        tdbChromosome.Splits(0).DisplayColumns("Bin Req").OwnerDraw = True

        ' The resource class instance is used only to reach its assembly, which holds the embedded
        ' icon files.
        oIconStream = oVotingEngineResource.GetType().Assembly.GetManifestResourceStream("VTVotingEngineResource110.Long.ico")
        moLongImage = Image.FromStream(oIconStream)

        oIconStream = oVotingEngineResource.GetType().Assembly.GetManifestResourceStream("VTVotingEngineResource110.Short.ico")
        moShortImage = Image.FromStream(oIconStream)

    End Sub

    Private Sub SetupFitness(ByVal nFitnessType As VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType, ByVal oStopNBar As ZenveLor.CStopBase, ByVal oStopNPP As ZenveLor.CStopBase)

        'Fitness Type
        Select Case nFitnessType
            ' A fitness type not listed here leaves lblFitness with its designer text.
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType.eProfitPerTrade
                lblFitness.Text = TL("Fitness: Profit per Trade")
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType.eAPR
                lblFitness.Text = TL("Fitness: APR")
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType.eHitRate
                lblFitness.Text = TL("Fitness: Hit Rate")
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType.eSignalToNoise
                lblFitness.Text = TL("Fitness: Signal To Noise Ratio")
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType.eExcursion
                lblFitness.Text = TL("Fitness: Excursion")
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType.eWilders
                lblFitness.Text = TL("Fitness: Wilders Risk")
            Case VTGeneticAlgorithmSolver110.CGeneticAlgorithm.enuFitnessType.eFormula
                lblFitness.Text = TL("Fitness: OmniLanguage Formula")
        End Select

        'Target
        If oStopNBar.Enabled Then
            ' When both stops are enabled, the N-bar stop wins; its first parameter value is shown
            ' as the bar count.
            lblTarget.Text = TL("Target: N-bars")
            lblTargetInfo.Text = TL("Number of bars: " & oStopNBar.ParameterValue(0).ToString)
        ElseIf oStopNPP.Enabled Then
            lblTarget.Text = TL("Target: Next Pivot Point")

            ' A term value not listed leaves lblTargetInfo unchanged.
            Select Case oStopNPP.Term
                Case ZenveLor.enuTerm.enuTermShort
                    lblTargetInfo.Text = "Term: Short"
                Case ZenveLor.enuTerm.enuTermMedium
                    lblTargetInfo.Text = "Term: Medium"
                Case ZenveLor.enuTerm.enuTermLong
                    lblTargetInfo.Text = "Term: Long"
            End Select

        Else
            ' With neither stop enabled, the target is the strategy's own exits and the info line
            ' is blanked.
            lblTarget.Text = TL("Target: Srategy's Exits")
            lblTargetInfo.Text = ""
        End If

    End Sub

    Private Sub SetupInfo(ByVal sPath As String, ByVal sUniqueID As String, ByRef bSamples As Boolean)
        Dim bKB As Boolean
        Dim bLongSig As Boolean
        Dim dtValidKBDate As Date

        Dim oGA As VTGeneticAlgorithmSolver110.CGeneticAlgorithm
        Dim sShort As String = ""
        Dim sLong As String = ""
        Dim sInsample As String = ""

        ' A separate solver is pointed at the same path and name as this probe, so that CheckKBs
        ' reports on the runs stored for it.
        oGA = New VTGeneticAlgorithmSolver110.CGeneticAlgorithm()
        oGA.Path = sPath
        oGA.Name = sUniqueID

        oGA.Dynamic = moProbe.Dynamic

        ' For a non-dynamic probe, CheckKBs receives the default Date value instead of the probe's
        ' dynamic date.
        dtValidKBDate = Nothing
        If Me.moProbe.Dynamic Then
            dtValidKBDate = Me.moProbe.DynamicDate
        End If

        'Determine which KB's were run, if any.
        oGA.CheckKBs(dtValidKBDate, bLongSig, bKB, bSamples, sShort, sLong, sInsample)

        ' The form reports "not run" only when both the short and long texts are empty; in-sample
        ' text alone does not count as a run.
        If sShort.Length = 0 And sLong.Length = 0 Then
            lblInformation.Text = TL("The Genetic Algorithm was not run yet.")
        Else
            lblInformation.Text = sShort & vbNewLine & vbNewLine & sLong & vbNewLine & sInsample
        End If

    End Sub

    ''' <summary>
    ''' nIndex advances only for genes that pass the direction filter, so AIResults and RuleReqBin
    ''' are read by shown-gene order. For example, with genes [long-only, short-only, other] and
    ''' LongSig True, the first gene uses index 0, the second is skipped and the third uses index 1.
    ''' </summary>
    Private Sub SetupChromosome()
        Dim oRow As System.Data.DataRowView
        Dim sMax As String
        Dim sMin As String
        Dim sBin As String
        Dim sResult As String
        Dim sTimeframe As String
        Dim oInput As modAIUtils.TypeInput
        Dim nIndex As Integer
        Dim i As Integer

        nIndex = 0

        For i = 0 To mcolGenes.Count - 1
            ' Collection items are 1-based, hence i + 1.
            oInput = mcolGenes.Item(i + 1)

            ' In VB And binds tighter than Or, so this reads (long probe and gene not short) or
            ' (short probe and gene not long); genes of any other signal type pass in both cases.
            If Me.moProbe.LongSig And oInput.nSignal <> VelnoMex.modAITypes.enuAISignalType.enuShort _
                    Or Me.moProbe.LongSig = False And oInput.nSignal <> VelnoMex.modAITypes.enuAISignalType.enuLong Then

                ' Cleared for each gene so that a branch which sets nothing leaves the cells empty
                ' instead of carrying over the previous gene's text.
                sResult = ""
                sMin = ""
                sMax = ""
                sBin = ""

                'BINS:
                If moProbe.AIResults(nIndex).BoolOperator Then
                    'True, False, or Don't Care.
                    If moProbe.RuleReqBin(nIndex) = 0 Then
                        ' Boolean gene: required bin 0, 1 or -1 maps to False, True or Don't Care;
                        ' any other value leaves Bin Req empty. Unlike the other branches,
                        ' RuleReqBin is not checked for Nothing here.
                        sBin = "False"
                    ElseIf moProbe.RuleReqBin(nIndex) = 1 Then
                        sBin = "True"
                    ElseIf moProbe.RuleReqBin(nIndex) = -1 Then
                        sBin = TL("Don't Care")
                    End If

                    If moProbe.AIResults(nIndex).Value = 0 Then
                        ' Boolean values have no range, so Min and Max stay empty.
                        sResult = "False"
                        sMin = ""
                        sMax = ""
                    ElseIf moProbe.AIResults(nIndex).Value = 1 Then
                        sResult = "True"
                        sMin = ""
                        sMax = ""
                    End If
                ElseIf moProbe.AIResults(nIndex).SystemBased Then
                    'Long, short, or no signal.
                    If Not moProbe.RuleReqBin Is Nothing Then
                        ' System-based gene: 1 is Long, 2 is Short, 0 is No Signal and -1 is Don't
                        ' Care; if the probe has no RuleReqBin array, Bin Req stays empty.
                        If moProbe.RuleReqBin(nIndex) = 1 Then
                            sBin = "Long"
                        ElseIf moProbe.RuleReqBin(nIndex) = 2 Then
                            sBin = "Short"
                        ElseIf moProbe.RuleReqBin(nIndex) = -1 Then
                            sBin = TL("Don't Care")
                        ElseIf moProbe.RuleReqBin(nIndex) = 0 Then
                            sBin = TL("No Signal")
                        End If
                    End If

                    sMin = ""
                    sMax = ""

                    If moProbe.AIResults(nIndex).Value = 1 Then
                        ' The "Long" and "Short" text set here is drawn as an icon by
                        ' tdbChromosome_OwnerDrawCell.
                        sResult = "Long"
                    ElseIf moProbe.AIResults(nIndex).Value = 2 Then
                        sResult = "Short"
                    ElseIf moProbe.AIResults(nIndex).Value = 0 Then
                        sResult = "No Signal"
                    End If
                Else
                    ' Numeric gene: the raw value is shown, and the Bin number picks a range out
                    ' of the Bins boundary array. With Bins = {10, 20, 30} (upper bound 2): Bin 0
                    ' gives Max 10 only; Bin 1 gives 10 to 20; Bin 2 gives 20 to 30; Bin 3 fails
                    ' the 2 < 2 test and gives Min 30 with an open top.
                    sResult = moProbe.AIResults(nIndex).Value
                    'Min and max
                    If moProbe.AIResults(nIndex).Bin = 0 Then
                        sMin = ""
                        sMax = moProbe.AIResults(nIndex).Bins(0)
                    ElseIf moProbe.AIResults(nIndex).Bin - 1 < moProbe.AIResults(nIndex).Bins.GetUpperBound(0) Then
                        sMin = moProbe.AIResults(nIndex).Bins(moProbe.AIResults(nIndex).Bin - 1)
                        sMax = moProbe.AIResults(nIndex).Bins(moProbe.AIResults(nIndex).Bin)
                    Else
                        sMin = moProbe.AIResults(nIndex).Bins(moProbe.AIResults(nIndex).Bin - 1)
                        sMax = ""
                    End If

                    If Not moProbe.RuleReqBin Is Nothing Then
                        If moProbe.RuleReqBin(nIndex) = -1 Then
                            sBin = TL("Don't Care")
                        Else
                            ' Any other required bin number is shown as its number, converted
                            ' implicitly to text.
                            sBin = moProbe.RuleReqBin(nIndex)
                        End If
                    End If
                End If

                'Populate gene information to grid.
                oRow = mdvGenes.AddNew()

                ' The row is added through the sorted view, and EndEdit commits it to mdtGenes.
                ' Rows are appended in nIndex order, which is what GeneBinsForm depends on.
                oRow.Item("Number") = oInput.nNumber
                oRow.Item("Gene") = oInput.sFormula
                oRow.Item("Symbol") = oInput.sSymbol

                ' An offset of 2 shows as "Current + 2", -3 as "Current - 3", and 0 as plain
                ' "Current".
                sTimeframe = "Current"
                If oInput.nTimeframe > 0 Then sTimeframe = sTimeframe & " + " & oInput.nTimeframe.ToString
                If oInput.nTimeframe < 0 Then sTimeframe = sTimeframe & " - " & Math.Abs(oInput.nTimeframe).ToString
                oRow.Item("Timeframe") = sTimeframe

                oRow.Item("Dynamic") = oInput.bDynamic
                oRow.Item("Req") = oInput.bRequired
                oRow.Item("Result") = sResult
                oRow.Item("Bin") = moProbe.AIResults(nIndex).Bin
                oRow.Item("Min") = sMin
                oRow.Item("Max") = sMax
                oRow.Item("Bin Req") = sBin
                oRow.EndEdit()

                ' Advanced only inside the filter, keeping it aligned with the probe's per-gene
                ' arrays.
                nIndex = nIndex + 1


            End If

        Next i

    End Sub

    Private Sub SetupRule(ByVal bSamples As Boolean)

        'Rule
        lblRule.Text = TL("Using Rule: ")
        ' Every statistic below is rounded to two decimals; only Fitness and Hit Rate get a
        ' percent sign. Hits is converted to Decimal so that the Decimal overload of Math.Round is
        ' used.
        lblRuleValue.Text = moProbe.Rule.ToString

        lblFitnessResult.Text = TL("Fitness Result: ")
        lblFitnessResultValue.Text = Math.Round(moProbe.Fitness, 2).ToString & " %"
        lblHitRate.Text = TL("Hit Rate: ")
        lblHitRateValue.Text = Math.Round(moProbe.HitRate, 2).ToString & " %"
        lblStdDev.Text = TL("Standard Deviation: ")
        lblStdDevValue.Text = Math.Round(moProbe.StdDev, 2).ToString
        lblAPR.Text = TL("APR: ")
        lblAPRValue.Text = Math.Round(moProbe.APR, 2).ToString
        lblHits.Text = TL("Hits: ")
        lblHitsValue.Text = Math.Round(CDec(moProbe.Hits), 2).ToString
        lblProfitPerTrade.Text = TL("Profit Per Trade: ")
        lblProfitPerTradeValue.Text = Math.Round(moProbe.ProfitPerTrade, 2).ToString


        'Result Picture
        If Not moProbe.Rule = 0 Then
            If moProbe.LongSig Then
                picResult.Image = moLongImage
            Else
                picResult.Image = moShortImage
            End If
        End If

        ' Rule details require both stored samples, as reported by CheckKBs, and a non-zero rule.
        cmdRuleInfo.Enabled = bSamples And Not (moProbe.Rule = 0)


    End Sub

    Protected Overrides Sub TranslateForm()
        '
        ' Description
        '   Translates the form using the specific language chosen by the user.
        '
        ' Parameters
        '   None
        '
        ' Return Value
        '   None
        '
        Me.Text = TL("GA Signals Probe")
        ' Only the fixed captions are set here; the data-dependent labels are filled by the Setup
        ' methods in the constructor.
        cmdOK.Text = TL("&OK")
        fraGenes.Text = TL("Genes")
        fraFitness.Text = TL("Fitness Function")
        fraInformation.Text = TL("Genetic Algorithm Information")
        lblResult.Text = TL("Result:")

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Const ksMETHOD As String = "cmdOK_Click"
        Dim sCrashInfo As String = String.Empty


        Try

            Me.Close()

        Catch ex As System.Exception When ((ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCrashInfo)))

            ' The When filter calls FilterNativeException, which fills sCrashInfo. Only exceptions
            ' it accepts are caught and logged with that extra native stack text; others
            ' propagate. The same pattern is used in each handler below.
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCrashInfo, True)

        End Try


    End Sub

    Private Sub tdbChromosome_OwnerDrawCell(ByVal sender As Object, ByVal e As OwnerDrawCellEventArgs) Handles tdbChromosome.OwnerDrawCell
        Const ksMETHOD As String = "tdbChromosome_OwnerDrawCell"
        Dim sCrashInfo As String = String.Empty

        Dim SelectBrush As Brush


        Try

            'Erases the previous item before filling.
            SelectBrush = New SolidBrush(e.Style.BackColor)
            ' The whole cell is painted with the style's background first, so an icon never lands
            ' on leftover pixels.
            e.Graphics.FillRectangle(CType(SelectBrush, SolidBrush), e.CellRect.Left, e.CellRect.Top, e.CellRect.Width, e.CellRect.Height)

            ' Only the exact texts "Long" and "Short" are replaced by an icon inset 2 pixels;
            ' Handled stays False for other text, so the grid draws it as usual.
            If e.Text = "Long" Then
                e.Handled = True
                e.Graphics.DrawImage(moLongImage, e.CellRect.Left + 2, e.CellRect.Top + 2)
            ElseIf e.Text = "Short" Then
                e.Handled = True
                e.Graphics.DrawImage(moShortImage, e.CellRect.Left + 2, e.CellRect.Top + 2)
            End If

            SelectBrush.Dispose()

        Catch ex As System.Exception When ((ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCrashInfo)))

            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCrashInfo, True)

        End Try


    End Sub

    Private Sub tdbChromosome_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tdbChromosome.MouseUp
        Const ksMETHOD As String = "tdbChromosome_MouseUp"
        Dim sCrashInfo As String = String.Empty


        Try

            ' Only right clicks on a data row open the gene menu; RowContaining returns -1 below
            ' the last row.
            If System.Windows.Forms.MouseButtons.Right = e.Button Then

                'If it is right click, we must be on a valid
                'row and column after clicking.
                If tdbChromosome.RowContaining(e.Y) > -1 Then

                    'Mark the last record as current
                    tdbChromosome.SelectedRows.Clear()
                    ' Selecting the row and moving the Bookmark makes the clicked row current, so
                    ' that the menu handler later reads this row through GeneBinsForm.
                    tdbChromosome.SelectedRows.Add(tdbChromosome.RowContaining(e.Y))
                    tdbChromosome.Bookmark = tdbChromosome.RowContaining(e.Y)

                    If e.Button = Windows.Forms.MouseButtons.Right Then
                        cmGeneMenu.Show(tdbChromosome, New Point(e.X, e.Y))
                    End If
                End If

            End If


        Catch ex As System.Exception When ((ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCrashInfo)))

            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCrashInfo, True)

        End Try


    End Sub

    ''' <summary>
    ''' The Bookmark is a position in the sorted view. Its DataRow is looked up in the unsorted
    ''' table to get the insertion position. For example, if genes numbered 5 and 2 were added in
    ''' that order, view row 0 is gene 2, which is table row 1, so AIResults(1) is used. The gene's
    ''' kind flags and its Bins array are passed to the bins dialog.
    ''' </summary>
    Private Function GeneBinsForm() As frmBlockGASignalsProbeBins
        ' Rows were added to mdtGenes in AIResults order, so the table position is the AIResults index.
        Dim nGene As Integer = mdtGenes.Rows.IndexOf(mdvGenes(CInt(Me.tdbChromosome.Bookmark)).Row)
        Return New frmBlockGASignalsProbeBins(moProbe.AIResults(nGene).SystemBased, moProbe.AIResults(nGene).BoolOperator, moProbe.AIResults(nGene).Bins)
    End Function

    Private Sub mnuGeneRanges_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuGeneRanges.Click
        Const ksMETHOD As String = "mnuGeneRanges_Click"
        Dim sCrashInfo As String = String.Empty

        Dim oForm As frmBlockGASignalsProbeBins

        Try

            ' The grid Bookmark is mapped back to the order SetupChromosome added the rows, which
            ' is the AIResults order.
            oForm = GeneBinsForm()

            ' Shown modally, so this form waits until the bins dialog closes.
            oForm.ShowDialog()

        Catch ex As System.Exception When ((ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCrashInfo)))

            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCrashInfo, True)

        End Try

    End Sub

    Private Sub tdbChromosome_DoubleClick(ByVal Sender As Object, ByVal e As System.EventArgs) Handles tdbChromosome.DoubleClick
        Const ksMETHOD As String = "tdbChromosome_DoubleClick"
        Dim sCrashInfo As String = String.Empty

        Dim oForm As frmBlockGASignalsProbeBins
        Dim oPoint As Point


        Try

            ' DoubleClick carries no coordinates, so the screen mouse position is converted to
            ' grid coordinates to find the row.
            oPoint = Me.tdbChromosome.PointToClient(System.Windows.Forms.Control.MousePosition)

            If Me.tdbChromosome.RowContaining(oPoint.Y) > -1 Then

                'Mark the last record as current
                tdbChromosome.SelectedRows.Clear()
                tdbChromosome.SelectedRows.Add(tdbChromosome.RowContaining(oPoint.Y))
                ' Sets the current row the same way as the right-click path, because GeneBinsForm
                ' reads the Bookmark.
                tdbChromosome.Bookmark = tdbChromosome.RowContaining(oPoint.Y)

                oForm = GeneBinsForm()

                oForm.ShowDialog()

            End If


        Catch ex As System.Exception When ((ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCrashInfo)))

            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCrashInfo, True)

        End Try

    End Sub

    Private Sub cmdRuleInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRuleInfo.Click
        Const ksMETHOD As String = "cmdRuleInfo_Click"
        Dim sCrashInfo As String = String.Empty

        Dim moIni As VelnoMex.CIni
        Dim oGA As VTGeneticAlgorithmSolver110.CGeneticAlgorithm
        Dim nRows As Integer

        Try

            'Number of GAENGINE rows to format.
            oGA = New VTGeneticAlgorithmSolver110.CGeneticAlgorithm()
            moIni = New VelnoMex.CIni(msPath, msUniqueID)
            ' The row count is the number of genes shown for this direction, while Genes below is
            ' the full collection count of both directions.
            nRows = Me.mdtGenes.Rows.Count

            'Properties needed in order to format GAENGINE.
            oGA.Path = msPath
            oGA.Name = msUniqueID
            oGA.Genes = CShort(mcolGenes.Count)
            ' Discretization and Dynamic come from the stored GA settings, defaulting to 8 and
            ' False. The ini object is disposed before LoadGrid runs, so every setting must be
            ' read first.
            oGA.Discretization = CShort(moIni.LoadData("GASettings", "Discretization", 8))
            ' This Dynamic comes from the settings file, while SetupInfo uses the probe's flag;
            ' DisplayRuleInfo also receives the probe's own Dynamic flag and dates.
            oGA.Dynamic = moIni.LoadData("GASettings", "Dynamic", False)
            moIni.Dispose()

            'Format GAENGINE.
            oGA.LoadGrid(msUniqueID, nRows, moProbe.LongSig, moProbe.DynamicDate)

            'Display results for this rule.
            oGA.DisplayRuleInfo(moProbe.Rule, moProbe.LongSig, manSigTypes, moProbe.Dynamic, moProbe.DynamicStartDate, moProbe.DynamicDate)

        Catch ex As System.Exception When ((ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCrashInfo)))

            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, _
                        ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sCrashInfo, True)

        End Try


    End Sub

End Class
