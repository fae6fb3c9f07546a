' Builds two per-bar filter series from a price provider: a flag for opens that gap from the prior
' close by more than twice the ATR, spread over a lookback window, and a ratio of the recent
' high-low span to the average bar range. GetRTFilters sizes the output arrays, fills intermediate
' series through indicator-library calls and returns False as soon as any call fails.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports ZenveLor

Public Module modRTFilters

    Public Function GetRTFilters(ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, _
                    ByRef afHighGapFilter() As Single, ByRef afR2V() As Single) As Boolean

        Dim estr As String = String.Empty

        Try
            Dim afHGap() As Single
            Dim afHH() As Single
            Dim afHHD() As Single
            Dim afLL() As Single

            Dim afAtrEx() As Single
            Dim lCnt As Integer

            Const ATR_LIMIT As Integer = 14
            Const NBRTOLOOK As Integer = 12
            Const ATR_FACTOR As Single = 2

            Dim afH() As Single
            Dim afC() As Single
            Dim afO() As Single
            Dim afL() As Single
            ReDim afHGap(lEndRec)

            ' Bounds of lEndRec give lEndRec+1 elements, matching the count passed to each
            ' indicator call.
            ReDim afHighGapFilter(lEndRec)
            ReDim afHH(lEndRec)
            ReDim afLL(lEndRec)
            ReDim afHHD(lEndRec)
            ReDim afAtrEx(lEndRec)

            ReDim afR2V(lEndRec)

            afH = oDP.ArrHigh
            afL = oDP.ArrLow
            afO = oDP.ArrOpen
            afC = oDP.ArrClose
            ' Determine if the current open on the daily chart is more than twice the atr
            ' away from the prior close

            If (oIndicators.indHighestHigh(0, lEndRec + 1, afH, NBRTOLOOK, afHH) = False) Then Return False
            If (oIndicators.indLowestLow(0, lEndRec + 1, afL, NBRTOLOOK, afLL) = False) Then Return False

            ' Per-bar high minus low, averaged over 12 bars into afHHD below.
            For lCnt = 0 To lEndRec
                afAtrEx(lCnt) = (afH(lCnt) - afL(lCnt))
            Next
            If (oIndicators.indSimpleMovAvg(0, lEndRec + 1, afAtrEx, NBRTOLOOK, afHHD) = False) Then Return False

            ' Starts at 1 because bar 0 has no prior close, so afHGap(0) and afR2V(0) stay 0.
            ' Example: open 105, prior close 100, ATREx 2 gives a gap of 5, above 4, so the flag
            ' is 1.
            For lCnt = 1 To lEndRec
                If (System.Math.Abs(afO(lCnt) - afC(lCnt - 1))) > (oDP.ATREx(lCnt, _
                        ATR_LIMIT) * ATR_FACTOR) Then
                    afHGap(lCnt) = 1
                Else
                    afHGap(lCnt) = 0
                End If
                ' A zero average range skips the division and leaves the ratio at 0.
                If (afHHD(lCnt) <> 0) Then
                    afR2V(lCnt) = (afHH(lCnt) - afLL(lCnt)) / afHHD(lCnt)
                End If
            Next

            ' The 0/1 gap flags go through the same 12-bar highest-high call.
            If (oIndicators.indHighestHigh(0, lEndRec + 1, afHGap, NBRTOLOOK, afHighGapFilter) = False) Then Return False
            GetRTFilters = True

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), estr) = True
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + estr, False)
        End Try

    End Function

End Module
