' Holds project-wide constants and two global object references, goReportingEngineLib and
' goSecurity, which are Nothing until assigned.
Option Strict On
Option Explicit On

Friend Module modMain

    Friend Const ALLSTRATEGIES As String = "All Strategies"
    Friend Const PROJECT_NAME_SHORT As String = "ReportingEngine"
    Friend Const PROJECT_NAMESPACE As String = "VTReportingEngine110"

    Friend goReportingEngineLib As CReportingEngineLib
    Friend goSecurity As CSecurity

End Module
