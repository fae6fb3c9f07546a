''' <summary>
''' Shows and hides an IDE and compiles a project; Compile reports success as a Boolean and returns
''' its error text through the ByRef sErrorLog.
''' </summary>
<System.Runtime.InteropServices.Guid("A3783D4D-FDBE-4B15-9BA7-9BFAF7ADAAD7")> Public Interface ICIDE
  Sub ShowIDE(ByVal bAuthorizedPro As Boolean)
  Sub HideIDE()
  Function Compile(ByVal nCompileType As enuVBACompileProject, ByVal sProject As String, ByVal bDebug As Boolean, ByVal bStrict As Boolean, ByVal bAllowPartialCompile As Boolean, ByVal bForce As Boolean, ByVal dKnownModified As Date, ByRef sErrorLog As String) As Boolean
End Interface
