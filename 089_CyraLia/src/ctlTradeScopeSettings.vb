' Edits the TradeScope part of a chart template and reports every change at once. Initialize loads
' the values into the controls with mbInit set, so the change events those assignments fire stay
' quiet. After that, each combo or check box change, each colour pick and each number box the user
' leaves goes through RaiseUpdate. RaiseUpdate reads the numbers back and raises
' UpdateTradeScopeTab with the complete set. The last accepted numbers are kept in mfLow,
' mfMiddle, mfHigh and mnMargin, so a box left with bad text shows its previous number again.
' GetValues writes the same values straight into a CChartTemplate, for a caller that reads instead
' of listening.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Windows.Forms
Imports ZenveLor

''' <summary>
''' The TradeScope settings of a chart template (its TradeScope tab and frmTradeScopeSettings):
''' the TradeScope shown (or the symbol's own), the low, middle and high colours and the values
''' they stand for, the horizontal margin, whether the vertical scale follows the TradeScope and
''' whether past values are plotted. Every change raises UpdateTradeScopeTab with all the values.
''' </summary>
Public Class ctlTradeScopeSettings
    Inherits ZenveLor.ctlBase

    ''' <summary>
    ''' Carries the whole setting on every change, not only the part that changed, so a handler can
    ''' copy each parameter straight into a template. The colours are OLE colour integers, made with
    ''' ColorTranslator.ToOle from the swatch labels.
    ''' </summary>
    Public Event UpdateTradeScopeTab(ByVal sTradeScope As String, ByVal bSymbol As Boolean, ByVal nLowColor As Integer, ByVal nMiddleColor As Integer, ByVal nHighColor As Integer, ByVal fLowColorValue As Single, ByVal fMiddleColorValue As Single, ByVal fHighColorValue As Single, ByVal nHorizontalMargin As Integer, ByVal bAdjustVerticalScale As Boolean, ByVal bPlotHistorical As Boolean)

    Friend WithEvents lblTradeScope As New Label
    Friend WithEvents cmbTradeScope As New ComboBox
    Friend WithEvents chkSymbol As New CheckBox
    Friend WithEvents fraColors As New GroupBox
    Friend WithEvents lblLow As New Label
    Friend WithEvents lblMiddle As New Label
    Friend WithEvents lblHigh As New Label
    Friend WithEvents lblColorLow As New Label
    Friend WithEvents lblColorMiddle As New Label
    Friend WithEvents lblColorHigh As New Label
    Friend WithEvents cmdColorLow As New Button
    Friend WithEvents cmdColorMiddle As New Button
    Friend WithEvents cmdColorHigh As New Button
    Friend WithEvents txtLowValue As New TextBox
    Friend WithEvents txtMiddleValue As New TextBox
    Friend WithEvents txtHighValue As New TextBox
    Friend WithEvents lblHorizontalMargin As New Label
    Friend WithEvents txtHorizontalMargin As New TextBox
    Friend WithEvents chkAdjustVerticalScale As New CheckBox
    Friend WithEvents chkPlotHistorical As New CheckBox
    ''' <summary>
    ''' One colour dialog serves all three colour buttons; cmdColor_Click opens it on the colour of
    ''' the swatch being changed.
    ''' </summary>
    Friend WithEvents ColorDialog1 As New ColorDialog

    ''' <summary>
    ''' True only while Initialize fills the controls. RaiseUpdate returns at once while it is set,
    ''' so loading a template is not reported back as a user change.
    ''' </summary>
    Private mbInit As Boolean
    ''' <summary>
    ''' The last numbers accepted for the low, middle and high colour values. ReadNumbers keeps them
    ''' when the typed text does not parse, and both GetValues and RaiseUpdate send these fields
    ''' rather than the raw text.
    ''' </summary>
    Private mfLow, mfMiddle, mfHigh As Single
    ''' <summary>
    ''' The last accepted horizontal margin. ReadNumbers takes only whole numbers of 0 or more into
    ''' it.
    ''' </summary>
    Private mnMargin As Integer

    Public Sub New()
        MyBase.New()
        Name = "ctlTradeScopeSettings"
        Size = New Size(400, 270)
        lblTradeScope.SetBounds(8, 10, 80, 18)
        cmbTradeScope.SetBounds(92, 8, 200, 21)
        cmbTradeScope.DropDownStyle = ComboBoxStyle.DropDownList
        chkSymbol.SetBounds(92, 34, 290, 20)
        fraColors.SetBounds(8, 60, 380, 110)
        ' Each inner array is one row of the Colors frame: caption label, colour swatch label,
        ' "..." button and value box. The loop places the rows 28 pixels apart, so row 2 (High)
        ' sits at y = 20 + 2 * 28 = 76.
        Dim aRows()() As Control = {New Control() {lblLow, lblColorLow, cmdColorLow, txtLowValue}, New Control() {lblMiddle, lblColorMiddle, cmdColorMiddle, txtMiddleValue}, New Control() {lblHigh, lblColorHigh, cmdColorHigh, txtHighValue}}
        For nRow As Integer = 0 To 2
            Dim y As Integer = 20 + nRow * 28
            aRows(nRow)(0).SetBounds(8, y + 3, 70, 18)
            aRows(nRow)(1).SetBounds(82, y, 40, 20)
            ' Only index 1 of each row is cast to Label for its border, so the order inside each
            ' row array must stay caption, swatch, button, box.
            CType(aRows(nRow)(1), Label).BorderStyle = BorderStyle.FixedSingle
            aRows(nRow)(2).SetBounds(126, y, 28, 20)
            aRows(nRow)(2).Text = "..."
            aRows(nRow)(3).SetBounds(164, y, 60, 20)
            fraColors.Controls.AddRange(aRows(nRow))
        Next
        lblHorizontalMargin.SetBounds(8, 182, 120, 18)
        txtHorizontalMargin.SetBounds(132, 180, 60, 20)
        chkAdjustVerticalScale.SetBounds(8, 206, 300, 20)
        chkPlotHistorical.SetBounds(8, 230, 300, 20)
        Controls.AddRange(New Control() {lblTradeScope, cmbTradeScope, chkSymbol, fraColors, lblHorizontalMargin, txtHorizontalMargin, chkAdjustVerticalScale, chkPlotHistorical})
        ' Runs after every control exists, since TranslateForm sets their captions.
        TranslateForm()
    End Sub

    Protected Overrides Sub TranslateForm()
        lblTradeScope.Text = TL("TradeScope:")
        chkSymbol.Text = TL("Use the symbol's TradeScope")
        fraColors.Text = TL("Colors")
        lblLow.Text = TL("Low")
        lblMiddle.Text = TL("Middle")
        lblHigh.Text = TL("High")
        lblHorizontalMargin.Text = TL("Horizontal margin:")
        chkAdjustVerticalScale.Text = TL("Adjust the vertical scale")
        chkPlotHistorical.Text = TL("Plot historical values")
    End Sub

    ''' <summary>The TradeScopes to choose from: None and those saved in the TradeScope folder.</summary>
    Private Sub FillTradeScopes(ByVal sSelected As String)
        ' The list is rebuilt on every Initialize. Index 0 is TS_NONE, followed by one entry for
        ' each *.otd file in the TradeScope folder under the application path, named by file name
        ' without extension.
        cmbTradeScope.Items.Clear()
        cmbTradeScope.Items.Add(VTVotingEngine110.CTradeScopeManager.TS_NONE)
        Dim sDir As String = VelnoMex.modAppUtils.AppPath & VTVotingEngine110.CTradeScopeManager.TSDIR
        If IO.Directory.Exists(sDir) Then
            For Each sFile As String In IO.Directory.GetFiles(sDir, "*.otd")
                cmbTradeScope.Items.Add(IO.Path.GetFileNameWithoutExtension(sFile))
            Next
        End If
        ' A selected TradeScope with no file in the folder is still appended at the end, so the
        ' template's choice shows as itself instead of falling back to None. FindStringExact
        ' compares without regard to case.
        If Not String.IsNullOrEmpty(sSelected) AndAlso cmbTradeScope.FindStringExact(sSelected) < 0 Then cmbTradeScope.Items.Add(sSelected)
        ' An empty sSelected picks None at index 0. Otherwise the line above guarantees a match.
        ' Example: files A and B with sSelected "C" give the items None, A, B, C, and index 3 is
        ' selected.
        cmbTradeScope.SelectedIndex = Math.Max(0, If(String.IsNullOrEmpty(sSelected), 0, cmbTradeScope.FindStringExact(sSelected)))
    End Sub

    Public Sub Initialize(ByVal sTradeScope As String, ByVal bSymbol As Boolean, ByVal nLowColor As Integer, ByVal nMiddleColor As Integer, ByVal nHighColor As Integer, ByVal fLowColorValue As Single, ByVal fMiddleColorValue As Single, ByVal fHighColorValue As Single, ByVal nHorizontalMargin As Integer, ByVal bAdjustVerticalScale As Boolean, ByVal bPlotHistorical As Boolean)
        ' Set before the first control is touched, so every handler fired by the assignments below
        ' returns without raising. The Finally clears the flag even if an assignment throws.
        mbInit = True
        Try
            FillTradeScopes(sTradeScope)
            chkSymbol.Checked = bSymbol
            lblColorLow.BackColor = ColorTranslator.FromOle(nLowColor)
            lblColorMiddle.BackColor = ColorTranslator.FromOle(nMiddleColor)
            lblColorHigh.BackColor = ColorTranslator.FromOle(nHighColor)
            ' The fallbacks are seeded from the template, so a bad entry typed later reverts to
            ' these numbers.
            mfLow = fLowColorValue : mfMiddle = fMiddleColorValue : mfHigh = fHighColorValue
            mnMargin = nHorizontalMargin
            txtLowValue.Text = fLowColorValue.ToString
            txtMiddleValue.Text = fMiddleColorValue.ToString
            txtHighValue.Text = fHighColorValue.ToString
            txtHorizontalMargin.Text = nHorizontalMargin.ToString
            chkAdjustVerticalScale.Checked = bAdjustVerticalScale
            chkPlotHistorical.Checked = bPlotHistorical
            ' While the symbol's own TradeScope is used, the combo cannot be changed. RaiseUpdate
            ' keeps this in step on later changes.
            cmbTradeScope.Enabled = Not bSymbol
        Finally
            mbInit = False
        End Try
    End Sub

    Public ReadOnly Property TradeScope() As String
        Get
            ' No selection reads as TS_NONE, so callers get a name in every case.
            Return If(cmbTradeScope.SelectedIndex < 0, VTVotingEngine110.CTradeScopeManager.TS_NONE, CStr(cmbTradeScope.SelectedItem))
        End Get
    End Property

    ''' <summary>Writes the values shown into a template.</summary>
    Public Sub GetValues(ByRef oTemplate As CChartTemplate)
        If oTemplate Is Nothing Then Exit Sub
        ' Reading the boxes first makes a number that was typed but not yet left count, and
        ' restores any box holding bad text.
        ReadNumbers()
        oTemplate.TradeScope = TradeScope
        oTemplate.SymbolTradeScope = chkSymbol.Checked
        ' Colours go back as OLE integers, the same form Initialize received them in.
        oTemplate.TradeScopeLowColor = ColorTranslator.ToOle(lblColorLow.BackColor)
        oTemplate.TradeScopeMiddleColor = ColorTranslator.ToOle(lblColorMiddle.BackColor)
        oTemplate.TradeScopeHighColor = ColorTranslator.ToOle(lblColorHigh.BackColor)
        oTemplate.TradeScopeLowColorValue = mfLow
        oTemplate.TradeScopeMiddleColorValue = mfMiddle
        oTemplate.TradeScopeHighColorValue = mfHigh
        oTemplate.HorizontalMargin = mnMargin
        oTemplate.AdjustVerticalScale = chkAdjustVerticalScale.Checked
        oTemplate.TradeScopePlotHistorical = chkPlotHistorical.Checked
    End Sub

    ''' <summary>The numbers typed (a box that holds no number shows its last value again).</summary>
    Private Sub ReadNumbers()
        Dim f As Single, n As Integer
        ' TryParse uses the current culture. Text that is not a number rewrites the box with the
        ' kept value: "abc" in the low box with mfLow 2.5 shows 2.5 again, and mfLow is unchanged.
        If Single.TryParse(txtLowValue.Text, f) Then mfLow = f Else txtLowValue.Text = mfLow.ToString
        If Single.TryParse(txtMiddleValue.Text, f) Then mfMiddle = f Else txtMiddleValue.Text = mfMiddle.ToString
        If Single.TryParse(txtHighValue.Text, f) Then mfHigh = f Else txtHighValue.Text = mfHigh.ToString
        ' The margin must be a whole number of at least 0. Typing "-3" or "1.5" restores the kept
        ' margin in the box.
        If Integer.TryParse(txtHorizontalMargin.Text, n) AndAlso n >= 0 Then mnMargin = n Else txtHorizontalMargin.Text = mnMargin.ToString
    End Sub

    Private Sub RaiseUpdate()
        If mbInit Then Exit Sub
        ReadNumbers()
        ' Keeps the combo disabled while the symbol's own TradeScope is checked, and enables it
        ' again when the box is cleared.
        cmbTradeScope.Enabled = Not chkSymbol.Checked
        RaiseEvent UpdateTradeScopeTab(TradeScope, chkSymbol.Checked, ColorTranslator.ToOle(lblColorLow.BackColor), ColorTranslator.ToOle(lblColorMiddle.BackColor), ColorTranslator.ToOle(lblColorHigh.BackColor), mfLow, mfMiddle, mfHigh, mnMargin, chkAdjustVerticalScale.Checked, chkPlotHistorical.Checked)
    End Sub

    ''' <summary>
    ''' The number boxes report on Leave rather than on every keystroke, so a half-typed number is
    ''' never parsed and reverted.
    ''' </summary>
    Private Sub Setting_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles cmbTradeScope.SelectedIndexChanged, chkSymbol.CheckedChanged, chkAdjustVerticalScale.CheckedChanged, chkPlotHistorical.CheckedChanged, txtLowValue.Leave, txtMiddleValue.Leave, txtHighValue.Leave, txtHorizontalMargin.Leave
        RaiseUpdate()
    End Sub

    Private Sub cmdColor_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdColorLow.Click, cmdColorMiddle.Click, cmdColorHigh.Click
        ' A sender that is neither the low nor the middle button is taken to be the high button.
        Dim oLabel As Label = If(sender Is cmdColorLow, lblColorLow, If(sender Is cmdColorMiddle, lblColorMiddle, lblColorHigh))
        ColorDialog1.Color = oLabel.BackColor
        ' Cancelling the dialog leaves the swatch unchanged and raises nothing.
        If ColorDialog1.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
        oLabel.BackColor = ColorDialog1.Color
        RaiseUpdate()
    End Sub

End Class
