' A panel of task choices that does no work itself: each "Now!" button raises its own event, and
' "Perform Selected Tasks" raises RunTasks with the current check box and option states, for the
' host form to handle. The host calls Initialize to show each task's last-run date and to enable
' or hide the training and COT controls. Every click handler uses the same pattern: raise the
' event, and log through LogError only those exceptions that FilterNativeException accepts, with
' its native stack text added to the managed stack trace.
Imports ZenveLor
Imports ZenveLor.modOTError
Imports ZenveLor.modLocalize

Friend Class ctlEODActions
    Inherits ZenveLor.ctlBase

    ''' <summary>
    ''' bDownloadAll carries optForceForAll.Checked, so True means forced for all symbols and False
    ''' means as needed.
    ''' </summary>
    Public Event DownloadData(ByVal bDownloadAll As Boolean)
    Public Event Train()
    Public Event Analyze(ByVal bAnalyzeAll As Boolean)
    Public Event UpdatePortfolio()
    Public Event ConfirmOrders()
    Public Event UpdateCOT()
    ''' <summary>
    ''' Each flag is read from its control at click time; bDoAll comes from the same optForceForAll
    ''' option that the single-task buttons pass.
    ''' </summary>
    Public Event RunTasks(ByVal bDownloadData As Boolean, ByVal bTrain As Boolean, ByVal bAnalyze As Boolean, ByVal bDoAll As Boolean, ByVal bUpdatePortfolio As Boolean)

    Public Sub New()
        MyBase.New()

        Me.InitializeComponent()
    End Sub

    ''' <summary>Sets the captions now (the form that holds the panel translates it with itself).</summary>
    Friend Sub Translate()
        TranslateForm()
    End Sub

    Protected Overrides Sub TranslateForm()
        chkDownloadData.Text = TL("&Download historical && current price data")
        chkTrain.Text = TL("&Train A.I. components")
        chkAnalyze.Text = TL("&Run Analysis")
        optAsNeeded.Text = TL("&As needed")
        optForceForAll.Text = TL("&Forced for all symbols")
        chkUpdatePortfolio.Text = TL("Update &Portfolio with current prices")
        lblConfirmOrders.Text = TL("Confirm Orders")
        lblUpdateCOT.Text = TL("Update COT Data")
        lblPerform.Text = TL("Perform")
        lblTasks.Text = TL("Tasks")
        lblLast.Text = TL("Last")
        cmdRunTasks.Text = TL("Perform Selected &Tasks")
        fraTodo.Text = TL("ToDo")
        cmdDownloadData.Text = TL("Now!")
        cmdTrain.Text = TL("Now!")
        cmdAnalyze.Text = TL("Now!")
        cmdUpdatePortfolio.Text = TL("Now!")
        cmdConfirmOrders.Text = TL("Now!")
        cmdUpdateCOT.Text = TL("Now!")
    End Sub

    ''' <summary>
    ''' Each Date argument is a task's last-run date, and the midnight value of the first day of
    ''' year one (what an unset Date holds) means no run is recorded.
    ''' </summary>
    Public Sub Initialize(ByVal bTrainable As Boolean, _
        ByVal dTrainable As Date, _
        ByVal dDownloadDataDate As Date, _
        ByVal dAnalyzeDate As Date, _
        ByVal dUpdatePortfolioDate As Date, _
        ByVal dConfirmOrdersDate As Date, _
        ByVal bAuthorizedForCOT As Boolean, _
        ByVal dCOTDate As Date)

        ' When bTrainable is False, training cannot be started from its button or selected through
        ' its check box, and its date label is hidden.
        cmdTrain.Enabled = bTrainable
        chkTrain.Enabled = bTrainable
        Me.lblTrainDate.Visible = bTrainable
        ' The #12:00:00 AM# literal equals Date.MinValue, so an unset date shows a blank label;
        ' any other date shows in the current culture's short date format, for example "3/2/2024"
        ' under en-US.
        lblTrainDate.Text = CStr(IIf(dTrainable = #12:00:00 AM#, "", dTrainable.ToShortDateString))

        lblDownloadDataDate.Text = CStr(IIf(dDownloadDataDate = #12:00:00 AM#, "", dDownloadDataDate.ToShortDateString))
        lblAnalyzeDate.Text = CStr(IIf(dAnalyzeDate = #12:00:00 AM#, "", dAnalyzeDate.ToShortDateString))
        lblUpdatePortfolioDate.Text = CStr(IIf(dUpdatePortfolioDate = #12:00:00 AM#, "", dUpdatePortfolioDate.ToShortDateString))
        lblConfirmOrdersDate.Text = CStr(IIf(dConfirmOrdersDate = #12:00:00 AM#, "", dConfirmOrdersDate.ToShortDateString))
        lblUpdateCOTDate.Text = CStr(IIf(dCOTDate = #12:00:00 AM#, "", dCOTDate.ToShortDateString))

        ' Only visibility and Enabled depend on bAuthorizedForCOT; the COT date text is still
        ' filled in above even when the label is hidden.
        lblUpdateCOTDate.Visible = bAuthorizedForCOT
        cmdUpdateCOT.Enabled = bAuthorizedForCOT
    End Sub

    Private Sub cmdDownloadData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDownloadData.Click
        ' Starts empty so the log text is a valid string even if the filter leaves it unchanged.
        Dim nativeStack As String = String.Empty
        Try
            ' Handlers of DownloadData run synchronously inside this Try, so their exceptions
            ' reach the filter below.
            RaiseEvent DownloadData(Me.optForceForAll.Checked)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, nativeStack)
            ' The Catch runs only when FilterNativeException returns True; any other exception
            ' keeps propagating out of the click handler.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, True)
        End Try
    End Sub

    Private Sub cmdTrain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTrain.Click
        Dim nativeStack As String = String.Empty
        Try
            ' Train takes no arguments because the as-needed and forced options apply only to
            ' downloading and analysis.
            RaiseEvent Train()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, nativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, True)
        End Try
    End Sub

    Private Sub cmdAnalyze_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAnalyze.Click
        Dim nativeStack As String = String.Empty
        Try
            ' Analyze gets the same forced-for-all flag as DownloadData, taken from the shared
            ' option button.
            RaiseEvent Analyze(Me.optForceForAll.Checked)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, nativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, True)
        End Try
    End Sub

    Private Sub cmdUpdatePortfolio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdatePortfolio.Click
        Dim nativeStack As String = String.Empty
        Try
            ' The portfolio update is raised with no arguments.
            RaiseEvent UpdatePortfolio()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, nativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, True)
        End Try
    End Sub

    Private Sub cmdConfirmOrders_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdConfirmOrders.Click
        Dim nativeStack As String = String.Empty
        Try
            ' The order confirmation is raised with no arguments.
            RaiseEvent ConfirmOrders()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, nativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, True)
        End Try
    End Sub

    Private Sub cmdUpdateCOT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdateCOT.Click
        Dim nativeStack As String = String.Empty
        Try
            ' This button can only be clicked when Initialize enabled it for a COT-authorized
            ' user.
            RaiseEvent UpdateCOT()
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, nativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, True)
        End Try
    End Sub

    Private Sub cmdRunTasks_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRunTasks.Click
        Dim nativeStack As String = String.Empty
        Try
            Dim bDownloadData As Boolean
            Dim bTrain As Boolean
            Dim bAnalyze, bDoAll As Boolean
            Dim bUpdatePortfolio As Boolean

            ' The flags are copied before raising so the event reports the selections exactly as
            ' they were at the click; the host decides the order in which the chosen tasks run.
            bDownloadData = chkDownloadData.Checked
            bTrain = chkTrain.Checked
            bAnalyze = chkAnalyze.Checked
            bDoAll = optForceForAll.Checked
            bUpdatePortfolio = chkUpdatePortfolio.Checked

            ' The event is raised even when no task is checked, in which case all four task flags
            ' are False.
            RaiseEvent RunTasks(bDownloadData, bTrain, bAnalyze, bDoAll, bUpdatePortfolio)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, nativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, True)
        End Try
    End Sub
End Class
