Partial Class ctlEODActions
    Inherits ZenveLor.ctlBase

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.fraTodo = New System.Windows.Forms.GroupBox()
        Me.lblUpdateCOTDate = New System.Windows.Forms.Label()
        Me.lblConfirmOrdersDate = New System.Windows.Forms.Label()
        Me.lblUpdatePortfolioDate = New System.Windows.Forms.Label()
        Me.lblAnalyzeDate = New System.Windows.Forms.Label()
        Me.lblTrainDate = New System.Windows.Forms.Label()
        Me.lblDownloadDataDate = New System.Windows.Forms.Label()
        Me.cmdRunTasks = New System.Windows.Forms.Button()
        Me.lblUpdateCOT = New System.Windows.Forms.Label()
        Me.lblConfirmOrders = New System.Windows.Forms.Label()
        Me.chkUpdatePortfolio = New System.Windows.Forms.CheckBox()
        Me.cmdUpdateCOT = New System.Windows.Forms.Button()
        Me.cmdConfirmOrders = New System.Windows.Forms.Button()
        Me.cmdUpdatePortfolio = New System.Windows.Forms.Button()
        Me.optForceForAll = New System.Windows.Forms.RadioButton()
        Me.optAsNeeded = New System.Windows.Forms.RadioButton()
        Me.chkAnalyze = New System.Windows.Forms.CheckBox()
        Me.chkTrain = New System.Windows.Forms.CheckBox()
        Me.chkDownloadData = New System.Windows.Forms.CheckBox()
        Me.lblLast = New System.Windows.Forms.Label()
        Me.cmdAnalyze = New System.Windows.Forms.Button()
        Me.cmdTrain = New System.Windows.Forms.Button()
        Me.cmdDownloadData = New System.Windows.Forms.Button()
        Me.lblTasks = New System.Windows.Forms.Label()
        Me.lblPerform = New System.Windows.Forms.Label()
        Me.fraTodo.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraTodo
        '
        Me.fraTodo.Controls.Add(Me.lblUpdateCOTDate)
        Me.fraTodo.Controls.Add(Me.lblConfirmOrdersDate)
        Me.fraTodo.Controls.Add(Me.lblUpdatePortfolioDate)
        Me.fraTodo.Controls.Add(Me.lblAnalyzeDate)
        Me.fraTodo.Controls.Add(Me.lblTrainDate)
        Me.fraTodo.Controls.Add(Me.lblDownloadDataDate)
        Me.fraTodo.Controls.Add(Me.cmdRunTasks)
        Me.fraTodo.Controls.Add(Me.lblUpdateCOT)
        Me.fraTodo.Controls.Add(Me.lblConfirmOrders)
        Me.fraTodo.Controls.Add(Me.chkUpdatePortfolio)
        Me.fraTodo.Controls.Add(Me.cmdUpdateCOT)
        Me.fraTodo.Controls.Add(Me.cmdConfirmOrders)
        Me.fraTodo.Controls.Add(Me.cmdUpdatePortfolio)
        Me.fraTodo.Controls.Add(Me.optForceForAll)
        Me.fraTodo.Controls.Add(Me.optAsNeeded)
        Me.fraTodo.Controls.Add(Me.chkAnalyze)
        Me.fraTodo.Controls.Add(Me.chkTrain)
        Me.fraTodo.Controls.Add(Me.chkDownloadData)
        Me.fraTodo.Controls.Add(Me.lblLast)
        Me.fraTodo.Controls.Add(Me.cmdAnalyze)
        Me.fraTodo.Controls.Add(Me.cmdTrain)
        Me.fraTodo.Controls.Add(Me.cmdDownloadData)
        Me.fraTodo.Controls.Add(Me.lblTasks)
        Me.fraTodo.Controls.Add(Me.lblPerform)
        Me.fraTodo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.fraTodo.Location = New System.Drawing.Point(0, 0)
        Me.fraTodo.Name = "fraTodo"
        Me.fraTodo.Size = New System.Drawing.Size(396, 320)
        Me.fraTodo.TabIndex = 0
        Me.fraTodo.TabStop = False
        Me.fraTodo.Text = "ToDo"
        '
        'lblUpdateCOTDate
        '
        Me.lblUpdateCOTDate.Location = New System.Drawing.Point(328, 248)
        Me.lblUpdateCOTDate.Name = "lblUpdateCOTDate"
        Me.lblUpdateCOTDate.Size = New System.Drawing.Size(56, 20)
        Me.lblUpdateCOTDate.TabIndex = 23
        Me.lblUpdateCOTDate.Text = "00/00/00"
        '
        'lblConfirmOrdersDate
        '
        Me.lblConfirmOrdersDate.Location = New System.Drawing.Point(328, 220)
        Me.lblConfirmOrdersDate.Name = "lblConfirmOrdersDate"
        Me.lblConfirmOrdersDate.Size = New System.Drawing.Size(56, 20)
        Me.lblConfirmOrdersDate.TabIndex = 22
        Me.lblConfirmOrdersDate.Text = "00/00/00"
        '
        'lblUpdatePortfolioDate
        '
        Me.lblUpdatePortfolioDate.Location = New System.Drawing.Point(328, 192)
        Me.lblUpdatePortfolioDate.Name = "lblUpdatePortfolioDate"
        Me.lblUpdatePortfolioDate.Size = New System.Drawing.Size(56, 20)
        Me.lblUpdatePortfolioDate.TabIndex = 21
        Me.lblUpdatePortfolioDate.Text = "00/00/00"
        '
        'lblAnalyzeDate
        '
        Me.lblAnalyzeDate.Location = New System.Drawing.Point(328, 104)
        Me.lblAnalyzeDate.Name = "lblAnalyzeDate"
        Me.lblAnalyzeDate.Size = New System.Drawing.Size(56, 20)
        Me.lblAnalyzeDate.TabIndex = 20
        Me.lblAnalyzeDate.Text = "00/00/00"
        '
        'lblTrainDate
        '
        Me.lblTrainDate.Location = New System.Drawing.Point(328, 76)
        Me.lblTrainDate.Name = "lblTrainDate"
        Me.lblTrainDate.Size = New System.Drawing.Size(56, 20)
        Me.lblTrainDate.TabIndex = 19
        Me.lblTrainDate.Text = "00/00/00"
        '
        'lblDownloadDataDate
        '
        Me.lblDownloadDataDate.Location = New System.Drawing.Point(328, 48)
        Me.lblDownloadDataDate.Name = "lblDownloadDataDate"
        Me.lblDownloadDataDate.Size = New System.Drawing.Size(56, 20)
        Me.lblDownloadDataDate.TabIndex = 18
        Me.lblDownloadDataDate.Text = "00/00/00"
        '
        'cmdRunTasks
        '
        Me.cmdRunTasks.Location = New System.Drawing.Point(12, 284)
        Me.cmdRunTasks.Name = "cmdRunTasks"
        Me.cmdRunTasks.Size = New System.Drawing.Size(148, 28)
        Me.cmdRunTasks.TabIndex = 17
        Me.cmdRunTasks.Text = "Perform Selected &Tasks"
        '
        'lblUpdateCOT
        '
        Me.lblUpdateCOT.Location = New System.Drawing.Point(86, 248)
        Me.lblUpdateCOT.Name = "lblUpdateCOT"
        Me.lblUpdateCOT.Size = New System.Drawing.Size(224, 20)
        Me.lblUpdateCOT.TabIndex = 16
        Me.lblUpdateCOT.Text = "Update COT Data"
        '
        'lblConfirmOrders
        '
        Me.lblConfirmOrders.Location = New System.Drawing.Point(88, 220)
        Me.lblConfirmOrders.Name = "lblConfirmOrders"
        Me.lblConfirmOrders.Size = New System.Drawing.Size(224, 20)
        Me.lblConfirmOrders.TabIndex = 15
        Me.lblConfirmOrders.Text = "Confirm Orders"
        '
        'chkUpdatePortfolio
        '
        Me.chkUpdatePortfolio.Location = New System.Drawing.Point(72, 192)
        Me.chkUpdatePortfolio.Name = "chkUpdatePortfolio"
        Me.chkUpdatePortfolio.Size = New System.Drawing.Size(240, 20)
        Me.chkUpdatePortfolio.TabIndex = 14
        Me.chkUpdatePortfolio.Text = "Update &Portfolio with current prices"
        '
        'cmdUpdateCOT
        '
        Me.cmdUpdateCOT.Location = New System.Drawing.Point(12, 244)
        Me.cmdUpdateCOT.Name = "cmdUpdateCOT"
        Me.cmdUpdateCOT.Size = New System.Drawing.Size(48, 24)
        Me.cmdUpdateCOT.TabIndex = 13
        Me.cmdUpdateCOT.Text = "Now!"
        '
        'cmdConfirmOrders
        '
        Me.cmdConfirmOrders.Location = New System.Drawing.Point(12, 216)
        Me.cmdConfirmOrders.Name = "cmdConfirmOrders"
        Me.cmdConfirmOrders.Size = New System.Drawing.Size(48, 24)
        Me.cmdConfirmOrders.TabIndex = 12
        Me.cmdConfirmOrders.Text = "Now!"
        '
        'cmdUpdatePortfolio
        '
        Me.cmdUpdatePortfolio.Location = New System.Drawing.Point(12, 188)
        Me.cmdUpdatePortfolio.Name = "cmdUpdatePortfolio"
        Me.cmdUpdatePortfolio.Size = New System.Drawing.Size(48, 24)
        Me.cmdUpdatePortfolio.TabIndex = 11
        Me.cmdUpdatePortfolio.Text = "Now!"
        '
        'optForceForAll
        '
        Me.optForceForAll.Location = New System.Drawing.Point(96, 152)
        Me.optForceForAll.Name = "optForceForAll"
        Me.optForceForAll.Size = New System.Drawing.Size(144, 20)
        Me.optForceForAll.TabIndex = 10
        Me.optForceForAll.Text = "&Forced for all symbols"
        '
        'optAsNeeded
        '
        Me.optAsNeeded.Checked = True
        Me.optAsNeeded.Location = New System.Drawing.Point(96, 128)
        Me.optAsNeeded.Name = "optAsNeeded"
        Me.optAsNeeded.Size = New System.Drawing.Size(144, 20)
        Me.optAsNeeded.TabIndex = 9
        Me.optAsNeeded.TabStop = True
        Me.optAsNeeded.Text = "&As needed"
        '
        'chkAnalyze
        '
        Me.chkAnalyze.Location = New System.Drawing.Point(72, 104)
        Me.chkAnalyze.Name = "chkAnalyze"
        Me.chkAnalyze.Size = New System.Drawing.Size(240, 20)
        Me.chkAnalyze.TabIndex = 8
        Me.chkAnalyze.Text = "&Run Analysis"
        '
        'chkTrain
        '
        Me.chkTrain.Location = New System.Drawing.Point(72, 76)
        Me.chkTrain.Name = "chkTrain"
        Me.chkTrain.Size = New System.Drawing.Size(240, 20)
        Me.chkTrain.TabIndex = 7
        Me.chkTrain.Text = "&Train A.I. components"
        '
        'chkDownloadData
        '
        Me.chkDownloadData.Location = New System.Drawing.Point(72, 48)
        Me.chkDownloadData.Name = "chkDownloadData"
        Me.chkDownloadData.Size = New System.Drawing.Size(240, 20)
        Me.chkDownloadData.TabIndex = 6
        Me.chkDownloadData.Text = "&Download historical && current price data"
        '
        'lblLast
        '
        Me.lblLast.Location = New System.Drawing.Point(328, 24)
        Me.lblLast.Name = "lblLast"
        Me.lblLast.Size = New System.Drawing.Size(56, 16)
        Me.lblLast.TabIndex = 5
        Me.lblLast.Text = "Last"
        '
        'cmdAnalyze
        '
        Me.cmdAnalyze.Location = New System.Drawing.Point(12, 100)
        Me.cmdAnalyze.Name = "cmdAnalyze"
        Me.cmdAnalyze.Size = New System.Drawing.Size(48, 24)
        Me.cmdAnalyze.TabIndex = 4
        Me.cmdAnalyze.Text = "Now!"
        '
        'cmdTrain
        '
        Me.cmdTrain.Location = New System.Drawing.Point(12, 72)
        Me.cmdTrain.Name = "cmdTrain"
        Me.cmdTrain.Size = New System.Drawing.Size(48, 24)
        Me.cmdTrain.TabIndex = 3
        Me.cmdTrain.Text = "Now!"
        '
        'cmdDownloadData
        '
        Me.cmdDownloadData.Location = New System.Drawing.Point(12, 44)
        Me.cmdDownloadData.Name = "cmdDownloadData"
        Me.cmdDownloadData.Size = New System.Drawing.Size(48, 24)
        Me.cmdDownloadData.TabIndex = 2
        Me.cmdDownloadData.Text = "Now!"
        '
        'lblTasks
        '
        Me.lblTasks.Location = New System.Drawing.Point(84, 24)
        Me.lblTasks.Name = "lblTasks"
        Me.lblTasks.Size = New System.Drawing.Size(52, 16)
        Me.lblTasks.TabIndex = 1
        Me.lblTasks.Text = "Tasks"
        '
        'lblPerform
        '
        Me.lblPerform.Location = New System.Drawing.Point(12, 24)
        Me.lblPerform.Name = "lblPerform"
        Me.lblPerform.Size = New System.Drawing.Size(52, 16)
        Me.lblPerform.TabIndex = 0
        Me.lblPerform.Text = "Perform"
        '
        'ctlEODActions
        '
        Me.Controls.Add(Me.fraTodo)
        Me.Name = "ctlEODActions"
        Me.Size = New System.Drawing.Size(396, 320)
        Me.fraTodo.ResumeLayout(False)
        Me.ResumeLayout(False)
    End Sub

    Friend WithEvents fraTodo As System.Windows.Forms.GroupBox
    Friend WithEvents lblPerform As System.Windows.Forms.Label
    Friend WithEvents lblTasks As System.Windows.Forms.Label
    Friend WithEvents cmdDownloadData As System.Windows.Forms.Button
    Friend WithEvents cmdTrain As System.Windows.Forms.Button
    Friend WithEvents cmdAnalyze As System.Windows.Forms.Button
    Friend WithEvents lblLast As System.Windows.Forms.Label
    Friend WithEvents chkDownloadData As System.Windows.Forms.CheckBox
    Friend WithEvents chkTrain As System.Windows.Forms.CheckBox
    Friend WithEvents optAsNeeded As System.Windows.Forms.RadioButton
    Friend WithEvents optForceForAll As System.Windows.Forms.RadioButton
    Friend WithEvents cmdUpdateCOT As System.Windows.Forms.Button
    Friend WithEvents cmdConfirmOrders As System.Windows.Forms.Button
    Friend WithEvents cmdUpdatePortfolio As System.Windows.Forms.Button
    Friend WithEvents chkUpdatePortfolio As System.Windows.Forms.CheckBox
    Friend WithEvents lblConfirmOrders As System.Windows.Forms.Label
    Friend WithEvents cmdRunTasks As System.Windows.Forms.Button
    Friend WithEvents chkAnalyze As System.Windows.Forms.CheckBox
    Friend WithEvents lblDownloadDataDate As System.Windows.Forms.Label
    Friend WithEvents lblTrainDate As System.Windows.Forms.Label
    Friend WithEvents lblAnalyzeDate As System.Windows.Forms.Label
    Friend WithEvents lblConfirmOrdersDate As System.Windows.Forms.Label
    Friend WithEvents lblUpdatePortfolioDate As System.Windows.Forms.Label
    Friend WithEvents lblUpdateCOT As System.Windows.Forms.Label
    Friend WithEvents lblUpdateCOTDate As System.Windows.Forms.Label
End Class
