' Shows final game results in a modal dialog. A caller passes the symbol, balances, profit and hit
' rate to ShowResults, which fills the value labels and then opens the form with ShowDialog, so
' the call returns only after the user closes it. TranslateForm sets the caption labels and button
' text, each passed through TL.
Imports ZenveLor.modLocalize
Imports ZenveLor.modOTError
Imports VelnoMex.CUtility

Friend Class frmGameEnd
    Inherits ZenveLor.frmBase

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub TranslateForm()
        MyBase.Text = TL("Final Game Results")
        lblGameSymbol.Text = TL("Game Symbol:")
        lblStartingCapital.Text = TL("Starting Capital:")
        lblHitRate.Text = TL("Hit Rate:")
        lblTotalProfit.Text = TL("Total Profit:")
        lblEndingBalance.Text = TL("Ending Balance:")
        cmdClose.Text = TL("&Close")
    End Sub

    Private Sub cmdClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Const cProcName As String = "cmdClose_Click"
        Dim sNativeErrorInfo As String = String.Empty

        Try
            Me.Close()
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorInfo) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
            "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErrorInfo, True)
        End Try
    End Sub

    Friend Sub ShowResults(ByVal sSymbol As String, ByVal dStartBalance As Double, _
     ByVal dEndBalance As Double, ByVal dTotalProfit As Double, ByVal fHitRate As Single)
        lblSymbol.Text = sSymbol
        lblStart.Text = Format(dStartBalance, "Currency")
        lblEnd.Text = Format(dEndBalance, "Currency")
        lblProfit.Text = Format(dTotalProfit, "Currency")
        ' The value is printed as given plus a percent sign, so 62.5 shows as 62.5%; the caller
        ' must pass a percentage, not a fraction.
        lblHR.Text = CStr(fHitRate) & "%"

        Me.ShowDialog()
    End Sub
End Class
