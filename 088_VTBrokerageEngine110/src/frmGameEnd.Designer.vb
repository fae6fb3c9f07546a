Partial Class frmGameEnd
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents fraGameResults As System.Windows.Forms.GroupBox
    Friend WithEvents lblGameSymbol As System.Windows.Forms.Label
    Friend WithEvents lblSymbol As System.Windows.Forms.Label
    Friend WithEvents lblStartingCapital As System.Windows.Forms.Label
    Friend WithEvents lblStart As System.Windows.Forms.Label
    Friend WithEvents lblHitRate As System.Windows.Forms.Label
    Friend WithEvents lblHR As System.Windows.Forms.Label
    Friend WithEvents lblTotalProfit As System.Windows.Forms.Label
    Friend WithEvents lblProfit As System.Windows.Forms.Label
    Friend WithEvents lblEndingBalance As System.Windows.Forms.Label
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents lblEnd As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.fraGameResults = New System.Windows.Forms.GroupBox
        Me.lblEnd = New System.Windows.Forms.Label
        Me.lblEndingBalance = New System.Windows.Forms.Label
        Me.lblProfit = New System.Windows.Forms.Label
        Me.lblTotalProfit = New System.Windows.Forms.Label
        Me.lblHR = New System.Windows.Forms.Label
        Me.lblHitRate = New System.Windows.Forms.Label
        Me.lblStart = New System.Windows.Forms.Label
        Me.lblStartingCapital = New System.Windows.Forms.Label
        Me.lblSymbol = New System.Windows.Forms.Label
        Me.lblGameSymbol = New System.Windows.Forms.Label
        Me.cmdClose = New System.Windows.Forms.Button
        Me.fraGameResults.SuspendLayout()
        Me.SuspendLayout()
        '
        'fraGameResults
        '
        Me.fraGameResults.Controls.Add(Me.lblEnd)
        Me.fraGameResults.Controls.Add(Me.lblEndingBalance)
        Me.fraGameResults.Controls.Add(Me.lblProfit)
        Me.fraGameResults.Controls.Add(Me.lblTotalProfit)
        Me.fraGameResults.Controls.Add(Me.lblHR)
        Me.fraGameResults.Controls.Add(Me.lblHitRate)
        Me.fraGameResults.Controls.Add(Me.lblStart)
        Me.fraGameResults.Controls.Add(Me.lblStartingCapital)
        Me.fraGameResults.Controls.Add(Me.lblSymbol)
        Me.fraGameResults.Controls.Add(Me.lblGameSymbol)
        Me.fraGameResults.Location = New System.Drawing.Point(4, 4)
        Me.fraGameResults.Name = "fraGameResults"
        Me.fraGameResults.Size = New System.Drawing.Size(224, 120)
        Me.fraGameResults.TabIndex = 0
        Me.fraGameResults.TabStop = False
        Me.fraGameResults.Text = "Game Results"
        '
        'lblEnd
        '
        Me.lblEnd.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblEnd.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEnd.Location = New System.Drawing.Point(100, 96)
        Me.lblEnd.Name = "lblEnd"
        Me.lblEnd.Size = New System.Drawing.Size(120, 20)
        Me.lblEnd.TabIndex = 9
        Me.lblEnd.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblEndingBalance
        '
        Me.lblEndingBalance.Location = New System.Drawing.Point(8, 100)
        Me.lblEndingBalance.Name = "lblEndingBalance"
        Me.lblEndingBalance.Size = New System.Drawing.Size(88, 16)
        Me.lblEndingBalance.TabIndex = 8
        Me.lblEndingBalance.Text = "Ending Balance:"
        '
        'lblProfit
        '
        Me.lblProfit.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblProfit.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProfit.Location = New System.Drawing.Point(100, 76)
        Me.lblProfit.Name = "lblProfit"
        Me.lblProfit.Size = New System.Drawing.Size(120, 20)
        Me.lblProfit.TabIndex = 7
        Me.lblProfit.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblTotalProfit
        '
        Me.lblTotalProfit.Location = New System.Drawing.Point(8, 80)
        Me.lblTotalProfit.Name = "lblTotalProfit"
        Me.lblTotalProfit.Size = New System.Drawing.Size(88, 16)
        Me.lblTotalProfit.TabIndex = 6
        Me.lblTotalProfit.Text = "Total Profit:"
        '
        'lblHR
        '
        Me.lblHR.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblHR.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblHR.Location = New System.Drawing.Point(100, 56)
        Me.lblHR.Name = "lblHR"
        Me.lblHR.Size = New System.Drawing.Size(120, 20)
        Me.lblHR.TabIndex = 5
        Me.lblHR.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblHitRate
        '
        Me.lblHitRate.Location = New System.Drawing.Point(8, 60)
        Me.lblHitRate.Name = "lblHitRate"
        Me.lblHitRate.Size = New System.Drawing.Size(88, 16)
        Me.lblHitRate.TabIndex = 4
        Me.lblHitRate.Text = "Hit Rate:"
        '
        'lblStart
        '
        Me.lblStart.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStart.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStart.Location = New System.Drawing.Point(100, 36)
        Me.lblStart.Name = "lblStart"
        Me.lblStart.Size = New System.Drawing.Size(120, 20)
        Me.lblStart.TabIndex = 3
        Me.lblStart.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblStartingCapital
        '
        Me.lblStartingCapital.Location = New System.Drawing.Point(8, 40)
        Me.lblStartingCapital.Name = "lblStartingCapital"
        Me.lblStartingCapital.Size = New System.Drawing.Size(88, 16)
        Me.lblStartingCapital.TabIndex = 2
        Me.lblStartingCapital.Text = "Starting Capital:"
        '
        'lblSymbol
        '
        Me.lblSymbol.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblSymbol.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSymbol.Location = New System.Drawing.Point(100, 16)
        Me.lblSymbol.Name = "lblSymbol"
        Me.lblSymbol.Size = New System.Drawing.Size(120, 20)
        Me.lblSymbol.TabIndex = 1
        Me.lblSymbol.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblGameSymbol
        '
        Me.lblGameSymbol.Location = New System.Drawing.Point(8, 20)
        Me.lblGameSymbol.Name = "lblGameSymbol"
        Me.lblGameSymbol.Size = New System.Drawing.Size(88, 16)
        Me.lblGameSymbol.TabIndex = 0
        Me.lblGameSymbol.Text = "Game Symbol:"
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(164, 128)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(64, 24)
        Me.cmdClose.TabIndex = 1
        Me.cmdClose.Text = "Close"
        '
        'frmGameEnd
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(232, 156)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.fraGameResults)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "frmGameEnd"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Final Game Results"
        Me.fraGameResults.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
