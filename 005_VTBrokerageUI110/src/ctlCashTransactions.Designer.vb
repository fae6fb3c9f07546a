Partial Friend Class ctlCashTransactions
    Inherits ZenveLor.ctlBase

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents tdbCashTrans As C1.Win.C1TrueDBGrid.C1TrueDBGrid
    Friend WithEvents cmdEditEntry As System.Windows.Forms.Button
    Friend WithEvents cmdDeleteEntry As System.Windows.Forms.Button
    Friend WithEvents mnuTransactions As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuAddEntry As System.Windows.Forms.MenuItem
    Friend WithEvents mnuEditEntry As System.Windows.Forms.MenuItem
    Friend WithEvents mnuDeleteEntry As System.Windows.Forms.MenuItem
    Friend WithEvents cmdAddEntry As System.Windows.Forms.Button
    Friend WithEvents ttMain As System.Windows.Forms.ToolTip

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctlCashTransactions))
        Me.tdbCashTrans = New C1.Win.C1TrueDBGrid.C1TrueDBGrid()
        Me.mnuTransactions = New System.Windows.Forms.ContextMenu()
        Me.mnuAddEntry = New System.Windows.Forms.MenuItem()
        Me.mnuEditEntry = New System.Windows.Forms.MenuItem()
        Me.mnuDeleteEntry = New System.Windows.Forms.MenuItem()
        Me.cmdAddEntry = New System.Windows.Forms.Button()
        Me.cmdEditEntry = New System.Windows.Forms.Button()
        Me.cmdDeleteEntry = New System.Windows.Forms.Button()
        Me.ttMain = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.tdbCashTrans, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tdbCashTrans
        '
        Me.tdbCashTrans.AllowColMove = False
        Me.tdbCashTrans.AllowColSelect = False
        Me.tdbCashTrans.AllowFilter = False
        Me.tdbCashTrans.AllowRowSelect = False
        Me.tdbCashTrans.AllowSort = False
        Me.tdbCashTrans.AllowUpdate = False
        Me.tdbCashTrans.AllowUpdateOnBlur = False
        Me.tdbCashTrans.Anchor = (((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right)
        Me.tdbCashTrans.ExtendRightColumn = True
        Me.tdbCashTrans.GroupByCaption = "Drag a column header here to group by that column"
        Me.tdbCashTrans.Images.Add(CType(resources.GetObject("tdbCashTrans.Images"), System.Drawing.Image))
        Me.tdbCashTrans.Location = New System.Drawing.Point(2, 4)
        Me.tdbCashTrans.Name = "tdbCashTrans"
        Me.tdbCashTrans.PreviewInfo.Location = New System.Drawing.Point(0, 0)
        Me.tdbCashTrans.PreviewInfo.Size = New System.Drawing.Size(0, 0)
        Me.tdbCashTrans.PreviewInfo.ZoomFactor = 75
        Me.tdbCashTrans.PrintInfo.PageSettings = CType(resources.GetObject("tdbCashTrans.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
        Me.tdbCashTrans.RecordSelectors = False
        Me.tdbCashTrans.Size = New System.Drawing.Size(416, 282)
        Me.tdbCashTrans.TabIndex = 4
        Me.tdbCashTrans.Text = "Pending Alerts"
        Me.tdbCashTrans.PropBag = resources.GetString("tdbCashTrans.PropBag")
        '
        'mnuTransactions
        '
        Me.mnuTransactions.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAddEntry, Me.mnuEditEntry, Me.mnuDeleteEntry})
        '
        'mnuAddEntry
        '
        Me.mnuAddEntry.Index = 0
        Me.mnuAddEntry.Text = "Add Entry"
        '
        'mnuEditEntry
        '
        Me.mnuEditEntry.Index = 1
        Me.mnuEditEntry.Text = "Edit Entry"
        '
        'mnuDeleteEntry
        '
        Me.mnuDeleteEntry.Index = 2
        Me.mnuDeleteEntry.Text = "Delete Entry"
        '
        'cmdAddEntry
        '
        Me.cmdAddEntry.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmdAddEntry.Location = New System.Drawing.Point(422, 4)
        Me.cmdAddEntry.Name = "cmdAddEntry"
        Me.cmdAddEntry.Size = New System.Drawing.Size(96, 24)
        Me.cmdAddEntry.TabIndex = 7
        Me.cmdAddEntry.Text = "&Add Entry"
        '
        'cmdEditEntry
        '
        Me.cmdEditEntry.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmdEditEntry.Enabled = False
        Me.cmdEditEntry.Location = New System.Drawing.Point(422, 32)
        Me.cmdEditEntry.Name = "cmdEditEntry"
        Me.cmdEditEntry.Size = New System.Drawing.Size(96, 24)
        Me.cmdEditEntry.TabIndex = 9
        Me.cmdEditEntry.Text = "&Edit Entry"
        '
        'cmdDeleteEntry
        '
        Me.cmdDeleteEntry.Anchor = (System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right)
        Me.cmdDeleteEntry.Enabled = False
        Me.cmdDeleteEntry.Location = New System.Drawing.Point(422, 60)
        Me.cmdDeleteEntry.Name = "cmdDeleteEntry"
        Me.cmdDeleteEntry.Size = New System.Drawing.Size(96, 24)
        Me.cmdDeleteEntry.TabIndex = 10
        Me.cmdDeleteEntry.Text = "&Delete Entry"
        '
        'ctlCashTransactions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.Controls.Add(Me.tdbCashTrans)
        Me.Controls.Add(Me.cmdDeleteEntry)
        Me.Controls.Add(Me.cmdEditEntry)
        Me.Controls.Add(Me.cmdAddEntry)
        Me.Name = "ctlCashTransactions"
        Me.Size = New System.Drawing.Size(520, 288)
        CType(Me.tdbCashTrans, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
