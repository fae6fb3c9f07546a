Partial Friend Class ComboBoxTree_TreeView
    Inherits System.Windows.Forms.TreeView

    Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' Returning True sends Enter and Escape to the tree's key events instead of the form's
        ' accept and cancel buttons.
        If keyData = Keys.Escape OrElse keyData = Keys.Enter Then
            '
            'specified here in case the TreeView gets
            'the focus for some reason
            '
            Return True
        Else
            Return MyBase.IsInputKey(keyData)
        End If
    End Function

End Class
