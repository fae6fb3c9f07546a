Partial Class frmBlockScore
#Region "Windows Form Designer generated code "
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
		Me.cmdEditSettings = New System.Windows.Forms.Button
		Me.cmdCancel = New System.Windows.Forms.Button
		Me.cmdOK = New System.Windows.Forms.Button
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.fraNNInfo = New System.Windows.Forms.GroupBox
		Me.fraFitnessResults = New System.Windows.Forms.GroupBox
		Me.lblctlCurvePlot1 = New System.Windows.Forms.Label
		Me.lblInformationShort = New System.Windows.Forms.Label
		Me.lblctlAIEditor = New System.Windows.Forms.Label
		Me.lblInformationLong = New System.Windows.Forms.Label
		Me.lstDate = New System.Windows.Forms.ComboBox
		Me.lstSymbol = New System.Windows.Forms.ComboBox
		Me.fraFilter = New System.Windows.Forms.GroupBox
		Me.lblShortCutoff = New System.Windows.Forms.Label
		Me.lblLongCutoff = New System.Windows.Forms.Label
		Me.txtShortCutoff = New System.Windows.Forms.TextBox
		Me.lstFilterType = New System.Windows.Forms.ComboBox
		Me.lstClusterMethod = New System.Windows.Forms.ComboBox
		Me.lblGreater = New System.Windows.Forms.Label
		Me.txtLongCutoff = New System.Windows.Forms.TextBox
		Me.lblCutoff = New System.Windows.Forms.Label
		Me.cmdAnalyze = New System.Windows.Forms.Button
		Me.fraRange = New System.Windows.Forms.GroupBox
		Me.lblIgnore2 = New System.Windows.Forms.Label
		Me.lblIgnore = New System.Windows.Forms.Label
		Me.txtIgnore = New System.Windows.Forms.TextBox
		Me.cmdDeleteLog = New System.Windows.Forms.Button
		Me.txtTickMultiplier = New System.Windows.Forms.TextBox
		Me.lblTickMultiplier = New System.Windows.Forms.Label
		Me.lstIndividual = New System.Windows.Forms.ComboBox
		Me.fraSymbol = New System.Windows.Forms.GroupBox
		Me.fraIndividual = New System.Windows.Forms.GroupBox
		Me.fraDynamic = New System.Windows.Forms.GroupBox
		Me.fraNNInfo.SuspendLayout()
		Me.fraFitnessResults.SuspendLayout()
		Me.fraFilter.SuspendLayout()
		Me.fraRange.SuspendLayout()
		Me.fraSymbol.SuspendLayout()
		Me.fraIndividual.SuspendLayout()
		Me.fraDynamic.SuspendLayout()
		Me.SuspendLayout()
		'
		'cmdEditSettings
		'
		Me.cmdEditSettings.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdEditSettings.Location = New System.Drawing.Point(664, 471)
		Me.cmdEditSettings.Name = "cmdEditSettings"
		Me.cmdEditSettings.Size = New System.Drawing.Size(64, 24)
		Me.cmdEditSettings.TabIndex = 2
		Me.cmdEditSettings.Text = "&Settings"
		'
		'cmdCancel
		'
		Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.cmdCancel.Location = New System.Drawing.Point(736, 471)
		Me.cmdCancel.Name = "cmdCancel"
		Me.cmdCancel.Size = New System.Drawing.Size(64, 24)
		Me.cmdCancel.TabIndex = 1
		Me.cmdCancel.Text = "&Cancel"
		'
		'cmdOK
		'
		Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdOK.Location = New System.Drawing.Point(808, 471)
		Me.cmdOK.Name = "cmdOK"
		Me.cmdOK.Size = New System.Drawing.Size(64, 24)
		Me.cmdOK.TabIndex = 0
		Me.cmdOK.Text = "&OK"
		'
		'fraNNInfo
		'
		Me.fraNNInfo.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
			Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.fraNNInfo.Controls.Add(Me.fraFitnessResults)
		Me.fraNNInfo.Controls.Add(Me.lblInformationShort)
		Me.fraNNInfo.Controls.Add(Me.lblctlAIEditor)
		Me.fraNNInfo.Controls.Add(Me.lblInformationLong)
		Me.fraNNInfo.Location = New System.Drawing.Point(4, 81)
		Me.fraNNInfo.Name = "fraNNInfo"
		Me.fraNNInfo.Size = New System.Drawing.Size(871, 380)
		Me.fraNNInfo.TabIndex = 9
		Me.fraNNInfo.TabStop = False
		Me.fraNNInfo.Text = "NN Information"
		'
		'fraFitnessResults
		'
		Me.fraFitnessResults.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.fraFitnessResults.BackColor = System.Drawing.SystemColors.Control
		Me.fraFitnessResults.Controls.Add(Me.lblctlCurvePlot1)
		Me.fraFitnessResults.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.fraFitnessResults.ForeColor = System.Drawing.SystemColors.ControlText
		Me.fraFitnessResults.Location = New System.Drawing.Point(447, 140)
		Me.fraFitnessResults.Name = "fraFitnessResults"
		Me.fraFitnessResults.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.fraFitnessResults.Size = New System.Drawing.Size(416, 236)
		Me.fraFitnessResults.TabIndex = 56
		Me.fraFitnessResults.TabStop = False
		Me.fraFitnessResults.Text = "Certainty Results"
		'
		'lblctlCurvePlot1
		'
		Me.lblctlCurvePlot1.Location = New System.Drawing.Point(8, 12)
		Me.lblctlCurvePlot1.Name = "lblctlCurvePlot1"
		Me.lblctlCurvePlot1.Size = New System.Drawing.Size(404, 216)
		Me.lblctlCurvePlot1.TabIndex = 26
		Me.lblctlCurvePlot1.Text = "ctlCurvePlot1"
		Me.lblctlCurvePlot1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.lblctlCurvePlot1.Visible = False
		'
		'lblInformationShort
		'
		Me.lblInformationShort.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lblInformationShort.Location = New System.Drawing.Point(388, 16)
		Me.lblInformationShort.Name = "lblInformationShort"
		Me.lblInformationShort.Size = New System.Drawing.Size(475, 121)
		Me.lblInformationShort.TabIndex = 55
		'
		'lblctlAIEditor
		'
		Me.lblctlAIEditor.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lblctlAIEditor.Location = New System.Drawing.Point(4, 147)
		Me.lblctlAIEditor.Name = "lblctlAIEditor"
		Me.lblctlAIEditor.Size = New System.Drawing.Size(439, 224)
		Me.lblctlAIEditor.TabIndex = 57
		Me.lblctlAIEditor.Text = "lblctlAIEditor"
		Me.lblctlAIEditor.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.lblctlAIEditor.Visible = False
		'
		'lblInformationLong
		'
		Me.lblInformationLong.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lblInformationLong.Location = New System.Drawing.Point(8, 16)
		Me.lblInformationLong.Name = "lblInformationLong"
		Me.lblInformationLong.Size = New System.Drawing.Size(511, 121)
		Me.lblInformationLong.TabIndex = 54
		'
		'lstDate
		'
		Me.lstDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lstDate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.lstDate.Location = New System.Drawing.Point(6, 13)
		Me.lstDate.Name = "lstDate"
		Me.lstDate.Size = New System.Drawing.Size(247, 21)
		Me.lstDate.TabIndex = 0
		'
		'lstSymbol
		'
		Me.lstSymbol.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lstSymbol.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.lstSymbol.Location = New System.Drawing.Point(6, 14)
		Me.lstSymbol.Name = "lstSymbol"
		Me.lstSymbol.Size = New System.Drawing.Size(124, 21)
		Me.lstSymbol.TabIndex = 0
		'
		'fraFilter
		'
		Me.fraFilter.Controls.Add(Me.lblShortCutoff)
		Me.fraFilter.Controls.Add(Me.lblLongCutoff)
		Me.fraFilter.Controls.Add(Me.txtShortCutoff)
		Me.fraFilter.Controls.Add(Me.lstFilterType)
		Me.fraFilter.Controls.Add(Me.lstClusterMethod)
		Me.fraFilter.Controls.Add(Me.lblGreater)
		Me.fraFilter.Controls.Add(Me.txtLongCutoff)
		Me.fraFilter.Controls.Add(Me.lblCutoff)
		Me.fraFilter.Location = New System.Drawing.Point(4, 0)
		Me.fraFilter.Name = "fraFilter"
		Me.fraFilter.Size = New System.Drawing.Size(326, 80)
		Me.fraFilter.TabIndex = 4
		Me.fraFilter.TabStop = False
		Me.fraFilter.Text = "Filter"
		'
		'lblShortCutoff
		'
		Me.lblShortCutoff.Location = New System.Drawing.Point(185, 53)
		Me.lblShortCutoff.Name = "lblShortCutoff"
		Me.lblShortCutoff.Size = New System.Drawing.Size(51, 16)
		Me.lblShortCutoff.TabIndex = 6
		Me.lblShortCutoff.Text = "Shorts"
		'
		'lblLongCutoff
		'
		Me.lblLongCutoff.Location = New System.Drawing.Point(6, 54)
		Me.lblLongCutoff.Name = "lblLongCutoff"
		Me.lblLongCutoff.Size = New System.Drawing.Size(51, 16)
		Me.lblLongCutoff.TabIndex = 4
		Me.lblLongCutoff.Text = "Longs"
		'
		'txtShortCutoff
		'
		Me.txtShortCutoff.AcceptsReturn = True
		Me.txtShortCutoff.BackColor = System.Drawing.SystemColors.Window
		Me.txtShortCutoff.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtShortCutoff.Font = New System.Drawing.Font("Arial", 8.0!)
		Me.txtShortCutoff.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtShortCutoff.Location = New System.Drawing.Point(252, 50)
		Me.txtShortCutoff.MaxLength = 10
		Me.txtShortCutoff.Name = "txtShortCutoff"
		Me.txtShortCutoff.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtShortCutoff.Size = New System.Drawing.Size(68, 20)
		Me.txtShortCutoff.TabIndex = 7
		'
		'lstFilterType
		'
		Me.lstFilterType.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lstFilterType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.lstFilterType.Location = New System.Drawing.Point(188, 15)
		Me.lstFilterType.Name = "lstFilterType"
		Me.lstFilterType.Size = New System.Drawing.Size(59, 21)
		Me.lstFilterType.TabIndex = 2
		'
		'lstClusterMethod
		'
		Me.lstClusterMethod.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lstClusterMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.lstClusterMethod.Items.AddRange(New Object() {"Long", "Short"})
		Me.lstClusterMethod.Location = New System.Drawing.Point(103, 15)
		Me.lstClusterMethod.Name = "lstClusterMethod"
		Me.lstClusterMethod.Size = New System.Drawing.Size(71, 21)
		Me.lstClusterMethod.TabIndex = 1
		'
		'lblGreater
		'
		Me.lblGreater.Location = New System.Drawing.Point(266, 17)
		Me.lblGreater.Name = "lblGreater"
		Me.lblGreater.Size = New System.Drawing.Size(22, 16)
		Me.lblGreater.TabIndex = 3
		Me.lblGreater.Text = ">="
		'
		'txtLongCutoff
		'
		Me.txtLongCutoff.Font = New System.Drawing.Font("Arial", 8.0!)
		Me.txtLongCutoff.Location = New System.Drawing.Point(103, 51)
		Me.txtLongCutoff.MaxLength = 10
		Me.txtLongCutoff.Name = "txtLongCutoff"
		Me.txtLongCutoff.Size = New System.Drawing.Size(68, 20)
		Me.txtLongCutoff.TabIndex = 5
		Me.txtLongCutoff.Tag = ""
		'
		'lblCutoff
		'
		Me.lblCutoff.Location = New System.Drawing.Point(2, 19)
		Me.lblCutoff.Name = "lblCutoff"
		Me.lblCutoff.Size = New System.Drawing.Size(99, 16)
		Me.lblCutoff.TabIndex = 0
		Me.lblCutoff.Text = "Use signals with"
		'
		'cmdAnalyze
		'
		Me.cmdAnalyze.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdAnalyze.Location = New System.Drawing.Point(383, 471)
		Me.cmdAnalyze.Name = "cmdAnalyze"
		Me.cmdAnalyze.Size = New System.Drawing.Size(64, 24)
		Me.cmdAnalyze.TabIndex = 3
		Me.cmdAnalyze.Text = "&Analyze"
		'
		'fraRange
		'
		Me.fraRange.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.fraRange.Controls.Add(Me.lblIgnore2)
		Me.fraRange.Controls.Add(Me.lblIgnore)
		Me.fraRange.Controls.Add(Me.txtIgnore)
		Me.fraRange.Location = New System.Drawing.Point(336, 0)
		Me.fraRange.Name = "fraRange"
		Me.fraRange.Size = New System.Drawing.Size(539, 40)
		Me.fraRange.TabIndex = 5
		Me.fraRange.TabStop = False
		Me.fraRange.Text = "Sample Validation"
		'
		'lblIgnore2
		'
		Me.lblIgnore2.BackColor = System.Drawing.SystemColors.Control
		Me.lblIgnore2.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblIgnore2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblIgnore2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblIgnore2.Location = New System.Drawing.Point(248, 14)
		Me.lblIgnore2.Name = "lblIgnore2"
		Me.lblIgnore2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblIgnore2.Size = New System.Drawing.Size(156, 16)
		Me.lblIgnore2.TabIndex = 2
		Me.lblIgnore2.Text = "% of Data Collection Extremes"
		'
		'lblIgnore
		'
		Me.lblIgnore.BackColor = System.Drawing.SystemColors.Control
		Me.lblIgnore.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblIgnore.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblIgnore.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblIgnore.Location = New System.Drawing.Point(12, 14)
		Me.lblIgnore.Name = "lblIgnore"
		Me.lblIgnore.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblIgnore.Size = New System.Drawing.Size(116, 16)
		Me.lblIgnore.TabIndex = 0
		Me.lblIgnore.Text = "Ignore Samples Within"
		'
		'txtIgnore
		'
		Me.txtIgnore.AcceptsReturn = True
		Me.txtIgnore.BackColor = System.Drawing.SystemColors.Window
		Me.txtIgnore.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtIgnore.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtIgnore.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtIgnore.Location = New System.Drawing.Point(152, 12)
		Me.txtIgnore.MaxLength = 0
		Me.txtIgnore.Name = "txtIgnore"
		Me.txtIgnore.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtIgnore.Size = New System.Drawing.Size(56, 20)
		Me.txtIgnore.TabIndex = 1
		Me.txtIgnore.Text = "0"
		'
		'cmdDeleteLog
		'
		Me.cmdDeleteLog.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cmdDeleteLog.Location = New System.Drawing.Point(2, 468)
		Me.cmdDeleteLog.Name = "cmdDeleteLog"
		Me.cmdDeleteLog.Size = New System.Drawing.Size(48, 35)
		Me.cmdDeleteLog.TabIndex = 10
		Me.cmdDeleteLog.Text = "Delete Log"
		'
		'txtTickMultiplier
		'
		Me.txtTickMultiplier.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
			Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.txtTickMultiplier.Location = New System.Drawing.Point(141, 476)
		Me.txtTickMultiplier.MaxLength = 10
		Me.txtTickMultiplier.Name = "txtTickMultiplier"
		Me.txtTickMultiplier.Size = New System.Drawing.Size(37, 20)
		Me.txtTickMultiplier.TabIndex = 12
		Me.txtTickMultiplier.Text = "1"
		'
		'lblTickMultiplier
		'
		Me.lblTickMultiplier.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
			Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.lblTickMultiplier.Location = New System.Drawing.Point(58, 476)
		Me.lblTickMultiplier.Name = "lblTickMultiplier"
		Me.lblTickMultiplier.Size = New System.Drawing.Size(80, 19)
		Me.lblTickMultiplier.TabIndex = 11
		Me.lblTickMultiplier.Text = "Tick Multiplier"
		'
		'lstIndividual
		'
		Me.lstIndividual.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.lstIndividual.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.lstIndividual.Location = New System.Drawing.Point(7, 14)
		Me.lstIndividual.Name = "lstIndividual"
		Me.lstIndividual.Size = New System.Drawing.Size(115, 21)
		Me.lstIndividual.TabIndex = 0
		'
		'fraSymbol
		'
		Me.fraSymbol.Controls.Add(Me.lstSymbol)
		Me.fraSymbol.Location = New System.Drawing.Point(336, 40)
		Me.fraSymbol.Name = "fraSymbol"
		Me.fraSymbol.Size = New System.Drawing.Size(139, 40)
		Me.fraSymbol.TabIndex = 6
		Me.fraSymbol.TabStop = False
		Me.fraSymbol.Text = "Symbol"
		'
		'fraIndividual
		'
		Me.fraIndividual.Controls.Add(Me.lstIndividual)
		Me.fraIndividual.Location = New System.Drawing.Point(746, 40)
		Me.fraIndividual.Name = "fraIndividual"
		Me.fraIndividual.Size = New System.Drawing.Size(128, 40)
		Me.fraIndividual.TabIndex = 8
		Me.fraIndividual.TabStop = False
		Me.fraIndividual.Text = "Individual"
		'
		'fraDynamic
		'
		Me.fraDynamic.Controls.Add(Me.lstDate)
		Me.fraDynamic.Location = New System.Drawing.Point(481, 40)
		Me.fraDynamic.Name = "fraDynamic"
		Me.fraDynamic.Size = New System.Drawing.Size(259, 40)
		Me.fraDynamic.TabIndex = 7
		Me.fraDynamic.TabStop = False
		Me.fraDynamic.Text = "Data Collection End Date"
		'
		'frmBlockScore
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
		Me.ClientSize = New System.Drawing.Size(877, 500)
		Me.Controls.Add(Me.fraDynamic)
		Me.Controls.Add(Me.fraIndividual)
		Me.Controls.Add(Me.fraSymbol)
		Me.Controls.Add(Me.fraFilter)
		Me.Controls.Add(Me.lblTickMultiplier)
		Me.Controls.Add(Me.txtTickMultiplier)
		Me.Controls.Add(Me.cmdDeleteLog)
		Me.Controls.Add(Me.cmdAnalyze)
		Me.Controls.Add(Me.cmdEditSettings)
		Me.Controls.Add(Me.cmdCancel)
		Me.Controls.Add(Me.cmdOK)
		Me.Controls.Add(Me.fraRange)
		Me.Controls.Add(Me.fraNNInfo)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.Name = "frmBlockScore"
		Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
		Me.Text = "NN Score"
		Me.fraNNInfo.ResumeLayout(False)
		Me.fraFitnessResults.ResumeLayout(False)
		Me.fraFilter.ResumeLayout(False)
		Me.fraFilter.PerformLayout()
		Me.fraRange.ResumeLayout(False)
		Me.fraRange.PerformLayout()
		Me.fraSymbol.ResumeLayout(False)
		Me.fraIndividual.ResumeLayout(False)
		Me.fraDynamic.ResumeLayout(False)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub
    Private components As System.ComponentModel.IContainer
	Friend WithEvents cmdEditSettings As System.Windows.Forms.Button
	Friend WithEvents cmdCancel As System.Windows.Forms.Button
	Friend WithEvents cmdOK As System.Windows.Forms.Button
	Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
	Friend WithEvents fraNNInfo As System.Windows.Forms.GroupBox
    Public WithEvents fraFitnessResults As System.Windows.Forms.GroupBox
	Friend WithEvents lblInformationShort As System.Windows.Forms.Label
	Friend WithEvents lblInformationLong As System.Windows.Forms.Label
    Friend WithEvents fraFilter As System.Windows.Forms.GroupBox
    Friend WithEvents lblCutoff As System.Windows.Forms.Label
    Friend WithEvents txtLongCutoff As System.Windows.Forms.TextBox
	Private ctlCurvePlot1 As New VelnoMex.ctlCurvePlot
    Friend WithEvents lblctlCurvePlot1 As System.Windows.Forms.Label
	Friend WithEvents lblctlAIEditor As System.Windows.Forms.Label
    Friend WithEvents cmdAnalyze As System.Windows.Forms.Button
    Public WithEvents lblIgnore As System.Windows.Forms.Label
    Public WithEvents txtIgnore As System.Windows.Forms.TextBox
    Friend WithEvents fraRange As System.Windows.Forms.GroupBox
    Public WithEvents lblIgnore2 As System.Windows.Forms.Label
    Friend WithEvents lstSymbol As System.Windows.Forms.ComboBox
    Friend WithEvents txtTickMultiplier As System.Windows.Forms.TextBox
    Friend WithEvents lblTickMultiplier As System.Windows.Forms.Label
    Friend WithEvents lstDate As System.Windows.Forms.ComboBox
    Friend WithEvents lstIndividual As System.Windows.Forms.ComboBox
    Friend WithEvents lblGreater As System.Windows.Forms.Label
    Friend WithEvents fraSymbol As System.Windows.Forms.GroupBox
    Friend WithEvents fraIndividual As System.Windows.Forms.GroupBox
    Friend WithEvents fraDynamic As System.Windows.Forms.GroupBox
    Friend WithEvents lstClusterMethod As System.Windows.Forms.ComboBox
    Friend WithEvents lstFilterType As System.Windows.Forms.ComboBox
    Public WithEvents txtShortCutoff As System.Windows.Forms.TextBox
    Friend WithEvents lblLongCutoff As System.Windows.Forms.Label
    Friend WithEvents lblShortCutoff As System.Windows.Forms.Label
    Friend WithEvents cmdDeleteLog As System.Windows.Forms.Button
#End Region
End Class
