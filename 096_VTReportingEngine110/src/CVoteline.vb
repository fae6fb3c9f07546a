' Picks one of two voteline report generators from the requested report type and runs it. Each
' generator builds a CReportVoteline, passes it to ApplyConnectionInfo with user "Admin", an empty
' password and msDBPath, then hands it to ShowReport with a title and the caller's print flag.
' GenerateReport is the only public entry point. A report type other than the two voteline types
' returns False and builds nothing.
Option Strict On
Option Explicit On
Imports ZenveLor
Imports VTReportingEngine110.CCrystalUtils
Imports VTDataStoreAPI110
Imports System.Runtime.InteropServices

''' <summary>
''' Renders the Voteline reports using Crystal Reports.
''' </summary>
<ComClass("30248534-5E07-4095-809F-B533F418BFA2", "E6FCD922-F67E-45FC-9F4B-1C3F49E8C08F")> _
Public Class CVoteline

#Region "Field and Member Variable declarations"
    ''' <summary>
    ''' Titles passed to ShowReport, one for each report type this class handles.
    ''' </summary>
    Private Const TITLE_VOTELINE_REPORT As String = "Voteline Report"
    Private Const TITLE_VOTELINE_SUMMARY As String = "Voteline Summary Report"

    Private Const REPORT_SYMBOL_VOTELINE_DB As String = "voterept.mdb"

    ''' <summary>
    ''' Database path that both generators pass to ApplyConnectionInfo.
    ''' </summary>
    Private msDBPath As String
#End Region
    ''' <summary>
    ''' Returns the chosen generator's result, or False for an unrecognised type. If an exception is
    ''' caught below, the return value is never assigned, so the function also returns False.
    ''' </summary>
    Public Function GenerateReport(ByVal nReportType As ZenveLor.enuReportTypes, _
                                   ByVal bPrint As Boolean) As Boolean
        Dim sNativeError As String = String.Empty

        Try
            Select Case nReportType
                Case ZenveLor.enuReportTypes.enuVoteLineReport
                    GenerateReport = GenerateVotelineReport(bPrint)
                Case ZenveLor.enuReportTypes.enuVoteLineSummary
                    GenerateReport = GenerateVotelineSummary(bPrint)
                Case Else
                    GenerateReport = False
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            ' Only exceptions for which FilterNativeException returns True reach this handler; any
            ' other propagates to the caller. The collected sNativeError text is appended to the
            ' managed stack trace under its own heading.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

#Region "Private Methods"

    Private Function GenerateVotelineReport(ByVal bPrint As Boolean) As Boolean

        Dim oRpt As New CReportVoteline
        ApplyConnectionInfo(oRpt, "Admin", "", msDBPath)

        ShowReport(oRpt, ZenveLor.enuReportTypes.enuVoteLineReport, TITLE_VOTELINE_REPORT, _
                   Nothing, bPrint, True)
        ' Returns True whenever ShowReport comes back without throwing; its outcome is not
        ' inspected.
        Return True
    End Function

    Private Function GenerateVotelineSummary(ByVal bPrint As Boolean) As Boolean

        Dim oRpt As New CReportVoteline
        ApplyConnectionInfo(oRpt, "Admin", "", msDBPath)

        ShowReport(oRpt, ZenveLor.enuReportTypes.enuVoteLineSummary, TITLE_VOTELINE_SUMMARY, _
                   Nothing, bPrint, True)
        Return True
    End Function

#End Region

End Class
