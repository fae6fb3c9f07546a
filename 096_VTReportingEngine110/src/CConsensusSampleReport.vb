' Renders, for one strategy block, the data samples whose bins match as a Crystal report titled
' with the block name. Initialize stores the block name and the results DataSet. GenerateReport
' then binds that DataSet to a CReportConsensus document, sets only the title parameter and shows
' or prints it through ShowReport, under the same report type the bin report uses.
Imports System.Runtime.InteropServices
Imports ZenveLor
''' <summary>
''' Container class that compiles consensus sample report data
''' </summary>
Public Class CConsensusSampleReport
#Region "Top - Declares"

    Private msBlockName As String
    Private mdsResults As DataSet

#End Region

    ''' <summary>
    ''' Only stores the two values, so it must run before GenerateReport; otherwise the title gets
    ''' Nothing for the block name and the report has no data bound.
    ''' </summary>
    Public Sub Initialize(ByVal sStrategyBlockName As String, ByVal dsResults As DataSet)
        Dim sSource As String = String.Empty

        Try
            msBlockName = sStrategyBlockName
            mdsResults = dsResults
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                 & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    Public Sub GenerateReport(ByVal bPrint As Boolean)
        Dim sSource As String = String.Empty

        Try
            Dim sTitle As String

            ' create instance of crystal reports
            Dim oReportDoc As New CReportConsensus

            ' title of the report
            sTitle = TL("Data samples with matching bins for the '%1' block", msBlockName)

            ' set the datasets datasources
            Call CCrystalUtils.SetDataSources(oReportDoc, mdsResults)

            ' set the parameters that appear on the report header
            With oReportDoc
                ' The title is the sole parameter set here; unlike the bin report, no statistics
                ' are passed to this report.
                .SetParameterValue("REPORT_TITLE", sTitle)
            End With

            ' show the report
            Call CCrystalUtils.ShowReport(oReportDoc, enuReportTypes.enuConsensusReport, sTitle, Nothing, bPrint, True)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sSource)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                 & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try

    End Sub

End Class
