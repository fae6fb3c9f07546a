<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlNSSymbolLookup
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)

        malviAllListViewItems = Nothing
        malviIndexListViewItems = Nothing
        malviStockListViewItems = Nothing
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lvSymbols = New System.Windows.Forms.ListView
        Me.colSymbol = New System.Windows.Forms.ColumnHeader
        Me.colName = New System.Windows.Forms.ColumnHeader
        Me.colExchange = New System.Windows.Forms.ColumnHeader
        Me.cboSearchFolder = New System.Windows.Forms.ComboBox
        Me.Label26 = New System.Windows.Forms.Label
        Me.txtSearchText = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'lvSymbols
        '
        Me.lvSymbols.AllowDrop = True
        Me.lvSymbols.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top _
                    Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvSymbols.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colSymbol, Me.colName, Me.colExchange})
        Me.lvSymbols.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lvSymbols.FullRowSelect = True
        Me.lvSymbols.GridLines = True
        Me.lvSymbols.HideSelection = False
        Me.lvSymbols.Location = New System.Drawing.Point(4, 24)
        Me.lvSymbols.Name = "lvSymbols"
        Me.lvSymbols.Size = New System.Drawing.Size(320, 240)
        Me.lvSymbols.TabIndex = 16
        Me.lvSymbols.View = System.Windows.Forms.View.Details
        '
        'colSymbol
        '
        Me.colSymbol.Text = "Symbol"
        Me.colSymbol.Width = 70
        '
        'colName
        '
        Me.colName.Text = "Name"
        Me.colName.Width = 229
        '
        'colExchange
        '
        Me.colExchange.Text = "Exchange"
        Me.colExchange.Width = 78
        '
        'cboSearchFolder
        '
        Me.cboSearchFolder.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboSearchFolder.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSearchFolder.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboSearchFolder.Location = New System.Drawing.Point(4, 4)
        Me.cboSearchFolder.Name = "cboSearchFolder"
        Me.cboSearchFolder.Size = New System.Drawing.Size(320, 21)
        Me.cboSearchFolder.TabIndex = 17
        '
        'Label26
        '
        Me.Label26.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label26.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label26.Location = New System.Drawing.Point(4, 272)
        Me.Label26.Name = "Label26"
        Me.Label26.Size = New System.Drawing.Size(48, 16)
        Me.Label26.TabIndex = 19
        Me.Label26.Text = "Search:"
        '
        'txtSearchText
        '
        Me.txtSearchText.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.txtSearchText.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtSearchText.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtSearchText.Location = New System.Drawing.Point(56, 268)
        Me.txtSearchText.Name = "txtSearchText"
        Me.txtSearchText.Size = New System.Drawing.Size(84, 20)
        Me.txtSearchText.TabIndex = 18
        Me.txtSearchText.Text = ""
        '
        'ctlNSSymbolLookup
        '
        Me.Controls.Add(Me.Label26)
        Me.Controls.Add(Me.txtSearchText)
        Me.Controls.Add(Me.lvSymbols)
        Me.Controls.Add(Me.cboSearchFolder)
        Me.Name = "ctlNSSymbolLookup"
        Me.Size = New System.Drawing.Size(324, 292)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lvSymbols As System.Windows.Forms.ListView
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents txtSearchText As System.Windows.Forms.TextBox
    Friend WithEvents cboSearchFolder As System.Windows.Forms.ComboBox
    Friend WithEvents colSymbol As System.Windows.Forms.ColumnHeader
    Friend WithEvents colName As System.Windows.Forms.ColumnHeader
    Friend WithEvents colExchange As System.Windows.Forms.ColumnHeader
End Class
