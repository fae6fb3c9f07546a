' Lists the voting systems that gave a long or short signal at or shortly before a given bar, and
' draws an icon in place of each signal. SetupVoteProbe drives the work in a fixed order: it
' builds a new table, adds columns, binds the grid, loads the icons and then fills the rows. Rows
' carry the text "1" for long and "-1" for short. The owner-draw handler turns those strings into
' the matching icon. The table is rebuilt on each setup, while the icons stay in fields across
' setups.
Imports ZenveLor
Imports VelnoMex

Friend Class ctlBlockSystemTestingProbe

    Private moSystemsData As DataTable
    Private moLongImage As Image
    Private moShortImage As Image

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region

    Protected Overrides Sub TranslateForm()

    End Sub
    Public Sub SetupVoteProbe(ByVal oSignals As CVotingSignalsBase, ByVal dBTEndDate As Date, _
            ByVal oDP As CNSDPBase, ByVal nRec As Integer, ByVal nLookBack As Integer)

        ' A new table is needed on each call, because adding the same column names again to the
        ' old table would throw a duplicate-name error.
        moSystemsData = New DataTable
        Dim oPeriod As New CPeriod(oDP.Periodicity, oDP.Compression)
        SetupGridColumns(nLookBack)
        SetupGridDrawing()
        LoadGrid(oDP, oSignals, dBTEndDate, nRec, oPeriod, nLookBack)

    End Sub
    Private Sub SetupGridColumns(ByVal nLookBack As Integer)
        moSystemsData.Columns.Add(TL("System"), Type.GetType("System.String"))
        moSystemsData.Columns.Add(TL("Signal"), Type.GetType("System.String"))
        ' The Date column at index 2 exists only for a nonzero look-back, so the width code and
        ' LoadGrid test the same condition before touching index 2.
        If nLookBack <> 0 Then
            moSystemsData.Columns.Add(TL("Date"), Type.GetType("System.DateTime"))
        End If
        tdbSystems.DataSource = moSystemsData

        tdbSystems.Splits(0).DisplayColumns(0).Width = 215
        tdbSystems.Splits(0).DisplayColumns(1).Width = 30
        If nLookBack <> 0 Then
            tdbSystems.Splits(0).DisplayColumns(2).Width = 100
        End If
    End Sub
    Private Sub SetupGridDrawing()
        Dim oRes As New VTVotingEngineResource110.VotingEngineResource
        ' Only the Signal column is owner-drawn, so only its cells reach tdbSystems_OwnerDrawCell.
        tdbSystems.Splits(0).DisplayColumns(1).OwnerDraw = True
        ' The icons are read once and kept for later setups.
        If moLongImage Is Nothing Then moLongImage = Image.FromStream(oRes.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.Long.ico"))
        If moShortImage Is Nothing Then moShortImage = Image.FromStream(oRes.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.Short.ico"))

    End Sub
    Private Sub LoadGrid(ByVal oDP As CNSDPBase, ByVal oSignals As CVotingSignalsBase, _
                ByVal dBTEndDate As Date, ByVal nRec As Integer, ByVal oPeriod As CPeriod, _
                ByVal nLookBack As Integer)

        Dim i As Integer
        Dim nTracks As Integer = oSignals.NumTracks(oPeriod.Periodicity, oPeriod.Compression)
        For i = 0 To nTracks - 1
            Dim oTrack As New CVotingSignals.TypeTrack(oSignals, i, dBTEndDate, oPeriod)
            For k As Integer = 0 To oTrack.nNumSignals - 1
                ' Keeps records from nRec - nLookBack through nRec inclusive: with nRec 100 and
                ' nLookBack 5 that is 95 to 100, and a look-back of 0 keeps only record 100.
                If oTrack.anRec(k) >= (nRec - nLookBack) And oTrack.anRec(k) <= nRec Then
                    If SigSign(oTrack.anSig(k)) <> enuSigSign.enuNone Then
                        Dim oGrid As DataRow = moSystemsData.NewRow
                        oGrid(0) = oTrack.sSystem
                        ' Starts empty and stays empty for any sign other than long or short; "1"
                        ' and "-1" must match the strings the draw handler tests.
                        oGrid(1) = ""
                        If SigSign(oTrack.anSig(k)) = enuSigSign.enuLong Then
                            oGrid(1) = "1"
                        End If
                        If SigSign(oTrack.anSig(k)) = enuSigSign.enuShort Then
                            oGrid(1) = "-1"
                        End If
                        If nLookBack <> 0 Then
                            ' The record index is turned into a bar date through the data
                            ' provider.
                            oGrid(2) = oDP.Date(oTrack.anRec(k))
                        End If
                        moSystemsData.Rows.Add(oGrid)
                    End If
                ElseIf oTrack.anRec(k) > nRec Then
                    ' Once a signal lies past nRec, the rest of this track's signals are skipped
                    ' and the next track is read.
                    Exit For
                End If
            Next
        Next

    End Sub
    Private Sub tdbSystems_OwnerDrawCell(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.OwnerDrawCellEventArgs) Handles tdbSystems.OwnerDrawCell
        Dim sProcName As String = String.Empty

        Try
            'Don't change these two dims to constants, they vary by skin
            Dim sbBackColor As New SolidBrush(e.Style.BackColor)
            Dim sbForeColor As New SolidBrush(e.Style.ForeColor)

            Dim oImage As Image = Nothing

            ' Text other than "1" or "-1" leaves e.Handled False, so the grid draws those cells
            ' itself.
            If e.Text = "1" Then
                oImage = moLongImage
                e.Handled = True
            ElseIf e.Text = "-1" Then
                oImage = moShortImage
                e.Handled = True
            End If
            If e.Handled Then
                'Clear
                e.Graphics.FillRectangle(sbBackColor, e.CellRect.Left, e.CellRect.Top, e.CellRect.Width, e.CellRect.Height)
                If oImage IsNot Nothing Then
                    e.Graphics.DrawImage(oImage, e.CellRect.Left + 2, e.CellRect.Top + 2)
                End If
            End If

            'CleanUp
            sbBackColor.Dispose()
            ' Both brushes are made and disposed on every call because the handler runs once per
            ' drawn cell.
            sbForeColor.Dispose()

            'Don't set e.Handled = False or the grid will draw ("two Icons")
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sProcName)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & _
                vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sProcName, True)
        End Try

    End Sub
End Class
