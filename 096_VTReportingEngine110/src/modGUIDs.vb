' Holds GUID strings as Friend constants, visible only inside this assembly. They are grouped by
' type name into a class identifier and an interface identifier, and some types also have an event
' identifier.
Option Strict On
Option Explicit On

Friend Module modGUIDs
    ''' <summary>
    ''' The CEquity, CPerformanceDetail, CPerformanceSummary, CPortfolio and CVoteline groups have
    ''' only class and interface identifiers.
    ''' </summary>
    Friend Const CEquityClassId As String = "7427C552-EECC-4F02-AF14-C6C2B970D669"
    Friend Const CEquityInterfaceId As String = "AAFCD6F4-DEF6-4915-AA8B-F192339DA795"

    Friend Const CPerformanceDetailClassId As String = "4CE45F9A-1D38-40C6-B0C0-1C664567003F"
    Friend Const CPerformanceDetailInterfaceId As String = "73614BE7-A67C-48C8-8A8B-A526521C1896"

    Friend Const CPerformanceSummaryClassId As String = "9A3FE669-B8F4-4146-9DC3-6CC30DB03536"
    Friend Const CPerformanceSummaryInterfaceId As String = "8FD26636-EA61-4FA6-A94E-3B0AEDD673D7"

    Friend Const CPortfolioClassId As String = "3DCFE5E1-BC24-40A9-8F67-500DA64E5499"
    Friend Const CPortfolioInterfaceId As String = "20682B4B-C5F9-4F4E-A568-85EA9A9C6278"

    Friend Const CVotelineClassId As String = "30248534-5E07-4095-809F-B533F418BFA2"
    Friend Const CVotelineInterfaceId As String = "E6FCD922-F67E-45FC-9F4B-1C3F49E8C08F"

    ''' <summary>
    ''' The reporting engine library group has all three identifiers, like the CSecurity, ctlCmbPC
    ''' and COrders groups below.
    ''' </summary>
    Friend Const CReportingEngineLibClassId As String = "4CD8A888-98B6-4396-AA9F-146369405F6B"
    Friend Const CReportingEngineLibInterfaceId As String = "C4EAA2E4-1EDF-4FB4-A4CA-04F9CD5C5766"
    Friend Const CReportingEngineLibEventID As String = "643641DB-4CB6-4248-B77E-7C6EA88274B9"


    ''' <summary>
    ''' This constant stands alone, outside the separate ClassId, InterfaceId and EventID set
    ''' declared for ctlCmbPC below.
    ''' </summary>
    Friend Const ctlCmbPC_GUID As String = "9B4292E9-CABB-4307-952E-DB8CFE4006BB"

    Friend Const CSecurityClassId As String = "3E57704A-0E86-4150-A7B2-FBDE2BB590A6"
    Friend Const CSecurityInterfaceId As String = "146CB4D2-167A-47E4-825A-B1A47D59878E"
    Friend Const CSecurityEventID As String = "0704C92A-280B-4ECE-801A-BF82ACCFE7BE"

    Friend Const ctlCmbPCClassId As String = "C5604AB5-660C-40B7-A508-CCB164227120"
    Friend Const ctlCmbPCInterfaceId As String = "EBA890CA-D335-463C-B7A1-07BDF1F8149A"
    Friend Const ctlCmbPCEventID As String = "F00226A3-7313-462E-B625-B155A298CE94"

    Friend Const COrdersClassID As String = "F340273C-C2D0-4AAB-82BA-CC33D4ED583D"
    Friend Const COrdersInterfaceID As String = "1249CE65-99BE-42D7-B2CE-37DD698813D7"
    Friend Const COrdersEventID As String = "6596788E-9A22-4EFF-BC79-59B162D80001"

End Module
