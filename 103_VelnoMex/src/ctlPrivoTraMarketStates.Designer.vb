<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlPrivoTraMarketStates
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlPrivoTraMarketStates))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.txtMarketSymbol = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtMarketCondition = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdUp = New System.Windows.Forms.Button()
        Me.cmdDown = New System.Windows.Forms.Button()
        Me.cmdDelete = New System.Windows.Forms.Button()
        Me.cmdNew = New System.Windows.Forms.Button()
        Me.tdbMarketStates = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
        Me.GroupBox1.SuspendLayout()
        CType(Me.tdbMarketStates, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.txtMarketSymbol)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.txtMarketCondition)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.cmdUp)
        Me.GroupBox1.Controls.Add(Me.cmdDown)
        Me.GroupBox1.Controls.Add(Me.cmdDelete)
        Me.GroupBox1.Controls.Add(Me.cmdNew)
        Me.GroupBox1.Controls.Add(Me.tdbMarketStates)
        Me.GroupBox1.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(339, 368)
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Market States"
        '
        'txtMarketSymbol
        '
        Me.txtMarketSymbol.Location = New System.Drawing.Point(102, 49)
        Me.txtMarketSymbol.Name = "txtMarketSymbol"
        Me.txtMarketSymbol.Size = New System.Drawing.Size(54, 20)
        Me.txtMarketSymbol.TabIndex = 14
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 52)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(80, 13)
        Me.Label2.TabIndex = 13
        Me.Label2.Text = "Market Symbol:"
        '
        'txtMarketCondition
        '
        Me.txtMarketCondition.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtMarketCondition.Location = New System.Drawing.Point(102, 23)
        Me.txtMarketCondition.Name = "txtMarketCondition"
        Me.txtMarketCondition.Size = New System.Drawing.Size(231, 20)
        Me.txtMarketCondition.TabIndex = 12
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(90, 13)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "Market Condition:"
        '
        'cmdUp
        '
        Me.cmdUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdUp.Location = New System.Drawing.Point(79, 339)
        Me.cmdUp.Name = "cmdUp"
        Me.cmdUp.Size = New System.Drawing.Size(26, 23)
        Me.cmdUp.TabIndex = 10
        Me.cmdUp.Text = "↑"
        Me.cmdUp.UseVisualStyleBackColor = True
        '
        'cmdDown
        '
        Me.cmdDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdDown.Location = New System.Drawing.Point(111, 339)
        Me.cmdDown.Name = "cmdDown"
        Me.cmdDown.Size = New System.Drawing.Size(26, 23)
        Me.cmdDown.TabIndex = 9
        Me.cmdDown.Text = "↓"
        Me.cmdDown.UseVisualStyleBackColor = True
        '
        'cmdDelete
        '
        Me.cmdDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDelete.Location = New System.Drawing.Point(281, 339)
        Me.cmdDelete.Name = "cmdDelete"
        Me.cmdDelete.Size = New System.Drawing.Size(52, 23)
        Me.cmdDelete.TabIndex = 8
        Me.cmdDelete.Text = "Delete"
        Me.cmdDelete.UseVisualStyleBackColor = True
        '
        'cmdNew
        '
        Me.cmdNew.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdNew.Location = New System.Drawing.Point(6, 339)
        Me.cmdNew.Name = "cmdNew"
        Me.cmdNew.Size = New System.Drawing.Size(52, 23)
        Me.cmdNew.TabIndex = 6
        Me.cmdNew.Text = "New"
        Me.cmdNew.UseVisualStyleBackColor = True
        '
        'tdbMarketStates
        '
        Me.tdbMarketStates.AllowArrows = False
        Me.tdbMarketStates.AllowColMove = False
        Me.tdbMarketStates.AllowColSelect = False
        Me.tdbMarketStates.AllowFilter = False
        Me.tdbMarketStates.AllowSort = False
        Me.tdbMarketStates.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tdbMarketStates.ExtendRightColumn = True
        Me.tdbMarketStates.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbMarketStates.Images.Add(CType(resources.GetObject("tdbMarketStates.Images"), System.Drawing.Image))
        Me.tdbMarketStates.Location = New System.Drawing.Point(6, 86)
        Me.tdbMarketStates.Name = "tdbMarketStates"
        Me.tdbMarketStates.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbMarketStates.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbMarketStates.PreviewInfo.ZoomFactor = 75.0R
        Me.tdbMarketStates.PrintInfo.PageSettings = CType(resources.GetObject("tdbMarketStates.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbMarketStates.RecordSelectors = False
        Me.tdbMarketStates.Size = New System.Drawing.Size(327, 247)
        Me.tdbMarketStates.TabIndex = 5
        Me.tdbMarketStates.PropBag = resources.GetString("tdbMarketStates.PropBag")
        '
        'ctlPrivoTraMarketStates
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "ctlPrivoTraMarketStates"
        Me.Size = New System.Drawing.Size(345, 371)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.tdbMarketStates, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cmdUp As System.Windows.Forms.Button
    Friend WithEvents cmdDown As System.Windows.Forms.Button
    Friend WithEvents cmdDelete As System.Windows.Forms.Button
    Friend WithEvents cmdNew As System.Windows.Forms.Button
    Friend WithEvents tdbMarketStates As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents txtMarketSymbol As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtMarketCondition As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
End Class
