<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmOrderSetup
#Region "Windows Form Designer generated code "
    <System.Diagnostics.DebuggerNonUserCode()> Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.fraDetails = New System.Windows.Forms.GroupBox()
        Me.cmbOrderRoutes = New System.Windows.Forms.ComboBox()
        Me.lblRoute = New System.Windows.Forms.Label()
        Me.lblDateTime = New System.Windows.Forms.Label()
        Me.txtDateTime = New System.Windows.Forms.TextBox()
        Me.txtSymbol = New System.Windows.Forms.TextBox()
        Me.lblSymbol = New System.Windows.Forms.Label()
        Me.lblOrder = New System.Windows.Forms.Label()
        Me.cmbOrder = New System.Windows.Forms.ComboBox()
        Me.cmbType = New System.Windows.Forms.ComboBox()
        Me.lblType = New System.Windows.Forms.Label()
        Me.txtLimitPrice = New System.Windows.Forms.TextBox()
        Me.lblStop = New System.Windows.Forms.Label()
        Me.lblLimitPrice = New System.Windows.Forms.Label()
        Me.txtStopPrice = New System.Windows.Forms.TextBox()
        Me.cmbTime = New System.Windows.Forms.ComboBox()
        Me.lblTime = New System.Windows.Forms.Label()
        Me.lblQuantity = New System.Windows.Forms.Label()
        Me.txtQuantity = New System.Windows.Forms.TextBox()
        Me.cmdOk = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.fraDetails.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraDetails
        '
        Me.fraDetails.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraDetails.Controls.Add(Me.cmbOrderRoutes)
        Me.fraDetails.Controls.Add(Me.lblRoute)
        Me.fraDetails.Controls.Add(Me.lblDateTime)
        Me.fraDetails.Controls.Add(Me.txtDateTime)
        Me.fraDetails.Controls.Add(Me.txtSymbol)
        Me.fraDetails.Controls.Add(Me.lblSymbol)
        Me.fraDetails.Controls.Add(Me.lblOrder)
        Me.fraDetails.Controls.Add(Me.cmbOrder)
        Me.fraDetails.Controls.Add(Me.cmbType)
        Me.fraDetails.Controls.Add(Me.lblType)
        Me.fraDetails.Controls.Add(Me.txtLimitPrice)
        Me.fraDetails.Controls.Add(Me.lblStop)
        Me.fraDetails.Controls.Add(Me.lblLimitPrice)
        Me.fraDetails.Controls.Add(Me.txtStopPrice)
        Me.fraDetails.Controls.Add(Me.cmbTime)
        Me.fraDetails.Controls.Add(Me.lblTime)
        Me.fraDetails.Controls.Add(Me.lblQuantity)
        Me.fraDetails.Controls.Add(Me.txtQuantity)
        Me.fraDetails.Location = New System.Drawing.Point(4, 4)
        Me.fraDetails.Name = "fraDetails"
        Me.fraDetails.Size = New System.Drawing.Size(227, 241)
        Me.fraDetails.TabIndex = 0
        Me.fraDetails.TabStop = False
        Me.fraDetails.Text = "Order Details"
        '
        'cmbOrderRoutes
        '
        Me.cmbOrderRoutes.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrderRoutes.Location = New System.Drawing.Point(91, 70)
        Me.cmbOrderRoutes.Name = "cmbOrderRoutes"
        Me.cmbOrderRoutes.Size = New System.Drawing.Size(130, 21)
        Me.cmbOrderRoutes.TabIndex = 17
        '
        'lblRoute
        '
        Me.lblRoute.Location = New System.Drawing.Point(8, 73)
        Me.lblRoute.Name = "lblRoute"
        Me.lblRoute.Size = New System.Drawing.Size(79, 16)
        Me.lblRoute.TabIndex = 16
        Me.lblRoute.Text = "Order Route:"
        '
        'lblDateTime
        '
        Me.lblDateTime.Location = New System.Drawing.Point(8, 218)
        Me.lblDateTime.Name = "lblDateTime"
        Me.lblDateTime.Size = New System.Drawing.Size(79, 16)
        Me.lblDateTime.TabIndex = 2
        Me.lblDateTime.Text = "Date:"
        '
        'txtDateTime
        '
        Me.txtDateTime.Location = New System.Drawing.Point(91, 216)
        Me.txtDateTime.Name = "txtDateTime"
        Me.txtDateTime.Size = New System.Drawing.Size(130, 20)
        Me.txtDateTime.TabIndex = 3
        '
        'txtSymbol
        '
        Me.txtSymbol.Location = New System.Drawing.Point(91, 20)
        Me.txtSymbol.Name = "txtSymbol"
        Me.txtSymbol.Size = New System.Drawing.Size(130, 20)
        Me.txtSymbol.TabIndex = 1
        '
        'lblSymbol
        '
        Me.lblSymbol.Location = New System.Drawing.Point(8, 22)
        Me.lblSymbol.Name = "lblSymbol"
        Me.lblSymbol.Size = New System.Drawing.Size(79, 16)
        Me.lblSymbol.TabIndex = 0
        Me.lblSymbol.Text = "Symbol:"
        '
        'lblOrder
        '
        Me.lblOrder.Location = New System.Drawing.Point(8, 46)
        Me.lblOrder.Name = "lblOrder"
        Me.lblOrder.Size = New System.Drawing.Size(79, 16)
        Me.lblOrder.TabIndex = 4
        Me.lblOrder.Text = "Order Action:"
        '
        'cmbOrder
        '
        Me.cmbOrder.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrder.Location = New System.Drawing.Point(91, 44)
        Me.cmbOrder.Name = "cmbOrder"
        Me.cmbOrder.Size = New System.Drawing.Size(130, 21)
        Me.cmbOrder.TabIndex = 5
        '
        'cmbType
        '
        Me.cmbType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbType.Location = New System.Drawing.Point(91, 95)
        Me.cmbType.Name = "cmbType"
        Me.cmbType.Size = New System.Drawing.Size(130, 21)
        Me.cmbType.TabIndex = 7
        '
        'lblType
        '
        Me.lblType.Location = New System.Drawing.Point(8, 97)
        Me.lblType.Name = "lblType"
        Me.lblType.Size = New System.Drawing.Size(79, 16)
        Me.lblType.TabIndex = 6
        Me.lblType.Text = "Order Type:"
        '
        'txtLimitPrice
        '
        Me.txtLimitPrice.Location = New System.Drawing.Point(91, 144)
        Me.txtLimitPrice.MaxLength = 10
        Me.txtLimitPrice.Name = "txtLimitPrice"
        Me.txtLimitPrice.Size = New System.Drawing.Size(87, 20)
        Me.txtLimitPrice.TabIndex = 11
        '
        'lblStop
        '
        Me.lblStop.Location = New System.Drawing.Point(8, 122)
        Me.lblStop.Name = "lblStop"
        Me.lblStop.Size = New System.Drawing.Size(79, 16)
        Me.lblStop.TabIndex = 8
        Me.lblStop.Text = "Stop Price:"
        '
        'lblLimitPrice
        '
        Me.lblLimitPrice.Location = New System.Drawing.Point(8, 146)
        Me.lblLimitPrice.Name = "lblLimitPrice"
        Me.lblLimitPrice.Size = New System.Drawing.Size(79, 16)
        Me.lblLimitPrice.TabIndex = 10
        Me.lblLimitPrice.Text = "Limit Price:"
        '
        'txtStopPrice
        '
        Me.txtStopPrice.Location = New System.Drawing.Point(91, 120)
        Me.txtStopPrice.MaxLength = 10
        Me.txtStopPrice.Name = "txtStopPrice"
        Me.txtStopPrice.Size = New System.Drawing.Size(87, 20)
        Me.txtStopPrice.TabIndex = 9
        '
        'cmbTime
        '
        Me.cmbTime.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTime.Location = New System.Drawing.Point(91, 168)
        Me.cmbTime.Name = "cmbTime"
        Me.cmbTime.Size = New System.Drawing.Size(130, 21)
        Me.cmbTime.TabIndex = 13
        '
        'lblTime
        '
        Me.lblTime.Location = New System.Drawing.Point(8, 170)
        Me.lblTime.Name = "lblTime"
        Me.lblTime.Size = New System.Drawing.Size(79, 16)
        Me.lblTime.TabIndex = 12
        Me.lblTime.Text = "Time in Force:"
        '
        'lblQuantity
        '
        Me.lblQuantity.Location = New System.Drawing.Point(8, 195)
        Me.lblQuantity.Name = "lblQuantity"
        Me.lblQuantity.Size = New System.Drawing.Size(79, 16)
        Me.lblQuantity.TabIndex = 14
        Me.lblQuantity.Text = "Quantity:"
        '
        'txtQuantity
        '
        Me.txtQuantity.Location = New System.Drawing.Point(91, 193)
        Me.txtQuantity.MaxLength = 10
        Me.txtQuantity.Name = "txtQuantity"
        Me.txtQuantity.Size = New System.Drawing.Size(87, 20)
        Me.txtQuantity.TabIndex = 15
        '
        'cmdOk
        '
        Me.cmdOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOk.Location = New System.Drawing.Point(167, 249)
        Me.cmdOk.Name = "cmdOk"
        Me.cmdOk.Size = New System.Drawing.Size(64, 24)
        Me.cmdOk.TabIndex = 2
        Me.cmdOk.Text = "&OK"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(97, 249)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Text = "&Cancel"
        '
        'frmOrderSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(235, 276)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOk)
        Me.Controls.Add(Me.fraDetails)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmOrderSetup"
        Me.Text = "Order Setup"
        Me.fraDetails.ResumeLayout(False)
        Me.fraDetails.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOk As System.Windows.Forms.Button
    Friend WithEvents cmbOrder As System.Windows.Forms.ComboBox
    Friend WithEvents lblOrder As System.Windows.Forms.Label
    Friend WithEvents lblType As System.Windows.Forms.Label
    Friend WithEvents cmbType As System.Windows.Forms.ComboBox
    Friend WithEvents lblTime As System.Windows.Forms.Label
    Friend WithEvents cmbTime As System.Windows.Forms.ComboBox
    Friend WithEvents txtSymbol As System.Windows.Forms.TextBox
    Friend WithEvents txtLimitPrice As System.Windows.Forms.TextBox
    Friend WithEvents lblLimitPrice As System.Windows.Forms.Label
    Friend WithEvents txtStopPrice As System.Windows.Forms.TextBox
    Friend WithEvents lblStop As System.Windows.Forms.Label
    Friend WithEvents txtDateTime As System.Windows.Forms.TextBox
    Friend WithEvents lblDateTime As System.Windows.Forms.Label
    Friend WithEvents txtQuantity As System.Windows.Forms.TextBox
    Friend WithEvents lblQuantity As System.Windows.Forms.Label
    Friend WithEvents fraDetails As System.Windows.Forms.GroupBox
    Friend WithEvents lblSymbol As System.Windows.Forms.Label
    Friend WithEvents cmbOrderRoutes As System.Windows.Forms.ComboBox
    Friend WithEvents lblRoute As System.Windows.Forms.Label
#End Region
End Class
