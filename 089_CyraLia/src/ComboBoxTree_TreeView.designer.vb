<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ComboBoxTree_TreeView
    Inherits System.Windows.Forms.TreeView

    Private Sub InitializeComponent()
        Me.Indent = 19

    End Sub

End Class
