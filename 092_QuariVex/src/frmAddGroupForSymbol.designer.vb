<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAddGroupForSymbol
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
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmbMethod = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.numSymbolsInGroup = New System.Windows.Forms.NumericUpDown()
        Me.lblSymbol = New System.Windows.Forms.Label()
        Me.txtSymbol = New System.Windows.Forms.TextBox()
        Me.lblTimeframe = New System.Windows.Forms.Label()
        Me.cmbTimeframe = New System.Windows.Forms.ComboBox()
        Me.lblSearchWithin = New System.Windows.Forms.Label()
        Me.cmbSearchList = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtGroupName = New System.Windows.Forms.TextBox()
        Me.fraSort = New System.Windows.Forms.GroupBox()
        Me.optSortDesc = New System.Windows.Forms.RadioButton()
        Me.optSortAsc = New System.Windows.Forms.RadioButton()
        CType(Me.numSymbolsInGroup, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fraSort.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(329, 203)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(74, 23)
        Me.cmdCancel.TabIndex = 15
        Me.cmdCancel.Text = "&Cancel"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(249, 203)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(74, 23)
        Me.cmdOK.TabIndex = 14
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmbMethod
        '
        Me.cmbMethod.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbMethod.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMethod.FormattingEnabled = True
        Me.cmbMethod.Items.AddRange(New Object() {"Highest Correlation  to Symbol"})
        Me.cmbMethod.Location = New System.Drawing.Point(83, 70)
        Me.cmbMethod.Name = "cmbMethod"
        Me.cmbMethod.Size = New System.Drawing.Size(320, 21)
        Me.cmbMethod.TabIndex = 13
        '
        'Label2
        '
        Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(10, 135)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(151, 13)
        Me.Label2.TabIndex = 10
        Me.Label2.Text = "Target # of Symbols in Group: "
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 73)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(46, 13)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "Method:"
        '
        'numSymbolsInGroup
        '
        Me.numSymbolsInGroup.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.numSymbolsInGroup.Location = New System.Drawing.Point(343, 132)
        Me.numSymbolsInGroup.Name = "numSymbolsInGroup"
        Me.numSymbolsInGroup.Size = New System.Drawing.Size(60, 20)
        Me.numSymbolsInGroup.TabIndex = 16
        '
        'lblSymbol
        '
        Me.lblSymbol.AutoSize = True
        Me.lblSymbol.Location = New System.Drawing.Point(9, 44)
        Me.lblSymbol.Name = "lblSymbol"
        Me.lblSymbol.Size = New System.Drawing.Size(44, 13)
        Me.lblSymbol.TabIndex = 11
        Me.lblSymbol.Text = "Symbol:"
        '
        'txtSymbol
        '
        Me.txtSymbol.Location = New System.Drawing.Point(83, 41)
        Me.txtSymbol.Name = "txtSymbol"
        Me.txtSymbol.Size = New System.Drawing.Size(78, 20)
        Me.txtSymbol.TabIndex = 17
        '
        'lblTimeframe
        '
        Me.lblTimeframe.AutoSize = True
        Me.lblTimeframe.Location = New System.Drawing.Point(168, 44)
        Me.lblTimeframe.Name = "lblTimeframe"
        Me.lblTimeframe.Size = New System.Drawing.Size(59, 13)
        Me.lblTimeframe.TabIndex = 11
        Me.lblTimeframe.Text = "Timeframe:"
        '
        'cmbTimeframe
        '
        Me.cmbTimeframe.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbTimeframe.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTimeframe.FormattingEnabled = True
        Me.cmbTimeframe.Items.AddRange(New Object() {"Highest Correlation  to Symbol"})
        Me.cmbTimeframe.Location = New System.Drawing.Point(233, 42)
        Me.cmbTimeframe.Name = "cmbTimeframe"
        Me.cmbTimeframe.Size = New System.Drawing.Size(170, 21)
        Me.cmbTimeframe.TabIndex = 13
        '
        'lblSearchWithin
        '
        Me.lblSearchWithin.AutoSize = True
        Me.lblSearchWithin.Location = New System.Drawing.Point(9, 103)
        Me.lblSearchWithin.Name = "lblSearchWithin"
        Me.lblSearchWithin.Size = New System.Drawing.Size(74, 13)
        Me.lblSearchWithin.TabIndex = 11
        Me.lblSearchWithin.Text = "Search within:"
        '
        'cmbSearchList
        '
        Me.cmbSearchList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbSearchList.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSearchList.FormattingEnabled = True
        Me.cmbSearchList.Items.AddRange(New Object() {"Highest Correlation  to Symbol"})
        Me.cmbSearchList.Location = New System.Drawing.Point(83, 101)
        Me.cmbSearchList.Name = "cmbSearchList"
        Me.cmbSearchList.Size = New System.Drawing.Size(319, 21)
        Me.cmbSearchList.TabIndex = 13
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(9, 15)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(70, 13)
        Me.Label6.TabIndex = 11
        Me.Label6.Text = "Group Name:"
        '
        'txtGroupName
        '
        Me.txtGroupName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtGroupName.Location = New System.Drawing.Point(83, 12)
        Me.txtGroupName.Name = "txtGroupName"
        Me.txtGroupName.Size = New System.Drawing.Size(320, 20)
        Me.txtGroupName.TabIndex = 17
        '
        'fraSort
        '
        Me.fraSort.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fraSort.Controls.Add(Me.optSortDesc)
        Me.fraSort.Controls.Add(Me.optSortAsc)
        Me.fraSort.Location = New System.Drawing.Point(13, 158)
        Me.fraSort.Name = "fraSort"
        Me.fraSort.Size = New System.Drawing.Size(391, 36)
        Me.fraSort.TabIndex = 19
        Me.fraSort.TabStop = False
        Me.fraSort.Text = "Sort"
        '
        'optSortDesc
        '
        Me.optSortDesc.AutoSize = True
        Me.optSortDesc.Location = New System.Drawing.Point(220, 13)
        Me.optSortDesc.Name = "optSortDesc"
        Me.optSortDesc.Size = New System.Drawing.Size(82, 17)
        Me.optSortDesc.TabIndex = 20
        Me.optSortDesc.TabStop = True
        Me.optSortDesc.Text = "Descending"
        Me.optSortDesc.UseVisualStyleBackColor = True
        '
        'optSortAsc
        '
        Me.optSortAsc.AutoSize = True
        Me.optSortAsc.Location = New System.Drawing.Point(85, 13)
        Me.optSortAsc.Name = "optSortAsc"
        Me.optSortAsc.Size = New System.Drawing.Size(75, 17)
        Me.optSortAsc.TabIndex = 19
        Me.optSortAsc.TabStop = True
        Me.optSortAsc.Text = "Ascending"
        Me.optSortAsc.UseVisualStyleBackColor = True
        '
        'frmAddGroupForSymbol
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(413, 233)
        Me.Controls.Add(Me.fraSort)
        Me.Controls.Add(Me.txtGroupName)
        Me.Controls.Add(Me.txtSymbol)
        Me.Controls.Add(Me.numSymbolsInGroup)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmbTimeframe)
        Me.Controls.Add(Me.cmbSearchList)
        Me.Controls.Add(Me.cmbMethod)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.lblSymbol)
        Me.Controls.Add(Me.lblSearchWithin)
        Me.Controls.Add(Me.lblTimeframe)
        Me.Controls.Add(Me.Label1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAddGroupForSymbol"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Build Group for Symbol"
        CType(Me.numSymbolsInGroup, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fraSort.ResumeLayout(False)
        Me.fraSort.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmbMethod As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents numSymbolsInGroup As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblSymbol As System.Windows.Forms.Label
    Friend WithEvents txtSymbol As System.Windows.Forms.TextBox
    Friend WithEvents lblTimeframe As System.Windows.Forms.Label
    Friend WithEvents cmbTimeframe As System.Windows.Forms.ComboBox
    Friend WithEvents lblSearchWithin As System.Windows.Forms.Label
    Friend WithEvents cmbSearchList As System.Windows.Forms.ComboBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtGroupName As System.Windows.Forms.TextBox
    Friend WithEvents fraSort As System.Windows.Forms.GroupBox
    Friend WithEvents optSortDesc As System.Windows.Forms.RadioButton
    Friend WithEvents optSortAsc As System.Windows.Forms.RadioButton
End Class
