Option Strict Off
Option Explicit On

''' <summary>
''' The settings and modules of the charts and option forms (089 CyraLia): the release shown in
''' About, the options of the analysis, and the seasonality and money zone modules the start
''' creates.
''' </summary>
Partial Public Class CGlobals

    Public RELEASE_TYPE As ZenveLor.enuReleaseType = ZenveLor.enuReleaseType.OFFICIALRELEASE
    Public ExitStarted As Boolean
    Public RunAnalysisRegardlessOfNewTick As Boolean
    Public SyncMarketScansLists As Boolean
    Public goSeasonalityModule As ZenveLor.ISeasonalityModuleBase
    Public goMoneyZoneModule As ZenveLor.IMoneyZoneModuleBase
    ' The build shown in About (its numbers came from the build scripts).
    Public BUILD_NUMBER As Integer
    Public BUILD_OFFSET As Integer
    Public REVISION As String = ""
    Public REVISION_LETTER As String = ""

End Class
