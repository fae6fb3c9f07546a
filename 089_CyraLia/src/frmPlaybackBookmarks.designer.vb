<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPlaybackBookmarks
#Region " Windows Form Designer generated code "

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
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
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPlaybackBookmarks))
		Me.cmdCancel = New System.Windows.Forms.Button
		Me.cmdGO = New System.Windows.Forms.Button
		Me.tdbBookmarks = New C1.Win.C1TrueDBGrid.C1TrueDBGrid
		Me.fraAddBookmark = New System.Windows.Forms.GroupBox
		Me.dtPickerTime = New System.Windows.Forms.DateTimePicker
		Me.cmdAdd = New System.Windows.Forms.Button
		Me.CtlCmbPC1 = New VelnoMex.ctlCmbPC
		Me.dtPickerDate = New System.Windows.Forms.DateTimePicker
		Me.txtComment = New System.Windows.Forms.TextBox
		Me.lblComment = New System.Windows.Forms.Label
		Me.lblTimeFrame = New System.Windows.Forms.Label
		Me.lblDateTime = New System.Windows.Forms.Label
		Me.cmdDelete = New System.Windows.Forms.Button
		CType(Me.tdbBookmarks, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.fraAddBookmark.SuspendLayout()
		Me.SuspendLayout()
		'
		'cmdCancel
		'
		Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.cmdCancel.Location = New System.Drawing.Point(259, 320)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.Size = New System.Drawing.Size(67, 25)
		Me.cmdCancel.TabIndex = 1
		Me.cmdCancel.Text = "&Close"
		Me.cmdCancel.UseVisualStyleBackColor = True
		'
		'cmdGO
		'
		Me.cmdGO.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdGO.DialogResult = System.Windows.Forms.DialogResult.OK
		Me.cmdGO.Location = New System.Drawing.Point(332, 320)
		Me.cmdGO.Name = "cmdGO"
		Me.cmdGO.Size = New System.Drawing.Size(67, 24)
		Me.cmdGO.TabIndex = 2
		Me.cmdGO.Text = "GO"
		Me.cmdGO.UseVisualStyleBackColor = True
		'
		'tdbBookmarks
		'
		Me.tdbBookmarks.AllowColMove = False
		Me.tdbBookmarks.AllowColSelect = False
		Me.tdbBookmarks.AllowFilter = False
		Me.tdbBookmarks.AllowRowSelect = False
		Me.tdbBookmarks.AllowRowSizing = C1.Win.C1TrueDBGrid.RowSizingEnum.None
		Me.tdbBookmarks.AllowSort = False
		Me.tdbBookmarks.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
					Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.tdbBookmarks.ExtendRightColumn = True
		Me.tdbBookmarks.GroupByCaption = "Drag a column header here to group by that column"
		Me.tdbBookmarks.Images.Add(CType(resources.GetObject("tdbBookmarks.Images"), System.Drawing.Image))
		Me.tdbBookmarks.Location = New System.Drawing.Point(3, 150)
		Me.tdbBookmarks.MultiSelect = C1.Win.C1TrueDBGrid.MultiSelectEnum.Simple
		Me.tdbBookmarks.Name = "tdbBookmarks"
		Me.tdbBookmarks.PreviewInfo.Location = New System.Drawing.Point(0, 0)
		Me.tdbBookmarks.PreviewInfo.Size = New System.Drawing.Size(0, 0)
		Me.tdbBookmarks.PreviewInfo.ZoomFactor = 75
		Me.tdbBookmarks.PrintInfo.PageSettings = CType(resources.GetObject("tdbBookmarks.PrintInfo.PageSettings"), System.Drawing.Printing.PageSettings)
		Me.tdbBookmarks.RecordSelectors = False
		Me.tdbBookmarks.Size = New System.Drawing.Size(396, 164)
		Me.tdbBookmarks.TabIndex = 4
		Me.tdbBookmarks.Text = "C1TrueDBGrid1"
		Me.tdbBookmarks.PropBag = resources.GetString("tdbBookmarks.PropBag")
		'
		'fraAddBookmark
		'
		Me.fraAddBookmark.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.fraAddBookmark.Controls.Add(Me.dtPickerTime)
		Me.fraAddBookmark.Controls.Add(Me.cmdAdd)
		Me.fraAddBookmark.Controls.Add(Me.CtlCmbPC1)
		Me.fraAddBookmark.Controls.Add(Me.dtPickerDate)
		Me.fraAddBookmark.Controls.Add(Me.txtComment)
		Me.fraAddBookmark.Controls.Add(Me.lblComment)
		Me.fraAddBookmark.Controls.Add(Me.lblTimeFrame)
		Me.fraAddBookmark.Controls.Add(Me.lblDateTime)
		Me.fraAddBookmark.Location = New System.Drawing.Point(3, 12)
		Me.fraAddBookmark.Name = "fraAddBookmark"
		Me.fraAddBookmark.Size = New System.Drawing.Size(397, 132)
		Me.fraAddBookmark.TabIndex = 5
		Me.fraAddBookmark.TabStop = False
		Me.fraAddBookmark.Text = "Add Bookmark"
		'
		'dtPickerTime
		'
		Me.dtPickerTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
		Me.dtPickerTime.Location = New System.Drawing.Point(235, 17)
		Me.dtPickerTime.MinDate = New Date(1970, 1, 1, 0, 0, 0, 0)
		Me.dtPickerTime.Name = "dtPickerTime"
		Me.dtPickerTime.Size = New System.Drawing.Size(128, 20)
		Me.dtPickerTime.TabIndex = 1
		'
		'cmdAdd
		'
		Me.cmdAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdAdd.Location = New System.Drawing.Point(324, 101)
		Me.cmdAdd.Name = "cmdAdd"
		Me.cmdAdd.Size = New System.Drawing.Size(67, 25)
		Me.cmdAdd.TabIndex = 4
		Me.cmdAdd.Text = "Add"
		Me.cmdAdd.UseVisualStyleBackColor = True
		'
		'CtlCmbPC1
		'
		Me.CtlCmbPC1.Editable = False
		Me.CtlCmbPC1.EOD = False
		Me.CtlCmbPC1.FormattingEnabled = True
		Me.CtlCmbPC1.Location = New System.Drawing.Point(101, 43)
		Me.CtlCmbPC1.Name = "CtlCmbPC1"
		Me.CtlCmbPC1.Short = False
		Me.CtlCmbPC1.ShowAll = False
		Me.CtlCmbPC1.Size = New System.Drawing.Size(128, 21)
		Me.CtlCmbPC1.TabIndex = 2
		'
		'dtPickerDate
		'
		Me.dtPickerDate.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
		Me.dtPickerDate.Location = New System.Drawing.Point(101, 17)
		Me.dtPickerDate.MinDate = New Date(1970, 1, 1, 0, 0, 0, 0)
		Me.dtPickerDate.Name = "dtPickerDate"
		Me.dtPickerDate.Size = New System.Drawing.Size(128, 20)
		Me.dtPickerDate.TabIndex = 0
		'
		'txtComment
		'
		Me.txtComment.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.txtComment.Location = New System.Drawing.Point(101, 70)
		Me.txtComment.MaxLength = 250
		Me.txtComment.Name = "txtComment"
		Me.txtComment.Size = New System.Drawing.Size(291, 20)
		Me.txtComment.TabIndex = 3
		'
		'lblComment
		'
		Me.lblComment.AutoSize = True
		Me.lblComment.Location = New System.Drawing.Point(12, 73)
		Me.lblComment.Name = "lblComment"
		Me.lblComment.Size = New System.Drawing.Size(54, 13)
		Me.lblComment.TabIndex = 2
		Me.lblComment.Text = "Comment:"
		'
		'lblTimeFrame
		'
		Me.lblTimeFrame.AutoSize = True
		Me.lblTimeFrame.Location = New System.Drawing.Point(12, 46)
		Me.lblTimeFrame.Name = "lblTimeFrame"
		Me.lblTimeFrame.Size = New System.Drawing.Size(59, 13)
		Me.lblTimeFrame.TabIndex = 1
		Me.lblTimeFrame.Text = "Timeframe:"
		'
		'lblDateTime
		'
		Me.lblDateTime.AutoSize = True
		Me.lblDateTime.Location = New System.Drawing.Point(12, 21)
		Me.lblDateTime.Name = "lblDateTime"
		Me.lblDateTime.Size = New System.Drawing.Size(61, 13)
		Me.lblDateTime.TabIndex = 0
		Me.lblDateTime.Text = "Date/Time:"
		'
		'cmdDelete
		'
		Me.cmdDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.cmdDelete.Location = New System.Drawing.Point(2, 320)
		Me.cmdDelete.Name = "cmdDelete"
		Me.cmdDelete.Size = New System.Drawing.Size(67, 25)
		Me.cmdDelete.TabIndex = 0
		Me.cmdDelete.Text = "Delete"
		Me.cmdDelete.UseVisualStyleBackColor = True
		'
		'frmDateBookmarks
		'
		Me.AcceptButton = Me.cmdGO
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6, 13)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.CancelButton = Me.cmdCancel
		Me.ClientSize = New System.Drawing.Size(404, 346)
		Me.Controls.Add(Me.cmdDelete)
		Me.Controls.Add(Me.fraAddBookmark)
		Me.Controls.Add(Me.tdbBookmarks)
		Me.Controls.Add(Me.cmdGO)
		Me.Controls.Add(Me.cmdCancel)
		Me.MinimumSize = New System.Drawing.Size(383, 292)
		Me.Name = "frmDateBookmarks"
		Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
		Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
		Me.Text = "frmDateBookmarks"
		CType(Me.tdbBookmarks, System.ComponentModel.ISupportInitialize).EndInit()
		Me.fraAddBookmark.ResumeLayout(False)
		Me.fraAddBookmark.PerformLayout()
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents cmdCancel As System.Windows.Forms.Button
	Friend WithEvents cmdGO As System.Windows.Forms.Button
	Friend WithEvents tdbBookmarks As C1.Win.C1TrueDBGrid.C1TrueDBGrid
	Friend WithEvents fraAddBookmark As System.Windows.Forms.GroupBox
	Friend WithEvents dtPickerDate As System.Windows.Forms.DateTimePicker
	Friend WithEvents txtComment As System.Windows.Forms.TextBox
	Friend WithEvents lblComment As System.Windows.Forms.Label
	Friend WithEvents lblTimeFrame As System.Windows.Forms.Label
	Friend WithEvents lblDateTime As System.Windows.Forms.Label
	Friend WithEvents cmdAdd As System.Windows.Forms.Button
	Friend WithEvents CtlCmbPC1 As VelnoMex.ctlCmbPC
	Friend WithEvents dtPickerTime As System.Windows.Forms.DateTimePicker
	Friend WithEvents cmdDelete As System.Windows.Forms.Button
#End Region
End Class
