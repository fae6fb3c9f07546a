<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBlockGASignalsProbeBins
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

    Friend WithEvents tdbBins As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBlockGASignalsProbeBins))
        Me.tdbBins = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
        Me.cmdOK = New System.Windows.Forms.Button
        CType(Me.tdbBins, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tdbBins
        '
        Me.tdbBins.AllowColMove = False
        Me.tdbBins.AllowColSelect = False
        Me.tdbBins.AllowRowSelect = False
        Me.tdbBins.AllowRowSizing = C1.Win.C1TrueDBGrid.RowSizingEnum.None
        Me.tdbBins.AllowSort = False
        Me.tdbBins.AllowUpdate = False
        Me.tdbBins.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tdbBins.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.tdbBins.DirectionAfterEnter = C1.Win.C1TrueDBGrid.DirectionAfterEnterEnum.MoveDown
        Me.tdbBins.ExtendRightColumn = True
        Me.tdbBins.FlatStyle = C1.Win.C1TrueDBGrid.FlatModeEnum.Standard
        Me.tdbBins.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbBins.Images.Add(CType(resources.GetObject("tdbBins.Images"), System.Drawing.Image))
        Me.tdbBins.Location = New System.Drawing.Point(4, 8)
        Me.tdbBins.MarqueeStyle = C1.Win.C1TrueDBGrid.MarqueeEnum.HighlightRow
        Me.tdbBins.MultiSelect = C1.Win.C1TrueDBGrid.MultiSelectEnum.None
        Me.tdbBins.Name = "tdbBins"
        Me.tdbBins.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbBins.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbBins.PreviewInfo.ZoomFactor = 75
        Me.tdbBins.PrintInfo.PageSettings = CType(resources.GetObject("tdbBins.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbBins.RecordSelectors = False
        Me.tdbBins.Size = New System.Drawing.Size(324, 320)
        Me.tdbBins.TabIndex = 1
        Me.tdbBins.Text = "c"
        Me.tdbBins.WrapCellPointer = True
        Me.tdbBins.PropBag = resources.GetString("tdbBins.PropBag")
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(260, 332)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(64, 24)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Text = "&OK"
        '
        'frmBlockGASignalsProbeBins
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.ClientSize = New System.Drawing.Size(332, 362)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.tdbBins)
        Me.Name = "frmBlockGASignalsProbeBins"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Gene's Bins"
        CType(Me.tdbBins, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
