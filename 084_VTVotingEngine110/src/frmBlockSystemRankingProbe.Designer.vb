Partial Class frmBlockSystemRankingProbe

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Friend WithEvents tdbSystems As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents lblMinAPR As System.Windows.Forms.Label
    Friend WithEvents lblMinHitRate As System.Windows.Forms.Label
    Friend WithEvents lblMaxNumSystems As System.Windows.Forms.Label
    Friend WithEvents lblMinNumSignals As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBlockSystemRankingProbe))
        Me.tdbSystems = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.lblMinHitRate = New System.Windows.Forms.Label()
        Me.lblMinAPR = New System.Windows.Forms.Label()
        Me.lblMinNumSignals = New System.Windows.Forms.Label()
        Me.lblMaxNumSystems = New System.Windows.Forms.Label()
        CType(Me.tdbSystems, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tdbSystems
        '
        Me.tdbSystems.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tdbSystems.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tdbSystems.ExtendRightColumn = True
        Me.tdbSystems.FlatStyle = C1.Win.C1TrueDBGrid.FlatModeEnum.Standard
        Me.tdbSystems.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbSystems.Images.Add(CType(resources.GetObject("tdbSystems.Images"), System.Drawing.Image))
        Me.tdbSystems.Location = New System.Drawing.Point(8, 48)
        Me.tdbSystems.Name = "tdbSystems"
        Me.tdbSystems.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbSystems.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbSystems.PreviewInfo.ZoomFactor = 75.0R
        Me.tdbSystems.PrintInfo.PageSettings = CType(resources.GetObject("tdbSystems.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbSystems.RecordSelectors = False
        Me.tdbSystems.Size = New System.Drawing.Size(640, 200)
        Me.tdbSystems.TabIndex = 12
        Me.tdbSystems.PropBag = resources.GetString("tdbSystems.PropBag")
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(574, 256)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 24)
        Me.cmdOK.TabIndex = 11
        Me.cmdOK.Text = "&OK"
        '
        'lblMinHitRate
        '
        Me.lblMinHitRate.Location = New System.Drawing.Point(8, 8)
        Me.lblMinHitRate.Name = "lblMinHitRate"
        Me.lblMinHitRate.Size = New System.Drawing.Size(120, 16)
        Me.lblMinHitRate.TabIndex = 13
        Me.lblMinHitRate.Text = "Minimum Hit Rate:"
        '
        'lblMinAPR
        '
        Me.lblMinAPR.Location = New System.Drawing.Point(8, 24)
        Me.lblMinAPR.Name = "lblMinAPR"
        Me.lblMinAPR.Size = New System.Drawing.Size(200, 16)
        Me.lblMinAPR.TabIndex = 14
        Me.lblMinAPR.Text = "Minimum Annual Percentage Rate:"
        '
        'lblMinNumSignals
        '
        Me.lblMinNumSignals.Location = New System.Drawing.Point(352, 8)
        Me.lblMinNumSignals.Name = "lblMinNumSignals"
        Me.lblMinNumSignals.Size = New System.Drawing.Size(200, 16)
        Me.lblMinNumSignals.TabIndex = 15
        Me.lblMinNumSignals.Text = "Minimum Number of Signals:"
        '
        'lblMaxNumSystems
        '
        Me.lblMaxNumSystems.Location = New System.Drawing.Point(352, 24)
        Me.lblMaxNumSystems.Name = "lblMaxNumSystems"
        Me.lblMaxNumSystems.Size = New System.Drawing.Size(200, 16)
        Me.lblMaxNumSystems.TabIndex = 16
        Me.lblMaxNumSystems.Text = "Maximum Number of Systems:"
        '
        'frmBlockSystemRankingProbe
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(656, 288)
        Me.Controls.Add(Me.lblMaxNumSystems)
        Me.Controls.Add(Me.lblMinNumSignals)
        Me.Controls.Add(Me.lblMinAPR)
        Me.Controls.Add(Me.lblMinHitRate)
        Me.Controls.Add(Me.tdbSystems)
        Me.Controls.Add(Me.cmdOK)
        Me.MinimumSize = New System.Drawing.Size(664, 322)
        Me.Name = "frmBlockSystemRankingProbe"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Performance Vote Probe"
        CType(Me.tdbSystems, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
