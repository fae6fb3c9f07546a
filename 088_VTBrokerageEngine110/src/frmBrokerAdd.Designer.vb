<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBrokerAdd
    Inherits ZenveLor.frmBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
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
        Me.components = New System.ComponentModel.Container
        Me.fraBrokerInfo = New System.Windows.Forms.GroupBox
        Me.lblOAuthTokenSecret = New System.Windows.Forms.Label
        Me.txtOAuthTokenSecret = New System.Windows.Forms.TextBox
        Me.lblOAuthToken = New System.Windows.Forms.Label
        Me.txtOAuthToken = New System.Windows.Forms.TextBox
        Me.lblConsumerSecret = New System.Windows.Forms.Label
        Me.txtConsumerSecret = New System.Windows.Forms.TextBox
        Me.lblConsumerKey = New System.Windows.Forms.Label
        Me.txtConsumerKey = New System.Windows.Forms.TextBox
        Me.lblSpecialNote = New System.Windows.Forms.Label
        Me.lblTimesEquity = New System.Windows.Forms.Label
        Me.txtMaxLeverage = New System.Windows.Forms.TextBox
        Me.lblMaxLeverage = New System.Windows.Forms.Label
        Me.txtClientID = New System.Windows.Forms.TextBox
        Me.lblClientID = New System.Windows.Forms.Label
        Me.lblPort = New System.Windows.Forms.Label
        Me.txtPort = New System.Windows.Forms.TextBox
        Me.lblHost = New System.Windows.Forms.Label
        Me.txtHost = New System.Windows.Forms.TextBox
        Me.txtTimeout = New System.Windows.Forms.TextBox
        Me.lblTimeout = New System.Windows.Forms.Label
        Me.txtName = New System.Windows.Forms.TextBox
        Me.lblName = New System.Windows.Forms.Label
        Me.lblPassword = New System.Windows.Forms.Label
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.txtUserID = New System.Windows.Forms.TextBox
        Me.lblUserID = New System.Windows.Forms.Label
        Me.lstBrokers = New System.Windows.Forms.ComboBox
        Me.lblBroker = New System.Windows.Forms.Label
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdAdd = New System.Windows.Forms.Button
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        Me.fraForexTranslation = New System.Windows.Forms.GroupBox
        Me.lstForexContributors = New System.Windows.Forms.ComboBox
        Me.lblForexContributor = New System.Windows.Forms.Label
        Me.lstForexSpotCodes = New System.Windows.Forms.ComboBox
        Me.lblForexSpot = New System.Windows.Forms.Label
        Me.chkPreviewOrders = New System.Windows.Forms.CheckBox
        Me.fraExchangeCurrency = New System.Windows.Forms.GroupBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtDefaultcurrency = New System.Windows.Forms.TextBox
        Me.txtPrimaryExchange = New System.Windows.Forms.TextBox
        Me.fraBrokerInfo.SuspendLayout()
        Me.fraForexTranslation.SuspendLayout()
        Me.fraExchangeCurrency.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraBrokerInfo
        '
        Me.fraBrokerInfo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraBrokerInfo.Controls.Add(Me.lblOAuthTokenSecret)
        Me.fraBrokerInfo.Controls.Add(Me.txtOAuthTokenSecret)
        Me.fraBrokerInfo.Controls.Add(Me.lblOAuthToken)
        Me.fraBrokerInfo.Controls.Add(Me.txtOAuthToken)
        Me.fraBrokerInfo.Controls.Add(Me.lblConsumerSecret)
        Me.fraBrokerInfo.Controls.Add(Me.txtConsumerSecret)
        Me.fraBrokerInfo.Controls.Add(Me.lblConsumerKey)
        Me.fraBrokerInfo.Controls.Add(Me.txtConsumerKey)
        Me.fraBrokerInfo.Controls.Add(Me.lblSpecialNote)
        Me.fraBrokerInfo.Controls.Add(Me.lblTimesEquity)
        Me.fraBrokerInfo.Controls.Add(Me.txtMaxLeverage)
        Me.fraBrokerInfo.Controls.Add(Me.lblMaxLeverage)
        Me.fraBrokerInfo.Controls.Add(Me.txtClientID)
        Me.fraBrokerInfo.Controls.Add(Me.lblClientID)
        Me.fraBrokerInfo.Controls.Add(Me.lblPort)
        Me.fraBrokerInfo.Controls.Add(Me.txtPort)
        Me.fraBrokerInfo.Controls.Add(Me.lblHost)
        Me.fraBrokerInfo.Controls.Add(Me.txtHost)
        Me.fraBrokerInfo.Controls.Add(Me.txtTimeout)
        Me.fraBrokerInfo.Controls.Add(Me.lblTimeout)
        Me.fraBrokerInfo.Controls.Add(Me.txtName)
        Me.fraBrokerInfo.Controls.Add(Me.lblName)
        Me.fraBrokerInfo.Controls.Add(Me.lblPassword)
        Me.fraBrokerInfo.Controls.Add(Me.txtPassword)
        Me.fraBrokerInfo.Controls.Add(Me.txtUserID)
        Me.fraBrokerInfo.Controls.Add(Me.lblUserID)
        Me.fraBrokerInfo.Controls.Add(Me.lstBrokers)
        Me.fraBrokerInfo.Controls.Add(Me.lblBroker)
        Me.fraBrokerInfo.Location = New System.Drawing.Point(4, 4)
        Me.fraBrokerInfo.Name = "fraBrokerInfo"
        Me.fraBrokerInfo.Size = New System.Drawing.Size(353, 284)
        Me.fraBrokerInfo.TabIndex = 0
        Me.fraBrokerInfo.TabStop = False
        Me.fraBrokerInfo.Text = "Broker Information"
        '
        'lblOAuthTokenSecret
        '
        Me.lblOAuthTokenSecret.AutoSize = True
        Me.lblOAuthTokenSecret.Location = New System.Drawing.Point(183, 196)
        Me.lblOAuthTokenSecret.Name = "lblOAuthTokenSecret"
        Me.lblOAuthTokenSecret.Size = New System.Drawing.Size(108, 13)
        Me.lblOAuthTokenSecret.TabIndex = 51
        Me.lblOAuthTokenSecret.Text = "OAuth Token Secret:"
        '
        'txtOAuthTokenSecret
        '
        Me.txtOAuthTokenSecret.Location = New System.Drawing.Point(278, 192)
        Me.txtOAuthTokenSecret.MaxLength = 255
        Me.txtOAuthTokenSecret.Name = "txtOAuthTokenSecret"
        Me.txtOAuthTokenSecret.PasswordChar = "*"c
        Me.txtOAuthTokenSecret.Size = New System.Drawing.Size(228, 20)
        Me.txtOAuthTokenSecret.TabIndex = 50
        '
        'lblOAuthToken
        '
        Me.lblOAuthToken.Location = New System.Drawing.Point(183, 179)
        Me.lblOAuthToken.Name = "lblOAuthToken"
        Me.lblOAuthToken.Size = New System.Drawing.Size(85, 16)
        Me.lblOAuthToken.TabIndex = 49
        Me.lblOAuthToken.Text = "OAuth Token:"
        '
        'txtOAuthToken
        '
        Me.txtOAuthToken.Location = New System.Drawing.Point(278, 179)
        Me.txtOAuthToken.MaxLength = 255
        Me.txtOAuthToken.Name = "txtOAuthToken"
        Me.txtOAuthToken.PasswordChar = "*"c
        Me.txtOAuthToken.Size = New System.Drawing.Size(228, 20)
        Me.txtOAuthToken.TabIndex = 48
        '
        'lblConsumerSecret
        '
        Me.lblConsumerSecret.AutoSize = True
        Me.lblConsumerSecret.Location = New System.Drawing.Point(183, 163)
        Me.lblConsumerSecret.Name = "lblConsumerSecret"
        Me.lblConsumerSecret.Size = New System.Drawing.Size(91, 13)
        Me.lblConsumerSecret.TabIndex = 47
        Me.lblConsumerSecret.Text = "Consumer Secret:"
        '
        'txtConsumerSecret
        '
        Me.txtConsumerSecret.Location = New System.Drawing.Point(278, 163)
        Me.txtConsumerSecret.MaxLength = 255
        Me.txtConsumerSecret.Name = "txtConsumerSecret"
        Me.txtConsumerSecret.PasswordChar = "*"c
        Me.txtConsumerSecret.Size = New System.Drawing.Size(228, 20)
        Me.txtConsumerSecret.TabIndex = 46
        '
        'lblConsumerKey
        '
        Me.lblConsumerKey.Location = New System.Drawing.Point(183, 147)
        Me.lblConsumerKey.Name = "lblConsumerKey"
        Me.lblConsumerKey.Size = New System.Drawing.Size(85, 16)
        Me.lblConsumerKey.TabIndex = 45
        Me.lblConsumerKey.Text = "Consumer Key:"
        '
        'txtConsumerKey
        '
        Me.txtConsumerKey.Location = New System.Drawing.Point(278, 144)
        Me.txtConsumerKey.MaxLength = 255
        Me.txtConsumerKey.Name = "txtConsumerKey"
        Me.txtConsumerKey.PasswordChar = "*"c
        Me.txtConsumerKey.Size = New System.Drawing.Size(228, 20)
        Me.txtConsumerKey.TabIndex = 44
        '
        'lblSpecialNote
        '
        Me.lblSpecialNote.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSpecialNote.Location = New System.Drawing.Point(8, 236)
        Me.lblSpecialNote.Name = "lblSpecialNote"
        Me.lblSpecialNote.Size = New System.Drawing.Size(340, 44)
        Me.lblSpecialNote.TabIndex = 43
        Me.lblSpecialNote.Text = "Note: The Max Leverage setting only takes into account the allocation of open positions at the time a Trade Plan is created (automated or manual)."
        '
        'lblTimesEquity
        '
        Me.lblTimesEquity.AutoSize = True
        Me.lblTimesEquity.Location = New System.Drawing.Point(191, 215)
        Me.lblTimesEquity.Name = "lblTimesEquity"
        Me.lblTimesEquity.Size = New System.Drawing.Size(84, 13)
        Me.lblTimesEquity.TabIndex = 42
        Me.lblTimesEquity.Text = "Percent x Equity"
        '
        'txtMaxLeverage
        '
        Me.txtMaxLeverage.Location = New System.Drawing.Point(119, 211)
        Me.txtMaxLeverage.MaxLength = 10
        Me.txtMaxLeverage.Name = "txtMaxLeverage"
        Me.txtMaxLeverage.Size = New System.Drawing.Size(68, 20)
        Me.txtMaxLeverage.TabIndex = 8
        Me.txtMaxLeverage.Text = "200"
        '
        'lblMaxLeverage
        '
        Me.lblMaxLeverage.Location = New System.Drawing.Point(8, 216)
        Me.lblMaxLeverage.Name = "lblMaxLeverage"
        Me.lblMaxLeverage.Size = New System.Drawing.Size(84, 16)
        Me.lblMaxLeverage.TabIndex = 40
        Me.lblMaxLeverage.Text = "Max Leverage:"
        '
        'txtClientID
        '
        Me.txtClientID.Location = New System.Drawing.Point(119, 163)
        Me.txtClientID.MaxLength = 5
        Me.txtClientID.Name = "txtClientID"
        Me.txtClientID.Size = New System.Drawing.Size(68, 20)
        Me.txtClientID.TabIndex = 6
        Me.txtClientID.Text = "2000"
        '
        'lblClientID
        '
        Me.lblClientID.Location = New System.Drawing.Point(8, 168)
        Me.lblClientID.Name = "lblClientID"
        Me.lblClientID.Size = New System.Drawing.Size(84, 16)
        Me.lblClientID.TabIndex = 39
        Me.lblClientID.Text = "Client ID:"
        '
        'lblPort
        '
        Me.lblPort.Location = New System.Drawing.Point(8, 144)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(84, 16)
        Me.lblPort.TabIndex = 38
        Me.lblPort.Text = "Port:"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(119, 139)
        Me.txtPort.MaxLength = 5
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(68, 20)
        Me.txtPort.TabIndex = 5
        Me.txtPort.Text = "7496"
        '
        'lblHost
        '
        Me.lblHost.Location = New System.Drawing.Point(7, 120)
        Me.lblHost.Name = "lblHost"
        Me.lblHost.Size = New System.Drawing.Size(85, 16)
        Me.lblHost.TabIndex = 36
        Me.lblHost.Text = "Host:"
        '
        'txtHost
        '
        Me.txtHost.Location = New System.Drawing.Point(119, 115)
        Me.txtHost.MaxLength = 255
        Me.txtHost.Name = "txtHost"
        Me.txtHost.Size = New System.Drawing.Size(228, 20)
        Me.txtHost.TabIndex = 4
        Me.txtHost.Text = "127.0.0.1"
        '
        'txtTimeout
        '
        Me.txtTimeout.Location = New System.Drawing.Point(119, 187)
        Me.txtTimeout.MaxLength = 3
        Me.txtTimeout.Name = "txtTimeout"
        Me.txtTimeout.Size = New System.Drawing.Size(68, 20)
        Me.txtTimeout.TabIndex = 7
        Me.txtTimeout.Text = "60"
        '
        'lblTimeout
        '
        Me.lblTimeout.Location = New System.Drawing.Point(8, 192)
        Me.lblTimeout.Name = "lblTimeout"
        Me.lblTimeout.Size = New System.Drawing.Size(84, 16)
        Me.lblTimeout.TabIndex = 33
        Me.lblTimeout.Text = "Timeout:"
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(119, 43)
        Me.txtName.MaxLength = 100
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(228, 20)
        Me.txtName.TabIndex = 1
        '
        'lblName
        '
        Me.lblName.Location = New System.Drawing.Point(7, 48)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(85, 16)
        Me.lblName.TabIndex = 32
        Me.lblName.Text = "Name:"
        '
        'lblPassword
        '
        Me.lblPassword.Location = New System.Drawing.Point(7, 96)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(85, 16)
        Me.lblPassword.TabIndex = 31
        Me.lblPassword.Text = "Password:"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(119, 91)
        Me.txtPassword.MaxLength = 255
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = "*"c
        Me.txtPassword.Size = New System.Drawing.Size(228, 20)
        Me.txtPassword.TabIndex = 3
        '
        'txtUserID
        '
        Me.txtUserID.Location = New System.Drawing.Point(119, 67)
        Me.txtUserID.MaxLength = 255
        Me.txtUserID.Name = "txtUserID"
        Me.txtUserID.Size = New System.Drawing.Size(228, 20)
        Me.txtUserID.TabIndex = 2
        '
        'lblUserID
        '
        Me.lblUserID.Location = New System.Drawing.Point(7, 72)
        Me.lblUserID.Name = "lblUserID"
        Me.lblUserID.Size = New System.Drawing.Size(85, 16)
        Me.lblUserID.TabIndex = 30
        Me.lblUserID.Text = "User ID:"
        '
        'lstBrokers
        '
        Me.lstBrokers.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.lstBrokers.Location = New System.Drawing.Point(119, 19)
        Me.lstBrokers.Name = "lstBrokers"
        Me.lstBrokers.Size = New System.Drawing.Size(228, 21)
        Me.lstBrokers.TabIndex = 0
        '
        'lblBroker
        '
        Me.lblBroker.Location = New System.Drawing.Point(7, 24)
        Me.lblBroker.Name = "lblBroker"
        Me.lblBroker.Size = New System.Drawing.Size(85, 16)
        Me.lblBroker.TabIndex = 29
        Me.lblBroker.Text = "Broker:"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(222, 448)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 11
        Me.cmdCancel.Text = "&Cancel"
        '
        'cmdAdd
        '
        Me.cmdAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAdd.Location = New System.Drawing.Point(292, 448)
        Me.cmdAdd.Name = "cmdAdd"
        Me.cmdAdd.Size = New System.Drawing.Size(64, 24)
        Me.cmdAdd.TabIndex = 12
        Me.cmdAdd.Text = "&Add"
        '
        'fraForexTranslation
        '
        Me.fraForexTranslation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraForexTranslation.Controls.Add(Me.lstForexContributors)
        Me.fraForexTranslation.Controls.Add(Me.lblForexContributor)
        Me.fraForexTranslation.Controls.Add(Me.lstForexSpotCodes)
        Me.fraForexTranslation.Controls.Add(Me.lblForexSpot)
        Me.fraForexTranslation.Location = New System.Drawing.Point(4, 367)
        Me.fraForexTranslation.Name = "fraForexTranslation"
        Me.fraForexTranslation.Size = New System.Drawing.Size(353, 75)
        Me.fraForexTranslation.TabIndex = 10
        Me.fraForexTranslation.TabStop = False
        Me.fraForexTranslation.Text = "Forex Symbol Translation Settings"
        '
        'lstForexContributors
        '
        Me.lstForexContributors.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.lstForexContributors.Location = New System.Drawing.Point(167, 45)
        Me.lstForexContributors.Name = "lstForexContributors"
        Me.lstForexContributors.Size = New System.Drawing.Size(180, 21)
        Me.lstForexContributors.TabIndex = 10
        '
        'lblForexContributor
        '
        Me.lblForexContributor.Location = New System.Drawing.Point(8, 50)
        Me.lblForexContributor.Name = "lblForexContributor"
        Me.lblForexContributor.Size = New System.Drawing.Size(132, 16)
        Me.lblForexContributor.TabIndex = 43
        Me.lblForexContributor.Text = "Contributor:"
        '
        'lstForexSpotCodes
        '
        Me.lstForexSpotCodes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.lstForexSpotCodes.Location = New System.Drawing.Point(167, 19)
        Me.lstForexSpotCodes.Name = "lstForexSpotCodes"
        Me.lstForexSpotCodes.Size = New System.Drawing.Size(180, 21)
        Me.lstForexSpotCodes.TabIndex = 9
        '
        'lblForexSpot
        '
        Me.lblForexSpot.Location = New System.Drawing.Point(8, 24)
        Me.lblForexSpot.Name = "lblForexSpot"
        Me.lblForexSpot.Size = New System.Drawing.Size(132, 16)
        Me.lblForexSpot.TabIndex = 41
        Me.lblForexSpot.Text = "Spot/Forward Rate Code:"
        '
        'chkPreviewOrders
        '
        Me.chkPreviewOrders.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkPreviewOrders.AutoSize = True
        Me.chkPreviewOrders.Checked = True
        Me.chkPreviewOrders.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPreviewOrders.Location = New System.Drawing.Point(6, 451)
        Me.chkPreviewOrders.Name = "chkPreviewOrders"
        Me.chkPreviewOrders.Size = New System.Drawing.Size(98, 17)
        Me.chkPreviewOrders.TabIndex = 52
        Me.chkPreviewOrders.Text = "Preview Orders"
        Me.chkPreviewOrders.UseVisualStyleBackColor = True
        '
        'fraExchangeCurrency
        '
        Me.fraExchangeCurrency.Controls.Add(Me.Label2)
        Me.fraExchangeCurrency.Controls.Add(Me.Label1)
        Me.fraExchangeCurrency.Controls.Add(Me.txtDefaultcurrency)
        Me.fraExchangeCurrency.Controls.Add(Me.txtPrimaryExchange)
        Me.fraExchangeCurrency.Location = New System.Drawing.Point(4, 293)
        Me.fraExchangeCurrency.Name = "fraExchangeCurrency"
        Me.fraExchangeCurrency.Size = New System.Drawing.Size(353, 68)
        Me.fraExchangeCurrency.TabIndex = 53
        Me.fraExchangeCurrency.TabStop = False
        Me.fraExchangeCurrency.Text = "Exchange and Currency Settings"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(10, 42)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(202, 18)
        Me.Label2.TabIndex = 33
        Me.Label2.Text = "Default Currency (Stocks and Futures):"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(10, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(202, 21)
        Me.Label1.TabIndex = 33
        Me.Label1.Text = "Primary Exchange (Stocks):"
        '
        'txtDefaultcurrency
        '
        Me.txtDefaultcurrency.Location = New System.Drawing.Point(218, 42)
        Me.txtDefaultcurrency.MaxLength = 255
        Me.txtDefaultcurrency.Name = "txtDefaultcurrency"
        Me.txtDefaultcurrency.Size = New System.Drawing.Size(126, 20)
        Me.txtDefaultcurrency.TabIndex = 32
        '
        'txtPrimaryExchange
        '
        Me.txtPrimaryExchange.Location = New System.Drawing.Point(218, 18)
        Me.txtPrimaryExchange.MaxLength = 255
        Me.txtPrimaryExchange.Name = "txtPrimaryExchange"
        Me.txtPrimaryExchange.Size = New System.Drawing.Size(126, 20)
        Me.txtPrimaryExchange.TabIndex = 32
        '
        'frmBrokerAdd
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(360, 476)
        Me.Controls.Add(Me.fraExchangeCurrency)
        Me.Controls.Add(Me.chkPreviewOrders)
        Me.Controls.Add(Me.fraForexTranslation)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdAdd)
        Me.Controls.Add(Me.fraBrokerInfo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmBrokerAdd"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Add Broker Account"
        Me.fraBrokerInfo.ResumeLayout(False)
        Me.fraBrokerInfo.PerformLayout()
        Me.fraForexTranslation.ResumeLayout(False)
        Me.fraExchangeCurrency.ResumeLayout(False)
        Me.fraExchangeCurrency.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents fraBrokerInfo As System.Windows.Forms.GroupBox
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdAdd As System.Windows.Forms.Button
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtUserID As System.Windows.Forms.TextBox
    Friend WithEvents lblUserID As System.Windows.Forms.Label
    Friend WithEvents lstBrokers As System.Windows.Forms.ComboBox
    Friend WithEvents lblBroker As System.Windows.Forms.Label
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip
    Friend WithEvents lblTimeout As System.Windows.Forms.Label
    Friend WithEvents txtTimeout As System.Windows.Forms.TextBox
    Friend WithEvents txtHost As System.Windows.Forms.TextBox
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents lblClientID As System.Windows.Forms.Label
    Friend WithEvents txtClientID As System.Windows.Forms.TextBox
    Friend WithEvents lblHost As System.Windows.Forms.Label
    Friend WithEvents txtMaxLeverage As System.Windows.Forms.TextBox
    Friend WithEvents lblMaxLeverage As System.Windows.Forms.Label
    Friend WithEvents lblTimesEquity As System.Windows.Forms.Label
    Friend WithEvents lblSpecialNote As System.Windows.Forms.Label
    Friend WithEvents fraForexTranslation As System.Windows.Forms.GroupBox
    Friend WithEvents lblForexSpot As System.Windows.Forms.Label
    Friend WithEvents lstForexContributors As System.Windows.Forms.ComboBox
    Friend WithEvents lblForexContributor As System.Windows.Forms.Label
    Friend WithEvents lstForexSpotCodes As System.Windows.Forms.ComboBox
    Friend WithEvents lblOAuthTokenSecret As System.Windows.Forms.Label
    Friend WithEvents txtOAuthTokenSecret As System.Windows.Forms.TextBox
    Friend WithEvents lblOAuthToken As System.Windows.Forms.Label
    Friend WithEvents txtOAuthToken As System.Windows.Forms.TextBox
    Friend WithEvents lblConsumerSecret As System.Windows.Forms.Label
    Friend WithEvents txtConsumerSecret As System.Windows.Forms.TextBox
    Friend WithEvents lblConsumerKey As System.Windows.Forms.Label
    Friend WithEvents txtConsumerKey As System.Windows.Forms.TextBox
    Friend WithEvents chkPreviewOrders As System.Windows.Forms.CheckBox
    Friend WithEvents fraExchangeCurrency As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtDefaultcurrency As System.Windows.Forms.TextBox
    Friend WithEvents txtPrimaryExchange As System.Windows.Forms.TextBox
End Class
