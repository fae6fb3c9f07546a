<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPatternExamples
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPatternExamples))
        Me.picChart = New System.Windows.Forms.PictureBox()
        Me.cmdBack = New System.Windows.Forms.Button()
        Me.cmdForward = New System.Windows.Forms.Button()
        Me.lblExampleNr = New System.Windows.Forms.Label()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.cmdDefinition = New System.Windows.Forms.Button()
        Me.lblSymbol = New System.Windows.Forms.Label()
        Me.tdbExamples = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmbPatterns = New System.Windows.Forms.ComboBox()
        CType(Me.picChart, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tdbExamples, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picChart
        '
        Me.picChart.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.picChart.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picChart.Location = New System.Drawing.Point(226, 40)
        Me.picChart.Name = "picChart"
        Me.picChart.Size = New System.Drawing.Size(752, 488)
        Me.picChart.TabIndex = 0
        Me.picChart.TabStop = False
        '
        'cmdBack
        '
        Me.cmdBack.Image = CType(resources.GetObject("cmdBack.Image"), System.Drawing.Image)
        Me.cmdBack.Location = New System.Drawing.Point(5, 6)
        Me.cmdBack.Name = "cmdBack"
        Me.cmdBack.Size = New System.Drawing.Size(26, 26)
        Me.cmdBack.TabIndex = 1
        Me.cmdBack.UseVisualStyleBackColor = True
        '
        'cmdForward
        '
        Me.cmdForward.Image = CType(resources.GetObject("cmdForward.Image"), System.Drawing.Image)
        Me.cmdForward.Location = New System.Drawing.Point(111, 5)
        Me.cmdForward.Name = "cmdForward"
        Me.cmdForward.Size = New System.Drawing.Size(26, 26)
        Me.cmdForward.TabIndex = 2
        Me.cmdForward.UseVisualStyleBackColor = True
        '
        'lblExampleNr
        '
        Me.lblExampleNr.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, CType((System.Drawing.FontStyle.Bold Or System.Drawing.FontStyle.Underline), System.Drawing.FontStyle), System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblExampleNr.Location = New System.Drawing.Point(37, 6)
        Me.lblExampleNr.Name = "lblExampleNr"
        Me.lblExampleNr.Size = New System.Drawing.Size(68, 24)
        Me.lblExampleNr.TabIndex = 3
        Me.lblExampleNr.Text = "1 / 15"
        Me.lblExampleNr.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblDescription
        '
        Me.lblDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDescription.Location = New System.Drawing.Point(497, 12)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(480, 21)
        Me.lblDescription.TabIndex = 4
        Me.lblDescription.Text = "Patterns:"
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'cmdDefinition
        '
        Me.cmdDefinition.Location = New System.Drawing.Point(139, 5)
        Me.cmdDefinition.Name = "cmdDefinition"
        Me.cmdDefinition.Size = New System.Drawing.Size(81, 26)
        Me.cmdDefinition.TabIndex = 5
        Me.cmdDefinition.Text = "Definition"
        Me.cmdDefinition.UseVisualStyleBackColor = True
        '
        'lblSymbol
        '
        Me.lblSymbol.AutoSize = True
        Me.lblSymbol.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSymbol.Location = New System.Drawing.Point(226, 12)
        Me.lblSymbol.Name = "lblSymbol"
        Me.lblSymbol.Size = New System.Drawing.Size(47, 13)
        Me.lblSymbol.TabIndex = 6
        Me.lblSymbol.Text = "Symbol"
        '
        'tdbExamples
        '
        Me.tdbExamples.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.tdbExamples.BackColor = System.Drawing.Color.Beige
        Me.tdbExamples.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tdbExamples.FlatStyle = C1.Win.C1TrueDBGrid.FlatModeEnum.Standard
        Me.tdbExamples.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbExamples.Images.Add(CType(resources.GetObject("tdbExamples.Images"), System.Drawing.Image))
        Me.tdbExamples.Location = New System.Drawing.Point(5, 40)
        Me.tdbExamples.Name = "tdbExamples"
        Me.tdbExamples.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbExamples.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbExamples.PreviewInfo.ZoomFactor = 75
        Me.tdbExamples.PrintInfo.PageSettings = CType(resources.GetObject("tdbExamples.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbExamples.Size = New System.Drawing.Size(215, 487)
        Me.tdbExamples.TabAction = C1.Win.C1TrueDBGrid.TabActionEnum.GridNavigation
        Me.tdbExamples.TabIndex = 7
        Me.tdbExamples.Text = "C1TrueDBGrid1"
        Me.tdbExamples.PropBag = resources.GetString("tdbExamples.PropBag")
        '
        'cmbPatterns
        '
        Me.cmbPatterns.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbPatterns.Location = New System.Drawing.Point(611, 10)
        Me.cmbPatterns.Name = "cmbPatterns"
        Me.cmbPatterns.Size = New System.Drawing.Size(366, 21)
        Me.cmbPatterns.TabIndex = 8
        Me.cmbPatterns.Visible = False
        '
        'frmPatternExamples
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(981, 530)
        Me.Controls.Add(Me.cmbPatterns)
        Me.Controls.Add(Me.tdbExamples)
        Me.Controls.Add(Me.lblSymbol)
        Me.Controls.Add(Me.cmdDefinition)
        Me.Controls.Add(Me.lblDescription)
        Me.Controls.Add(Me.lblExampleNr)
        Me.Controls.Add(Me.cmdForward)
        Me.Controls.Add(Me.cmdBack)
        Me.Controls.Add(Me.picChart)
        Me.Name = "frmPatternExamples"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Pattern Examples"
        CType(Me.picChart, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tdbExamples, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents picChart As System.Windows.Forms.PictureBox
    Friend WithEvents cmdBack As System.Windows.Forms.Button
    Friend WithEvents cmdForward As System.Windows.Forms.Button
    Friend WithEvents lblExampleNr As System.Windows.Forms.Label
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents cmdDefinition As System.Windows.Forms.Button
    Friend WithEvents lblSymbol As System.Windows.Forms.Label
    Friend WithEvents tdbExamples As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents cmbPatterns As System.Windows.Forms.ComboBox
End Class
