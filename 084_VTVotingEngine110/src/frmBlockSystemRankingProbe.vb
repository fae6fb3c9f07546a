' Shows one row per track of a voting signals object, with its statistics, and marks each row
' against the pass limits given to the constructor. The constructor stores the limit strings,
' builds the table columns, loads the check, X, long and short icons, and then fills the rows from
' the signals object. A table cell of 1, 0 or -1 in the Pass and Signal columns, and a prefixed
' rank string, are turned into icons by the grid's owner-draw handler. That handler also compares
' each statistic with its limit each time a cell is painted.
Imports C1.Win.C1TrueDBGrid
Imports System.Math
Imports System.ComponentModel
Imports VTVotingEngineResource110
Imports ZenveLor
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports VelnoMex.modSignals
Imports VelnoMex.modAppUtils

Friend Class frmBlockSystemRankingProbe
    Inherits ZenveLor.frmBase

    ''' <summary>
    ''' Backing table for tdbSystems; LoadGrid and the column widths find its columns by position,
    ''' so their order matters.
    ''' </summary>
    Dim moSystemsData As DataTable
    ''' <summary>
    ''' Icons loaded once in SetupGridDrawing and reused for every cell paint.
    ''' </summary>
    Dim moCheckImage As Image
    Dim moXImage As Image
    Dim moLongImage As Image
    Dim moShortImage As Image
    ''' <summary>
    ''' Limit strings as passed in; an empty string turns off the check for its column, and a
    ''' non-empty one must convert with CInt or CSng.
    ''' </summary>
    Dim msMaxNumSystems As String
    Dim msReqHitRate As String
    Dim msReqAnnualRate As String
    Dim msMinNumSignals As String

#Region " Windows Form Designer generated code "
    Public Sub New(oSignals As CVotingSignalsBase, dBTEndDate As Date, oDP As CNSDPBase, nRec As Integer, sReqHitRate As String, sReqAnnualRate As String, sMinNumSignals As String, sMaxNumSystems As String)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.Icon = New Icon(AppPath() & "\Bitmaps\VelmeVik.ico")
        moSystemsData = New DataTable
        msMaxNumSystems = sMaxNumSystems
        msReqHitRate = sReqHitRate
        msReqAnnualRate = sReqAnnualRate
        msMinNumSignals = sMinNumSignals
        ' TL is applied to the whole text, with the limit value already appended.
        lblMinHitRate.Text = TL("Minimum Hit Rate: " + msReqHitRate)
        lblMinAPR.Text = TL("Minimum Annual Percentage Rate: " + msReqAnnualRate)
        lblMinNumSignals.Text = TL("Minimum Number of Signals: " + msMinNumSignals)
        lblMaxNumSystems.Text = TL("Maximum Number of Systems: " + msMaxNumSystems)
        ' Columns must exist before SetupGridDrawing sets OwnerDraw on display columns 1 to 6, and
        ' both must run before LoadGrid adds rows.
        SetupGridColumns()
        SetupGridDrawing()
        LoadGrid(oSignals, dBTEndDate, nRec, oDP.Compression, oDP.Periodicity)
    End Sub
#End Region

    Public Sub SetupGridColumns()

        ' Pass holds 1, 0 or -1 and Signal holds "", "1" or "-1", as codes that the owner-draw
        ' handler turns into icons; Rank is a string so that its one-digit prefix and zero padding
        ' survive.
        moSystemsData.Columns.Add(TL("System"), Type.GetType("System.String"))
        moSystemsData.Columns.Add(TL("Pass"), Type.GetType("System.Int16"))
        moSystemsData.Columns.Add(TL("Signal"), Type.GetType("System.String"))
        moSystemsData.Columns.Add(TL("Rank"), Type.GetType("System.String"))
        moSystemsData.Columns.Add(TL("Hit Rate"), Type.GetType("System.Int32"))
        moSystemsData.Columns.Add(TL("Annual % Rate"), Type.GetType("System.Single"))
        moSystemsData.Columns.Add(TL("# Of Signals"), Type.GetType("System.Int32"))
        moSystemsData.Columns.Add(TL("Net Profit"), Type.GetType("System.Single"))
        moSystemsData.Columns.Add(TL("Profit Per Trade"), Type.GetType("System.Single"))

        ' Binding the table makes the split's display columns, in the same order as the Add calls
        ' above.
        tdbSystems.DataSource = moSystemsData
        tdbSystems.Splits(0).DisplayColumns(0).Width = 63
        tdbSystems.Splits(0).DisplayColumns(1).Width = 52
        tdbSystems.Splits(0).DisplayColumns(2).Width = 50
        tdbSystems.Splits(0).DisplayColumns(3).Width = 49
        tdbSystems.Splits(0).DisplayColumns(4).Width = 60
        tdbSystems.Splits(0).DisplayColumns(5).Width = 95
        tdbSystems.Splits(0).DisplayColumns(6).Width = 79
        tdbSystems.Splits(0).DisplayColumns(7).Width = 64
        tdbSystems.Splits(0).DisplayColumns(8).Width = 98

    End Sub

    Public Sub SetupGridDrawing()

        Dim oResource As New VotingEngineResource

        ' Only Pass through # Of Signals are owner-drawn; System, Net Profit and Profit Per Trade
        ' use the grid's normal text.
        tdbSystems.Splits(0).DisplayColumns(1).OwnerDraw = True
        tdbSystems.Splits(0).DisplayColumns(2).OwnerDraw = True
        tdbSystems.Splits(0).DisplayColumns(3).OwnerDraw = True
        tdbSystems.Splits(0).DisplayColumns(4).OwnerDraw = True
        tdbSystems.Splits(0).DisplayColumns(5).OwnerDraw = True
        tdbSystems.Splits(0).DisplayColumns(6).OwnerDraw = True

        ' The streams are not closed, and an image read with Image.FromStream depends on its
        ' stream staying open.
        Dim mysr As IO.Stream = oResource.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.Check.ico")
        moCheckImage = System.Drawing.Image.FromStream(mysr)

        mysr = oResource.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.X.ico")
        moXImage = System.Drawing.Image.FromStream(mysr)

        mysr = oResource.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.Long.ico")
        moLongImage = System.Drawing.Image.FromStream(mysr)

        mysr = oResource.GetType.Assembly.GetManifestResourceStream("VTVotingEngineResource110.Short.ico")
        moShortImage = System.Drawing.Image.FromStream(mysr)

    End Sub

    ''' <summary>
    ''' Adds one row per track, from 0 to NumTracks - 1. The signal list of each track decides the
    ''' Pass code, the rank prefix and whether a long or short signal lies on block nRec.
    ''' </summary>
    Public Sub LoadGrid(oSignals As CVotingSignalsBase, dBTEndDate As Date, nRec As Integer, nCompression As Short, nPeriodicity As enuPeriodicity)

        Dim nBlockNums() As Integer
        Dim nLBPNums() As Integer
        Dim bShortPass As Boolean
        Dim bLongPass As Boolean
        Dim nSigCount As Integer
        Dim nSystem As Integer
        Dim nTracks As Integer = oSignals.NumTracks(nPeriodicity, nCompression)
        Dim nStartTrack As Integer = 0
        Dim nEndTrack As Integer = nTracks - 1
        Dim nSigCompression As Short
        Dim nSigPeriodicity As enuPeriodicity
        Dim r As DataRow
        Dim sOutputName As String
        Dim oResults As TypeSysStats
        Dim nTrack As Integer

        ' The loop variable is the track index, so nSystem + 1 is the 1-based rank shown in the
        ' grid.
        For nSystem = nStartTrack To nEndTrack
            ' oResults is handed to TrackStatistics, and its fields are copied into the row below.
            oSignals.TrackStatistics(nPeriodicity, nCompression, nSystem, dBTEndDate, oResults)
            r = moSystemsData.NewRow
            r.Item(0) = ""
            ' 1 is the fail code; it stays when the track has no signal entries or neither pass
            ' flag is set.
            r.Item(1) = 1
            r.Item(2) = ""
            ' The zero padding fits ranks up to 9999; for example, nSystem = 6 gives "0" + "000" +
            ' "7" = "00007".
            r.Item(3) = ("0" + New String("0"c, 4 - Len(CStr(nSystem + 1)))) & CStr(nSystem + 1)
            r.Item(4) = oResults.nHitRate
            r.Item(5) = oResults.fAPR
            ' The signal count is the short count plus the long count.
            r.Item(6) = oResults.ns + oResults.nl
            r.Item(7) = Round(CType(oResults.fNet, Double), 2)
            r.Item(8) = oResults.fAvgPerTrade
            ' TrackSignals returns the number of entries and fills the name, the pass flags and
            ' the block and LBP arrays that are read below.
            For nTrack = 0 To oSignals.TrackSignals(nPeriodicity, nCompression, nSystem, sOutputName, bLongPass, bShortPass, nSigPeriodicity, nSigCompression, nLBPNums, nBlockNums, nSigCount) - 1
                r.Item(0) = sOutputName
                ' The short pass takes precedence: 0 when the short side passes, -1 when only the
                ' long side passes.
                If bShortPass Then
                    r.Item(1) = 0
                ElseIf bLongPass Then
                    r.Item(1) = -1
                End If
                ' Tracks that pass on neither side get a "9" prefix, for example "90007", so that
                ' a string sort puts them after every "0" rank.
                If bLongPass = False And bShortPass = False Then r.Item(3) = "9" + New String("0"c, 4 - Len(CStr(nSystem + 1))) & CStr(nSystem + 1)
                ' Only an entry on block nRec sets the Signal column, using the sign of its LBP
                ' number.
                If nBlockNums(nTrack) = nRec Then
                    If VelnoMex.modSignals.SigSign(nLBPNums(nTrack)) = enuSigSign.enuLong Then r.Item(2) = "1"
                    If VelnoMex.modSignals.SigSign(nLBPNums(nTrack)) = enuSigSign.enuShort Then r.Item(2) = "-1"
                ElseIf nBlockNums(nTrack) > nRec Then
                    Exit For
                End If
            Next nTrack
            ' The row is added even when the track has no entries, and then it keeps its defaults.
            moSystemsData.Rows.Add(r)
        Next nSystem
    End Sub

    Protected Overrides Sub TranslateForm()
        Me.Text = TL("Performance Vote Probe")

        cmdOK.Text = TL("&OK")
    End Sub

    ''' <summary>
    ''' Closes the form; the exception filter logs an error only when FilterNativeException accepts
    ''' it.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sPtrExceptionInfo As String = String.Empty
        Try
            Me.Close()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sPtrExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sPtrExceptionInfo, True)
        End Try
    End Sub

    ''' <summary>
    ''' Paints owner-drawn cells: it picks an icon from the cell text or from a comparison with a
    ''' limit, then fills the background, draws the icon and may draw text to its right. Branches
    ''' that find nothing to draw reset Handled, so the grid paints the cell itself.
    ''' </summary>
    Private Sub tdbSystems_OwnerDrawCell(ByVal sender As Object, ByVal e As C1.Win.C1TrueDBGrid.OwnerDrawCellEventArgs) Handles tdbSystems.OwnerDrawCell
        Dim sPtrExceptionInfo As String = String.Empty
        Try

            Dim bPass As Boolean
            Dim sb As SolidBrush
            Dim sb2 As SolidBrush
            Dim oImage As Image = Nothing
            bPass = False
            Dim sErrorMessage As String = ""

            ' Pass codes: -1 draws a check only, 0 draws a check with "Forced", 1 draws an X only,
            ' because bPass suppresses the text.
            If e.Column.Name = "Pass" Then
                e.Handled = True
                If e.Text = "0" Then
                    bPass = False
                    sErrorMessage = "Forced"
                Else
                    bPass = True
                End If
                If e.Text = "-1" Or e.Text = "0" Then
                    oImage = moCheckImage
                ElseIf e.Text = "1" Then
                    oImage = moXImage
                Else
                    e.Handled = False
                End If
            ElseIf e.Column.Name = "Signal" Then
                e.Handled = True
                bPass = True
                If e.Text = "1" Then
                    oImage = moLongImage
                ElseIf e.Text = "-1" Then
                    oImage = moShortImage
                Else
                    e.Handled = False
                End If
            ElseIf e.Column.Name = "Rank" And msMaxNumSystems <> "" Then
                e.Handled = True
                ' The text after the prefix becomes the label; for example "00007" gives 7. With a
                ' maximum of 5 it draws an X, because 5 >= 7 is false.
                sErrorMessage = CStr(CInt(e.Text.Substring(1)))
                If CInt(msMaxNumSystems) >= CInt(e.Text.Substring(1)) Then
                    oImage = moCheckImage
                Else
                    oImage = moXImage
                End If
            ElseIf e.Column.Name = "Hit Rate" And msReqHitRate <> "" Then
                e.Handled = True
                If CSng(msReqHitRate) <= CSng(e.Text) Then
                    oImage = moCheckImage
                Else
                    oImage = moXImage
                End If
            ElseIf e.Column.Name = "Annual % Rate" And msReqAnnualRate <> "" Then
                e.Handled = True
                If CSng(msReqAnnualRate) <= CSng(e.Text) Then
                    oImage = moCheckImage
                Else
                    oImage = moXImage
                End If
            ElseIf e.Column.Name = "# Of Signals" And msMinNumSignals <> "" Then
                e.Handled = True
                If CSng(msMinNumSignals) <= CSng(e.Text) Then
                    oImage = moCheckImage
                Else
                    oImage = moXImage
                End If
            End If

            ' The background is filled first so that the icon and text replace the grid's own
            ' content.
            If e.Handled Then
                sb = New SolidBrush(e.Style.BackColor)
                sb2 = New SolidBrush(e.Style.ForeColor)
                e.Graphics.FillRectangle(sb, e.CellRect.Left, e.CellRect.Top, e.CellRect.Width, e.CellRect.Height)

                If Not oImage Is Nothing Then
                    e.Graphics.DrawImage(oImage, e.CellRect.Left + 2, e.CellRect.Top + 2)
                End If
                If Not bPass Then
                    If sErrorMessage = "" Then
                        ' The text starts 4 pixels past the icon's width, so a cell that draws
                        ' text needs an icon.
                        e.Graphics.DrawString(e.Text, CType(e.Column.Style.Font, Font), sb2, e.CellRect.Left + oImage.Width + 4, e.CellRect.Top)
                    Else
                        e.Graphics.DrawString(sErrorMessage, CType(e.Column.Style.Font, Font), sb2, e.CellRect.Left + oImage.Width + 4, e.CellRect.Top)
                    End If
                End If
                ' Both brushes are made anew for each paint and freed here.
                sb.Dispose()
                sb2.Dispose()
            End If
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sPtrExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + ControlChars.NewLine + ControlChars.NewLine + "NATIVE EXCEPTION INFO/STACK:" + ControlChars.NewLine + sPtrExceptionInfo, True)
        End Try
    End Sub

End Class
