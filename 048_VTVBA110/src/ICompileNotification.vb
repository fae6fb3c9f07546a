''' <summary>
''' A script wrapper that CIDE tells, after each compile, to bind its script's procedures again.
''' Key names it in CIDE's list (unique per wrapper); StackTrace tells where it was made, when that
''' was recorded.
''' </summary>
Friend Interface ICompileNotification
    Sub UpdateDelegate(ByVal nCompileType As enuVBACompileProject)
    Function Key() As String
    Function StackTrace() As String
End Interface
