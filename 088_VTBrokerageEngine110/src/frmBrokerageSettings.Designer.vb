<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBrokerageSettings
    Inherits ZenveLor.frmBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBrokerageSettings))
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.fraBrokerAccounts = New System.Windows.Forms.GroupBox()
        Me.cmdRemoveBroker = New System.Windows.Forms.Button()
        Me.cmdTestBroker = New System.Windows.Forms.Button()
        Me.cmdEditBroker = New System.Windows.Forms.Button()
        Me.tdbBrokers = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
        Me.cmdAddBroker = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.fraOptions = New System.Windows.Forms.GroupBox()
        Me.chkIgnorePaperWarnings = New System.Windows.Forms.CheckBox()
        Me.chkAutoConnect = New System.Windows.Forms.CheckBox()
        Me.chkAutoTrade = New System.Windows.Forms.CheckBox()
        Me.fraBrokerAccounts.SuspendLayout()
        CType(Me.tdbBrokers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraBrokerAccounts
        '
        Me.fraBrokerAccounts.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.fraBrokerAccounts.Controls.Add(Me.cmdRemoveBroker)
        Me.fraBrokerAccounts.Controls.Add(Me.cmdTestBroker)
        Me.fraBrokerAccounts.Controls.Add(Me.cmdEditBroker)
        Me.fraBrokerAccounts.Controls.Add(Me.tdbBrokers)
        Me.fraBrokerAccounts.Controls.Add(Me.cmdAddBroker)
        Me.fraBrokerAccounts.Location = New System.Drawing.Point(4, 4)
        Me.fraBrokerAccounts.Name = "fraBrokerAccounts"
        Me.fraBrokerAccounts.Size = New System.Drawing.Size(534, 132)
        Me.fraBrokerAccounts.TabIndex = 0
        Me.fraBrokerAccounts.TabStop = False
        Me.fraBrokerAccounts.Text = "Broker Accounts Configured"
        '
        'cmdRemoveBroker
        '
        Me.cmdRemoveBroker.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdRemoveBroker.Location = New System.Drawing.Point(464, 73)
        Me.cmdRemoveBroker.Name = "cmdRemoveBroker"
        Me.cmdRemoveBroker.Size = New System.Drawing.Size(64, 24)
        Me.cmdRemoveBroker.TabIndex = 2
        Me.cmdRemoveBroker.Text = "&Remove"
        '
        'cmdTestBroker
        '
        Me.cmdTestBroker.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdTestBroker.Location = New System.Drawing.Point(464, 102)
        Me.cmdTestBroker.Name = "cmdTestBroker"
        Me.cmdTestBroker.Size = New System.Drawing.Size(64, 24)
        Me.cmdTestBroker.TabIndex = 3
        Me.cmdTestBroker.Text = "&Test"
        '
        'cmdEditBroker
        '
        Me.cmdEditBroker.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdEditBroker.Location = New System.Drawing.Point(464, 44)
        Me.cmdEditBroker.Name = "cmdEditBroker"
        Me.cmdEditBroker.Size = New System.Drawing.Size(64, 24)
        Me.cmdEditBroker.TabIndex = 1
        Me.cmdEditBroker.Text = "&Edit"
        '
        'tdbBrokers
        '
        Me.tdbBrokers.AllowFilter = False
        Me.tdbBrokers.AllowRowSelect = False
        Me.tdbBrokers.AllowSort = False
        Me.tdbBrokers.AllowUpdateOnBlur = False
        Me.tdbBrokers.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tdbBrokers.ExtendRightColumn = True
        Me.tdbBrokers.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbBrokers.Images.Add(CType(resources.GetObject("tdbBrokers.Images"), System.Drawing.Image))
        Me.tdbBrokers.Location = New System.Drawing.Point(4, 16)
        Me.tdbBrokers.Name = "tdbBrokers"
        Me.tdbBrokers.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbBrokers.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbBrokers.PreviewInfo.ZoomFactor = 75.0R
        Me.tdbBrokers.PrintInfo.PageSettings = CType(resources.GetObject("tdbBrokers.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbBrokers.RecordSelectors = False
        Me.tdbBrokers.Size = New System.Drawing.Size(456, 111)
        Me.tdbBrokers.TabIndex = 5
        Me.tdbBrokers.Text = "Pending Alerts"
        Me.tdbBrokers.PropBag = resources.GetString("tdbBrokers.PropBag")
        '
        'cmdAddBroker
        '
        Me.cmdAddBroker.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAddBroker.Location = New System.Drawing.Point(464, 15)
        Me.cmdAddBroker.Name = "cmdAddBroker"
        Me.cmdAddBroker.Size = New System.Drawing.Size(64, 24)
        Me.cmdAddBroker.TabIndex = 0
        Me.cmdAddBroker.Text = "&Add"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(404, 216)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Text = "&Cancel"
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSave.Location = New System.Drawing.Point(474, 216)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(64, 24)
        Me.cmdSave.TabIndex = 8
        Me.cmdSave.Text = "&Save"
        '
        'fraOptions
        '
        Me.fraOptions.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraOptions.Controls.Add(Me.chkIgnorePaperWarnings)
        Me.fraOptions.Controls.Add(Me.chkAutoConnect)
        Me.fraOptions.Controls.Add(Me.chkAutoTrade)
        Me.fraOptions.Location = New System.Drawing.Point(4, 142)
        Me.fraOptions.Name = "fraOptions"
        Me.fraOptions.Size = New System.Drawing.Size(534, 71)
        Me.fraOptions.TabIndex = 9
        Me.fraOptions.TabStop = False
        Me.fraOptions.Text = "General Options"
        '
        'chkIgnorePaperWarnings
        '
        Me.chkIgnorePaperWarnings.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkIgnorePaperWarnings.Location = New System.Drawing.Point(8, 31)
        Me.chkIgnorePaperWarnings.Name = "chkIgnorePaperWarnings"
        Me.chkIgnorePaperWarnings.Size = New System.Drawing.Size(521, 20)
        Me.chkIgnorePaperWarnings.TabIndex = 3
        Me.chkIgnorePaperWarnings.Text = "Ignore order and account warnings when using 'Paper' broker."
        '
        'chkAutoConnect
        '
        Me.chkAutoConnect.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkAutoConnect.Location = New System.Drawing.Point(8, 14)
        Me.chkAutoConnect.Name = "chkAutoConnect"
        Me.chkAutoConnect.Size = New System.Drawing.Size(521, 20)
        Me.chkAutoConnect.TabIndex = 2
        Me.chkAutoConnect.Text = "Do not ask to connect to broker on startup."
        '
        'chkAutoTrade
        '
        Me.chkAutoTrade.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.chkAutoTrade.Location = New System.Drawing.Point(8, 49)
        Me.chkAutoTrade.Name = "chkAutoTrade"
        Me.chkAutoTrade.Size = New System.Drawing.Size(522, 20)
        Me.chkAutoTrade.TabIndex = 1
        Me.chkAutoTrade.Text = "When using the entry buttons on the 'Alerts and Orders' toolbar enter the trade wi" & _
            "thout confirmation."
        '
        'frmBrokerageSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(550, 249)
        Me.Controls.Add(Me.fraOptions)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.fraBrokerAccounts)
        Me.MinimumSize = New System.Drawing.Size(558, 281)
        Me.Name = "frmBrokerageSettings"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Broker Settings"
        Me.fraBrokerAccounts.ResumeLayout(False)
        CType(Me.tdbBrokers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraOptions.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents fraBrokerAccounts As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdSave As System.Windows.Forms.Button
    Friend WithEvents tdbBrokers As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents cmdRemoveBroker As System.Windows.Forms.Button
    Friend WithEvents cmdTestBroker As System.Windows.Forms.Button
    Friend WithEvents cmdAddBroker As System.Windows.Forms.Button
    Friend WithEvents cmdEditBroker As System.Windows.Forms.Button
    Friend WithEvents fraOptions As System.Windows.Forms.GroupBox
    Friend WithEvents chkAutoTrade As System.Windows.Forms.CheckBox
    Friend WithEvents chkAutoConnect As System.Windows.Forms.CheckBox
    Friend WithEvents chkIgnorePaperWarnings As System.Windows.Forms.CheckBox
End Class
