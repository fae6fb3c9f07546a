' Holds the statistics of one consensus bin and the DataSet of its samples, then renders them as a
' Crystal report. Initialize must run first: it only stores its twelve arguments in fields.
' GenerateReport then reads those fields, binds the DataSet to a CReportConsensusBin document,
' passes each statistic to a named report parameter and hands the document to
' CCrystalUtils.ShowReport. Without Initialize, GenerateReport would bind Nothing and send zeros
' and Nothing strings.
Imports System.Runtime.InteropServices
Imports ZenveLor
''' <summary>
''' Container class that compiles consensus bin report data
''' </summary>
Public Class CConsensusBinReport
#Region "Top - Declares"

    ''' <summary>
    ''' msBlockName only feeds the report title; each other field below goes into exactly one report
    ''' parameter.
    ''' </summary>
    Private msBlockName As String
    Private msVariable As String
    Private msCondition As String
    Private msBin As String
    Private mnNumSamples As Integer
    Private mfAvgTarget As Single
    Private mfMaxTarget As Single
    Private mfMinTarget As Single
    Private mfUpperQuartile As Single
    Private mfLowerQuartile As Single
    Private mfStDeviation As Single
    Private mdsResults As DataSet

#End Region

    ''' <summary>
    ''' Plain assignment with no checks, so values such as a negative sample count or a minimum
    ''' above the maximum reach the report unchanged; the DataSet reference is kept rather than
    ''' copied, so rows changed before GenerateReport appear in the report.
    ''' </summary>
    Public Sub Initialize(ByVal sStrategyBlockName As String, ByVal sVariable As String, ByVal sCondition As String, ByVal sBin As String, ByVal nNumSamples As Integer, ByVal fAvgTarget As Single, _
        ByVal fMaxTarget As Single, ByVal fMinTarget As Single, ByVal fUpperQuartile As Single, ByVal fLowerQuartile As Single, ByVal fStDeviation As Single, ByVal dsResults As DataSet)
        Dim sSource As String = String.Empty

        Try
            msBlockName = sStrategyBlockName
            msVariable = sVariable
            msCondition = sCondition
            msBin = sBin
            mnNumSamples = nNumSamples
            mfAvgTarget = fAvgTarget
            mfMaxTarget = fMaxTarget
            mfMinTarget = fMinTarget
            mfUpperQuartile = fUpperQuartile
            mfLowerQuartile = fLowerQuartile
            mfStDeviation = fStDeviation
            mdsResults = dsResults
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            ' Because of the When filter, only exceptions that FilterNativeException accepts are
            ' caught and logged here; any other propagates to the caller.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                 & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    ''' <summary>
    ''' Each call builds a fresh report document from the stored fields, so it can be called
    ''' repeatedly; bPrint is passed through to ShowReport.
    ''' </summary>
    Public Sub GenerateReport(ByVal bPrint As Boolean)
        Dim sSource As String = String.Empty

        Try
            Dim sTitle As String

            ' create instance of crystal reports
            Dim oReportDoc As New CReportConsensusBin

            ' title of the report
            sTitle = TL("Bin data samples for the '%1' block", msBlockName)

            ' set the datasets datasources
            Call CCrystalUtils.SetDataSources(oReportDoc, mdsResults)

            ' set the parameters that appear on the report header
            With oReportDoc
                ' Each name must match a parameter defined in CReportConsensusBin; the title is
                ' the text built by TL above, with the block name given for the '%1' placeholder.
                .SetParameterValue("REPORT_TITLE", sTitle)
                .SetParameterValue("VARIABLE", msVariable)
                .SetParameterValue("CONDITION", msCondition)
                .SetParameterValue("BIN", msBin)
                ' The sample count goes in as an Integer, while the target and spread statistics
                ' below all go in as Single values.
                .SetParameterValue("SAMPLES", mnNumSamples)
                .SetParameterValue("AVG_TARGET", mfAvgTarget)
                .SetParameterValue("MAX_TARGET", mfMaxTarget)
                .SetParameterValue("MIN_TARGET", mfMinTarget)
                .SetParameterValue("UPPER_QUARTILE", mfUpperQuartile)
                .SetParameterValue("LOWER_QUARTILE", mfLowerQuartile)
                .SetParameterValue("ST_DEVIATION", mfStDeviation)
            End With

            ' show the report
            Call CCrystalUtils.ShowReport(oReportDoc, enuReportTypes.enuConsensusReport, sTitle, Nothing, bPrint, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                 & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try

    End Sub

End Class
