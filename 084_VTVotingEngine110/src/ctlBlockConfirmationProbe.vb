' Builds a grid showing, record by record, how the sources behind a voted signal fired around a
' given record, and judges whether the block-confirmation rule holds. SetupVoteProbe is the entry
' point. It finds the group signal inside the tolerance window and has SetupGridColumns bind a
' DataTable with one column per record. It then fills a Result row, a Signal row and one row per
' source through LoadSystems and LoadVotedSignal, which add to long, short and source counts
' passed by reference. SetupForm turns those counts into labels and a pass or fail icon. The
' owner-draw handler paints the cell values 1, -1 and 2 with the icons loaded by SetupGridDrawing.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports C1.Win.C1TrueDBGrid
Imports OleDb
Imports System.IO
Imports VelnoMex
Imports VelnoMex.modSignals
Imports VTVotingEngineResource110

Friend Class ctlBlockConfirmationProbe
    Inherits ctlBase

    ''' <summary>
    ''' Table bound to tdbConfirm. Column 0 holds the row caption and each later column one record,
    ''' starting at the window start. Rows 0 and 1 are Result and Signal, and source rows follow
    ''' from index 2.
    ''' </summary>
    Dim moSystemsData As DataTable
    ''' <summary>
    ''' Long, short and X icons loaded by SetupGridDrawing, shared by SetupForm and the owner-draw
    ''' handler.
    ''' </summary>
    Dim moLongImage As Image
    Dim moShortImage As Image
    Dim moXImage As Image

    ''' <summary>
    ''' Fills the grid and labels for the record nRec. The window runs from nToleranceBefore records
    ''' before the group signal up to nRec. The group signal is searched for no more than
    ''' nToleranceAfter records before nRec.
    ''' </summary>
    Friend Sub SetupVoteProbe(ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal dBTEndDate As Date, ByVal nRec As Integer, ByVal oPeriod As CPeriod, ByVal nToleranceBefore As Integer, ByVal nToleranceAfter As Integer, ByVal nConfirmMethod As CBlockConfirmation.enuConfirmationMethod, ByVal fConfirmPct As Single)
        Dim bSigOnNRec As Boolean
        Dim nColumns As Integer
        Dim iRec As Integer
        Dim oVotedSignal As VelnoMex.modSignals.enuSigSign
        Dim nLong As Integer
        Dim nShort As Integer
        Dim nSources As Integer
        Dim nFirstRec As Integer
        Dim oLastGroupSignal As VelnoMex.modSignals.enuSigSign
        Dim lSigRec As Integer
        Dim oRow As DataRow

        ' A fresh table on each call, so a repeated probe does not stack columns or rows onto the
        ' previous one.
        moSystemsData = New DataTable()
        nFirstRec = nRec
        Dim oTrack As New CVotingSignals.TypeTrack(oSignals, oPeriod)
        oVotedSignal = oTrack.Signal(nRec)

        ' With no child signals nothing is shown and the new table stays empty.
        If oSignals.NumChildSignals = 0 Then
            Exit Sub
        End If

        ' The first child is treated as the group signal. It feeds the Signal row instead of a
        ' source row, which is why the source loop further down starts at index 1.
        oTrack = New CVotingSignals.TypeTrack(oSignals.ChildSignals(0), oPeriod)
        'Get the last (newest) signal in this current group - that was before nRec
        For iRec = 0 To oTrack.nNumSignals - 1
            ' Keeps the newest non-empty signal in [nRec - nToleranceAfter, nRec]. With nRec 100
            ' and tolerance 5, signals at 94 and 97 give nFirstRec 97. When none matches,
            ' nFirstRec stays nRec and oLastGroupSignal stays at its default.
            If (oTrack.anRec(iRec) <= nRec) And (oTrack.anRec(iRec) >= (nRec - nToleranceAfter)) And (SigSign(oTrack.anSig(iRec)) <> modSignals.enuSigSign.enuNone) Then
                nFirstRec = CInt(oTrack.anRec(iRec))
                oLastGroupSignal = SigSign(oTrack.anSig(iRec))

            ElseIf oTrack.anRec(iRec) > nRec Then
                ' Relies on the track's records being in ascending order, so nothing later can
                ' fall inside the window.
                Exit For
            End If
        Next iRec

        ' The count covers the window start through nRec inclusive. With nRec 100, nFirstRec 97
        ' and nToleranceBefore 2, the window starts at 95 and holds 6 columns.
        nColumns = nRec - (nFirstRec - nToleranceBefore) + 1

        ' A window starting before the first record has no dates to show, so the grid is left
        ' unbuilt.
        If (nFirstRec - nToleranceBefore) < 0 Then Exit Sub

        SetupGridColumns(oDP, nColumns, oDP.Periodicity, nFirstRec - nToleranceBefore)
        SetupGridDrawing()

        oRow = moSystemsData.NewRow()
        oRow.Item(0) = "Result"
        If oVotedSignal = modSignals.enuSigSign.enuLong Then
            ' The last grid column always stands for nRec, so the voted result goes there.
            oRow.Item(tdbConfirm.Columns.Count - 1) = 1
        ElseIf oVotedSignal = modSignals.enuSigSign.enuShort Then
            oRow.Item(tdbConfirm.Columns.Count - 1) = -1
        End If
        ' The value 2 is drawn as the X icon. It marks a group signal that fired in the window
        ' while the vote at nRec came out empty.
        If (oLastGroupSignal <> modSignals.enuSigSign.enuNone) And (oVotedSignal = modSignals.enuSigSign.enuNone) Then
            oRow.Item(tdbConfirm.Columns.Count - 1) = 2
        End If

        moSystemsData.Rows.Add(oRow)

        oRow = moSystemsData.NewRow()
        oRow.Item(0) = "Signal"
        If oLastGroupSignal = modSignals.enuSigSign.enuLong Then
            ' Maps the group signal's record to its column. With 7 columns (caption plus 6), nRec
            ' 100 and nFirstRec 97, the index is 7 - 4 = 3, which is record 95 + 2 = 97.
            oRow.Item(tdbConfirm.Columns.Count - (nRec - nFirstRec + 1)) = 1
        End If
        If oLastGroupSignal = modSignals.enuSigSign.enuShort Then
            oRow.Item(tdbConfirm.Columns.Count - (nRec - nFirstRec + 1)) = -1
        End If
        moSystemsData.Rows.Add(oRow)

        ' The parent's own tracks count as sources first, and the children add to the same
        ' counters.
        LoadSystems(oDP, oSignals, dBTEndDate, nRec, nFirstRec, nToleranceBefore, oPeriod, nLong, nShort, nSources, bSigOnNRec)

        For iRec = 1 To oSignals.NumChildSignals - 1
            If oSignals.ChildSignals(iRec).HasTracks Then
                LoadSystems(oDP, oSignals.ChildSignals(iRec), dBTEndDate, nRec, nFirstRec, nToleranceBefore, oPeriod, nLong, nShort, nSources, bSigOnNRec)
            Else
                LoadVotedSignal(oDP, oSignals.ChildSignals(iRec), nRec, nFirstRec, nToleranceBefore, oPeriod, nLong, nShort, nSources, bSigOnNRec)
            End If
        Next

        ' When the group signal came before nRec and no source fired exactly on nRec, every source
        ' row gets an X in the nRec column.
        If (nFirstRec <> nRec) And (Not bSigOnNRec) Then
            For iRec = 2 To moSystemsData.Rows.Count - 1
                moSystemsData.Rows(iRec).Item(tdbConfirm.Columns.Count - 1) = 2
            Next
        End If

        ' The group signal, not the vote at nRec, is the direction that SetupForm checks the
        ' counts against.
        SetupForm(nToleranceBefore, nToleranceAfter, nConfirmMethod, fConfirmPct, oLastGroupSignal, nLong, nShort, nSources)

    End Sub

    ''' <summary>
    ''' Adds one row per track of oSignals. Each row shows only the last signal found in
    ''' [nVotedSigRec - nToleranceBefore, nRec], and the counters of that sign go up.
    ''' </summary>
    Private Sub LoadSystems(ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal dBTEndDate As Date, ByVal nRec As Integer, ByVal nVotedSigRec As Integer, ByVal nToleranceBefore As Integer, ByVal oPeriod As CPeriod, ByRef nLongs As Integer, ByRef nShorts As Integer, ByRef nSources As Integer, ByRef bSigOnNRec As Boolean)
        Dim nRecNum As Integer
        Dim oSigSign As VelnoMex.modSignals.enuSigSign
        Dim oRow As DataRow
        Dim iTrack As Integer
        Dim iSig As Integer
        Dim nTrackCount As Integer

        nTrackCount = oSignals.NumTracks(oPeriod.Periodicity, oPeriod.Compression)
        For iTrack = 0 To nTrackCount - 1
            Dim oTrack As New CVotingSignals.TypeTrack(oSignals, iTrack, dBTEndDate, oPeriod)

            oRow = moSystemsData.NewRow()
            oRow(0) = oTrack.sSystem

            Dim nColIndex As Integer = 0
            ' Dim with an initializer inside the loop resets the column and sign for each track,
            ' so a track with no signal in the window leaves its row blank.
            Dim oSig As VelnoMex.modSignals.enuSigSign = enuSigSign.enuNone
            For iSig = 0 To oTrack.nNumSignals - 1
                nRecNum = CInt(oTrack.anRec.GetValue(iSig))
                If (nRecNum >= (nVotedSigRec - nToleranceBefore)) And (nRecNum <= nRec) Then
                    ' Simplifies to nRecNum - windowStart + 1. With the window starting at 95, a
                    ' signal at 98 lands in column 4.
                    nColIndex = nRec - (nVotedSigRec - nToleranceBefore) - (nRec - nRecNum) + 1
                    oSig = SigSign(CInt(oTrack.anSig.GetValue(iSig)))
                End If

                ' Any signal on nRec counts here, whatever its sign and even outside the range
                ' check above.
                If nRecNum = nRec Then
                    bSigOnNRec = True
                End If
            Next iSig

            If oSig = modSignals.enuSigSign.enuShort Then
                oRow(nColIndex) = -1
                nShorts = nShorts + 1
            End If
            If oSig = modSignals.enuSigSign.enuLong Then
                oRow(nColIndex) = 1
                nLongs = nLongs + 1
            End If

            ' Every track is a source, even one with no signal in the window, so it lowers the
            ' share in percentage mode.
            nSources += 1

            moSystemsData.Rows.Add(oRow)
        Next iTrack
    End Sub

    ''' <summary>
    ''' Same as LoadSystems, but for a child without tracks: its own signal list gives a single row
    ''' and a single source.
    ''' </summary>
    Private Sub LoadVotedSignal(ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, ByVal nRec As Integer, ByVal nVotedSigRec As Integer, ByVal nToleranceBefore As Integer, ByVal oPeriod As CPeriod, ByRef nLongs As Integer, ByRef nShorts As Integer, ByRef nSources As Integer, ByRef bSigOnNRec As Boolean)
        Dim oTrack As CVotingSignals.TypeTrack
        Dim oSigSign As VelnoMex.modSignals.enuSigSign
        Dim iRec As Integer
        Dim nColIndex As Integer
        Dim oRow As DataRow

        oTrack = New CVotingSignals.TypeTrack(oSignals, oPeriod)
        oRow = moSystemsData.NewRow()
        oRow(0) = oTrack.sSystem

        For iRec = 0 To oTrack.nNumSignals - 1
            If oTrack.anRec(iRec) = nRec Then
                bSigOnNRec = True
            End If

            ' The last matching signal wins, so with ascending records the newest one in the
            ' window is shown.
            If (oTrack.anRec(iRec) >= nVotedSigRec - nToleranceBefore) And (oTrack.anRec(iRec) <= nRec) Then
                nColIndex = CInt(nRec - (nVotedSigRec - nToleranceBefore) - (nRec - oTrack.anRec(iRec)) + 1)
                oSigSign = SigSign(oTrack.anSig(iRec))
            End If
        Next iRec

        If oSigSign = modSignals.enuSigSign.enuShort Then
            oRow(nColIndex) = -1
            nShorts = nShorts + 1
        End If
        If oSigSign = modSignals.enuSigSign.enuLong Then
            oRow(nColIndex) = 1
            nLongs = nLongs + 1
        End If

        nSources += 1

        moSystemsData.Rows.Add(oRow)

    End Sub

    ''' <summary>
    ''' Column names must be distinct in a DataTable, so two records whose formatted text is the
    ''' same make the Add call raise an exception.
    ''' </summary>
    Public Sub SetupGridColumns(ByVal oDP As CNSDPBase, ByVal nColumns As Integer, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nFirstRec As Integer)
        Dim iColumn As Integer
        Dim dTemp As Date

        moSystemsData.Columns.Add(TL("System"), Type.GetType("System.String"))

        For iColumn = 0 To nColumns - 1
            dTemp = oDP.Date(nFirstRec + iColumn)

            ' Minute data shows the short time, because the short date would repeat within one
            ' day.
            If nPeriodicity = enuPeriodicity.enuPeriodMinutes Then
                moSystemsData.Columns.Add(TL(dTemp.ToString("t")), Type.GetType("System.Int32"))
            Else
                moSystemsData.Columns.Add(TL(dTemp.ToString("d")), Type.GetType("System.Int32"))
            End If
        Next iColumn

        ' Binding first creates the display columns that the loops below size and mark for owner
        ' drawing.
        tdbConfirm.DataSource = moSystemsData

        tdbConfirm.Splits(0).DisplayColumns(0).Width = 75
        tdbConfirm.Splits(0).DisplayColumns(0).HeadingStyle.HorizontalAlignment = Global.C1.Win.C1TrueDBGrid.AlignHorzEnum.Center

        ' Only the record columns are owner-drawn, while the caption column keeps normal text
        ' rendering.
        For iColumn = 1 To nColumns
            tdbConfirm.Splits(0).DisplayColumns(iColumn).Width = 75
            tdbConfirm.Splits(0).DisplayColumns(iColumn).OwnerDraw = True
            tdbConfirm.Splits(0).DisplayColumns(iColumn).HeadingStyle.HorizontalAlignment = Global.C1.Win.C1TrueDBGrid.AlignHorzEnum.Center
        Next iColumn

    End Sub

    ''' <summary>
    ''' Reads the three icons from the manifest resources of the assembly that holds
    ''' VotingEngineResource.
    ''' </summary>
    Private Sub SetupGridDrawing()
        Dim oVERes110 As VTVotingEngineResource110.VotingEngineResource = New VTVotingEngineResource110.VotingEngineResource
        Dim s As Stream

        s = oVERes110.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.Long.ico")
        moLongImage = System.Drawing.Image.FromStream(s)

        s = oVERes110.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.Short.ico")
        moShortImage = System.Drawing.Image.FromStream(s)

        s = oVERes110.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.X.ico")
        moXImage = System.Drawing.Image.FromStream(s)

    End Sub

    ''' <summary>
    ''' Each method sets bFailed only for a long or short vote. An empty vote leaves the icon
    ''' unchanged below.
    ''' </summary>
    Private Sub SetupForm(ByVal nToleranceBefore As Integer, ByVal nToleranceAfter As Integer, ByVal nConfirmMethod As CBlockConfirmation.enuConfirmationMethod, ByVal fConfirmPct As Single, ByVal nVotedSignal As VelnoMex.modSignals.enuSigSign, ByVal nLongs As Integer, ByVal nShorts As Integer, ByVal nSources As Integer)
        Dim bFailed As Boolean
        Dim fPercentLongs As Single

        lblToleranceBefore.Text = TL("Before Signal: " & CStr(nToleranceBefore))
        lblToleranceAfter.Text = TL("After Signal: " & CStr(nToleranceAfter))
        lblLongs.Text = TL("# of Longs: " & CStr(nLongs))
        lblShorts.Text = TL("# of Shorts: " & CStr(nShorts))

        ' All: the count in the voted direction must equal nSources, so 4 longs of 5 sources
        ' fails.
        If nConfirmMethod = CBlockConfirmation.enuConfirmationMethod.enuAll Then
            lblMinSignals.Text = "All of the sources must fire long (or short)."
            If nVotedSignal = modSignals.enuSigSign.enuLong Then
                bFailed = nLongs <> nSources
            End If
            If nVotedSignal = modSignals.enuSigSign.enuShort Then
                bFailed = nShorts <> nSources
            End If

        ElseIf nConfirmMethod = CBlockConfirmation.enuConfirmationMethod.enuAny Then
            lblMinSignals.Text = "Any of the sources must fire long (or short)."
            If nVotedSignal = modSignals.enuSigSign.enuLong Then
                ' Any: a single source in the voted direction passes.
                bFailed = nLongs = 0
            End If
            If nVotedSignal = modSignals.enuSigSign.enuShort Then
                bFailed = nShorts = 0
            End If

        ElseIf nConfirmMethod = CBlockConfirmation.enuConfirmationMethod.enuPercentage Then
            lblMinSignals.Text = CStr(Math.Round(fConfirmPct * 100, 2)) & "% of the sources must fire long (or short)."
            If nVotedSignal = modSignals.enuSigSign.enuLong Then
                ' No sources counts as 100%, so an empty source set passes.
                If nSources = 0 Then
                    fPercentLongs = 1
                Else
                    fPercentLongs = CSng(nLongs / nSources)
                End If
                lblMinSignals.Text = lblMinSignals.Text & CStr(Math.Round(fPercentLongs * 100, 2)) & "% of the sources are long."
            End If
            If nVotedSignal = modSignals.enuSigSign.enuShort Then
                If nSources = 0 Then
                    fPercentLongs = 1
                Else
                    fPercentLongs = CSng(nShorts / nSources)
                End If
                lblMinSignals.Text = lblMinSignals.Text & CStr(Math.Round(fPercentLongs * 100, 2)) & "% of the sources are short."
            End If
            ' Equal passes: with fConfirmPct 0.6, 3 longs of 5 sources gives 0.6, which is not
            ' below it.
            bFailed = fPercentLongs < fConfirmPct
        End If

        If nVotedSignal <> modSignals.enuSigSign.enuNone Then
            If bFailed Then
                picMinSignals.Image = moXImage
            ElseIf nVotedSignal = modSignals.enuSigSign.enuLong Then
                picMinSignals.Image = moLongImage
            ElseIf nVotedSignal = modSignals.enuSigSign.enuShort Then
                picMinSignals.Image = moShortImage
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the record cells: 1, -1 and 2 become the long, short and X icons, and other text is
    ''' painted left-aligned.
    ''' </summary>
    Private Sub tdbSystems_OwnerDrawCell(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.OwnerDrawCellEventArgs) Handles tdbConfirm.OwnerDrawCell
        Dim oForeBrush As SolidBrush
        Dim oBackBrush As SolidBrush
        Dim oImage As System.Drawing.Image
        Dim sNativeInfo As String = String.Empty

        Try
            oBackBrush = New SolidBrush(e.Style.BackColor)
            oForeBrush = New SolidBrush(e.Style.ForeColor)
            oImage = Nothing

            ' Set first, so the grid skips its own rendering of the cell on every path.
            e.Handled = True

            Select Case e.Text
                Case "1"
                    oImage = moLongImage
                Case "-1"
                    oImage = moShortImage
                Case "2"
                    oImage = moXImage
                Case Else
                    e.Graphics.FillRectangle(oBackBrush, e.CellRect.Left, e.CellRect.Top, e.CellRect.Width, e.CellRect.Height)
                    e.Graphics.DrawString(e.Text, e.Column.Style.Font, oForeBrush, e.CellRect.Left + 4, e.CellRect.Top)
            End Select

            If Not (oImage Is Nothing) Then
                e.Graphics.FillRectangle(oBackBrush, e.CellRect.Left, e.CellRect.Top, e.CellRect.Width, e.CellRect.Height)
                ' Centres the icon. A 75-pixel-wide cell with a 32-pixel icon gives left + 21.5,
                ' which CInt rounds to the even value 22.
                e.Graphics.DrawImage(oImage, CInt(e.CellRect.Left + e.CellRect.Width / 2 - oImage.Width / 2), CInt(e.CellRect.Top + e.CellRect.Height / 2 - oImage.Height / 2))
            End If

            oBackBrush.Dispose()
            oForeBrush.Dispose()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the two frame captions through TL for the current language.
    ''' </summary>
    Protected Overrides Sub TranslateForm()
        fraTolerance.Text = TL("Confirmation Tolerance")
        fraConfirmation.Text = TL("Minimum number of Signals")
    End Sub

End Class
