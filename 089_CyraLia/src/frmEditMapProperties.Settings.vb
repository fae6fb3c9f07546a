' Fills the controls from goUserInterface, goTransform and the ini saturation values, applies each
' edit to the live map as it is made, and writes every shown value back in SaveSettings.
' Initialize holds mbInitializing True while it fills the controls, so change handlers that check
' the flag return at once instead of marking the form dirty and pushing the values straight back.
' Each live handler sets mbDirty, stores the new value on goUserInterface, calls
' goWorld.UpdateWorld(True) when the change affects shapes, layout or colours, and then calls
' Render. Stored colours go through ReverseColor on the way in and out, with the top byte forced
' to FF.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports VelnoMex.CUtility
Imports VelnoMex.modUtility
Imports VelnoMex.modUtilityMain
Imports VTProcess110.modMain

''' <summary>
''' The map view's settings: the form shows those of the map's user interface (goUserInterface)
''' and of the transform's colours (goTransform), changes them live, and OK keeps them in the
''' user's preferences.
''' </summary>
Partial Public Class frmEditMapProperties

    ''' <summary>Fills the controls from the map's current settings.</summary>
    Private Sub Initialize()
        Dim bRed, bGreen, bBlue As Byte
        ' Set before the Try so that the Finally always has a flag to clear.
        mbInitializing = True
        Try
            With goUserInterface
                chkShowGrid.Checked = .DisplayWorldGrid
                chkGroupNames.Checked = .TextVisible
                chkDisplaySymbolInfo.Checked = .MouseInfoEnabled
                ' The box shows the inverse of AutoSortPlateCylinders, and SaveSettings inverts it
                ' again, so opening the form and saving it unchanged keeps the stored value.
                chkAutoSortPlateCylinders.Checked = Not .AutoSortPlateCylinders
                chkDisplayTooltips.Checked = .DisplayTooltips
                chkDisplayExitSignals.Checked = .DisplayExitSignals
                chkDisplayInTradeSignals.Checked = .DisplayInTradeSignals
                chkDisplayNewSignals.Checked = .DisplayNewSignals
                chkDisplayReinforcedSignals.Checked = .DisplayReinforcedSignals
                txtNumBlinkSeconds.Text = CStr(.NumBlinkSeconds)
                ' And &HFFFFFF keeps only the low 24 bits, and Or &HFF000000 sets the top byte,
                ' which Color.FromArgb reads as alpha, to FF, so every swatch label is fully
                ' opaque whatever the stored top byte holds.
                lblTextColor.BackColor = Color.FromArgb(ReverseColor(.TextColor And &HFFFFFF) Or &HFF000000)
                lblBackgroundColor.BackColor = Color.FromArgb(ReverseColor(.BackgroundColor And &HFFFFFF) Or &HFF000000)
                lblGridColor.BackColor = Color.FromArgb(ReverseColor(.GridColor And &HFFFFFF) Or &HFF000000)
                lblControlColor.BackColor = Color.FromArgb(ReverseColor(.ControlColor And &HFFFFFF) Or &HFF000000)
                lblControlTextColor.BackColor = Color.FromArgb(ReverseColor(.ControlTextColor And &HFFFFFF) Or &HFF000000)
                lblSectorColor.BackColor = Color.FromArgb(ReverseColor(.SectorColor And &HFFFFFF) Or &HFF000000)
                lblSectorBodyColor.BackColor = Color.FromArgb(ReverseColor(.SectorBodyColor And &HFFFFFF) Or &HFF000000)
                lblSectorTextColor.BackColor = Color.FromArgb(ReverseColor(.SectorTextColor And &HFFFFFF) Or &HFF000000)
                lblLongSignalColor.BackColor = Color.FromArgb(ReverseColor(.LongSignalColor And &HFFFFFF) Or &HFF000000)
                lblShortSignalColor.BackColor = Color.FromArgb(ReverseColor(.ShortSignalColor And &HFFFFFF) Or &HFF000000)
                ' PlaneGetColor fills its arguments in blue, green, red order, and FromArgb(red,
                ' green, blue) gives alpha 255.
                .PlaneGetColor(bBlue, bGreen, bRed)
                lblFloorColor.BackColor = Color.FromArgb(bRed, bGreen, bBlue)
                ' The slider handlers build ambient light as one grey level repeated in every
                ' channel, so the low byte alone gives the slider value back: 657930 (&H0A0A0A)
                ' And &HFF is 10. Min stops a stored value above Maximum from throwing.
                hscAmbientLight.Value = Math.Min(hscAmbientLight.Maximum, .D3DAmbientLight And &HFF)
                ' Opacities are kept as fractions and the sliders as percentages, so 0.75 becomes
                ' 75 before ScrollValue clamps and rounds it.
                hscControlOpaqueness.Value = ScrollValue(hscControlOpaqueness, .Opaqueness * 100)
                hscFloorOpaqueness.Value = ScrollValue(hscFloorOpaqueness, .PlaneOpaqueness * 100)
                hscGroupOpaqueness.Value = ScrollValue(hscGroupOpaqueness, .GroupOpaqueness * 100)
                hscChartOpaqueness.Value = ScrollValue(hscChartOpaqueness, .ChartBookOpaqueness * 100)
                hscMaxRadius.Value = ScrollValue(hscMaxRadius, .MaxRadius)
                hscGroupSpacingX.Value = ScrollValue(hscGroupSpacingX, .GroupSpacingX)
                hscGroupSpacingY.Value = ScrollValue(hscGroupSpacingY, .GroupSpacingY)
                ' Each option is checked only when the stored placement matches it. If the
                ' placement matches none of the three, no option is checked, and SaveSettings then
                ' stores enuAuto.
                optSectorPlacementAuto.Checked = (.SectorPlacement = enuSectorPlacement.enuAuto)
                optSectorPlacementMaxRows.Checked = (.SectorPlacement = enuSectorPlacement.enuMaxRows)
                optSectorPlacementMaxColumns.Checked = (.SectorPlacement = enuSectorPlacement.enuMaxCols)
                txtMaxRows.Text = CStr(.SectorMaxRows)
                txtMaxColumns.Text = CStr(.SectorMaxCols)
                txtMaxRows.Enabled = optSectorPlacementMaxRows.Checked
                txtMaxColumns.Enabled = optSectorPlacementMaxColumns.Checked
                ' The index is clamped to the range -1 to Count-1. A shape number past the list
                ' selects the last item, and -1 leaves nothing selected, which later writes turn
                ' into 0.
                cmbCylinderShape.SelectedIndex = Math.Max(-1, Math.Min(cmbCylinderShape.Items.Count - 1, .CylinderShape))
                cmbGroupShape.SelectedIndex = Math.Max(-1, Math.Min(cmbGroupShape.Items.Count - 1, .GroupShape))
                ' A Nothing texture is treated as empty text, and a texture not in the list gives
                ' IndexOf -1, which Math.Max turns into the first item.
                cmbControlLook.SelectedIndex = Math.Max(0, cmbControlLook.Items.IndexOf(If(.ControlTexture, String.Empty)))
                optBackgroundImageFixed.Checked = .BackgroundImageEnabled
                optBackgroundImageNone.Checked = Not .BackgroundImageEnabled
                lblBackgroundImage.Text = If(.BackgroundImage, String.Empty)
            End With
            lblUpColor.BackColor = Color.FromArgb(ReverseColor(goTransform.ColorUp And &HFFFFFF) Or &HFF000000)
            lblMedianColor.BackColor = Color.FromArgb(ReverseColor(goTransform.ColorMedian And &HFFFFFF) Or &HFF000000)
            lblDownColor.BackColor = Color.FromArgb(ReverseColor(goTransform.ColorDown And &HFFFFFF) Or &HFF000000)
            lblHighLightColor.BackColor = Color.FromArgb(ReverseColor(goTransform.ColorHighLight And &HFFFFFF) Or &HFF000000)
            ' The saturation sliders are loaded from the Transform section of goGlobals.goIni with
            ' 100 passed as the default, not from goTransform.
            hscBodyColorMultiplier.Value = ScrollValue(hscBodyColorMultiplier, goGlobals.goIni.LoadData("Transform", "BodySaturation", 100))
            hscRoofColorMultiplier.Value = ScrollValue(hscRoofColorMultiplier, goGlobals.goIni.LoadData("Transform", "RoofSaturation", 100))
        Finally
            ' Cleared in Finally so that a failure while filling the controls does not leave every
            ' guarded handler switched off.
            mbInitializing = False
        End Try
    End Sub

    ''' <summary>
    ''' The value is clamped to the bar's range before CInt rounds it, and CInt rounds half to even,
    ''' so 74.5 gives 74 and 75.5 gives 76.
    ''' </summary>
    Private Shared Function ScrollValue(ByVal oScroll As ScrollBar, ByVal fValue As Single) As Integer
        Return CInt(Math.Max(oScroll.Minimum, Math.Min(oScroll.Maximum, fValue)))
    End Function

    ''' <summary>True when the numbers typed are whole numbers; otherwise says which and keeps the form open.</summary>
    Private Function ValidateForm() As Boolean
        Dim nValue As Integer
        ' The boxes are checked in this order, and the first one that fails gets the focus.
        ' TryParse rejects fractional text such as 1.5, which the live blink handler would accept.
        For Each oText As TextBox In New TextBox() {txtNumBlinkSeconds, txtMaxRows, txtMaxColumns}
            If oText.Enabled AndAlso Not Integer.TryParse(oText.Text, nValue) OrElse nValue < 0 Then
                MsgBox(TL("Please enter a whole number of zero or more."), MsgBoxStyle.Exclamation, Me.Text)
                oText.Focus()
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>Keeps the settings shown in the user's preferences.</summary>
    Private Sub SaveSettings()
        ' Every control is written back, not only the ones whose handlers changed a value live, so
        ' the stored settings match what the form shows.
        With goUserInterface
            .DisplayWorldGrid = chkShowGrid.Checked
            .TextVisible = chkGroupNames.Checked
            .MouseInfoEnabled = chkDisplaySymbolInfo.Checked
            .AutoSortPlateCylinders = Not chkAutoSortPlateCylinders.Checked
            .DisplayTooltips = chkDisplayTooltips.Checked
            .DisplayExitSignals = chkDisplayExitSignals.Checked
            .DisplayInTradeSignals = chkDisplayInTradeSignals.Checked
            .DisplayNewSignals = chkDisplayNewSignals.Checked
            .DisplayReinforcedSignals = chkDisplayReinforcedSignals.Checked
            ' CInt throws on text that is not a number. By contrast, Val on the rows and columns
            ' boxes reads only the leading digits, so "12x" gives 12 and "x" gives 0.
            .NumBlinkSeconds = CInt(txtNumBlinkSeconds.Text)
            .Opaqueness = hscControlOpaqueness.Value / 100.0F
            .PlaneOpaqueness = hscFloorOpaqueness.Value / 100.0F
            .GroupOpaqueness = hscGroupOpaqueness.Value / 100.0F
            .ChartBookOpaqueness = hscChartOpaqueness.Value / 100.0F
            ' CShort throws an OverflowException if a slider value falls outside the Short range.
            .MaxRadius = CShort(hscMaxRadius.Value)
            .GroupSpacingX = CShort(hscGroupSpacingX.Value)
            .GroupSpacingY = CShort(hscGroupSpacingY.Value)
            ' Max rows takes precedence over max columns, and enuAuto is used when neither of them
            ' is checked.
            .SectorPlacement = If(optSectorPlacementMaxRows.Checked, enuSectorPlacement.enuMaxRows, If(optSectorPlacementMaxColumns.Checked, enuSectorPlacement.enuMaxCols, enuSectorPlacement.enuAuto))
            .SectorMaxRows = CInt(Val(txtMaxRows.Text))
            .SectorMaxCols = CInt(Val(txtMaxColumns.Text))
            ' An index of -1, meaning nothing is selected, is stored as shape 0.
            .CylinderShape = CShort(Math.Max(0, cmbCylinderShape.SelectedIndex))
            .GroupShape = CShort(Math.Max(0, cmbGroupShape.SelectedIndex))
            .ControlTexture = CStr(cmbControlLook.SelectedItem)
            .BackgroundImageEnabled = optBackgroundImageFixed.Checked
            .SaveUserPreferences()
        End With
        ' The saturation is set again from the sliders before the transform's preferences are
        ' saved.
        goTransform.SetSaturation(hscBodyColorMultiplier.Value, hscRoofColorMultiplier.Value)
        goTransform.SaveUserPreferences()
    End Sub

    ''' <summary>Lets the user pick a colour starting from the one given; True when one was chosen.</summary>
    Private Function PickColor(ByRef tColor As Color) As Boolean
        ' tColor is ByRef and is replaced only when the dialog returns OK. On cancel the caller's
        ' colour is untouched and the result is False.
        ColorDialog1.Color = tColor
        If ColorDialog1.ShowDialog(Me) <> DialogResult.OK Then Return False
        tColor = ColorDialog1.Color
        Return True
    End Function

    ''' <summary>The map takes the transform's colour bar (made with the body saturation).</summary>
    Private Sub UpdateTranslateColors()
        ' The array starts as Nothing, and whatever CalculateContinuousColorBar leaves in it is
        ' handed to SetTranslateColors. The saturation handlers call this after SetSaturation so
        ' that the map picks up the new bar.
        Dim alColors() As Integer = Nothing
        goTransform.CalculateContinuousColorBar(True, alColors)
        goUserInterface.SetTranslateColors(alColors)
    End Sub

    ''' <summary>
    ''' Shared by the seven simple colour buttons. It converts the stored value exactly as
    ''' Initialize does, does nothing on cancel, and writes through delSet, so one routine can serve
    ''' any colour property.
    ''' </summary>
    Private Sub ChangeColor(ByVal lblColor As Label, ByVal nColor As Integer, ByVal delSet As Action(Of Integer))
        Dim tColor As Color = Color.FromArgb(ReverseColor(nColor And &HFFFFFF) Or &HFF000000)
        If Not PickColor(tColor) Then Exit Sub
        mbDirty = True
        lblColor.BackColor = tColor
        ' The stored colour gets FF in its top byte, the same as cmdTextColor_Click does.
        delSet(ReverseColor(tColor.ToArgb) Or &HFF000000)
        goWorld.UpdateWorld(True)
        goUserInterface.Render()
    End Sub

    ''' <summary>
    ''' Each button passes its own label, the current stored value and a lambda that assigns the
    ''' chosen value back to the matching property.
    ''' </summary>
    Private Sub cmdBackgroundColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBackgroundColor.Click
        ChangeColor(lblBackgroundColor, goUserInterface.BackgroundColor, Sub(n) goUserInterface.BackgroundColor = n)
    End Sub

    Private Sub cmdGridColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdGridColor.Click
        ChangeColor(lblGridColor, goUserInterface.GridColor, Sub(n) goUserInterface.GridColor = n)
    End Sub

    Private Sub cmdControlColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdControlColor.Click
        ChangeColor(lblControlColor, goUserInterface.ControlColor, Sub(n) goUserInterface.ControlColor = n)
    End Sub

    Private Sub cmdControlTextColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdControlTextColor.Click
        ChangeColor(lblControlTextColor, goUserInterface.ControlTextColor, Sub(n) goUserInterface.ControlTextColor = n)
    End Sub

    Private Sub cmdSectorColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSectorColor.Click
        ChangeColor(lblSectorColor, goUserInterface.SectorColor, Sub(n) goUserInterface.SectorColor = n)
    End Sub

    Private Sub cmdSectorBodyColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSectorBodyColor.Click
        ChangeColor(lblSectorBodyColor, goUserInterface.SectorBodyColor, Sub(n) goUserInterface.SectorBodyColor = n)
    End Sub

    Private Sub cmdSectorTextColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSectorTextColor.Click
        ChangeColor(lblSectorTextColor, goUserInterface.SectorTextColor, Sub(n) goUserInterface.SectorTextColor = n)
    End Sub

    ''' <summary>Picks the picture of the map's background (shown while "fixed image" is chosen).</summary>
    Private Sub cmdBackgroundImage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBackgroundImage.Click
        ' On cancel the image, the option and mbDirty are all left as they were.
        If OpenFileDialog1.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
        mbDirty = True
        goUserInterface.BackgroundImage = OpenFileDialog1.FileName
        lblBackgroundImage.Text = OpenFileDialog1.FileName
        ' If the fixed option was not already checked, this raises
        ' optBackgroundImage_CheckedChanged, which enables the image and renders as well.
        optBackgroundImageFixed.Checked = True
        goUserInterface.Render()
    End Sub

    ''' <summary>
    ''' Switching between the two grouped options raises CheckedChanged on both buttons. Reading
    ''' optBackgroundImageFixed instead of sender makes both runs store the same value.
    ''' </summary>
    Private Sub optBackgroundImage_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles optBackgroundImageFixed.CheckedChanged, optBackgroundImageNone.CheckedChanged
        If mbInitializing Then Exit Sub
        mbDirty = True
        goUserInterface.BackgroundImageEnabled = optBackgroundImageFixed.Checked
        goUserInterface.Render()
    End Sub

    ''' <summary>
    ''' Both shapes are read whichever combo raised the event, so a change to either one rewrites
    ''' both.
    ''' </summary>
    Private Sub cmbShape_SelectedValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbCylinderShape.SelectedValueChanged, cmbGroupShape.SelectedValueChanged
        If mbInitializing Then Exit Sub
        mbDirty = True
        goUserInterface.CylinderShape = CShort(Math.Max(0, cmbCylinderShape.SelectedIndex))
        goUserInterface.GroupShape = CShort(Math.Max(0, cmbGroupShape.SelectedIndex))
        goWorld.UpdateWorld(True)
        goUserInterface.Render()
    End Sub

    Private Sub cmbControlLook_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbControlLook.SelectedIndexChanged
        If mbInitializing Then Exit Sub
        mbDirty = True
        goUserInterface.ControlTexture = CStr(cmbControlLook.SelectedItem)
        goUserInterface.Render()
    End Sub

    ''' <summary>
    ''' All three layout values are written whichever slider raised the event. MaxRadius reacts to
    ''' ValueChanged, while the spacing sliders react to Scroll.
    ''' </summary>
    Private Sub hscLayout_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles hscMaxRadius.ValueChanged, hscGroupSpacingX.Scroll, hscGroupSpacingY.Scroll
        If mbInitializing Then Exit Sub
        mbDirty = True
        goUserInterface.MaxRadius = CShort(hscMaxRadius.Value)
        goUserInterface.GroupSpacingX = CShort(hscGroupSpacingX.Value)
        goUserInterface.GroupSpacingY = CShort(hscGroupSpacingY.Value)
        goWorld.UpdateWorld(True)
        goUserInterface.Render()
    End Sub

    Private Sub optSectorPlacement_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles optSectorPlacementAuto.CheckedChanged, optSectorPlacementMaxRows.CheckedChanged, optSectorPlacementMaxColumns.CheckedChanged
        ' These lines run before the mbInitializing check, so the text boxes follow the options
        ' even while Initialize is setting them.
        txtMaxRows.Enabled = optSectorPlacementMaxRows.Checked
        txtMaxColumns.Enabled = optSectorPlacementMaxColumns.Checked
        If mbInitializing Then Exit Sub
        mbDirty = True
        goUserInterface.SectorPlacement = If(optSectorPlacementMaxRows.Checked, enuSectorPlacement.enuMaxRows, If(optSectorPlacementMaxColumns.Checked, enuSectorPlacement.enuMaxCols, enuSectorPlacement.enuAuto))
        goWorld.UpdateWorld(True)
        goUserInterface.Render()
    End Sub

    Private Sub txtMaxRowsColumns_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtMaxRows.TextChanged, txtMaxColumns.TextChanged
        Dim nValue As Integer
        If mbInitializing Then Exit Sub
        ' Text that is not a whole number, or is below 1, is ignored, so the previous live value
        ' stays until valid text is typed.
        If Not Integer.TryParse(CType(sender, TextBox).Text, nValue) OrElse nValue < 1 Then Exit Sub
        mbDirty = True
        ' sender decides whether the typed value sets the row limit or the column limit.
        If sender Is txtMaxRows Then goUserInterface.SectorMaxRows = nValue Else goUserInterface.SectorMaxCols = nValue
        goWorld.UpdateWorld(True)
        goUserInterface.Render()
    End Sub

End Class
