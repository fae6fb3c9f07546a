' Holds group-trading options that IWorld loads and saves through ByRef, in a variant selected by
' the bETF argument. The options cover sort and calculation fields, chart counts, voting settings,
' and correlation and relative-strength periods.
Imports System.Runtime.InteropServices

<Guid("4AEEBB20-7617-424C-9A4B-B2B5939C2CC9")> _
Public Structure TypeGroupTraderSettings
    ''' <summary>
    ''' BStr marshals each string as a COM BSTR.
    ''' </summary>
    <MarshalAs(UnmanagedType.BStr)> Dim sSortField As String
    <MarshalAs(UnmanagedType.BStr)> Dim sCalcField As String
    Dim nChartsPlotted As Integer
    Dim nTopCharts As Integer
    Dim nLoopBack As Integer
    Dim nVotingMethod As enuGroupVotingMethod
    Dim fPercentage As Single
    <MarshalAs(UnmanagedType.Bool)> Dim bWeightedVoting As Boolean
    <MarshalAs(UnmanagedType.Bool)> Dim bAnalyzeAll As Boolean
    <MarshalAs(UnmanagedType.Bool)> Dim bUseNewAndReinforced As Boolean
    <MarshalAs(UnmanagedType.Bool)> Dim bPlotGroupChart As Boolean
    <MarshalAs(UnmanagedType.Bool)> Dim bFastPlotting As Boolean
    <MarshalAs(UnmanagedType.Bool)> Dim bPlotMainSymbolOnly As Boolean
    <MarshalAs(UnmanagedType.Bool)> Dim bRunStrategiesOnGroupSymbols As Boolean
    ''' <summary>
    ''' I4 pins these fields to 32-bit signed integers, which matches the default for Integer.
    ''' </summary>
    <MarshalAs(UnmanagedType.I4)> Dim nCorrelationPeriods As Integer
    <MarshalAs(UnmanagedType.I4)> Dim nCorrelationEMAPeriods As Integer
    <MarshalAs(UnmanagedType.I4)> Dim nCorrelationSecantPeriods As Integer
    <MarshalAs(UnmanagedType.I4)> Dim nBetaCorrelationPeriods As Integer
    <MarshalAs(UnmanagedType.I4)> Dim nRelativeStrengthPeriods As Integer
End Structure
