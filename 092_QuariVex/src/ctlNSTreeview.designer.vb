<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlNSTreeview
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents tvTreeView As QuariVex.ctlNSTreeviewSimple
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents pnlControlOutline As System.Windows.Forms.Panel
    Friend WithEvents scrControlVScroll As System.Windows.Forms.VScrollBar
    Friend WithEvents pnlSymbolCountLabels As System.Windows.Forms.Panel
    Friend WithEvents imlIconsImageList As System.Windows.Forms.ImageList
    Friend WithEvents imlStateImageList As System.Windows.Forms.ImageList

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ctlNSTreeview))
        Me.tvTreeView = New QuariVex.ctlNSTreeviewSimple()
        Me.imlIconsImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.imlStateImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.pnlControlOutline = New System.Windows.Forms.Panel()
        Me.scrControlVScroll = New System.Windows.Forms.VScrollBar()
        Me.pnlSymbolCountLabels = New System.Windows.Forms.Panel()
        Me.pnlControlOutline.SuspendLayout
        Me.SuspendLayout
        '
        'tvTreeView
        '
        Me.tvTreeView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.tvTreeView.BackColor = System.Drawing.SystemColors.Window
        Me.tvTreeView.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tvTreeView.CheckBoxes = true
        Me.tvTreeView.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.tvTreeView.FullRowSelect = true
        Me.tvTreeView.HideSelection = false
        Me.tvTreeView.ImageList = Me.imlIconsImageList
        Me.tvTreeView.ItemHeight = 16
        Me.tvTreeView.Location = New System.Drawing.Point(0, 0)
        Me.tvTreeView.Name = "tvTreeView"
        Me.tvTreeView.Scrollable = false
        Me.tvTreeView.Size = New System.Drawing.Size(336, 356)
        Me.tvTreeView.TabIndex = 0
        '
        'imlIconsImageList
        '
        Me.imlIconsImageList.ImageSize = New System.Drawing.Size(16, 16)
        Me.imlIconsImageList.ImageStream = CType(resources.GetObject("imlIconsImageList.ImageStream"),System.Windows.Forms.ImageListStreamer)
        Me.imlIconsImageList.TransparentColor = System.Drawing.Color.Transparent
        '
        'imlStateImageList
        '
        Me.imlStateImageList.ImageSize = New System.Drawing.Size(16, 16)
        Me.imlStateImageList.ImageStream = CType(resources.GetObject("imlStateImageList.ImageStream"),System.Windows.Forms.ImageListStreamer)
        Me.imlStateImageList.TransparentColor = System.Drawing.Color.Transparent
        '
        'pnlControlOutline
        '
        Me.pnlControlOutline.BackColor = System.Drawing.SystemColors.Window
        Me.pnlControlOutline.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlControlOutline.Controls.Add(Me.scrControlVScroll)
        Me.pnlControlOutline.Controls.Add(Me.pnlSymbolCountLabels)
        Me.pnlControlOutline.Controls.Add(Me.tvTreeView)
        Me.pnlControlOutline.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlControlOutline.Location = New System.Drawing.Point(0, 0)
        Me.pnlControlOutline.Name = "pnlControlOutline"
        Me.pnlControlOutline.Size = New System.Drawing.Size(360, 360)
        Me.pnlControlOutline.TabIndex = 3
        '
        'scrControlVScroll
        '
        Me.scrControlVScroll.Dock = System.Windows.Forms.DockStyle.Right
        Me.scrControlVScroll.LargeChange = 5
        Me.scrControlVScroll.Location = New System.Drawing.Point(340, 0)
        Me.scrControlVScroll.Maximum = 500
        Me.scrControlVScroll.Name = "scrControlVScroll"
        Me.scrControlVScroll.Size = New System.Drawing.Size(16, 356)
        Me.scrControlVScroll.TabIndex = 1
        '
        'pnlSymbolCountLabels
        '
        Me.pnlSymbolCountLabels.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.pnlSymbolCountLabels.BackColor = System.Drawing.SystemColors.Window
        Me.pnlSymbolCountLabels.Location = New System.Drawing.Point(296, 0)
        Me.pnlSymbolCountLabels.Name = "pnlSymbolCountLabels"
        Me.pnlSymbolCountLabels.Size = New System.Drawing.Size(60, 356)
        Me.pnlSymbolCountLabels.TabIndex = 2
        '
        'ctlNSTreeview
        '
        Me.AllowDrop = true
        Me.Controls.Add(Me.pnlControlOutline)
        Me.Name = "ctlNSTreeview"
        Me.Size = New System.Drawing.Size(360, 360)
        Me.pnlControlOutline.ResumeLayout(false)
        Me.ResumeLayout(false)

End Sub

End Class
