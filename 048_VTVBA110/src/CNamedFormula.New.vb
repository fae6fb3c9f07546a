Partial Public Class CNamedFormula

    ''' <summary>
    ''' A named formula of the criteria library, kept in its own script file (a technical formula
    ''' that the user may edit, delete and clone).
    ''' </summary>
    Public Sub New(ByVal sFilePath As String, ByVal sFormulaName As String, ByVal sFormulaText As String, ByVal sDescription As String, ByVal sSymbol As String)
        FilePath = sFilePath
        FormulaName = sFormulaName
        FormulaText = sFormulaText
        Description = sDescription
        Symbol = sSymbol
        IsEditable = True
        IsDeletable = True
        IsClonable = True
        IsTechnical = True
    End Sub

    ''' <summary>A new formula of that name, with no text yet.</summary>
    Public Sub New(ByVal sFormulaName As String)
        Me.New("", sFormulaName, "", "", "")
    End Sub

End Class
