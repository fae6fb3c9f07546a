' Carries the analysis parameters that IWorld.GetAnalyzeSettings writes into a caller's variable.
' These cover market and statistics dates, backtest and forward-test windows given as fixed dates
' or lengths, the update periodicity/compression pair, commissions, and strategy and dynamic-scan
' options. The Guid gives the record a stable COM identity.
Imports System.Runtime.InteropServices

<Guid("986B0762-C895-49A5-98A7-0EA5F7F42A27")> _
Public Structure TypeAnalyzeSettings
    Dim bFixedMarketDate As Boolean
    Dim dMarketDate As Date
    Dim dStatsDate As Date
    Dim bStatsAtLastBar As Boolean
    Dim dLastOptimized As Date
    Dim dBTEndDate As Date
    Dim dBTRunDate As Date
    ''' <summary>
    ''' UnmanagedType.Bool marshals as a 4-byte Win32 BOOL, which is already the default for a
    ''' Boolean structure field, so the plain Boolean fields here get the same layout.
    ''' </summary>
    <MarshalAs(UnmanagedType.Bool)> Dim bFloatingBacktest As Boolean
    Dim dBTFixedStartDate As Date
    Dim dBTFixedEndDate As Date
    Dim nLenBT As Integer
    Dim nLenFT As Integer
    Dim bFloatingForwadTest As Boolean
    Dim dFTFixedStartDate As Date
    Dim dFTFixedEndDate As Date
    Dim dFTStartDate As Date
    Dim dFTEndDate As Date
    Dim nUpdatePeriodicity As enuPeriodicity
    Dim nUpdateCompression As Short
    Dim nPass As enuNeuralNetworkPass
    Dim tCommissions As TypeTradeCommissions
    <MarshalAs(UnmanagedType.Bool)> Dim bAnalyzeFormingBars As Boolean
    <MarshalAs(UnmanagedType.Bool)> Dim bAnalyzePriorBarCompletion As Boolean
    <MarshalAs(UnmanagedType.Bool)> Dim bOptimized As Boolean
    <MarshalAs(UnmanagedType.Bool)> Dim bFullRun As Boolean
    Dim dSymBTStartDate As Date
    Dim dSymBTEndDate As Date
    <MarshalAs(UnmanagedType.Bool)> Dim bOptimizeAsNeeded As Boolean
    Dim nAnalyzedStrategies As enuAnalyzedStrategies
    Dim asStrategies() As String
    <MarshalAs(UnmanagedType.Bool)> Dim bDynamicBacktest As Boolean
    Dim nDynamicConfirmId As Integer
    <MarshalAs(UnmanagedType.Bool)> Dim bForceFullOptimization As Boolean
    <MarshalAs(UnmanagedType.Bool)> Dim bDSSEnabled As Boolean
    <MarshalAs(UnmanagedType.Bool)> Dim bDynamicScans As Boolean
    <MarshalAs(UnmanagedType.BStr)> Dim sDynamicScansList As String
    Dim colDynamicScansSymbols As Object
End Structure
