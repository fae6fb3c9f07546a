' Shows, for one record, how each entry filter voted and whether the filters' consensus let the
' incoming signal through. The constructor fills a grid with one row per filter and a vote code,
' counting long and short votes as it goes. Those counts set the consensus labels and the two pass
' flags. A third step compares the first child signal with the combined result. The grid's
' owner-draw handler and the panel's paint handler turn the vote codes and pass flags into green
' and red bars, so the setup calls must run in the order the constructor uses.
Imports VTVotingEngine110.CBlockFilter
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports VelnoMex

Friend Class frmBlockFilterProbe

    Inherits ZenveLor.frmBase
    ''' <summary>
    ''' Table bound to the grid; column 0 holds the filter name and column 1 holds the vote code (2,
    ''' 1, -1 or 0) for record nRec.
    ''' </summary>
    Private mdtFilters As DataTable
    ''' <summary>
    ''' Both pass flags start False and are set only by SetupFilterInfo; the panel's paint handler
    ''' reads them to draw the consensus bar.
    ''' </summary>
    Private mbLongPassed As Boolean
    Private mbShortPassed As Boolean

    Friend Sub New(ByVal oSignals As ZenveLor.CVotingSignalsBase, ByVal oPeriod As CPeriod, ByVal nRec As Integer, ByVal nFilterMethod As enuFilterMethod, ByVal fFilterPct As Single)
        Dim nFilters As Integer
        Dim nLongs As Integer
        Dim nShorts As Integer

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        Me.Icon = New System.Drawing.Icon(AppPath() & "\Bitmaps\VelmeVik.ico")

        ' The three counts start at zero and are filled by reference here, and SetupFilterInfo
        ' needs them, so SetupGrid must run first.
        Call SetupGrid(oSignals, oPeriod, nRec, nFilters, nLongs, nShorts)
        Call SetupFilterInfo(nFilterMethod, fFilterPct, nFilters, nLongs, nShorts)
        Call SetupSignals(oSignals, oPeriod, nRec)
    End Sub

    ''' <summary>
    ''' Reads every filter for the period's periodicity and compression and classifies record nRec
    ''' from that filter's long and short signal arrays.
    ''' </summary>
    Private Sub SetupGrid(ByVal oSignals As ZenveLor.CVotingSignalsBase, ByVal oPeriod As CPeriod, ByVal nRec As Integer, ByRef nFilters As Integer, ByRef nLongs As Integer, ByRef nShorts As Integer)
        Dim aFilterLongSig() As Boolean
        Dim aFilterShortSig() As Boolean
        Dim sFilterName As String
        Dim i As Integer
        Dim drNew As DataRow
        Dim sLongCondit As String
        Dim sShortCondit As String


        mdtFilters = New DataTable
        mdtFilters.Columns.Add(TL("Filter"))
        mdtFilters.Columns.Add(TL("Signal"))
        tdbFilters.SetDataBinding(mdtFilters, "", True)

        ' The vote-code column is drawn by tdbFilters_OwnerDrawCell as coloured halves instead of
        ' as text.
        tdbFilters.Splits(0).DisplayColumns(1).OwnerDraw = True

        For i = 0 To oSignals.NumFilters(oPeriod.Periodicity, oPeriod.Compression) - 1
            oSignals.TrackFilter(oPeriod.Periodicity, oPeriod.Compression, i, _
                sFilterName, _
                sLongCondit, _
                aFilterLongSig, aFilterShortSig)

            drNew = mdtFilters.NewRow
            drNew(0) = sFilterName
            ' nRec must lie within both arrays' bounds, or GetValue throws. Example: long True and
            ' short False gives code 1 and adds only to nLongs; both True gives 2 and adds to both
            ' counts.
            If CBool(aFilterLongSig.GetValue(nRec)) And CBool(aFilterShortSig.GetValue(nRec)) Then
                drNew(1) = 2
                nShorts += 1
                nLongs += 1

            ElseIf aFilterLongSig.GetValue(nRec) Then
                drNew(1) = 1
                nLongs += 1

            ElseIf aFilterShortSig.GetValue(nRec) Then
                drNew(1) = -1
                nShorts += 1

            Else
                drNew(1) = 0

            End If
            ' After the loop nFilters equals the NumFilters count, one per row added.
            nFilters += 1

            mdtFilters.Rows.Add(drNew)

        Next
    End Sub

    Private Sub SetupFilterInfo(ByVal nFilterMethod As enuFilterMethod, ByVal fFilterPct As Single, ByVal nFilters As Integer, ByVal nLongs As Integer, ByVal nShorts As Integer)
        Dim fShortPct As Double
        Dim fLongPct As Double

        lblNumFilters.Text = "# of Filters: " & nFilters
        lblNumLongs.Text = "# of Long Filters: " & nLongs
        lblNumShorts.Text = "# of Short Filters: " & nShorts

        ' The "/" operator on Integers yields a Double. For example, 3 longs of 4 filters gives
        ' 75. With zero filters the result is NaN, so the percent comparisons below come out
        ' False.
        fLongPct = nLongs / nFilters * 100
        fLongPct = Math.Round(fLongPct, 2)

        fShortPct = nShorts / nFilters * 100
        fShortPct = Math.Round(fShortPct, 2)

        ' fFilterPct arrives as a fraction, so 0.6 becomes 60 to match the percent scale of
        ' fLongPct and fShortPct in the label and the comparisons.
        fFilterPct = fFilterPct * 100
        fFilterPct = Math.Round(fFilterPct, 2)

        ' Long and short are judged separately, so both flags can be set together. Under "all",
        ' that happens when every filter returned code 2.
        If nFilterMethod = enuFilterMethod.enuAll Then
            lblFilterConsensus.Text = "All of the filters must fire long/short."
            If nLongs = nFilters Then
                mbLongPassed = True
            End If
            If nShorts = nFilters Then
                mbShortPassed = True
            End If
        ElseIf nFilterMethod = enuFilterMethod.enuAny Then
            lblFilterConsensus.Text = "Any of the filters must fire long/short."
            If nLongs > 0 Then
                mbLongPassed = True
            End If
            If nShorts > 0 Then
                mbShortPassed = True
            End If
        ElseIf nFilterMethod = enuFilterMethod.enuPercent Then
            lblFilterConsensus.Text = fFilterPct & "% of the filters must fire long(" & fLongPct & "%)/short(" & fShortPct & "%)"

            ' The test is inclusive. With a threshold of 0.5 (50) and 2 of 4 filters long (50),
            ' the long side passes.
            If fLongPct >= fFilterPct Then
                mbLongPassed = True
            End If
            If fShortPct >= fFilterPct Then
                mbShortPassed = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Loads the direction icons, then shows the combined signal and the first child's signal for
    ''' record nRec.
    ''' </summary>
    Private Sub SetupSignals(ByVal oSignals As ZenveLor.CVotingSignalsBase, ByVal oPeriod As CPeriod, ByVal nRec As Integer)
        Dim oSrcTrack As CVotingSignals.TypeTrack
        Dim oResultsTrack As CVotingSignals.TypeTrack
        Dim anTraces() As Integer
        Dim nResultsSignal As enuSigSign
        Dim nMySignal As enuSigSign
        Dim imgLong As System.Drawing.Image
        Dim imgShort As System.Drawing.Image
        Dim imgCancel As System.Drawing.Image
        Dim oResource As New VTVotingEngineResource110.VotingEngineResource
        Dim oStream As System.IO.Stream

        ' The icons are read by name from the manifest resources of the assembly that defines
        ' VotingEngineResource.
        oStream = oResource.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.Long.ico")
        imgLong = System.Drawing.Image.FromStream(oStream)
        oStream = oResource.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.Short.ico")
        imgShort = System.Drawing.Image.FromStream(oStream)
        oStream = oResource.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.X.ico")
        imgCancel = System.Drawing.Image.FromStream(oStream)

        ' The resulting signal is tracked on oSignals itself; the child's signal is tracked
        ' separately below.
        oResultsTrack = New CVotingSignals.TypeTrack(oSignals, oPeriod, anTraces, anTraces)
        nResultsSignal = oResultsTrack.Signal(nRec)

        'the child signal is the incomming signal...icon signifies whether
        'the signal combining (or blocking in this case) was successfu or
        'not

        If nResultsSignal = enuSigSign.enuLong Then
            picResultSig.Image = imgLong
        ElseIf nResultsSignal = enuSigSign.enuShort Then
            picResultSig.Image = imgShort
        End If

        ' Only the first child is examined. Without a child, a result of enuNone leaves the result
        ' picture empty.
        If oSignals.NumChildSignals > 0 Then
            oSrcTrack = New CVotingSignals.TypeTrack(oSignals.ChildSignals(0), oPeriod, anTraces, anTraces)
            nMySignal = oSrcTrack.Signal(nRec)

            If nMySignal = enuSigSign.enuLong Then
                picIncommingSig.Image = imgLong
            ElseIf nMySignal = enuSigSign.enuShort Then
                picIncommingSig.Image = imgShort
            End If

            ' The incoming signal had a direction but the result has none, so the filters blocked
            ' it; the cancel icon replaces the result picture.
            If nMySignal <> enuSigSign.enuNone And nResultsSignal = enuSigSign.enuNone Then
                picResultSig.Image = imgCancel
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the static captions are translated here; the filter count and consensus labels are
    ''' built in SetupFilterInfo.
    ''' </summary>
    Protected Overrides Sub TranslateForm()

        Me.Text = TL("Filters Vote Probe")
        Me.cmdOK.Text = TL("&OK")
        Me.fraFilterConsensus.Text = TL("Entry filter consensus")
        Me.lblIncommingSig.Text = TL("Incomming Signal:")
        Me.lblResultSig.Text = TL("Resulting Signal:")

    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles cmdOK.Click
        Const sPROCEDURE As String = "cmdOK_click"

        Dim sNativeStack As String = String.Empty

        Try

            Me.Close()

        Catch objException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(objException, Err.Number, Err.Description, objException.StackTrace & ControlChars.NewLine & ControlChars.NewLine _
                   & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack, True)
        End Try
    End Sub

    Private Sub tdbFilters_OwnerDrawCell(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.OwnerDrawCellEventArgs) Handles tdbFilters.OwnerDrawCell
        Const sPROCEDURE = "tdbFilters_ownerDraw"

        Dim sNativeStack As String = String.Empty

        Try
            Dim oBrush As New System.Drawing.SolidBrush(e.Style.BackColor)
            Dim oGreen As New System.Drawing.SolidBrush(Color.Green)
            Dim oRed As New System.Drawing.SolidBrush(Color.Red)

            ' Setting Handled tells the grid to skip its own drawing of this cell, so the check
            ' just below always passes and the code text is never shown.
            e.Handled = True

            If e.Handled Then
                e.Graphics.FillRectangle(oBrush, e.CellRect.Left, e.CellRect.Top, e.CellRect.Width, e.CellRect.Height)

                ' Code 2 paints both halves, and 0 leaves only the background. For example, in a
                ' cell 20 high, green covers rows 0 to 10 and red covers rows 10 to 20.
                If e.Text = "1" Or e.Text = "2" Then
                    e.Graphics.FillRectangle(oGreen, e.CellRect.Left, e.CellRect.Top, e.CellRect.Width, _
                                            CInt(e.CellRect.Height / 2))
                End If
                If e.Text = "-1" Or e.Text = "2" Then
                    e.Graphics.FillRectangle(oRed, e.CellRect.Left, CInt(e.CellRect.Top + e.CellRect.Height / 2), _
                                e.CellRect.Width, CInt(e.CellRect.Height / 2))
                End If

            End If

            ' New brushes are created and disposed for every cell drawn.
            oBrush.Dispose()
            oGreen.Dispose()
            oRed.Dispose()

        Catch objException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(objException, Err.Number, Err.Description, objException.StackTrace & ControlChars.NewLine & ControlChars.NewLine _
                   & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack, True)
        End Try
    End Sub

    Private Sub pnlFilterConsensus_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlFilterConsensus.Paint
        Const sPROCEDURE = "pnlFilterConsensus_Paint"

        Dim sNativeStack As String = String.Empty

        Try
            Dim oGraphics As System.Drawing.Graphics
            Dim oGreen As New System.Drawing.SolidBrush(Color.Green)
            Dim oRed As New System.Drawing.SolidBrush(Color.Red)

            ' Draws through a Graphics created from the panel rather than the event's, and
            ' disposes it below. The upper half is green when the long side passed and the lower
            ' half is red when the short side passed.
            oGraphics = pnlFilterConsensus.CreateGraphics()

            If mbLongPassed Then
                oGraphics.FillRectangle(oGreen, 0, 0, pnlFilterConsensus.Width, CInt(pnlFilterConsensus.Height / 2))
            End If
            If mbShortPassed Then
                oGraphics.FillRectangle(oRed, 0, CInt(pnlFilterConsensus.Height / 2), _
                    pnlFilterConsensus.Width, pnlFilterConsensus.Height)
            End If

            oGraphics.Dispose()
            oGreen.Dispose()
            oRed.Dispose()

        Catch objException As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            LogError(objException, Err.Number, Err.Description, objException.StackTrace & ControlChars.NewLine & ControlChars.NewLine _
                   & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeStack, True)
        End Try
    End Sub

End Class
