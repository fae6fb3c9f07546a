' Adjusts the chart options form when it loads. The earnings checkbox is shown and the log-scale
' checkbox is hidden. Five checkboxes each move down into the vertical slot of the next one,
' closing the gap left by log scale. Failures that pass a native-exception filter are logged with
' extra native detail.
Imports System.Data.OleDb
Imports VTVotingEngine110
Imports ADODB
Imports VB = Microsoft.VisualBasic
Imports VelnoMex
Imports VTProcess110
Imports ZenveLor.modOTError
Imports ZenveLor.modMain

Partial Friend Class frmChartOptions
	Inherits ZenveLor.frmBase

#Region " Windows Form Designer generated code "

#End Region

    ''' <summary>
    ''' WithEvents lets this form handle events raised by the chart template and the five grids.
    ''' </summary>
    Dim WithEvents moTemplate As CChartTemplate

    Dim WithEvents moGridIndicators As CGrid
    Dim WithEvents moGridSystems As CGrid
    Dim WithEvents moGridStops As CGrid
    Dim WithEvents moGridPanes As CGrid
    Dim WithEvents moGridHeatmaps As CGrid

    '***********************************************************
    '* This form is responsible for displaying the charting
    '* options and allowing the user to edit them.
    '***********************************************************

    Protected Overrides Sub InitializeNSComponents()

        ctlTradeScopeSettings1.SetControlSize(lblctlTradeScopeSettings)

    End Sub

    Private Sub frmChartOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sEH As String = String.Empty

        Try

            cmbTemplates.TreeView.ShowLines = False

            chkMarkEarnings.Visible = True
            ' Each checkbox takes the Y of the next one before that one moves; running these in
            ' reverse order would stack every checkbox at log scale's Y.
            chkMarkEarnings.Location = New Point(chkMarkEarnings.Location.X, chkShowVolume.Location.Y)
            chkShowVolume.Location = New Point(chkShowVolume.Location.X, chkMarkForwardTest.Location.Y)
            chkMarkForwardTest.Location = New Point(chkMarkForwardTest.Location.X, chkMarkBacktest.Location.Y)
            chkMarkBacktest.Location = New Point(chkMarkBacktest.Location.X, chkDisplayGrid.Location.Y)
            chkDisplayGrid.Location = New Point(chkDisplayGrid.Location.X, chkLogScale.Location.Y)
            ' Hidden only after the display-grid checkbox has taken over its slot.
            chkLogScale.Visible = False


        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sEH)
            ' Reached only when FilterNativeException returns True; sEH is appended after the
            ' managed stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sEH, True)

        End Try

    End Sub


End Class
