''' <summary>The named formula added, changed, deleted, renamed (with its old name) or picked.</summary>
Public Class NamedFormulaEventArgs
    Inherits EventArgs

    Public ReadOnly NamedFormula As CNamedFormula
    Public ReadOnly OldName As String

    Public Sub New(ByVal oNamedFormula As CNamedFormula, Optional ByVal sOldName As String = "")
        NamedFormula = oNamedFormula
        OldName = sOldName
    End Sub

End Class
