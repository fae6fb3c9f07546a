''' <summary>
''' Declares the four lifecycle and self-test members (status, shutdown, and the smoke and full
''' tests) with the same signatures as in IVTMDIMain, for callers that need only those.
''' </summary>
<System.Runtime.InteropServices.Guid("792D38EF-7510-401F-AA46-4C869071E942")> _
Public Interface IVTWalkForward
   Sub VTStatus(ByRef bInitialized As Boolean, ByRef bExiting As Boolean)
   Sub CloseVT(ByVal nMethod As enumShutdownMethod)
   Function RunSmokeTest(ByRef sDiagnosticMsg As String, ByRef fTotalRunTime As Single) As Boolean
   Function RunFullTest(ByRef sDiagnosticMsg As String, ByRef fTotalRunTime As Single, ByRef sCulpritsEmails As String) As Boolean
End Interface
