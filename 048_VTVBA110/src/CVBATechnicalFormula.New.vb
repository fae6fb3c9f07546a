Partial Class CVBATechnicalFormula

    ''' <summary>
    ''' The technical formula compiled under sUniqueId (module "_mod" plus it, a function of that
    ''' name without arguments): it registers for compile notifications and binds the function.
    ''' </summary>
    Public Sub New(ByVal sUniqueId As String)
        matParamType = New Type() {}
        mnNumObjects += 1
        msCompileKey = "CVBATechnicalFormula_" & mnNumObjects.ToString
        msUniqueId = sUniqueId
        goIDE.AddCompileNotification(Me)
        GetDelegate()
    End Sub

End Class
