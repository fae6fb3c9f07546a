' Declares the members a progress reporter must provide: a major label, Single percentages, done,
' canceled and cancelable flags, cancel and pause calls, and timing and debug reports passed as
' Integers and strings.
Imports System.Runtime.InteropServices

''' <summary>
''' The fixed GUID gives this interface a stable COM identity, and changing it breaks existing COM
''' bindings.
''' </summary>
<Guid("35B964EE-7183-4C1D-873F-C1778488673C")> _
Public Interface IOTProcessStatus

    Sub ProcessError(ByVal sErrorMessage As String)
    Property ProcessMajor() As String
    ''' <summary>
    ''' ProcessPercent and ProcessMinorPercent are Single, while IOTProcess reports PercentDone as
    ''' Short.
    ''' </summary>
    Property ProcessPercent() As Single
    Property ProcessMinorPercent() As Single
    Property ProcessMajorPercent() As Single
    Property ProcessIsDone() As Boolean
    Property ProcessIsCanceled() As Boolean
    Property ProcessIsCancelable() As Boolean
    Sub CancelProcess()
    Property GameSymbol() As String
    Sub PauseQueue(ByVal bPause As Boolean)
    Sub DoEvents(ByVal bPauseQueue As Boolean)
    Sub PauseDataServer(ByVal bPause As Boolean)
    Sub AnalyzeTime(ByVal nNumMiliSeconds As Integer)
    Sub PatternsTime(ByVal nNumMiliSeconds As Integer)
    Sub DebugStats(ByVal sStats As String)
    Sub RTTimeSinceLastUpdate(ByVal nNumSecond As Integer)

End Interface
