Partial Class frmBrokerUpdate
    Inherits ZenveLor.frmBase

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
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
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
        Me.txtClientID = New System.Windows.Forms.TextBox
        Me.txtMaxLeverage = New System.Windows.Forms.TextBox
        Me.lblMaxLeverage = New System.Windows.Forms.Label
        Me.lblClientID = New System.Windows.Forms.Label
        Me.lblPort = New System.Windows.Forms.Label
        Me.txtPort = New System.Windows.Forms.TextBox
        Me.lblHost = New System.Windows.Forms.Label
        Me.txtHost = New System.Windows.Forms.TextBox
        Me.txtTimeout = New System.Windows.Forms.TextBox
        Me.lblTimeout = New System.Windows.Forms.Label
        Me.lblPassword = New System.Windows.Forms.Label
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.txtUserID = New System.Windows.Forms.TextBox
        Me.lblUserID = New System.Windows.Forms.Label
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdUpdate = New System.Windows.Forms.Button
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
        Me.fraBrokerInfo.Controls.Add(Me.txtClientID)
        Me.fraBrokerInfo.Controls.Add(Me.txtMaxLeverage)
        Me.fraBrokerInfo.Controls.Add(Me.lblMaxLeverage)
        Me.fraBrokerInfo.Controls.Add(Me.lblClientID)
        Me.fraBrokerInfo.Controls.Add(Me.lblPort)
        Me.fraBrokerInfo.Controls.Add(Me.txtPort)
        Me.fraBrokerInfo.Controls.Add(Me.lblHost)
        Me.fraBrokerInfo.Controls.Add(Me.txtHost)
        Me.fraBrokerInfo.Controls.Add(Me.txtTimeout)
        Me.fraBrokerInfo.Controls.Add(Me.lblTimeout)
        Me.fraBrokerInfo.Controls.Add(Me.lblPassword)
        Me.fraBrokerInfo.Controls.Add(Me.txtPassword)
        Me.fraBrokerInfo.Controls.Add(Me.txtUserID)
        Me.fraBrokerInfo.Controls.Add(Me.lblUserID)
        Me.fraBrokerInfo.Location = New System.Drawing.Point(4, 4)
        Me.fraBrokerInfo.Name = "fraBrokerInfo"
        Me.fraBrokerInfo.Size = New System.Drawing.Size(353, 232)
        Me.fraBrokerInfo.TabIndex = 0
        Me.fraBrokerInfo.TabStop = False
        Me.fraBrokerInfo.Text = "Broker Information"
        '
        'lblOAuthTokenSecret
        '
        Me.lblOAuthTokenSecret.AutoSize = True
        Me.lblOAuthTokenSecret.Location = New System.Drawing.Point(190, 141)
        Me.lblOAuthTokenSecret.Name = "lblOAuthTokenSecret"
        Me.lblOAuthTokenSecret.Size = New System.Drawing.Size(108, 13)
        Me.lblOAuthTokenSecret.TabIndex = 59
        Me.lblOAuthTokenSecret.Text = "OAuth Token Secret:"
        '
        'txtOAuthTokenSecret
        '
        Me.txtOAuthTokenSecret.Location = New System.Drawing.Point(285, 137)
        Me.txtOAuthTokenSecret.MaxLength = 255
        Me.txtOAuthTokenSecret.Name = "txtOAuthTokenSecret"
        Me.txtOAuthTokenSecret.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtOAuthTokenSecret.Size = New System.Drawing.Size(228, 20)
        Me.txtOAuthTokenSecret.TabIndex = 58
        '
        'lblOAuthToken
        '
        Me.lblOAuthToken.Location = New System.Drawing.Point(190, 124)
        Me.lblOAuthToken.Name = "lblOAuthToken"
        Me.lblOAuthToken.Size = New System.Drawing.Size(85, 16)
        Me.lblOAuthToken.TabIndex = 57
        Me.lblOAuthToken.Text = "OAuth Token:"
        '
        'txtOAuthToken
        '
        Me.txtOAuthToken.Location = New System.Drawing.Point(285, 124)
        Me.txtOAuthToken.MaxLength = 255
        Me.txtOAuthToken.Name = "txtOAuthToken"
        Me.txtOAuthToken.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtOAuthToken.Size = New System.Drawing.Size(228, 20)
        Me.txtOAuthToken.TabIndex = 56
        '
        'lblConsumerSecret
        '
        Me.lblConsumerSecret.AutoSize = True
        Me.lblConsumerSecret.Location = New System.Drawing.Point(190, 108)
        Me.lblConsumerSecret.Name = "lblConsumerSecret"
        Me.lblConsumerSecret.Size = New System.Drawing.Size(91, 13)
        Me.lblConsumerSecret.TabIndex = 55
        Me.lblConsumerSecret.Text = "Consumer Secret:"
        '
        'txtConsumerSecret
        '
        Me.txtConsumerSecret.Location = New System.Drawing.Point(285, 108)
        Me.txtConsumerSecret.MaxLength = 255
        Me.txtConsumerSecret.Name = "txtConsumerSecret"
        Me.txtConsumerSecret.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtConsumerSecret.Size = New System.Drawing.Size(228, 20)
        Me.txtConsumerSecret.TabIndex = 54
        '
        'lblConsumerKey
        '
        Me.lblConsumerKey.Location = New System.Drawing.Point(190, 92)
        Me.lblConsumerKey.Name = "lblConsumerKey"
        Me.lblConsumerKey.Size = New System.Drawing.Size(85, 16)
        Me.lblConsumerKey.TabIndex = 53
        Me.lblConsumerKey.Text = "Consumer Key:"
        '
        'txtConsumerKey
        '
        Me.txtConsumerKey.Location = New System.Drawing.Point(285, 89)
        Me.txtConsumerKey.MaxLength = 255
        Me.txtConsumerKey.Name = "txtConsumerKey"
        Me.txtConsumerKey.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtConsumerKey.Size = New System.Drawing.Size(228, 20)
        Me.txtConsumerKey.TabIndex = 52
        '
        'lblSpecialNote
        '
        Me.lblSpecialNote.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSpecialNote.Location = New System.Drawing.Point(8, 183)
        Me.lblSpecialNote.Name = "lblSpecialNote"
        Me.lblSpecialNote.Size = New System.Drawing.Size(341, 45)
        Me.lblSpecialNote.TabIndex = 46
        Me.lblSpecialNote.Text = "Note: The Max Leverage setting only takes into account the allocation of open pos" & _
            "itions at the time a Trade Plan is created (automated or manual)."
        '
        'lblTimesEquity
        '
        Me.lblTimesEquity.AutoSize = True
        Me.lblTimesEquity.Location = New System.Drawing.Point(193, 164)
        Me.lblTimesEquity.Name = "lblTimesEquity"
        Me.lblTimesEquity.Size = New System.Drawing.Size(87, 13)
        Me.lblTimesEquity.TabIndex = 45
        Me.lblTimesEquity.Text = "Percent x Equity."
        '
        'txtClientID
        '
        Me.txtClientID.Location = New System.Drawing.Point(121, 112)
        Me.txtClientID.MaxLength = 5
        Me.txtClientID.Name = "txtClientID"
        Me.txtClientID.Size = New System.Drawing.Size(68, 20)
        Me.txtClientID.TabIndex = 4
        '
        'txtMaxLeverage
        '
        Me.txtMaxLeverage.Location = New System.Drawing.Point(121, 160)
        Me.txtMaxLeverage.MaxLength = 10
        Me.txtMaxLeverage.Name = "txtMaxLeverage"
        Me.txtMaxLeverage.Size = New System.Drawing.Size(68, 20)
        Me.txtMaxLeverage.TabIndex = 6
        '
        'lblMaxLeverage
        '
        Me.lblMaxLeverage.Location = New System.Drawing.Point(8, 164)
        Me.lblMaxLeverage.Name = "lblMaxLeverage"
        Me.lblMaxLeverage.Size = New System.Drawing.Size(84, 16)
        Me.lblMaxLeverage.TabIndex = 43
        Me.lblMaxLeverage.Text = "Max Leverage:"
        '
        'lblClientID
        '
        Me.lblClientID.Location = New System.Drawing.Point(8, 116)
        Me.lblClientID.Name = "lblClientID"
        Me.lblClientID.Size = New System.Drawing.Size(84, 16)
        Me.lblClientID.TabIndex = 45
        Me.lblClientID.Text = "Client ID:"
        '
        'lblPort
        '
        Me.lblPort.Location = New System.Drawing.Point(8, 92)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(84, 16)
        Me.lblPort.TabIndex = 44
        Me.lblPort.Text = "Port:"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(121, 88)
        Me.txtPort.MaxLength = 5
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(68, 20)
        Me.txtPort.TabIndex = 3
        '
        'lblHost
        '
        Me.lblHost.Location = New System.Drawing.Point(7, 68)
        Me.lblHost.Name = "lblHost"
        Me.lblHost.Size = New System.Drawing.Size(85, 16)
        Me.lblHost.TabIndex = 42
        Me.lblHost.Text = "Host:"
        '
        'txtHost
        '
        Me.txtHost.Location = New System.Drawing.Point(121, 64)
        Me.txtHost.MaxLength = 255
        Me.txtHost.Name = "txtHost"
        Me.txtHost.Size = New System.Drawing.Size(228, 20)
        Me.txtHost.TabIndex = 2
        '
        'txtTimeout
        '
        Me.txtTimeout.Location = New System.Drawing.Point(121, 136)
        Me.txtTimeout.MaxLength = 3
        Me.txtTimeout.Name = "txtTimeout"
        Me.txtTimeout.Size = New System.Drawing.Size(68, 20)
        Me.txtTimeout.TabIndex = 5
        '
        'lblTimeout
        '
        Me.lblTimeout.Location = New System.Drawing.Point(8, 140)
        Me.lblTimeout.Name = "lblTimeout"
        Me.lblTimeout.Size = New System.Drawing.Size(84, 16)
        Me.lblTimeout.TabIndex = 36
        Me.lblTimeout.Text = "Timeout:"
        '
        'lblPassword
        '
        Me.lblPassword.Location = New System.Drawing.Point(7, 44)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(85, 16)
        Me.lblPassword.TabIndex = 31
        Me.lblPassword.Text = "Password:"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(121, 40)
        Me.txtPassword.MaxLength = 255
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(228, 20)
        Me.txtPassword.TabIndex = 1
        '
        'txtUserID
        '
        Me.txtUserID.Location = New System.Drawing.Point(121, 16)
        Me.txtUserID.MaxLength = 255
        Me.txtUserID.Name = "txtUserID"
        Me.txtUserID.Size = New System.Drawing.Size(228, 20)
        Me.txtUserID.TabIndex = 0
        '
        'lblUserID
        '
        Me.lblUserID.Location = New System.Drawing.Point(7, 20)
        Me.lblUserID.Name = "lblUserID"
        Me.lblUserID.Size = New System.Drawing.Size(85, 16)
        Me.lblUserID.TabIndex = 30
        Me.lblUserID.Text = "User ID:"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(222, 420)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 6
        Me.cmdCancel.Text = "&Cancel"
        '
        'cmdUpdate
        '
        Me.cmdUpdate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdUpdate.Location = New System.Drawing.Point(292, 420)
        Me.cmdUpdate.Name = "cmdUpdate"
        Me.cmdUpdate.Size = New System.Drawing.Size(64, 24)
        Me.cmdUpdate.TabIndex = 7
        Me.cmdUpdate.Text = "&Update"
        '
        'fraForexTranslation
        '
        Me.fraForexTranslation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraForexTranslation.Controls.Add(Me.lstForexContributors)
        Me.fraForexTranslation.Controls.Add(Me.lblForexContributor)
        Me.fraForexTranslation.Controls.Add(Me.lstForexSpotCodes)
        Me.fraForexTranslation.Controls.Add(Me.lblForexSpot)
        Me.fraForexTranslation.Location = New System.Drawing.Point(4, 316)
        Me.fraForexTranslation.Name = "fraForexTranslation"
        Me.fraForexTranslation.Size = New System.Drawing.Size(353, 73)
        Me.fraForexTranslation.TabIndex = 11
        Me.fraForexTranslation.TabStop = False
        Me.fraForexTranslation.Text = "Forex Symbol Translation Settings"
        '
        'lstForexContributors
        '
        Me.lstForexContributors.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.lstForexContributors.Location = New System.Drawing.Point(169, 45)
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
        Me.lstForexSpotCodes.Location = New System.Drawing.Point(169, 19)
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
        Me.chkPreviewOrders.AutoSize = True
        Me.chkPreviewOrders.Checked = True
        Me.chkPreviewOrders.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPreviewOrders.Location = New System.Drawing.Point(15, 395)
        Me.chkPreviewOrders.Name = "chkPreviewOrders"
        Me.chkPreviewOrders.Size = New System.Drawing.Size(98, 17)
        Me.chkPreviewOrders.TabIndex = 53
        Me.chkPreviewOrders.Text = "Preview Orders"
        Me.chkPreviewOrders.UseVisualStyleBackColor = True
        '
        'fraExchangeCurrency
        '
        Me.fraExchangeCurrency.Controls.Add(Me.Label2)
        Me.fraExchangeCurrency.Controls.Add(Me.Label1)
        Me.fraExchangeCurrency.Controls.Add(Me.txtDefaultcurrency)
        Me.fraExchangeCurrency.Controls.Add(Me.txtPrimaryExchange)
        Me.fraExchangeCurrency.Location = New System.Drawing.Point(4, 242)
        Me.fraExchangeCurrency.Name = "fraExchangeCurrency"
        Me.fraExchangeCurrency.Size = New System.Drawing.Size(353, 68)
        Me.fraExchangeCurrency.TabIndex = 54
        Me.fraExchangeCurrency.TabStop = False
        Me.fraExchangeCurrency.Text = "Exchange and Currency Settings"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(11, 41)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(208, 18)
        Me.Label2.TabIndex = 36
        Me.Label2.Text = "Default Currency (Stocks and Futures):"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(11, 20)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(202, 21)
        Me.Label1.TabIndex = 37
        Me.Label1.Text = "Primary Exchange (Stocks):"
        '
        'txtDefaultcurrency
        '
        Me.txtDefaultcurrency.Location = New System.Drawing.Point(219, 41)
        Me.txtDefaultcurrency.MaxLength = 255
        Me.txtDefaultcurrency.Name = "txtDefaultcurrency"
        Me.txtDefaultcurrency.Size = New System.Drawing.Size(126, 20)
        Me.txtDefaultcurrency.TabIndex = 34
        '
        'txtPrimaryExchange
        '
        Me.txtPrimaryExchange.Location = New System.Drawing.Point(219, 17)
        Me.txtPrimaryExchange.MaxLength = 255
        Me.txtPrimaryExchange.Name = "txtPrimaryExchange"
        Me.txtPrimaryExchange.Size = New System.Drawing.Size(126, 20)
        Me.txtPrimaryExchange.TabIndex = 35
        '
        'frmBrokerUpdate
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(360, 448)
        Me.Controls.Add(Me.fraExchangeCurrency)
        Me.Controls.Add(Me.chkPreviewOrders)
        Me.Controls.Add(Me.fraForexTranslation)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdUpdate)
        Me.Controls.Add(Me.fraBrokerInfo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmBrokerUpdate"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Update Broker Account"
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
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtUserID As System.Windows.Forms.TextBox
    Friend WithEvents lblUserID As System.Windows.Forms.Label
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip
    Friend WithEvents cmdUpdate As System.Windows.Forms.Button
    Friend WithEvents lblTimeout As System.Windows.Forms.Label
    Friend WithEvents txtTimeout As System.Windows.Forms.TextBox
    Friend WithEvents txtClientID As System.Windows.Forms.TextBox
    Friend WithEvents lblClientID As System.Windows.Forms.Label
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents lblHost As System.Windows.Forms.Label
    Friend WithEvents txtHost As System.Windows.Forms.TextBox
    Friend WithEvents lblTimesEquity As System.Windows.Forms.Label
    Friend WithEvents txtMaxLeverage As System.Windows.Forms.TextBox
    Friend WithEvents lblMaxLeverage As System.Windows.Forms.Label
    Friend WithEvents lblSpecialNote As System.Windows.Forms.Label
    Friend WithEvents fraForexTranslation As System.Windows.Forms.GroupBox
    Friend WithEvents lstForexContributors As System.Windows.Forms.ComboBox
    Friend WithEvents lblForexContributor As System.Windows.Forms.Label
    Friend WithEvents lstForexSpotCodes As System.Windows.Forms.ComboBox
    Friend WithEvents lblForexSpot As System.Windows.Forms.Label
End Class
