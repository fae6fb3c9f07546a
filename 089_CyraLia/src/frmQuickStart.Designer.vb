<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmQuickStart
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmQuickStart))
        Me.cmdVideoOverview = New System.Windows.Forms.Button()
        Me.cmdVideoTrade = New System.Windows.Forms.Button()
        Me.cmdVideoMap = New System.Windows.Forms.Button()
        Me.cmdVideoSymbolList = New System.Windows.Forms.Button()
        Me.cmdVideoCharting = New System.Windows.Forms.Button()
        Me.linkHelpCenter = New System.Windows.Forms.LinkLabel()
        Me.chkShowQuickstart = New System.Windows.Forms.CheckBox()
        Me.tmrFront = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'cmdVideoOverview
        '
        Me.cmdVideoOverview.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdVideoOverview.Location = New System.Drawing.Point(573, 258)
        Me.cmdVideoOverview.Name = "cmdVideoOverview"
        Me.cmdVideoOverview.Size = New System.Drawing.Size(171, 34)
        Me.cmdVideoOverview.TabIndex = 0
        Me.cmdVideoOverview.Text = "VelmeVik Overview"
        Me.cmdVideoOverview.UseVisualStyleBackColor = True
        '
        'cmdVideoTrade
        '
        Me.cmdVideoTrade.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdVideoTrade.Location = New System.Drawing.Point(573, 298)
        Me.cmdVideoTrade.Name = "cmdVideoTrade"
        Me.cmdVideoTrade.Size = New System.Drawing.Size(171, 34)
        Me.cmdVideoTrade.TabIndex = 1
        Me.cmdVideoTrade.Text = "How to Place a Trade"
        Me.cmdVideoTrade.UseVisualStyleBackColor = True
        '
        'cmdVideoMap
        '
        Me.cmdVideoMap.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdVideoMap.Location = New System.Drawing.Point(573, 378)
        Me.cmdVideoMap.Name = "cmdVideoMap"
        Me.cmdVideoMap.Size = New System.Drawing.Size(171, 34)
        Me.cmdVideoMap.TabIndex = 2
        Me.cmdVideoMap.Text = "Navigating the Map"
        Me.cmdVideoMap.UseVisualStyleBackColor = True
        '
        'cmdVideoSymbolList
        '
        Me.cmdVideoSymbolList.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdVideoSymbolList.Location = New System.Drawing.Point(573, 418)
        Me.cmdVideoSymbolList.Name = "cmdVideoSymbolList"
        Me.cmdVideoSymbolList.Size = New System.Drawing.Size(171, 34)
        Me.cmdVideoSymbolList.TabIndex = 3
        Me.cmdVideoSymbolList.Text = "Exploring the Symbol List"
        Me.cmdVideoSymbolList.UseVisualStyleBackColor = True
        '
        'cmdVideoCharting
        '
        Me.cmdVideoCharting.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.cmdVideoCharting.Location = New System.Drawing.Point(573, 338)
        Me.cmdVideoCharting.Name = "cmdVideoCharting"
        Me.cmdVideoCharting.Size = New System.Drawing.Size(171, 34)
        Me.cmdVideoCharting.TabIndex = 4
        Me.cmdVideoCharting.Text = "Charting Features"
        Me.cmdVideoCharting.UseVisualStyleBackColor = True
        '
        'linkHelpCenter
        '
        Me.linkHelpCenter.AutoSize = True
        Me.linkHelpCenter.BackColor = System.Drawing.Color.Transparent
        Me.linkHelpCenter.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.linkHelpCenter.LinkColor = System.Drawing.Color.FromArgb(CType(CType(96, Byte), Integer), CType(CType(96, Byte), Integer), CType(CType(96, Byte), Integer))
        Me.linkHelpCenter.Location = New System.Drawing.Point(134, 441)
        Me.linkHelpCenter.Name = "linkHelpCenter"
        Me.linkHelpCenter.Size = New System.Drawing.Size(321, 24)
        Me.linkHelpCenter.TabIndex = 5
        Me.linkHelpCenter.TabStop = True
        Me.linkHelpCenter.Text = "Getting Started with VelmeVik."
        '
        'chkShowQuickstart
        '
        Me.chkShowQuickstart.AutoSize = True
        Me.chkShowQuickstart.BackColor = System.Drawing.Color.Transparent
        Me.chkShowQuickstart.Location = New System.Drawing.Point(140, 497)
        Me.chkShowQuickstart.Name = "chkShowQuickstart"
        Me.chkShowQuickstart.Size = New System.Drawing.Size(153, 17)
        Me.chkShowQuickstart.TabIndex = 6
        Me.chkShowQuickstart.Text = "Show Quickstart at Startup"
        Me.chkShowQuickstart.UseVisualStyleBackColor = False
        '
        'tmrFront
        '
        Me.tmrFront.Interval = 2000
        '
        'frmQuickStart
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(942, 603)
        Me.Controls.Add(Me.chkShowQuickstart)
        Me.Controls.Add(Me.linkHelpCenter)
        Me.Controls.Add(Me.cmdVideoCharting)
        Me.Controls.Add(Me.cmdVideoSymbolList)
        Me.Controls.Add(Me.cmdVideoMap)
        Me.Controls.Add(Me.cmdVideoTrade)
        Me.Controls.Add(Me.cmdVideoOverview)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "frmQuickStart"
        Me.Text = "QuickStart"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdVideoOverview As System.Windows.Forms.Button
    Friend WithEvents cmdVideoTrade As System.Windows.Forms.Button
    Friend WithEvents cmdVideoMap As System.Windows.Forms.Button
    Friend WithEvents cmdVideoSymbolList As System.Windows.Forms.Button
    Friend WithEvents cmdVideoCharting As System.Windows.Forms.Button
    Friend WithEvents linkHelpCenter As System.Windows.Forms.LinkLabel
    Friend WithEvents chkShowQuickstart As System.Windows.Forms.CheckBox
    Friend WithEvents tmrFront As System.Windows.Forms.Timer
End Class
