' Lets the user edit how systems are rated, which minimum filters apply and how many systems stay
' active. Initialize fills the controls from the caller's values, keeps the role in
' mbStrategyVoting and the unhandled filter bit in mnFilterOther, then sets the captions.
' ValidateInput must pass before GetValues, because GetValues converts the box text without
' checking it. Field_Click sends the clicked field's name and type to the delegate given to
' Initialize.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports ZenveLor.modLocalize
Imports ZenveLor.CStrategyBlockBase

''' <summary>
''' Settings panel of the system ranking block (and of the strategy manager's ranking): what the
''' systems are rated by, the minimums they must meet, and how many stay active. With a parameter
''' delegate, a click on a field registers it as a Strategy Finder parameter.
''' </summary>
Friend Class ctlBlockSystemRanking
    Inherits ZenveLor.ctlBase

    Private mdelAddParam As DelegateAddStrategyFinderParameter
    Private mbStrategyVoting As Boolean

    Private WithEvents cmbRateBy As New ComboBox
    Private WithEvents chkMinHitRate As New CheckBox
    Private WithEvents chkMinAPR As New CheckBox
    Private WithEvents chkMinSignals As New CheckBox
    Private WithEvents chkLimitSystems As New CheckBox
    Private WithEvents txtMinHitRate As New TextBox
    Private WithEvents txtMinAPR As New TextBox
    Private WithEvents txtMinSignals As New TextBox
    Private WithEvents txtMaxActive As New TextBox
    ''' <summary>
    ''' Holds only the enuAvgPerTrade bit of the filter given to Initialize, and GetValues starts
    ''' from it before OR-ing in the checked boxes.
    ''' </summary>
    Private mnFilterOther As CBlockSystemRanking.enuSystemFilter

    Public Sub New()
        Dim tbl As New TableLayoutPanel
        tbl.ColumnCount = 2
        tbl.Dock = DockStyle.Fill
        tbl.Padding = New Padding(6)
        cmbRateBy.DropDownStyle = ComboBoxStyle.DropDownList
        ' The items are the enum values themselves, so the list shows their names and SelectedItem
        ' can be set and read back as an enuSystemRate.
        For Each nRate As CBlockSystemRanking.enuSystemRate In [Enum].GetValues(GetType(CBlockSystemRanking.enuSystemRate))
            cmbRateBy.Items.Add(nRate)
        Next
        Dim lbl As New Label
        lbl.Text = TL("Rate systems by:")
        lbl.AutoSize = True
        tbl.Controls.Add(lbl)
        tbl.Controls.Add(cmbRateBy)
        ' With two columns the panel fills row by row, so each checkbox lands in column 0 and its
        ' text box beside it in column 1, below the rate row.
        For Each oPair As Control() In New Control()() {New Control() {chkMinHitRate, txtMinHitRate}, New Control() {chkMinAPR, txtMinAPR}, _
                                                        New Control() {chkMinSignals, txtMinSignals}, New Control() {chkLimitSystems, txtMaxActive}}
            oPair(0).AutoSize = True
            tbl.Controls.Add(oPair(0))
            tbl.Controls.Add(oPair(1))
        Next
        Controls.Add(tbl)
    End Sub

    Protected Overrides Sub TranslateForm()
        chkMinHitRate.Text = TL("Minimum hit rate (%)")
        chkMinAPR.Text = TL("Minimum APR (%)")
        chkMinSignals.Text = TL("Minimum number of signals")
        ' The caption depends on mbStrategyVoting, so this must run after Initialize has set it.
        chkLimitSystems.Text = TL(IIf(mbStrategyVoting, "Maximum active strategies", "Maximum active systems"))
    End Sub

    Public Sub Initialize(ByVal bStrategyVoting As Boolean, ByVal nRateBy As CBlockSystemRanking.enuSystemRate, ByVal nFilterBy As CBlockSystemRanking.enuSystemFilter, _
                          ByVal fMinHitRate As Single, ByVal fMinAPR As Single, ByVal nMinSignals As Integer, ByVal bLimitSystems As Boolean, ByVal nMaxActive As Integer, _
                          ByVal delAddParam As DelegateAddStrategyFinderParameter)
        mbStrategyVoting = bStrategyVoting
        cmbRateBy.SelectedItem = nRateBy
        ' For example, a filter of enuHitRate Or enuAvgPerTrade checks only the hit-rate box and
        ' leaves enuAvgPerTrade in mnFilterOther, so unchanged boxes give the same filter back.
        chkMinHitRate.Checked = (nFilterBy And CBlockSystemRanking.enuSystemFilter.enuHitRate) <> 0
        chkMinAPR.Checked = (nFilterBy And CBlockSystemRanking.enuSystemFilter.enuAPR) <> 0
        chkMinSignals.Checked = (nFilterBy And CBlockSystemRanking.enuSystemFilter.enuNumSignals) <> 0
        ' The filter bits this panel has no field for are kept as they were.
        mnFilterOther = nFilterBy And CBlockSystemRanking.enuSystemFilter.enuAvgPerTrade
        txtMinHitRate.Text = fMinHitRate.ToString
        txtMinAPR.Text = fMinAPR.ToString
        txtMinSignals.Text = nMinSignals.ToString
        chkLimitSystems.Checked = bLimitSystems
        txtMaxActive.Text = nMaxActive.ToString
        mdelAddParam = delAddParam
        ' Runs last, so the limit caption reflects the bStrategyVoting just stored.
        TranslateForm()
    End Sub

    ''' <summary>Call only after ValidateInput returned True.</summary>
    Public Sub GetValues(ByRef nRateBy As CBlockSystemRanking.enuSystemRate, ByRef nFilterBy As CBlockSystemRanking.enuSystemFilter, _
                         ByRef fMinHitRate As Single, ByRef fMinAPR As Single, ByRef nMinSignals As Integer, ByRef bLimitSystems As Boolean, ByRef nMaxActive As Integer)
        ' With nothing selected, nRateBy keeps the value the caller passed in.
        If cmbRateBy.SelectedItem IsNot Nothing Then nRateBy = CType(cmbRateBy.SelectedItem, CBlockSystemRanking.enuSystemRate)
        nFilterBy = mnFilterOther
        If chkMinHitRate.Checked Then nFilterBy = nFilterBy Or CBlockSystemRanking.enuSystemFilter.enuHitRate
        If chkMinAPR.Checked Then nFilterBy = nFilterBy Or CBlockSystemRanking.enuSystemFilter.enuAPR
        If chkMinSignals.Checked Then nFilterBy = nFilterBy Or CBlockSystemRanking.enuSystemFilter.enuNumSignals
        ' CSng and CInt throw on text that is not numeric, which is why ValidateInput must have
        ' passed first.
        fMinHitRate = CSng(txtMinHitRate.Text)
        fMinAPR = CSng(txtMinAPR.Text)
        nMinSignals = CInt(txtMinSignals.Text)
        bLimitSystems = chkLimitSystems.Checked
        nMaxActive = CInt(txtMaxActive.Text)
    End Sub

    Friend Function ValidateInput() As Boolean
        For Each txt As TextBox In New TextBox() {txtMinHitRate, txtMinAPR, txtMinSignals, txtMaxActive}
            If Not IsNumeric(txt.Text) Then
                MsgBox(TL("The ranking values need to be numeric!"), MsgBoxStyle.Exclamation)
                ' Focus goes to the first failing box in the order hit rate, APR, signals, max
                ' active.
                txt.Focus()
                Return False
            End If
        Next
        ' And evaluates CInt even when the limit is off, which is fine because every box was
        ' checked as numeric above. The limit is only enforced when checked, and CInt rounds
        ' first, so "0.4" becomes 0 and is rejected.
        If CInt(txtMaxActive.Text) < 1 And chkLimitSystems.Checked Then
            MsgBox(TL("The maximum number of active systems needs to be at least 1!"), MsgBoxStyle.Exclamation)
            Return False
        End If
        Return True
    End Function

    ''' <summary>In Strategy Finder mode a click on a field adds it as a parameter.</summary>
    Private Sub Field_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmbRateBy.Click, txtMinHitRate.Click, txtMinAPR.Click, txtMinSignals.Click, txtMaxActive.Click, chkLimitSystems.Click
        ' Without a delegate, clicks on the fields do nothing.
        If mdelAddParam Is Nothing Then Exit Sub
        Dim sField As String
        Select Case True
            Case sender Is cmbRateBy : sField = "RateSystemsBy"
            Case sender Is txtMinHitRate : sField = "MinHitRate"
            Case sender Is txtMinAPR : sField = "MinAPR"
            Case sender Is txtMinSignals : sField = "MinSignals"
            Case sender Is chkLimitSystems : sField = "EnableMaxActiveSystem"
            ' txtMaxActive is the only handled sender left for this branch.
            Case Else : sField = "MaxActiveSystem"
        End Select
        ' The checkbox is sent as Boolean, the combo as Long, and each text box, including signals
        ' and max active, as Single.
        mdelAddParam(New String() {Nothing, Nothing, sField}, IIf(sender Is chkLimitSystems, enuFieldType.enuFieldTypeBoolean, IIf(sender Is cmbRateBy, enuFieldType.enuFieldTypeLong, enuFieldType.enuFieldTypeSingle)), False, 0, 0, 0)
    End Sub

End Class
