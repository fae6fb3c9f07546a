Imports ZenveLor
Imports VelnoMex
Imports VTDataStoreAPI110
Imports System.Collections.Generic

''' <summary>
''' Shows or prints the GA rule summary for one strategy block. Initialize must run before
''' GenerateReport because it supplies the title's block name, the rule number parameter and the
''' data.
''' </summary>
Public Class CGARulesReport
    Private msBlockName As String
    Private mnRuleNumber As Long
    Private mdsGARuleResults As DataSet

    ''' <summary>
    ''' Keeps the DataSet reference itself, so rows changed before GenerateReport appear in the
    ''' report.
    ''' </summary>
    Public Sub Initialize(ByVal sStrategyBlockName As String, ByVal nRuleNumber As Long, ByVal dsGARuleResults As DataSet)
        Dim sError As String = String.Empty

        Try

            'sign the name of the strategy block
            msBlockName = sStrategyBlockName

            'sign the rule number
            mnRuleNumber = nRuleNumber

            'sign the dataset
            mdsGARuleResults = dsGARuleResults

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            'unhandled native exception has occured, log extended information
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try
    End Sub

    Public Sub GenerateReport(ByVal bPrint As Boolean)
        Dim sError As String = String.Empty

        Try

            'create the report
            Dim oReport = New CReportGARuleSummary

            'create the report title
            Dim sTitle As String = TL("GA Rule Summary for the '%1' block", msBlockName)

            'set the report data source
            Call CCrystalUtils.SetDataSources(oReport, mdsGARuleResults)

            'set the report parameters
            Call oReport.SetParameterValue("REPORT_TITLE", sTitle)
            ' Parameter names must match the parameters defined in the report, or Crystal Reports
            ' rejects the call.
            Call oReport.SetParameterValue("RULE_NUMBER", mnRuleNumber)

            'show or print the report
            Call CCrystalUtils.ShowReport(oReport, enuReportTypes.enuGARuleSummary, sTitle, Nothing, bPrint, True)

        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            'unhandled native exception has occured, log extended information
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)

        End Try
    End Sub

End Class
