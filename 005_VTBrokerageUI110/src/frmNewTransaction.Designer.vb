<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewTransaction
    Inherits ZenveLor.frmBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents fraPositionDetails As System.Windows.Forms.GroupBox
    Friend WithEvents txtQuantity As System.Windows.Forms.TextBox
    Friend WithEvents lblQuantity As System.Windows.Forms.Label
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdSave As System.Windows.Forms.Button
    Friend WithEvents lblPrice As System.Windows.Forms.Label
    Friend WithEvents lblDate As System.Windows.Forms.Label
    Friend WithEvents txtCommission As System.Windows.Forms.TextBox
    Friend WithEvents lblCommission As System.Windows.Forms.Label
    Friend WithEvents txtDate As System.Windows.Forms.TextBox
    Friend WithEvents lblOrder As System.Windows.Forms.Label
    Friend WithEvents cmbOrder As System.Windows.Forms.ComboBox
    Friend WithEvents cmbType As System.Windows.Forms.ComboBox
    Friend WithEvents lblType As System.Windows.Forms.Label
    Friend WithEvents txtPrice As System.Windows.Forms.TextBox
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.fraPositionDetails = New System.Windows.Forms.GroupBox
        Me.lblOrder = New System.Windows.Forms.Label
        Me.cmbOrder = New System.Windows.Forms.ComboBox
        Me.cmbType = New System.Windows.Forms.ComboBox
        Me.lblType = New System.Windows.Forms.Label
        Me.txtCommission = New System.Windows.Forms.TextBox
        Me.lblCommission = New System.Windows.Forms.Label
        Me.txtQuantity = New System.Windows.Forms.TextBox
        Me.lblQuantity = New System.Windows.Forms.Label
        Me.txtPrice = New System.Windows.Forms.TextBox
        Me.lblPrice = New System.Windows.Forms.Label
        Me.txtDate = New System.Windows.Forms.TextBox
        Me.lblDate = New System.Windows.Forms.Label
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdSave = New System.Windows.Forms.Button
        Me.fraPositionDetails.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraPositionDetails
        '
        Me.fraPositionDetails.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraPositionDetails.Controls.Add(Me.lblOrder)
        Me.fraPositionDetails.Controls.Add(Me.cmbOrder)
        Me.fraPositionDetails.Controls.Add(Me.cmbType)
        Me.fraPositionDetails.Controls.Add(Me.lblType)
        Me.fraPositionDetails.Controls.Add(Me.txtCommission)
        Me.fraPositionDetails.Controls.Add(Me.lblCommission)
        Me.fraPositionDetails.Controls.Add(Me.txtQuantity)
        Me.fraPositionDetails.Controls.Add(Me.lblQuantity)
        Me.fraPositionDetails.Controls.Add(Me.txtPrice)
        Me.fraPositionDetails.Controls.Add(Me.lblPrice)
        Me.fraPositionDetails.Controls.Add(Me.txtDate)
        Me.fraPositionDetails.Controls.Add(Me.lblDate)
        Me.fraPositionDetails.Location = New System.Drawing.Point(4, 4)
        Me.fraPositionDetails.Name = "fraPositionDetails"
        Me.fraPositionDetails.Size = New System.Drawing.Size(215, 164)
        Me.fraPositionDetails.TabIndex = 0
        Me.fraPositionDetails.TabStop = False
        Me.fraPositionDetails.Text = "Position Details"
        '
        'lblOrder
        '
        Me.lblOrder.Location = New System.Drawing.Point(8, 44)
        Me.lblOrder.Name = "lblOrder"
        Me.lblOrder.Size = New System.Drawing.Size(64, 16)
        Me.lblOrder.TabIndex = 2
        Me.lblOrder.Text = "Order:"
        '
        'cmbOrder
        '
        Me.cmbOrder.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOrder.Location = New System.Drawing.Point(80, 40)
        Me.cmbOrder.Name = "cmbOrder"
        Me.cmbOrder.Size = New System.Drawing.Size(128, 21)
        Me.cmbOrder.TabIndex = 3
        '
        'cmbType
        '
        Me.cmbType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbType.Location = New System.Drawing.Point(80, 68)
        Me.cmbType.Name = "cmbType"
        Me.cmbType.Size = New System.Drawing.Size(128, 21)
        Me.cmbType.TabIndex = 5
        '
        'lblType
        '
        Me.lblType.Location = New System.Drawing.Point(8, 68)
        Me.lblType.Name = "lblType"
        Me.lblType.Size = New System.Drawing.Size(64, 16)
        Me.lblType.TabIndex = 4
        Me.lblType.Text = "Type:"
        '
        'txtCommission
        '
        Me.txtCommission.Location = New System.Drawing.Point(80, 140)
        Me.txtCommission.MaxLength = 15
        Me.txtCommission.Name = "txtCommission"
        Me.txtCommission.Size = New System.Drawing.Size(68, 20)
        Me.txtCommission.TabIndex = 11
        Me.txtCommission.Text = ""
        '
        'lblCommission
        '
        Me.lblCommission.Location = New System.Drawing.Point(8, 144)
        Me.lblCommission.Name = "lblCommission"
        Me.lblCommission.Size = New System.Drawing.Size(72, 16)
        Me.lblCommission.TabIndex = 10
        Me.lblCommission.Text = "Commission:"
        '
        'txtQuantity
        '
        Me.txtQuantity.Location = New System.Drawing.Point(80, 92)
        Me.txtQuantity.MaxLength = 15
        Me.txtQuantity.Name = "txtQuantity"
        Me.txtQuantity.Size = New System.Drawing.Size(68, 20)
        Me.txtQuantity.TabIndex = 7
        Me.txtQuantity.Text = ""
        '
        'lblQuantity
        '
        Me.lblQuantity.Location = New System.Drawing.Point(8, 96)
        Me.lblQuantity.Name = "lblQuantity"
        Me.lblQuantity.Size = New System.Drawing.Size(64, 16)
        Me.lblQuantity.TabIndex = 6
        Me.lblQuantity.Text = "Quantity:"
        '
        'txtPrice
        '
        Me.txtPrice.Location = New System.Drawing.Point(80, 116)
        Me.txtPrice.MaxLength = 15
        Me.txtPrice.Name = "txtPrice"
        Me.txtPrice.Size = New System.Drawing.Size(68, 20)
        Me.txtPrice.TabIndex = 9
        Me.txtPrice.Text = ""
        '
        'lblPrice
        '
        Me.lblPrice.Location = New System.Drawing.Point(8, 120)
        Me.lblPrice.Name = "lblPrice"
        Me.lblPrice.Size = New System.Drawing.Size(64, 16)
        Me.lblPrice.TabIndex = 8
        Me.lblPrice.Text = "Price:"
        '
        'txtDate
        '
        Me.txtDate.Location = New System.Drawing.Point(80, 16)
        Me.txtDate.Name = "txtDate"
        Me.txtDate.Size = New System.Drawing.Size(128, 20)
        Me.txtDate.TabIndex = 1
        Me.txtDate.Text = ""
        '
        'lblDate
        '
        Me.lblDate.Location = New System.Drawing.Point(8, 20)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.Size = New System.Drawing.Size(64, 16)
        Me.lblDate.TabIndex = 0
        Me.lblDate.Text = "Date:"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(84, 171)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Text = "&Cancel"
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSave.Location = New System.Drawing.Point(154, 171)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(64, 24)
        Me.cmdSave.TabIndex = 2
        Me.cmdSave.Text = "&OK"
        '
        'frmNewTransaction
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(222, 199)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.fraPositionDetails)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmNewTransaction"
        Me.Text = "Add Position Transaction"
        Me.fraPositionDetails.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
