' Edits the settings of the Money Zone module held in goGlobals.goMoneyZoneModule, used only when
' it is a CMoneyZone. ShowUI fills the controls through LoadValues and shows the form modally. OK
' runs SaveValues, which parses and checks every number before writing anything, copies all fields
' into the module and calls its SaveSettings. The eleven colours are kept as the back colours of
' swatch labels, each with a button that opens the shared colour dialog. Three parallel lists must
' stay in the same order: the colour captions, ColorsOf, and the index-by-index assignments in
' SaveValues.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms
Imports ZenveLor

''' <summary>
''' The settings of the Money Zone module (goGlobals.goMoneyZoneModule): the timeframe of its
''' bars, the price increment and its unit, the long, medium and short term lookbacks with their
''' historical choice, and its colours. ShowUI shows them; OK writes them back and saves them.
''' </summary>
Public Class frmMoneyZoneSettings
    Inherits ZenveLor.frmBase

    Friend WithEvents lblPeriodicity As New Label
    Friend WithEvents cmbPeriodicity As New ComboBox
    Friend WithEvents txtCompression As New TextBox
    Friend WithEvents lblIncrement As New Label
    Friend WithEvents txtIncrement As New TextBox
    Friend WithEvents cmbUnit As New ComboBox
    Friend WithEvents lblTerms As New Label
    Friend WithEvents txtLong As New TextBox
    Friend WithEvents txtMedium As New TextBox
    Friend WithEvents txtShort As New TextBox
    Friend WithEvents cmbLong As New ComboBox
    Friend WithEvents cmbMedium As New ComboBox
    Friend WithEvents cmbShort As New ComboBox
    Friend WithEvents lblLong As New Label
    Friend WithEvents lblMedium As New Label
    Friend WithEvents lblShort As New Label
    Friend WithEvents fraColors As New GroupBox
    Friend WithEvents cmdOK As New Button
    Friend WithEvents cmdCancel As New Button
    Friend WithEvents ColorDialog1 As New ColorDialog

    ''' <summary>
    ''' Eleven captions; position n names the colour at index n of ColorsOf and of malblColors.
    ''' </summary>
    Private ReadOnly masColorNames() As String = {"Normal", "Value area", "Value line", "Background", "Divider", "Title", "Label", "Label background", "Bar edge up", "Bar edge down", "VAP outline"}
    ''' <summary>
    ''' An upper bound of 10 gives eleven swatches, one per caption.
    ''' </summary>
    Private malblColors(10) As Label
    ''' <summary>
    ''' Only these four timeframes are offered; item n of cmbPeriodicity stands for element n.
    ''' </summary>
    Private ReadOnly manPeriodicities() As enuPeriodicity = {enuPeriodicity.enuPeriodMinutes, enuPeriodicity.enuPeriodDaily, enuPeriodicity.enuPeriodWeekly, enuPeriodicity.enuPeriodMonthly}

    Public Sub New()
        MyBase.New()
        Name = "frmMoneyZoneSettings"
        ClientSize = New Size(470, 380)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        lblPeriodicity.SetBounds(8, 12, 100, 18)
        txtCompression.SetBounds(112, 10, 40, 20)
        cmbPeriodicity.SetBounds(158, 10, 120, 21)
        cmbPeriodicity.DropDownStyle = ComboBoxStyle.DropDownList
        lblIncrement.SetBounds(8, 40, 100, 18)
        txtIncrement.SetBounds(112, 38, 60, 20)
        cmbUnit.SetBounds(178, 38, 150, 21)
        cmbUnit.DropDownStyle = ComboBoxStyle.DropDownList
        lblTerms.SetBounds(8, 68, 300, 18)
        ' Each row holds a caption, a lookback box and a historical choice, so one loop places all
        ' three term rows 26 pixels apart from y=90.
        Dim aTerms()() As Control = {New Control() {lblLong, txtLong, cmbLong}, New Control() {lblMedium, txtMedium, cmbMedium}, New Control() {lblShort, txtShort, cmbShort}}
        For nRow As Integer = 0 To 2
            Dim y As Integer = 90 + nRow * 26
            aTerms(nRow)(0).SetBounds(16, y + 2, 90, 18)
            aTerms(nRow)(1).SetBounds(112, y, 50, 20)
            aTerms(nRow)(2).SetBounds(168, y, 120, 21)
            CType(aTerms(nRow)(2), ComboBox).DropDownStyle = ComboBoxStyle.DropDownList
            Controls.AddRange(aTerms(nRow))
        Next
        fraColors.SetBounds(8, 172, 454, 168)
        For nIndex As Integer = 0 To masColorNames.Length - 1
            ' Six entries per column: index 7 gives column 1, row 1, placed at x=232, y=44, and
            ' the second column holds five.
            Dim nCol As Integer = nIndex \ 6, nRow As Integer = nIndex Mod 6
            Dim lblName As New Label With {.Text = TL(masColorNames(nIndex)), .Location = New Point(8 + nCol * 224, 20 + nRow * 24), .Size = New Size(120, 18)}
            malblColors(nIndex) = New Label With {.Location = New Point(130 + nCol * 224, 18 + nRow * 24), .Size = New Size(40, 20), .BorderStyle = BorderStyle.FixedSingle, .Name = "lblColor" & nIndex}
            ' The button's Tag carries its swatch label, so the single handler cmdColor_Click
            ' knows which colour to change.
            Dim cmdColor As New Button With {.Text = "...", .Location = New Point(174 + nCol * 224, 18 + nRow * 24), .Size = New Size(28, 20), .Tag = malblColors(nIndex)}
            AddHandler cmdColor.Click, AddressOf cmdColor_Click
            fraColors.Controls.AddRange(New Control() {lblName, malblColors(nIndex), cmdColor})
        Next
        cmdOK.SetBounds(284, 348, 86, 26)
        cmdCancel.SetBounds(376, 348, 86, 26)
        cmdCancel.DialogResult = DialogResult.Cancel
        Controls.AddRange(New Control() {lblPeriodicity, txtCompression, cmbPeriodicity, lblIncrement, txtIncrement, cmbUnit, lblTerms, fraColors, cmdOK, cmdCancel})
        AcceptButton = cmdOK
        CancelButton = cmdCancel
        For Each nPeriodicity As enuPeriodicity In manPeriodicities
            ' Captions come from the enum names with the prefix removed, so enuPeriodMinutes shows
            ' as Minutes.
            cmbPeriodicity.Items.Add([Enum].GetName(GetType(enuPeriodicity), nPeriodicity).Replace("enuPeriod", ""))
        Next
        ' Item order equals the unit's numeric value, because LoadValues and SaveValues convert
        ' directly between SelectedIndex and the enum.
        cmbUnit.Items.AddRange(New Object() {TL("None"), TL("Ticks per increment"), TL("Points per increment")})
        For Each oCombo As ComboBox In New ComboBox() {cmbLong, cmbMedium, cmbShort}
            ' The same rule holds for the historical choice: items 0, 1 and 2 are read and written
            ' as its values 0 to 2.
            oCombo.Items.AddRange(New Object() {TL("Historical"), TL("Current"), TL("All")})
        Next
        Dim sIcon As String = VelnoMex.modAppUtils.AppPath & "\Bitmaps\VelmeVik.ico"
        If IO.File.Exists(sIcon) Then Icon = New Icon(sIcon)
        TranslateForm()
    End Sub

    Protected Overrides Sub TranslateForm()
        Text = TL("Money Zone Settings")
        lblPeriodicity.Text = TL("Timeframe:")
        lblIncrement.Text = TL("Increment:")
        lblTerms.Text = TL("Lookback periods:")
        lblLong.Text = TL("Long term")
        lblMedium.Text = TL("Medium term")
        lblShort.Text = TL("Short term")
        fraColors.Text = TL("Colors")
        cmdOK.Text = TL("&OK")
        cmdCancel.Text = TL("&Cancel")
    End Sub

    Private ReadOnly Property MoneyZone() As CMoneyZone
        Get
            ' TryCast yields Nothing when the module is absent or of another type, and callers
            ' treat that as nothing to edit.
            Return TryCast(goGlobals.goMoneyZoneModule, CMoneyZone)
        End Get
    End Property

    Private Function ColorsOf(ByVal o As CMoneyZone) As Color()
        ' The order here must match masColorNames and the assignments in SaveValues.
        Return New Color() {o.ColorNormal, o.ColorValueArea, o.ColorValueLine, o.ColorBackGround, o.ColorDivider, o.ColorTitle, o.ColorLabel, o.ColorLabelBackground, o.ColorPriceBarEdgeUp, o.ColorPriceBarEdgeDown, o.ColorVAPOutline}
    End Function

    ''' <summary>Shows the module's settings; True when OK wrote changed ones back.</summary>
    Public Function ShowUI() As Boolean
        Dim oZone As CMoneyZone = MoneyZone
        ' Without a module the dialog is not shown at all.
        If oZone Is Nothing Then Return False
        LoadValues(oZone)
        If ShowDialog() <> DialogResult.OK Then Return False
        Return True
    End Function

    Friend Sub LoadValues(ByVal oZone As CMoneyZone)
        ' A periodicity outside the four offered gives IndexOf -1 and shows the first, Minutes.
        cmbPeriodicity.SelectedIndex = Math.Max(0, Array.IndexOf(manPeriodicities, oZone.Periodicity))
        txtCompression.Text = CStr(oZone.Compression)
        txtIncrement.Text = oZone.TPOSize.ToString
        ' Stored values are clamped into the three items: 5 shows as index 2 and -1 as index 0.
        cmbUnit.SelectedIndex = Math.Max(0, Math.Min(2, CInt(oZone.TPOUnit)))
        txtLong.Text = CStr(oZone.LookbackLongTerm)
        txtMedium.Text = CStr(oZone.LookbackMediumTerm)
        txtShort.Text = CStr(oZone.LookbackShortTerm)
        cmbLong.SelectedIndex = Math.Max(0, Math.Min(2, CInt(oZone.HistoricalLongTerm)))
        cmbMedium.SelectedIndex = Math.Max(0, Math.Min(2, CInt(oZone.HistoricalMediumTerm)))
        cmbShort.SelectedIndex = Math.Max(0, Math.Min(2, CInt(oZone.HistoricalShortTerm)))
        Dim atColors() As Color = ColorsOf(oZone)
        For nIndex As Integer = 0 To atColors.Length - 1
            ' The swatches hold the colours until OK; picking a colour changes only the label.
            malblColors(nIndex).BackColor = atColors(nIndex)
        Next
    End Sub

    ''' <summary>Writes the values shown into the module and saves them; False when a number is not valid.</summary>
    Friend Function SaveValues(ByVal oZone As CMoneyZone) As Boolean
        Dim nCompression As Short, fIncrement As Single, nLong, nMedium, nShort As Integer
        ' Every value is parsed and checked before any field of oZone is set, so a False return
        ' leaves the module unchanged.
        If Not Short.TryParse(txtCompression.Text, nCompression) OrElse nCompression < 1 Then Return False
        ' Single.TryParse uses the current culture, so the decimal separator follows the user's
        ' locale.
        If Not Single.TryParse(txtIncrement.Text, fIncrement) OrElse fIncrement <= 0 Then Return False
        If Not Integer.TryParse(txtLong.Text, nLong) OrElse Not Integer.TryParse(txtMedium.Text, nMedium) OrElse Not Integer.TryParse(txtShort.Text, nShort) Then Return False
        If nLong < 1 OrElse nMedium < 1 OrElse nShort < 1 Then Return False
        ' The Max guard maps a missing selection (-1) to the first timeframe.
        oZone.Periodicity = manPeriodicities(Math.Max(0, cmbPeriodicity.SelectedIndex))
        oZone.Compression = nCompression
        oZone.TPOSize = fIncrement
        ' SelectedIndex is cast straight to the enum, the reverse of the clamped conversion in
        ' LoadValues.
        oZone.TPOUnit = CType(cmbUnit.SelectedIndex, enuMoneyZoneUnit)
        oZone.LookbackLongTerm = nLong
        oZone.LookbackMediumTerm = nMedium
        oZone.LookbackShortTerm = nShort
        oZone.HistoricalLongTerm = CType(cmbLong.SelectedIndex, enuMoneyZoneHistorical)
        oZone.HistoricalMediumTerm = CType(cmbMedium.SelectedIndex, enuMoneyZoneHistorical)
        oZone.HistoricalShortTerm = CType(cmbShort.SelectedIndex, enuMoneyZoneHistorical)
        ' Indices follow masColorNames, from 0 Normal through 10 VAP outline.
        oZone.ColorNormal = malblColors(0).BackColor
        oZone.ColorValueArea = malblColors(1).BackColor
        oZone.ColorValueLine = malblColors(2).BackColor
        oZone.ColorBackGround = malblColors(3).BackColor
        oZone.ColorDivider = malblColors(4).BackColor
        oZone.ColorTitle = malblColors(5).BackColor
        oZone.ColorLabel = malblColors(6).BackColor
        oZone.ColorLabelBackground = malblColors(7).BackColor
        oZone.ColorPriceBarEdgeUp = malblColors(8).BackColor
        oZone.ColorPriceBarEdgeDown = malblColors(9).BackColor
        oZone.ColorVAPOutline = malblColors(10).BackColor
        ' Saving happens only after every field is written, so the stored settings match the form.
        oZone.SaveSettings()
        Return True
    End Function

    Private Sub cmdColor_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' The sender is one of the colour buttons built in the constructor, whose Tag is its
        ' swatch.
        Dim oLabel As Label = CType(CType(sender, Button).Tag, Label)
        ' The dialog opens on the swatch's current colour; cancelling it leaves the swatch as it
        ' was.
        ColorDialog1.Color = oLabel.BackColor
        If ColorDialog1.ShowDialog(Me) = DialogResult.OK Then oLabel.BackColor = ColorDialog1.Color
    End Sub

    Private Sub cmdOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdOK.Click
        Dim oZone As CMoneyZone = MoneyZone
        ' With no module there is nothing to validate or write, and the form still closes with OK.
        If Not oZone Is Nothing AndAlso Not SaveValues(oZone) Then
            MsgBox(TL("Enter whole numbers of at least 1 for the compression and the lookbacks, and a positive increment."), MsgBoxStyle.Exclamation, Text)
            Exit Sub
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
