Partial Class frmBlockFilterProbe
    Inherits ZenveLor.frmBase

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

    Friend WithEvents tdbFilters As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents fraFilterConsensus As System.Windows.Forms.GroupBox
    Friend WithEvents lblFilterConsensus As System.Windows.Forms.Label
    Friend WithEvents lblNumShorts As System.Windows.Forms.Label
    Friend WithEvents lblNumLongs As System.Windows.Forms.Label
    Friend WithEvents lblNumFilters As System.Windows.Forms.Label
    Friend WithEvents lblIncommingSig As System.Windows.Forms.Label
    Friend WithEvents lblResultSig As System.Windows.Forms.Label
    Friend WithEvents picIncommingSig As System.Windows.Forms.PictureBox
    Friend WithEvents picResultSig As System.Windows.Forms.PictureBox
    Friend WithEvents pnlFilterConsensus As System.Windows.Forms.Panel
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBlockFilterProbe))
        Me.tdbFilters = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.cmdOK = New System.Windows.Forms.Button
        Me.fraFilterConsensus = New System.Windows.Forms.GroupBox
        Me.lblFilterConsensus = New System.Windows.Forms.Label
        Me.pnlFilterConsensus = New System.Windows.Forms.Panel
        Me.lblNumFilters = New System.Windows.Forms.Label
        Me.lblNumShorts = New System.Windows.Forms.Label
        Me.lblNumLongs = New System.Windows.Forms.Label
        Me.lblIncommingSig = New System.Windows.Forms.Label
        Me.lblResultSig = New System.Windows.Forms.Label
        Me.picIncommingSig = New System.Windows.Forms.PictureBox
        Me.picResultSig = New System.Windows.Forms.PictureBox
        CType(Me.tdbFilters, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraFilterConsensus.SuspendLayout()
        CType(Me.picIncommingSig, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picResultSig, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tdbFilters
        '
        Me.tdbFilters.AllowColMove = False
        Me.tdbFilters.AllowColSelect = False
        Me.tdbFilters.AllowRowSizing = C1.Win.C1TrueDBGrid.RowSizingEnum.None
        Me.tdbFilters.AllowUpdate = False
        Me.tdbFilters.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tdbFilters.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tdbFilters.DirectionAfterEnter = C1.Win.C1TrueDBGrid.DirectionAfterEnterEnum.MoveDown
        Me.tdbFilters.ExtendRightColumn = True
        Me.tdbFilters.FlatStyle = C1.Win.C1TrueDBGrid.FlatModeEnum.Flat
        Me.tdbFilters.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbFilters.Images.Add(CType(resources.GetObject("tdbFilters.Images"), System.Drawing.Image))
        Me.tdbFilters.Location = New System.Drawing.Point(8, 8)
        Me.tdbFilters.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.NoMarquee
        Me.tdbFilters.MultiSelect = C1.Win.C1TrueDBGrid.MultiSelectEnum.None
        Me.tdbFilters.Name = "tdbFilters"
        Me.tdbFilters.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbFilters.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbFilters.PreviewInfo.ZoomFactor = 75
        Me.tdbFilters.PrintInfo.PageSettings = CType(resources.GetObject("tdbFilters.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbFilters.RecordSelectors = False
        Me.tdbFilters.Size = New System.Drawing.Size(392, 112)
        Me.tdbFilters.TabIndex = 1
        Me.tdbFilters.Text = "C1TrueDBGrid1"
        Me.tdbFilters.WrapCellPointer = True
        Me.tdbFilters.PropBag = resources.GetString("tdbFilters.PropBag")
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(332, 236)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 24)
        Me.cmdOK.TabIndex = 5
        Me.cmdOK.Text = "&OK"
        '
        'fraFilterConsensus
        '
        Me.fraFilterConsensus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraFilterConsensus.Controls.Add(Me.lblFilterConsensus)
        Me.fraFilterConsensus.Controls.Add(Me.pnlFilterConsensus)
        Me.fraFilterConsensus.Location = New System.Drawing.Point(8, 184)
        Me.fraFilterConsensus.Name = "fraFilterConsensus"
        Me.fraFilterConsensus.Size = New System.Drawing.Size(392, 44)
        Me.fraFilterConsensus.TabIndex = 10
        Me.fraFilterConsensus.TabStop = False
        Me.fraFilterConsensus.Text = "Entry filter consensus"
        '
        'lblFilterConsensus
        '
        Me.lblFilterConsensus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFilterConsensus.Location = New System.Drawing.Point(8, 20)
        Me.lblFilterConsensus.Name = "lblFilterConsensus"
        Me.lblFilterConsensus.Size = New System.Drawing.Size(360, 16)
        Me.lblFilterConsensus.TabIndex = 0
        Me.lblFilterConsensus.Text = "Filter Consensus information goes here."
        '
        'pnlFilterConsensus
        '
        Me.pnlFilterConsensus.BackColor = System.Drawing.Color.White
        Me.pnlFilterConsensus.Location = New System.Drawing.Point(368, 20)
        Me.pnlFilterConsensus.Name = "pnlFilterConsensus"
        Me.pnlFilterConsensus.Size = New System.Drawing.Size(16, 16)
        Me.pnlFilterConsensus.TabIndex = 30
        '
        'lblNumFilters
        '
        Me.lblNumFilters.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblNumFilters.Location = New System.Drawing.Point(12, 132)
        Me.lblNumFilters.Name = "lblNumFilters"
        Me.lblNumFilters.Size = New System.Drawing.Size(144, 16)
        Me.lblNumFilters.TabIndex = 22
        Me.lblNumFilters.Text = "# of Filters:"
        '
        'lblNumShorts
        '
        Me.lblNumShorts.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblNumShorts.Location = New System.Drawing.Point(12, 164)
        Me.lblNumShorts.Name = "lblNumShorts"
        Me.lblNumShorts.Size = New System.Drawing.Size(144, 16)
        Me.lblNumShorts.TabIndex = 21
        Me.lblNumShorts.Text = "# of Short Filters:"
        '
        'lblNumLongs
        '
        Me.lblNumLongs.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblNumLongs.Location = New System.Drawing.Point(12, 148)
        Me.lblNumLongs.Name = "lblNumLongs"
        Me.lblNumLongs.Size = New System.Drawing.Size(144, 16)
        Me.lblNumLongs.TabIndex = 20
        Me.lblNumLongs.Text = "# of Long Filters:"
        '
        'lblIncommingSig
        '
        Me.lblIncommingSig.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblIncommingSig.Location = New System.Drawing.Point(244, 132)
        Me.lblIncommingSig.Name = "lblIncommingSig"
        Me.lblIncommingSig.Size = New System.Drawing.Size(104, 16)
        Me.lblIncommingSig.TabIndex = 23
        Me.lblIncommingSig.Text = "Incomming Signal:"
        '
        'lblResultSig
        '
        Me.lblResultSig.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblResultSig.Location = New System.Drawing.Point(244, 148)
        Me.lblResultSig.Name = "lblResultSig"
        Me.lblResultSig.Size = New System.Drawing.Size(104, 16)
        Me.lblResultSig.TabIndex = 24
        Me.lblResultSig.Text = "Resulting Signal:"
        '
        'picIncommingSig
        '
        Me.picIncommingSig.Location = New System.Drawing.Point(356, 132)
        Me.picIncommingSig.Name = "picIncommingSig"
        Me.picIncommingSig.Size = New System.Drawing.Size(16, 16)
        Me.picIncommingSig.TabIndex = 28
        Me.picIncommingSig.TabStop = False
        '
        'picResultSig
        '
        Me.picResultSig.Location = New System.Drawing.Point(356, 148)
        Me.picResultSig.Name = "picResultSig"
        Me.picResultSig.Size = New System.Drawing.Size(16, 16)
        Me.picResultSig.TabIndex = 29
        Me.picResultSig.TabStop = False
        '
        'frmBlockFilterProbe
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(404, 266)
        Me.Controls.Add(Me.picResultSig)
        Me.Controls.Add(Me.picIncommingSig)
        Me.Controls.Add(Me.lblResultSig)
        Me.Controls.Add(Me.lblIncommingSig)
        Me.Controls.Add(Me.lblNumFilters)
        Me.Controls.Add(Me.lblNumShorts)
        Me.Controls.Add(Me.lblNumLongs)
        Me.Controls.Add(Me.fraFilterConsensus)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.tdbFilters)
        Me.MinimumSize = New System.Drawing.Size(412, 300)
        Me.Name = "frmBlockFilterProbe"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Filters Vote Probe"
        CType(Me.tdbFilters, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraFilterConsensus.ResumeLayout(False)
        CType(Me.picIncommingSig, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picResultSig, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
