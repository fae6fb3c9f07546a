<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCommodity
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		Try
			If Disposing Then
				If Not components Is Nothing Then
					components.Dispose()
				End If
			End If
		Finally
			MyBase.Dispose(Disposing)
		End Try
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.cmbExchange = New System.Windows.Forms.ComboBox
        Me.cmbCountry = New System.Windows.Forms.ComboBox
        Me.txtName = New System.Windows.Forms.TextBox
        Me.txtSymbol = New System.Windows.Forms.TextBox
        Me.lblName = New System.Windows.Forms.Label
        Me.lblExchange = New System.Windows.Forms.Label
        Me.lblCountry = New System.Windows.Forms.Label
        Me.lblSymbol = New System.Windows.Forms.Label
        Me.txtBrokerRoute = New System.Windows.Forms.TextBox
        Me.lblBrokerroute = New System.Windows.Forms.Label
        Me.txtMonth = New System.Windows.Forms.TextBox
        Me.lblContractSize = New System.Windows.Forms.Label
        Me.txtContractSize = New System.Windows.Forms.TextBox
        Me.lblNightSession = New System.Windows.Forms.Label
        Me.txtMargin = New System.Windows.Forms.TextBox
        Me.lblDaySession = New System.Windows.Forms.Label
        Me.lblMargin = New System.Windows.Forms.Label
        Me.lblMonth = New System.Windows.Forms.Label
        Me.lblPFactor = New System.Windows.Forms.Label
        Me.txtPFactor = New System.Windows.Forms.TextBox
        Me.lblTickSize = New System.Windows.Forms.Label
        Me.txtTickSize = New System.Windows.Forms.TextBox
        Me.lblFNDay = New System.Windows.Forms.Label
        Me.txtFNDay = New System.Windows.Forms.TextBox
        Me.lblLastTradingDay = New System.Windows.Forms.Label
        Me.txtLastTrading = New System.Windows.Forms.TextBox
        Me.lblQuotedIn = New System.Windows.Forms.Label
        Me.txtQuotedIn = New System.Windows.Forms.TextBox
        Me.lblTypicalPrice = New System.Windows.Forms.Label
        Me.txtTypicalPrice = New System.Windows.Forms.TextBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmbNightSession = New System.Windows.Forms.ComboBox
        Me.cmbDaySession = New System.Windows.Forms.ComboBox
        Me.lblGroup_Spread = New System.Windows.Forms.Label
        Me.txtGroup_Spread = New System.Windows.Forms.TextBox
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Label1 = New System.Windows.Forms.Label
        Me.txtPip = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'cmbExchange
        '
        Me.cmbExchange.BackColor = System.Drawing.SystemColors.Window
        Me.cmbExchange.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbExchange.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbExchange.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbExchange.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbExchange.Location = New System.Drawing.Point(129, 83)
        Me.cmbExchange.Name = "cmbExchange"
        Me.cmbExchange.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbExchange.Size = New System.Drawing.Size(161, 22)
        Me.cmbExchange.TabIndex = 3
        '
        'cmbCountry
        '
        Me.cmbCountry.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbCountry.BackColor = System.Drawing.SystemColors.Window
        Me.cmbCountry.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbCountry.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbCountry.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbCountry.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbCountry.Location = New System.Drawing.Point(129, 56)
        Me.cmbCountry.Name = "cmbCountry"
        Me.cmbCountry.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbCountry.Size = New System.Drawing.Size(161, 22)
        Me.cmbCountry.Sorted = True
        Me.cmbCountry.TabIndex = 2
        '
        'txtName
        '
        Me.txtName.AcceptsReturn = True
        Me.txtName.BackColor = System.Drawing.SystemColors.Window
        Me.txtName.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtName.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtName.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtName.Location = New System.Drawing.Point(129, 29)
        Me.txtName.MaxLength = 0
        Me.txtName.Name = "txtName"
        Me.txtName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtName.Size = New System.Drawing.Size(161, 20)
        Me.txtName.TabIndex = 1
        '
        'txtSymbol
        '
        Me.txtSymbol.AcceptsReturn = True
        Me.txtSymbol.BackColor = System.Drawing.SystemColors.Window
        Me.txtSymbol.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtSymbol.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSymbol.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtSymbol.Location = New System.Drawing.Point(129, 3)
        Me.txtSymbol.MaxLength = 0
        Me.txtSymbol.Name = "txtSymbol"
        Me.txtSymbol.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtSymbol.Size = New System.Drawing.Size(161, 20)
        Me.txtSymbol.TabIndex = 0
        '
        'lblName
        '
        Me.lblName.BackColor = System.Drawing.SystemColors.Control
        Me.lblName.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblName.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblName.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblName.Location = New System.Drawing.Point(2, 29)
        Me.lblName.Name = "lblName"
        Me.lblName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblName.Size = New System.Drawing.Size(105, 17)
        Me.lblName.TabIndex = 20
        Me.lblName.Text = "Name:"
        '
        'lblExchange
        '
        Me.lblExchange.BackColor = System.Drawing.SystemColors.Control
        Me.lblExchange.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblExchange.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblExchange.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblExchange.Location = New System.Drawing.Point(2, 83)
        Me.lblExchange.Name = "lblExchange"
        Me.lblExchange.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblExchange.Size = New System.Drawing.Size(105, 17)
        Me.lblExchange.TabIndex = 22
        Me.lblExchange.Text = "Exchange:"
        '
        'lblCountry
        '
        Me.lblCountry.BackColor = System.Drawing.SystemColors.Control
        Me.lblCountry.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCountry.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCountry.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblCountry.Location = New System.Drawing.Point(2, 55)
        Me.lblCountry.Name = "lblCountry"
        Me.lblCountry.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCountry.Size = New System.Drawing.Size(105, 17)
        Me.lblCountry.TabIndex = 21
        Me.lblCountry.Text = "Country:"
        '
        'lblSymbol
        '
        Me.lblSymbol.BackColor = System.Drawing.SystemColors.Control
        Me.lblSymbol.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSymbol.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSymbol.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblSymbol.Location = New System.Drawing.Point(2, 3)
        Me.lblSymbol.Name = "lblSymbol"
        Me.lblSymbol.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblSymbol.Size = New System.Drawing.Size(121, 17)
        Me.lblSymbol.TabIndex = 19
        Me.lblSymbol.Text = "Commodity:"
        '
        'txtBrokerRoute
        '
        Me.txtBrokerRoute.AcceptsReturn = True
        Me.txtBrokerRoute.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.txtBrokerRoute.BackColor = System.Drawing.SystemColors.Window
        Me.txtBrokerRoute.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtBrokerRoute.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtBrokerRoute.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtBrokerRoute.Location = New System.Drawing.Point(129, 294)
        Me.txtBrokerRoute.MaxLength = 0
        Me.txtBrokerRoute.Name = "txtBrokerRoute"
        Me.txtBrokerRoute.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtBrokerRoute.Size = New System.Drawing.Size(161, 20)
        Me.txtBrokerRoute.TabIndex = 10
        '
        'lblBrokerroute
        '
        Me.lblBrokerroute.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblBrokerroute.BackColor = System.Drawing.SystemColors.Control
        Me.lblBrokerroute.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblBrokerroute.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBrokerroute.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblBrokerroute.Location = New System.Drawing.Point(2, 294)
        Me.lblBrokerroute.Name = "lblBrokerroute"
        Me.lblBrokerroute.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblBrokerroute.Size = New System.Drawing.Size(105, 17)
        Me.lblBrokerroute.TabIndex = 29
        Me.lblBrokerroute.Text = "BrokerRoute:"
        '
        'txtMonth
        '
        Me.txtMonth.AcceptsReturn = True
        Me.txtMonth.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.txtMonth.BackColor = System.Drawing.SystemColors.Window
        Me.txtMonth.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtMonth.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMonth.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMonth.Location = New System.Drawing.Point(129, 320)
        Me.txtMonth.MaxLength = 0
        Me.txtMonth.Name = "txtMonth"
        Me.txtMonth.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMonth.Size = New System.Drawing.Size(161, 20)
        Me.txtMonth.TabIndex = 11
        '
        'lblContractSize
        '
        Me.lblContractSize.BackColor = System.Drawing.SystemColors.Control
        Me.lblContractSize.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblContractSize.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblContractSize.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblContractSize.Location = New System.Drawing.Point(2, 111)
        Me.lblContractSize.Name = "lblContractSize"
        Me.lblContractSize.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblContractSize.Size = New System.Drawing.Size(105, 17)
        Me.lblContractSize.TabIndex = 23
        Me.lblContractSize.Text = "ContractSize:"
        '
        'txtContractSize
        '
        Me.txtContractSize.AcceptsReturn = True
        Me.txtContractSize.BackColor = System.Drawing.SystemColors.Window
        Me.txtContractSize.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtContractSize.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtContractSize.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtContractSize.Location = New System.Drawing.Point(129, 111)
        Me.txtContractSize.MaxLength = 0
        Me.txtContractSize.Name = "txtContractSize"
        Me.txtContractSize.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtContractSize.Size = New System.Drawing.Size(161, 20)
        Me.txtContractSize.TabIndex = 4
        '
        'lblNightSession
        '
        Me.lblNightSession.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblNightSession.BackColor = System.Drawing.SystemColors.Control
        Me.lblNightSession.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblNightSession.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNightSession.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblNightSession.Location = New System.Drawing.Point(2, 268)
        Me.lblNightSession.Name = "lblNightSession"
        Me.lblNightSession.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblNightSession.Size = New System.Drawing.Size(105, 17)
        Me.lblNightSession.TabIndex = 28
        Me.lblNightSession.Text = "Night Sessions:"
        '
        'txtMargin
        '
        Me.txtMargin.AcceptsReturn = True
        Me.txtMargin.BackColor = System.Drawing.SystemColors.Window
        Me.txtMargin.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtMargin.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtMargin.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMargin.Location = New System.Drawing.Point(129, 189)
        Me.txtMargin.MaxLength = 0
        Me.txtMargin.Name = "txtMargin"
        Me.txtMargin.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMargin.Size = New System.Drawing.Size(161, 20)
        Me.txtMargin.TabIndex = 6
        '
        'lblDaySession
        '
        Me.lblDaySession.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblDaySession.BackColor = System.Drawing.SystemColors.Control
        Me.lblDaySession.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDaySession.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDaySession.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDaySession.Location = New System.Drawing.Point(2, 242)
        Me.lblDaySession.Name = "lblDaySession"
        Me.lblDaySession.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDaySession.Size = New System.Drawing.Size(105, 17)
        Me.lblDaySession.TabIndex = 27
        Me.lblDaySession.Text = "Day Sessions:"
        '
        'lblMargin
        '
        Me.lblMargin.BackColor = System.Drawing.SystemColors.Control
        Me.lblMargin.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMargin.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMargin.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMargin.Location = New System.Drawing.Point(2, 189)
        Me.lblMargin.Name = "lblMargin"
        Me.lblMargin.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMargin.Size = New System.Drawing.Size(105, 17)
        Me.lblMargin.TabIndex = 25
        Me.lblMargin.Text = "Margin:"
        '
        'lblMonth
        '
        Me.lblMonth.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblMonth.BackColor = System.Drawing.SystemColors.Control
        Me.lblMonth.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMonth.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMonth.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMonth.Location = New System.Drawing.Point(2, 320)
        Me.lblMonth.Name = "lblMonth"
        Me.lblMonth.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMonth.Size = New System.Drawing.Size(105, 17)
        Me.lblMonth.TabIndex = 30
        Me.lblMonth.Text = "Months:"
        '
        'lblPFactor
        '
        Me.lblPFactor.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblPFactor.BackColor = System.Drawing.SystemColors.Control
        Me.lblPFactor.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblPFactor.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPFactor.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblPFactor.Location = New System.Drawing.Point(2, 346)
        Me.lblPFactor.Name = "lblPFactor"
        Me.lblPFactor.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblPFactor.Size = New System.Drawing.Size(105, 17)
        Me.lblPFactor.TabIndex = 31
        Me.lblPFactor.Text = "PFactor:"
        '
        'txtPFactor
        '
        Me.txtPFactor.AcceptsReturn = True
        Me.txtPFactor.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.txtPFactor.BackColor = System.Drawing.SystemColors.Window
        Me.txtPFactor.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPFactor.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPFactor.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPFactor.Location = New System.Drawing.Point(129, 346)
        Me.txtPFactor.MaxLength = 0
        Me.txtPFactor.Name = "txtPFactor"
        Me.txtPFactor.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPFactor.Size = New System.Drawing.Size(161, 20)
        Me.txtPFactor.TabIndex = 12
        '
        'lblTickSize
        '
        Me.lblTickSize.BackColor = System.Drawing.SystemColors.Control
        Me.lblTickSize.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTickSize.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTickSize.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTickSize.Location = New System.Drawing.Point(2, 137)
        Me.lblTickSize.Name = "lblTickSize"
        Me.lblTickSize.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTickSize.Size = New System.Drawing.Size(105, 17)
        Me.lblTickSize.TabIndex = 24
        Me.lblTickSize.Text = "Tick Size:"
        '
        'txtTickSize
        '
        Me.txtTickSize.AcceptsReturn = True
        Me.txtTickSize.BackColor = System.Drawing.SystemColors.Window
        Me.txtTickSize.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtTickSize.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTickSize.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtTickSize.Location = New System.Drawing.Point(129, 137)
        Me.txtTickSize.MaxLength = 0
        Me.txtTickSize.Name = "txtTickSize"
        Me.txtTickSize.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtTickSize.Size = New System.Drawing.Size(161, 20)
        Me.txtTickSize.TabIndex = 5
        '
        'lblFNDay
        '
        Me.lblFNDay.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblFNDay.BackColor = System.Drawing.SystemColors.Control
        Me.lblFNDay.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblFNDay.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFNDay.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblFNDay.Location = New System.Drawing.Point(2, 371)
        Me.lblFNDay.Name = "lblFNDay"
        Me.lblFNDay.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblFNDay.Size = New System.Drawing.Size(105, 17)
        Me.lblFNDay.TabIndex = 32
        Me.lblFNDay.Text = "FN Day:"
        '
        'txtFNDay
        '
        Me.txtFNDay.AcceptsReturn = True
        Me.txtFNDay.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.txtFNDay.BackColor = System.Drawing.SystemColors.Window
        Me.txtFNDay.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtFNDay.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFNDay.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtFNDay.Location = New System.Drawing.Point(129, 371)
        Me.txtFNDay.MaxLength = 0
        Me.txtFNDay.Name = "txtFNDay"
        Me.txtFNDay.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtFNDay.Size = New System.Drawing.Size(161, 20)
        Me.txtFNDay.TabIndex = 13
        '
        'lblLastTradingDay
        '
        Me.lblLastTradingDay.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblLastTradingDay.BackColor = System.Drawing.SystemColors.Control
        Me.lblLastTradingDay.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblLastTradingDay.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLastTradingDay.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblLastTradingDay.Location = New System.Drawing.Point(2, 397)
        Me.lblLastTradingDay.Name = "lblLastTradingDay"
        Me.lblLastTradingDay.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblLastTradingDay.Size = New System.Drawing.Size(105, 17)
        Me.lblLastTradingDay.TabIndex = 0
        Me.lblLastTradingDay.Text = "Last Trading:"
        '
        'txtLastTrading
        '
        Me.txtLastTrading.AcceptsReturn = True
        Me.txtLastTrading.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.txtLastTrading.BackColor = System.Drawing.SystemColors.Window
        Me.txtLastTrading.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtLastTrading.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLastTrading.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtLastTrading.Location = New System.Drawing.Point(129, 397)
        Me.txtLastTrading.MaxLength = 0
        Me.txtLastTrading.Name = "txtLastTrading"
        Me.txtLastTrading.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtLastTrading.Size = New System.Drawing.Size(161, 20)
        Me.txtLastTrading.TabIndex = 14
        '
        'lblQuotedIn
        '
        Me.lblQuotedIn.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblQuotedIn.BackColor = System.Drawing.SystemColors.Control
        Me.lblQuotedIn.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblQuotedIn.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblQuotedIn.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblQuotedIn.Location = New System.Drawing.Point(2, 423)
        Me.lblQuotedIn.Name = "lblQuotedIn"
        Me.lblQuotedIn.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblQuotedIn.Size = New System.Drawing.Size(105, 17)
        Me.lblQuotedIn.TabIndex = 34
        Me.lblQuotedIn.Text = "QuotedIn:"
        '
        'txtQuotedIn
        '
        Me.txtQuotedIn.AcceptsReturn = True
        Me.txtQuotedIn.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.txtQuotedIn.BackColor = System.Drawing.SystemColors.Window
        Me.txtQuotedIn.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtQuotedIn.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtQuotedIn.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtQuotedIn.Location = New System.Drawing.Point(129, 423)
        Me.txtQuotedIn.MaxLength = 0
        Me.txtQuotedIn.Name = "txtQuotedIn"
        Me.txtQuotedIn.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtQuotedIn.Size = New System.Drawing.Size(161, 20)
        Me.txtQuotedIn.TabIndex = 15
        '
        'lblTypicalPrice
        '
        Me.lblTypicalPrice.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.lblTypicalPrice.BackColor = System.Drawing.SystemColors.Control
        Me.lblTypicalPrice.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTypicalPrice.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTypicalPrice.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTypicalPrice.Location = New System.Drawing.Point(2, 453)
        Me.lblTypicalPrice.Name = "lblTypicalPrice"
        Me.lblTypicalPrice.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTypicalPrice.Size = New System.Drawing.Size(105, 17)
        Me.lblTypicalPrice.TabIndex = 35
        Me.lblTypicalPrice.Text = "Typical Price:"
        '
        'txtTypicalPrice
        '
        Me.txtTypicalPrice.AcceptsReturn = True
        Me.txtTypicalPrice.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.txtTypicalPrice.BackColor = System.Drawing.SystemColors.Window
        Me.txtTypicalPrice.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtTypicalPrice.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtTypicalPrice.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtTypicalPrice.Location = New System.Drawing.Point(129, 450)
        Me.txtTypicalPrice.MaxLength = 0
        Me.txtTypicalPrice.Name = "txtTypicalPrice"
        Me.txtTypicalPrice.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtTypicalPrice.Size = New System.Drawing.Size(161, 20)
        Me.txtTypicalPrice.TabIndex = 16
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Location = New System.Drawing.Point(129, 503)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.Size = New System.Drawing.Size(73, 25)
        Me.cmdCancel.TabIndex = 17
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = False
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Location = New System.Drawing.Point(217, 503)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.Size = New System.Drawing.Size(73, 25)
        Me.cmdOK.TabIndex = 18
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = False
        '
        'cmbNightSession
        '
        Me.cmbNightSession.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmbNightSession.BackColor = System.Drawing.SystemColors.Window
        Me.cmbNightSession.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbNightSession.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbNightSession.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbNightSession.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbNightSession.Location = New System.Drawing.Point(129, 268)
        Me.cmbNightSession.Name = "cmbNightSession"
        Me.cmbNightSession.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbNightSession.Size = New System.Drawing.Size(161, 22)
        Me.cmbNightSession.TabIndex = 9
        '
        'cmbDaySession
        '
        Me.cmbDaySession.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmbDaySession.BackColor = System.Drawing.SystemColors.Window
        Me.cmbDaySession.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbDaySession.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDaySession.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmbDaySession.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbDaySession.Location = New System.Drawing.Point(129, 242)
        Me.cmbDaySession.Name = "cmbDaySession"
        Me.cmbDaySession.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbDaySession.Size = New System.Drawing.Size(161, 22)
        Me.cmbDaySession.TabIndex = 8
        '
        'lblGroup_Spread
        '
        Me.lblGroup_Spread.BackColor = System.Drawing.SystemColors.Control
        Me.lblGroup_Spread.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblGroup_Spread.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblGroup_Spread.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblGroup_Spread.Location = New System.Drawing.Point(2, 215)
        Me.lblGroup_Spread.Name = "lblGroup_Spread"
        Me.lblGroup_Spread.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblGroup_Spread.Size = New System.Drawing.Size(105, 17)
        Me.lblGroup_Spread.TabIndex = 26
        Me.lblGroup_Spread.Text = "Group:"
        '
        'txtGroup_Spread
        '
        Me.txtGroup_Spread.AcceptsReturn = True
        Me.txtGroup_Spread.BackColor = System.Drawing.SystemColors.Window
        Me.txtGroup_Spread.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtGroup_Spread.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtGroup_Spread.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtGroup_Spread.Location = New System.Drawing.Point(129, 215)
        Me.txtGroup_Spread.MaxLength = 0
        Me.txtGroup_Spread.Name = "txtGroup_Spread"
        Me.txtGroup_Spread.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtGroup_Spread.Size = New System.Drawing.Size(161, 20)
        Me.txtGroup_Spread.TabIndex = 7
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(2, 163)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(105, 17)
        Me.Label1.TabIndex = 37
        Me.Label1.Text = "Pip:"
        '
        'txtPip
        '
        Me.txtPip.AcceptsReturn = True
        Me.txtPip.BackColor = System.Drawing.SystemColors.Window
        Me.txtPip.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPip.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPip.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPip.Location = New System.Drawing.Point(129, 163)
        Me.txtPip.MaxLength = 0
        Me.txtPip.Name = "txtPip"
        Me.txtPip.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPip.Size = New System.Drawing.Size(161, 20)
        Me.txtPip.TabIndex = 6
        '
        'frmCommodity
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(297, 532)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtPip)
        Me.Controls.Add(Me.lblGroup_Spread)
        Me.Controls.Add(Me.txtGroup_Spread)
        Me.Controls.Add(Me.cmbDaySession)
        Me.Controls.Add(Me.cmbNightSession)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.lblTypicalPrice)
        Me.Controls.Add(Me.txtTypicalPrice)
        Me.Controls.Add(Me.lblQuotedIn)
        Me.Controls.Add(Me.txtQuotedIn)
        Me.Controls.Add(Me.lblLastTradingDay)
        Me.Controls.Add(Me.txtLastTrading)
        Me.Controls.Add(Me.lblFNDay)
        Me.Controls.Add(Me.txtFNDay)
        Me.Controls.Add(Me.lblTickSize)
        Me.Controls.Add(Me.txtTickSize)
        Me.Controls.Add(Me.lblPFactor)
        Me.Controls.Add(Me.txtPFactor)
        Me.Controls.Add(Me.lblMonth)
        Me.Controls.Add(Me.lblMargin)
        Me.Controls.Add(Me.txtMargin)
        Me.Controls.Add(Me.lblDaySession)
        Me.Controls.Add(Me.txtContractSize)
        Me.Controls.Add(Me.lblNightSession)
        Me.Controls.Add(Me.lblContractSize)
        Me.Controls.Add(Me.txtMonth)
        Me.Controls.Add(Me.txtBrokerRoute)
        Me.Controls.Add(Me.lblBrokerroute)
        Me.Controls.Add(Me.cmbExchange)
        Me.Controls.Add(Me.cmbCountry)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.txtSymbol)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.lblExchange)
        Me.Controls.Add(Me.lblCountry)
        Me.Controls.Add(Me.lblSymbol)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCommodity"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Add Commodity"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents cmbExchange As System.Windows.Forms.ComboBox
    Public WithEvents cmbCountry As System.Windows.Forms.ComboBox
    Public WithEvents txtName As System.Windows.Forms.TextBox
    Public WithEvents txtSymbol As System.Windows.Forms.TextBox
    Public WithEvents lblName As System.Windows.Forms.Label
    Public WithEvents lblExchange As System.Windows.Forms.Label
    Public WithEvents lblCountry As System.Windows.Forms.Label
    Public WithEvents lblSymbol As System.Windows.Forms.Label
    Public WithEvents txtBrokerRoute As System.Windows.Forms.TextBox
    Public WithEvents lblBrokerroute As System.Windows.Forms.Label
    Public WithEvents txtMonth As System.Windows.Forms.TextBox
    Public WithEvents lblContractSize As System.Windows.Forms.Label
    Public WithEvents txtContractSize As System.Windows.Forms.TextBox
    Public WithEvents lblNightSession As System.Windows.Forms.Label
    Public WithEvents txtMargin As System.Windows.Forms.TextBox
    Public WithEvents lblDaySession As System.Windows.Forms.Label
    Public WithEvents lblMargin As System.Windows.Forms.Label
    Public WithEvents lblMonth As System.Windows.Forms.Label
    Public WithEvents lblPFactor As System.Windows.Forms.Label
    Public WithEvents txtPFactor As System.Windows.Forms.TextBox
    Public WithEvents lblTickSize As System.Windows.Forms.Label
    Public WithEvents txtTickSize As System.Windows.Forms.TextBox
    Public WithEvents lblFNDay As System.Windows.Forms.Label
    Public WithEvents txtFNDay As System.Windows.Forms.TextBox
    Public WithEvents lblLastTradingDay As System.Windows.Forms.Label
    Public WithEvents txtLastTrading As System.Windows.Forms.TextBox
    Public WithEvents lblQuotedIn As System.Windows.Forms.Label
    Public WithEvents txtQuotedIn As System.Windows.Forms.TextBox
    Public WithEvents lblTypicalPrice As System.Windows.Forms.Label
    Public WithEvents txtTypicalPrice As System.Windows.Forms.TextBox
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Public WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents cmbNightSession As System.Windows.Forms.ComboBox
    Public WithEvents cmbDaySession As System.Windows.Forms.ComboBox
    Public WithEvents lblGroup_Spread As System.Windows.Forms.Label
    Public WithEvents txtGroup_Spread As System.Windows.Forms.TextBox
    Public WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents txtPip As System.Windows.Forms.TextBox
#End Region 
End Class
