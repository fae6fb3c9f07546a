' Edits a profile's list of timeframes in a grid with one row per timeframe: a periodicity picked
' from a fixed list, a compression typed as text and an analysis check box. The caller fills the
' grid with Initialize from three parallel arrays, shows the form modally and, when it closes with
' OK, calls GetTimeframes to get three new parallel arrays back. Periodicities travel through the
' grid as translated names, so manPeriodicities and the combo column's items must stay in the same
' order for the names to map back to values.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports ZenveLor

''' <summary>
''' The timeframes of a profile (the main menu's Edit > Timeframes): each a periodicity, a
''' compression and whether the analysis runs on it. Initialize shows a profile's timeframes,
''' GetTimeframes reads them back after OK.
''' </summary>
Public Class frmTimeframes
    Inherits ZenveLor.frmBase

    Friend WithEvents lblTimeframes As New Label
    Friend WithEvents grdTimeframes As New DataGridView
    Friend WithEvents cmdAdd As New Button
    Friend WithEvents cmdRemove As New Button
    Friend WithEvents cmdOK As New Button
    Friend WithEvents cmdCancel As New Button

    ''' <summary>
    ''' The grid columns; GetTimeframes reads cells by position, so cell 0 is the periodicity, 1 the
    ''' compression and 2 the analysis flag, the order AddRange gives them.
    ''' </summary>
    Private ReadOnly colPeriodicity As New DataGridViewComboBoxColumn
    Private ReadOnly colCompression As New DataGridViewTextBoxColumn
    Private ReadOnly colAnalysis As New DataGridViewCheckBoxColumn

    ''' <summary>
    ''' The periodicities offered, in the order their names are added to colPeriodicity;
    ''' GetTimeframes turns a combo item's index into a periodicity by indexing this array, so the
    ''' two must be changed together.
    ''' </summary>
    Friend Shared ReadOnly manPeriodicities() As enuPeriodicity = {enuPeriodicity.enuPeriodMinutes, enuPeriodicity.enuPeriodDaily, enuPeriodicity.enuPeriodWeekly, enuPeriodicity.enuPeriodMonthly}

    Public Sub New()
        MyBase.New()
        Name = "frmTimeframes"
        ClientSize = New Size(420, 280)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        lblTimeframes.SetBounds(8, 8, 300, 18)
        grdTimeframes.SetBounds(8, 28, 310, 210)
        ' Rows come only from AddTimeframe, and whole-row selection lets Remove work on
        ' SelectedRows.
        grdTimeframes.AllowUserToAddRows = False
        grdTimeframes.RowHeadersVisible = False
        grdTimeframes.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        For Each nPeriodicity As enuPeriodicity In manPeriodicities
            colPeriodicity.Items.Add(PeriodicityName(nPeriodicity))
        Next
        colPeriodicity.Width = 120
        colCompression.Width = 90
        colAnalysis.Width = 80
        grdTimeframes.Columns.AddRange(New DataGridViewColumn() {colPeriodicity, colCompression, colAnalysis})
        cmdAdd.SetBounds(326, 28, 86, 26)
        cmdRemove.SetBounds(326, 60, 86, 26)
        cmdOK.SetBounds(234, 248, 86, 26)
        cmdCancel.SetBounds(326, 248, 86, 26)
        ' Cancel closes the modal form with Cancel; OK sets its result in cmdOK_Click after
        ' committing the edit.
        cmdCancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {lblTimeframes, grdTimeframes, cmdAdd, cmdRemove, cmdOK, cmdCancel})
        AcceptButton = cmdOK
        CancelButton = cmdCancel
        ' The icon is optional: without the file the form keeps its default icon.
        Dim sIcon As String = VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico"
        If IO.File.Exists(sIcon) Then Icon = New Icon(sIcon)
        TranslateForm()
    End Sub

    Protected Overrides Sub TranslateForm()
        Text = TL("Timeframes")
        lblTimeframes.Text = TL("Timeframes of the profile:")
        colPeriodicity.HeaderText = TL("Periodicity")
        colCompression.HeaderText = TL("Compression")
        colAnalysis.HeaderText = TL("Analysis")
        cmdAdd.Text = TL("&Add")
        cmdRemove.Text = TL("&Remove")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
    End Sub

    ''' <summary>
    ''' Drops the enuPeriod prefix from the enum member's name and translates the rest, e.g.
    ''' enuPeriodDaily gives TL("Daily"); the same text is what the combo cells hold and what
    ''' GetTimeframes looks up.
    ''' </summary>
    Friend Shared Function PeriodicityName(ByVal nPeriodicity As enuPeriodicity) As String
        Return TL([Enum].GetName(GetType(enuPeriodicity), nPeriodicity).Replace("enuPeriod", ""))
    End Function

    ''' <summary>
    ''' Replaces the grid's rows with one per periodicity; a missing or shorter compression array
    ''' gives 1 for the rows it lacks and a missing or shorter analysis array gives False, so
    ''' periodicities {Daily, Weekly}, compressions {5} and analysis Nothing give the rows Daily 5
    ''' off and Weekly 1 off. With no periodicities the grid is left empty.
    ''' </summary>
    Public Sub Initialize(ByVal anPeriodicity() As enuPeriodicity, ByVal anCompression() As Integer, ByVal abAnalysis() As Boolean)
        grdTimeframes.Rows.Clear()
        If anPeriodicity Is Nothing Then Exit Sub
        For nIndex As Integer = 0 To anPeriodicity.Length - 1
            AddTimeframe(anPeriodicity(nIndex), If(anCompression Is Nothing OrElse nIndex >= anCompression.Length, 1, anCompression(nIndex)), Not abAnalysis Is Nothing AndAlso nIndex < abAnalysis.Length AndAlso abAnalysis(nIndex))
        Next
    End Sub

    Friend Sub AddTimeframe(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Integer, ByVal bAnalysis As Boolean)
        ' The compression goes in as text because its column is a text box column; GetTimeframes
        ' parses it back.
        grdTimeframes.Rows.Add(PeriodicityName(nPeriodicity), CStr(nCompression), bAnalysis)
    End Sub

    ''' <summary>The timeframes shown (rows whose compression is not a positive number are left out); their count.</summary>
    Public Function GetTimeframes(ByRef anPeriodicity() As enuPeriodicity, ByRef anCompression() As Integer, ByRef abAnalysis() As Boolean) As Integer
        ' These locals shadow the column fields of the same names, hence Me.colPeriodicity below
        ' for the combo column.
        Dim colPeriodicity As New List(Of enuPeriodicity), colCompression As New List(Of Integer), colAnalysis As New List(Of Boolean)
        For Each oRow As DataGridViewRow In grdTimeframes.Rows
            Dim nCompression As Integer
            ' A compression that is not an integer or is below 1 drops the whole row: "abc" or "0"
            ' are skipped, "5" is kept.
            If Not Integer.TryParse(CStr(oRow.Cells(1).Value), nCompression) OrElse nCompression < 1 Then Continue For
            ' The cell holds the translated name; its position among the combo items indexes
            ' manPeriodicities, and a value that is not one of the items, such as an empty cell,
            ' drops the row.
            Dim nIndex As Integer = Me.colPeriodicity.Items.IndexOf(oRow.Cells(0).Value)
            If nIndex < 0 Then Continue For
            colPeriodicity.Add(manPeriodicities(nIndex))
            colCompression.Add(nCompression)
            ' A check box cell that was never set can hold Nothing, read as False.
            colAnalysis.Add(CBool(If(oRow.Cells(2).Value, False)))
        Next
        ' The arrays are replaced even when no row qualifies, in which case they are empty and the
        ' count is 0.
        anPeriodicity = colPeriodicity.ToArray
        anCompression = colCompression.ToArray
        abAnalysis = colAnalysis.ToArray
        Return anPeriodicity.Length
    End Function

    Private Sub cmdAdd_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdAdd.Click
        ' A new row starts as daily, compression 1, analysed.
        AddTimeframe(enuPeriodicity.enuPeriodDaily, 1, True)
    End Sub

    Private Sub cmdRemove_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRemove.Click
        For Each oRow As DataGridViewRow In grdTimeframes.SelectedRows
            grdTimeframes.Rows.Remove(oRow)
        Next
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        ' Commits a cell still being edited so that GetTimeframes, called after the form closes,
        ' reads the typed value rather than the previous one.
        grdTimeframes.EndEdit()
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
