' Shows one seasonality analysis: UpdateInfo stores the symbol's identity, binds the given table
' to the grid and copies a window of closes into mafSeries, then invalidates the picture box,
' whose Paint scales that series into a polyline. Cell colours are worked out as each cell is
' formatted, from thresholds and colours read from goGlobals.goSeasonalityModule at that moment.
' The Settings button reuses the stored symbol fields to ask the module to analyse again, so it
' does nothing until UpdateInfo has stored a symbol. Initialize can tie the window to a parent
' window handle.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Data
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ZenveLor

''' <summary>
''' The seasonality window of CSeasonalityModule: the symbol analysed, its seasonality table (a row
''' for each year or period, a column for each month, week or day, and the average and
''' directional rows), cells coloured by the module's thresholds, and the synthetic seasonal
''' series drawn under it. Settings opens frmSeasonalitySettings and analyses again.
''' </summary>
Public Class frmSeasonality
    Inherits ZenveLor.frmBase

    Friend WithEvents lblSymbol As New Label
    Friend WithEvents grdSeasonality As New DataGridView
    Friend WithEvents picSeasonal As New PictureBox
    Friend WithEvents cmdSettings As New Button
    Friend WithEvents cmdClose As New Button

    ''' <summary>
    ''' Kept only so cmdSettings_Click can rerun the same analysis; an empty msSymbol makes that
    ''' click skip the analysis.
    ''' </summary>
    Private msSymbol As String = String.Empty
    Private msCountry As String = String.Empty
    Private msExchange As String = String.Empty
    Private mnSymbolType As enuSymbolType
    Private mdtSeasonality As DataTable
    ''' <summary>
    ''' Nothing until UpdateInfo finds records; Paint draws only when it holds two or more values.
    ''' </summary>
    Private mafSeries() As Single
    Private msPeriod As String = String.Empty

    Public Sub New()
        MyBase.New()
        Name = "frmSeasonality"
        ClientSize = New Size(640, 480)
        MinimumSize = New Size(400, 320)
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False
        lblSymbol.SetBounds(8, 8, 620, 20)
        lblSymbol.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblSymbol.Font = New Font(Font, FontStyle.Bold)
        grdSeasonality.SetBounds(8, 32, 624, 270)
        grdSeasonality.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        grdSeasonality.ReadOnly = True
        grdSeasonality.AllowUserToAddRows = False
        grdSeasonality.AllowUserToDeleteRows = False
        grdSeasonality.RowHeadersVisible = False
        grdSeasonality.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        picSeasonal.SetBounds(8, 308, 624, 130)
        picSeasonal.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Bottom
        picSeasonal.BorderStyle = BorderStyle.Fixed3D
        picSeasonal.BackColor = Color.White
        cmdSettings.SetBounds(8, 446, 96, 26)
        cmdSettings.Anchor = AnchorStyles.Left Or AnchorStyles.Bottom
        cmdClose.SetBounds(536, 446, 96, 26)
        cmdClose.Anchor = AnchorStyles.Right Or AnchorStyles.Bottom
        Controls.AddRange(New Control() {lblSymbol, grdSeasonality, picSeasonal, cmdSettings, cmdClose})
        ' Escape clicks cmdClose, so both routes end in Close.
        CancelButton = cmdClose
        ' The icon is optional; a missing file leaves the default icon.
        Dim sIcon As String = VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico"
        If IO.File.Exists(sIcon) Then Icon = New Icon(sIcon)
        ' Called last, after every control exists, so all captions can be set.
        TranslateForm()
    End Sub

    Protected Overrides Sub TranslateForm()
        Text = TL("Seasonality")
        cmdSettings.Text = TL("&Settings...")
        cmdClose.Text = TL("&Close")
    End Sub

    ''' <summary>The window belongs to the main window (nParentHandle) so it stays above it.</summary>
    Public Sub Initialize(ByVal nParentHandle As Integer)
        Dim sNativeInfo As String = String.Empty
        Try
            ' GWL_HWNDPARENT sets the owner window; a zero handle leaves the window unowned.
            If nParentHandle <> 0 Then modDLL.SetWindowLong(Handle.ToInt32, modDLL.GWL_HWNDPARENT, nParentHandle)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Shows an analysis: the symbol, the table dtSeasonality, and the closes of oDPSeasonality's
    ''' last lNumRec records up to lEndRec as the seasonal series.
    ''' </summary>
    Public Sub UpdateInfo(ByVal sPeriod As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal sName As String, ByVal sSubGroup As String, ByVal dtSeasonality As DataTable, ByVal oData As Object, ByVal oDPSeasonality As COTDPBase, ByVal lEndRec As Integer, ByVal dTradeDate As Date, ByVal lNumRec As Integer, ByVal nDPSeasonalityPeriod As IPeriod)
        Dim sNativeInfo As String = String.Empty
        Try
            msSymbol = sSymbol : msCountry = sCountry : msExchange = sExchange : mnSymbolType = nSymbolType
            msPeriod = sPeriod
            Dim sTitle As String = sSymbol
            If Not String.IsNullOrEmpty(sName) Then sTitle &= " - " & sName
            If Not String.IsNullOrEmpty(sSubGroup) Then sTitle &= " (" & sSubGroup & ")"
            ' TL fills %1 with the period, so a translation can move it.
            lblSymbol.Text = sTitle & "   " & TL("by %1", sPeriod) & "   " & dTradeDate.ToShortDateString
            mdtSeasonality = dtSeasonality
            grdSeasonality.DataSource = dtSeasonality
            ' Cleared first so empty or missing data draws nothing rather than the previous
            ' series.
            mafSeries = Nothing
            If Not oDPSeasonality Is Nothing AndAlso oDPSeasonality.NumRec > 0 Then
                ' Clamps the end to the last record. With NumRec 100: lEndRec 0 or 150 gives 99,
                ' lEndRec 50 gives 50.
                Dim nLast As Integer = Math.Min(oDPSeasonality.NumRec - 1, If(lEndRec > 0, lEndRec, oDPSeasonality.NumRec - 1))
                ' With nLast 50 and lNumRec 20, nFirst is 31, giving 20 values; lNumRec 0, or more
                ' than is available, starts at record 0.
                Dim nFirst As Integer = Math.Max(0, If(lNumRec > 0, nLast - lNumRec + 1, 0))
                ' The upper bound nLast - nFirst makes the array hold exactly the chosen records.
                ReDim mafSeries(nLast - nFirst)
                For nRec As Integer = nFirst To nLast
                    mafSeries(nRec - nFirst) = oDPSeasonality.Close(nRec)
                Next
            End If
            picSeasonal.Invalidate()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>The seasonal series drawn last shown (for its test).</summary>
    Friend ReadOnly Property Series() As Single()
        Get
            Return mafSeries
        End Get
    End Property

    ''' <summary>Cells above the average threshold take the Up Above colour, below minus it Down Below.</summary>
    Private Sub grdSeasonality_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs) Handles grdSeasonality.CellFormatting
        ' Column 0 and header rows are skipped, as are empty cells.
        If e.ColumnIndex <= 0 OrElse e.RowIndex < 0 OrElse e.Value Is Nothing OrElse IsDBNull(e.Value) Then Exit Sub
        Dim oModule As CSeasonalityModule = TryCast(goGlobals.goSeasonalityModule, CSeasonalityModule)
        ' The module is looked up for every cell, so changed thresholds apply at the next repaint;
        ' non-numeric text is left unformatted.
        If oModule Is Nothing OrElse Not IsNumeric(e.Value) Then Exit Sub
        Dim fValue As Single = CSng(e.Value)
        ' Checks run from the outermost band inward. With ThresholdAvg 0.02: 0.05 gets Up Above,
        ' 0.01 Up, -0.03 Down Below, -0.01 Down, and 0 keeps the default colour.
        If fValue > oModule.ThresholdAvg Then
            e.CellStyle.BackColor = oModule.ColorUpAbove
        ElseIf fValue > 0 Then
            e.CellStyle.BackColor = oModule.ColorUp
        ElseIf fValue < -oModule.ThresholdAvg Then
            e.CellStyle.BackColor = oModule.ColorDownBelow
        ElseIf fValue < 0 Then
            e.CellStyle.BackColor = oModule.ColorDown
        End If
        ' Values are fractions shown as percentages, e.g. 0.05 becomes 5.00%.
        e.Value = fValue.ToString("0.00%")
        e.FormattingApplied = True
    End Sub

    Private Sub picSeasonal_Paint(ByVal sender As Object, ByVal e As PaintEventArgs) Handles picSeasonal.Paint
        ' DrawLines needs at least two points.
        If mafSeries Is Nothing OrElse mafSeries.Length < 2 Then Exit Sub
        Dim fMin As Single = Single.MaxValue, fMax As Single = Single.MinValue
        For Each f As Single In mafSeries
            fMin = Math.Min(fMin, f) : fMax = Math.Max(fMax, f)
        Next
        ' A flat series would divide by zero; widening the range by 1 draws it along the bottom
        ' edge.
        If fMax <= fMin Then fMax = fMin + 1
        ' Leaves a 4-pixel margin on every side.
        Dim w As Integer = picSeasonal.ClientSize.Width - 8, h As Integer = picSeasonal.ClientSize.Height - 8
        Dim aPoints(mafSeries.Length - 1) As PointF
        For n As Integer = 0 To mafSeries.Length - 1
            ' X spreads points evenly across the width, e.g. 3 points with w 100 land at 4, 54 and
            ' 104; Y is inverted so higher values sit higher.
            aPoints(n) = New PointF(4 + n * w / (mafSeries.Length - 1), 4 + (fMax - mafSeries(n)) * h / (fMax - fMin))
        Next
        e.Graphics.DrawLines(Pens.Blue, aPoints)
    End Sub

    Private Sub cmdSettings_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSettings.Click
        Dim sNativeInfo As String = String.Empty
        Try
            Dim bReload As Boolean
            ' Using disposes the dialog even when Exit Sub leaves early.
            Using oSettings As New frmSeasonalitySettings
                ' A False result leaves the current analysis untouched; otherwise bReload as left
                ' by ShowUI goes to Analyze.
                If Not oSettings.ShowUI(bReload) Then Exit Sub
            End Using
            ' Reanalyses the symbol last shown.
            If msSymbol.Length > 0 AndAlso Not goGlobals.goSeasonalityModule Is Nothing Then goGlobals.goSeasonalityModule.Analyze(msSymbol, msCountry, msExchange, mnSymbolType, bReload)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, True)
        End Try
    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdClose.Click
        Close()
    End Sub

End Class
