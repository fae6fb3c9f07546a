Option Strict Off
Option Explicit On
Partial Class frmReport
    Inherits ZenveLor.frmBase

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents crvReport As CrystalDecisions.Windows.Forms.CrystalReportViewer
    Friend WithEvents lblSortBy As System.Windows.Forms.Label
    Friend WithEvents lstSortFields As System.Windows.Forms.ComboBox
    Friend WithEvents lblSortDirection As System.Windows.Forms.Label
    Friend WithEvents lstDirection As System.Windows.Forms.ComboBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.crvReport = New CrystalDecisions.Windows.Forms.CrystalReportViewer
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblSortBy = New System.Windows.Forms.Label
        Me.lstSortFields = New System.Windows.Forms.ComboBox
        Me.lblSortDirection = New System.Windows.Forms.Label
        Me.lstDirection = New System.Windows.Forms.ComboBox
        Me.SuspendLayout()
        '
        'crvReport
        '
        Me.crvReport.ActiveViewIndex = -1
        Me.crvReport.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.crvReport.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.crvReport.DisplayGroupTree = False
        Me.crvReport.Location = New System.Drawing.Point(0, 30)
        Me.crvReport.Name = "crvReport"
        Me.crvReport.SelectionFormula = ""
        Me.crvReport.ShowGroupTreeButton = False
        Me.crvReport.ShowRefreshButton = False
        Me.crvReport.Size = New System.Drawing.Size(528, 378)
        Me.crvReport.TabIndex = 0
        Me.crvReport.ViewTimeSelectionFormula = ""
        '
        'lblSortBy
        '
        Me.lblSortBy.AutoSize = True
        Me.lblSortBy.Location = New System.Drawing.Point(4, 8)
        Me.lblSortBy.Name = "lblSortBy"
        Me.lblSortBy.Size = New System.Drawing.Size(44, 13)
        Me.lblSortBy.TabIndex = 1
        Me.lblSortBy.Text = "Sort By:"
        '
        'lstSortFields
        '
        Me.lstSortFields.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.lstSortFields.FormattingEnabled = True
        Me.lstSortFields.Location = New System.Drawing.Point(52, 4)
        Me.lstSortFields.Name = "lstSortFields"
        Me.lstSortFields.Size = New System.Drawing.Size(160, 21)
        Me.lstSortFields.TabIndex = 0
        '
        'lblSortDirection
        '
        Me.lblSortDirection.AutoSize = True
        Me.lblSortDirection.Location = New System.Drawing.Point(220, 8)
        Me.lblSortDirection.Name = "lblSortDirection"
        Me.lblSortDirection.Size = New System.Drawing.Size(52, 13)
        Me.lblSortDirection.TabIndex = 3
        Me.lblSortDirection.Text = "Direction:"
        '
        'lstDirection
        '
        Me.lstDirection.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.lstDirection.FormattingEnabled = True
        Me.lstDirection.Items.AddRange(New Object() {"Ascending", "Descending"})
        Me.lstDirection.Location = New System.Drawing.Point(276, 4)
        Me.lstDirection.Name = "lstDirection"
        Me.lstDirection.Size = New System.Drawing.Size(108, 21)
        Me.lstDirection.TabIndex = 1
        '
        'frmReport
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(526, 407)
        Me.Controls.Add(Me.crvReport)
        Me.Controls.Add(Me.lstDirection)
        Me.Controls.Add(Me.lblSortDirection)
        Me.Controls.Add(Me.lstSortFields)
        Me.Controls.Add(Me.lblSortBy)
        Me.MinimumSize = New System.Drawing.Size(430, 380)
        Me.Name = "frmReport"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "frmReports"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
