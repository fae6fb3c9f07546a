Option Strict Off
Option Explicit On

''' <summary>
''' The settings of the profile that the rest of CProfile reads and writes: its analysis and test
''' settings, the timeframe it updates in, the signal colours and the indicator columns.
''' </summary>
Partial Public Class CProfile

    Private Const gsMODULE As String = "CProfile"

    Private mtSettings As TypeAnalyzeSettings
    Private mnUpdatePeriodicity As enuPeriodicity
    Private mnUpdateCompression As Short
    Private mbAnalyzeFormingBars As Boolean
    Private mbAnalyzePriorBarCompletion As Boolean
    Private mnSecondsPriorBarCompletion As Integer
    Private mbEnableDataForReports As Boolean
    Private mbMechanical As Boolean
    Private mnLongSignalColor As Integer
    Private mnShortSignalColor As Integer
    ''' <summary>The indicator columns of the configuration database, read once for all profiles.</summary>
    Private Shared masIndicatorColumns() As String
    Private Shared masIndicatorColumnsSettings() As String
End Class
