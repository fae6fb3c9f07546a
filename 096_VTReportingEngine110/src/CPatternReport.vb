' Keeps a results DataSet handed in by Initialize and later binds it to a Crystal pattern report
' that is either shown in the viewer or printed. Initialize must be called before GenerateReport,
' because GenerateReport reads only the stored field.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports VTReportingEngine110.CCrystalUtils

Public Class CPatternReport
    Private mdsResults As DataSet

    Public Sub Initialize(ByVal dsResults As DataSet)
        Dim sNativeInfo As String = String.Empty
        Try
            mdsResults = dsResults
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub GenerateReport(ByVal bPrint As Boolean)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oReport As CReportPatterns
            Dim sTitle As String

            oReport = New CReportPatterns
            sTitle = "Pattern Report"

            ' The report's data comes only from the DataSet stored by Initialize. If Initialize
            ' was never called, Nothing is passed on here.
            CCrystalUtils.SetDataSources(oReport, mdsResults)
            oReport.SetParameterValue("REPORT_TITLE", sTitle)

            ' view the report in the Crystal Report Viewer.
            CCrystalUtils.ShowReport(oReport, ZenveLor.enuReportTypes.enuPatternReport, sTitle, Nothing, bPrint, True)
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
End Class
