' Implements an earnings-date exit. CalculateExit reads the days-to-earnings fundamental series
' and closes the trade on the first bar whose count falls within the configured number of days.
' ValidParameters requires that number to be a non-negative whole number, and Plot draws nothing.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CStops_DTE
    Inherits CStopBase
    Public Sub New()
        InitializeDescription(CStopsLib.gnLibraryID, "Earnings Stop", "Earnings", "Exits a set number of days before the next earnings date.")
        ' There is one integer parameter, the number of days before earnings, with a default of 1;
        ' CalculateExit compares it with the days-to-earnings series.
        InitializeParameters(1, New String() {"Days Before Earnings"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {1})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitNone, False, False, False, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub

#If Not VTTSVS = 1 Then
    Public Overrides ReadOnly Property Summary As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return TL("Earnings stop with an exit firing %1 day(s) before the earnings date.", mafParamValue(0))
            Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
#End If
    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryValue As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor As Short(), ByVal anShortAdvisor As Short(), ByRef tExitInfo As INSStops.TypeExitInfo)
        'sample exit only
        'code to define destn of the stop level
        Dim sNativeInfo As String = String.Empty
        Dim i As Integer
        Dim fThreshold As Single
        Dim fStop As Single
        Dim lLastExitRec As Integer
        Dim afHigh As Single()
        Dim afLow As Single()
        Dim afClose As Single()
        Dim afCompare As Single()
        Dim afEarnings As Single()
        Try
            ' A negative day count leaves tExitInfo unchanged, as does a symbol that has no
            ' days-to-earnings series.
            If mafParamValue(0) < 0 Then Exit Sub

            afEarnings = oDP.ArrFundamentalsSingle(enuFundamentalHistoricalField.enuDaysToEarnings)
            If afEarnings Is Nothing Then Exit Sub

            ' The stop is armed from the entry bar, with no threshold to reach first.
            tExitInfo.bActive = True

            For i = lEntryRec To tExitInfo.nExitBar
                ' The first bar whose remaining days are above 0 and at most N ends the trade;
                ' e.g. with N = 1 and counts 5, 3, 1, it exits on the bar showing 1. A count of 0
                ' never triggers, so N = 0 produces no exit. When nothing matches, nExitBar stays
                ' as it was passed in.
                If afEarnings(i) <= mafParamValue(0) AndAlso afEarnings(i) > 0 Then
                    tExitInfo.nExitBar = i
                    tExitInfo.nSigExit = enuStops.enuStopUserDefined
                    Exit For
                End If
            Next
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
#If Not VTTSVS = 1 Then
    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim sNativeInfo As String = String.Empty
        ' Nothing is drawn for this stop; the block only logs exceptions.
        Try
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
#End If
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim bValid As Boolean = True
            For i As Integer = 0 To mafParamValue.Length - 1
                ' Each parameter must be a whole number from 0 up to the integer maximum. CInt
                ' rounds to the nearest integer, so any fractional part leaves a positive
                ' difference; e.g. 1.5 fails while 2 passes.
                If mafParamValue(i) < 0 Or mafParamValue(i) > 2147483647.0F Or Math.Abs(mafParamValue(i) - CInt(mafParamValue(i))) > 0 Then
                    bValid = False
                End If
            Next
            If Not bValid Then
                ' All failures share one message, and sErrorDescription is left untouched when
                ' every parameter passes.
                sErrorDescription = TL("Invalid Parameter")
            End If
            Return bValid
        Catch exc As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
End Class
