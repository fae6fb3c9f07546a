Option Strict Off
Option Explicit On

Imports System.Collections.Generic

''' <summary>
''' The program-wide state that goGlobals holds: the open databases and settings, the running
''' mode and the main timeframe. The program's start fills it.
''' </summary>
<ComClass(CGlobalsClassId, CGlobalsInterfaceId)> _
Public Class CGlobals

    ''' <summary>The settings of the program: the Ini table of VelmeVik.otd.</summary>
    Public goIni As CIni
    ''' <summary>The results database of the current profile.</summary>
    Public gdbProfile As DAO.Database
    ''' <summary>The configuration database (focus list columns and the like).</summary>
    Public gdbConfig As DAO.Database
    Public ConfigDatabasePath As String = String.Empty
    ''' <summary>The profiles that are loaded, by name.</summary>
    Public gcolProfiles As New Dictionary(Of String, CProfile)
    Public Utility As CUtility

    Public Mode As enuMode = enuMode.STARTUP_MODE
    Public AutoTesting As Boolean
    Public LabModeBegin As Boolean
    Public GroupTrader As Boolean
    Public RealTimeDataFeed As Boolean
    Public DalrizaInternal As Boolean

    Public MainPeriodicity As enuPeriodicity = enuPeriodicity.enuPeriodDaily
    Public MainCompression As Short = 1
    Public LimitBarsDaily As Integer
    Public RenkoCalculationPrice As Integer
    Public RangeBarCalculationPrice As Integer
    Public PFCalculationPrice As Integer

    ''' <summary>
    ''' The program's present: in the lab mode the lab's bar (LabMarketDate, the date the lab mode's
    ''' charts and statistics are drawn to), else the market date the trade-period manager holds
    ''' while it is fixed (game and simulation runs), else the clock.
    ''' </summary>
    Public Function OT_Now() As Date
        If Mode = enuMode.LAB_MODE AndAlso mdLabMarketDate > Date.MinValue Then Return mdLabMarketDate
        If goTradePeriodMgr IsNot Nothing AndAlso goTradePeriodMgr.FixedMarketDate Then
            Return goTradePeriodMgr.MarketDate
        End If
        Return Now
    End Function

    ''' <summary>The symbol as the data sources know it, from the symbol as shown.</summary>
    Public Function NativeSymbol(ByVal sDisplaySymbol As String) As String
        Return sDisplaySymbol
    End Function

    ''' <summary>The symbol as shown, from the symbol as the data sources know it.</summary>
    Public Function DisplaySymbol(ByVal sNativeSymbol As String) As String
        Return sNativeSymbol
    End Function
End Class
