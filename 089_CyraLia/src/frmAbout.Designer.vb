<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmAbout
    Inherits ZenveLor.frmBase

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents lblProductName As System.Windows.Forms.Label
    Friend WithEvents lblReleaseNum As System.Windows.Forms.Label
    Friend WithEvents lblEdition As System.Windows.Forms.Label
    Friend WithEvents lblCopyright As System.Windows.Forms.Label
    Friend WithEvents lblLicensedTo As System.Windows.Forms.Label
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents lblCustNum As System.Windows.Forms.Label
    Friend WithEvents picFenveLio As System.Windows.Forms.PictureBox
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAbout))
        Me.lblProductName = New System.Windows.Forms.Label
        Me.lblReleaseNum = New System.Windows.Forms.Label
        Me.lblEdition = New System.Windows.Forms.Label
        Me.lblCopyright = New System.Windows.Forms.Label
        Me.lblLicensedTo = New System.Windows.Forms.Label
        Me.lblCustNum = New System.Windows.Forms.Label
        Me.cmdOK = New System.Windows.Forms.Button
        Me.picFenveLio = New System.Windows.Forms.PictureBox
        CType(Me.picFenveLio, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblProductName
        '
        Me.lblProductName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblProductName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProductName.Location = New System.Drawing.Point(83, 8)
        Me.lblProductName.Name = "lblProductName"
        Me.lblProductName.Size = New System.Drawing.Size(385, 16)
        Me.lblProductName.TabIndex = 0
        Me.lblProductName.Text = "OmniTrader"
        Me.lblProductName.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblProductName.UseMnemonic = False
        '
        'lblReleaseNum
        '
        Me.lblReleaseNum.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblReleaseNum.Location = New System.Drawing.Point(83, 28)
        Me.lblReleaseNum.Name = "lblReleaseNum"
        Me.lblReleaseNum.Size = New System.Drawing.Size(385, 16)
        Me.lblReleaseNum.TabIndex = 1
        Me.lblReleaseNum.Text = "Release Number 9"
        Me.lblReleaseNum.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblReleaseNum.UseMnemonic = False
        '
        'lblEdition
        '
        Me.lblEdition.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblEdition.Location = New System.Drawing.Point(82, 55)
        Me.lblEdition.Name = "lblEdition"
        Me.lblEdition.Size = New System.Drawing.Size(385, 240)
        Me.lblEdition.TabIndex = 2
        Me.lblEdition.Text = "Stocks Edition"
        Me.lblEdition.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblEdition.UseMnemonic = False
        '
        'lblCopyright
        '
        Me.lblCopyright.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCopyright.Location = New System.Drawing.Point(85, 295)
        Me.lblCopyright.Name = "lblCopyright"
        Me.lblCopyright.Size = New System.Drawing.Size(385, 67)
        Me.lblCopyright.TabIndex = 3
        Me.lblCopyright.Text = "Copyright (c) 2002 PriveRel, Inc."
        Me.lblCopyright.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblCopyright.UseMnemonic = False
        '
        'lblLicensedTo
        '
        Me.lblLicensedTo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblLicensedTo.Location = New System.Drawing.Point(83, 362)
        Me.lblLicensedTo.Name = "lblLicensedTo"
        Me.lblLicensedTo.Size = New System.Drawing.Size(385, 40)
        Me.lblLicensedTo.TabIndex = 4
        Me.lblLicensedTo.Text = "This product is licensed to:"
        Me.lblLicensedTo.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblLicensedTo.UseMnemonic = False
        '
        'lblCustNum
        '
        Me.lblCustNum.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblCustNum.Location = New System.Drawing.Point(83, 410)
        Me.lblCustNum.Name = "lblCustNum"
        Me.lblCustNum.Size = New System.Drawing.Size(385, 32)
        Me.lblCustNum.TabIndex = 7
        Me.lblCustNum.Text = "Customer Number:"
        Me.lblCustNum.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblCustNum.UseMnemonic = False
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(239, 445)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 24)
        Me.cmdOK.TabIndex = 9
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'picFenveLio
        '
        Me.picFenveLio.Image = CType(resources.GetObject("picFenveLio.Image"), System.Drawing.Image)
        Me.picFenveLio.Location = New System.Drawing.Point(4, 28)
        Me.picFenveLio.Name = "picFenveLio"
        Me.picFenveLio.Size = New System.Drawing.Size(72, 272)
        Me.picFenveLio.TabIndex = 11
        Me.picFenveLio.TabStop = False
        '
        'frmAbout
        '
        Me.AcceptButton = Me.cmdOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(474, 473)
        Me.Controls.Add(Me.picFenveLio)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.lblCustNum)
        Me.Controls.Add(Me.lblLicensedTo)
        Me.Controls.Add(Me.lblCopyright)
        Me.Controls.Add(Me.lblEdition)
        Me.Controls.Add(Me.lblReleaseNum)
        Me.Controls.Add(Me.lblProductName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAbout"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "About OmniTrader"
        CType(Me.picFenveLio, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
