' Decides where a stop closes an open position from a 2-period RSI of closes: a long exits on the
' first bar from entry with RSI above 70, a short on the first bar below 30. The constructor
' registers the description, an empty parameter list and the stop options with the base class.
' CalculateExit can only move the exit bar earlier, writing the qualifying bar and a
' system-defined exit kind into the caller's exit record. Errors are logged, not rethrown.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CStopCTX1 : Inherits CStopBase

    Public Sub New()
        MyBase.New()
        InitializeDescription("CTX1 Stop", "CTX1S", "Exits a long when the 2-period RSI rises above 70 and a short when it falls below 30.")
        InitializeParameters(0, New String() {}, New enuParamType() {}, New Single() {})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitNone, False, False, False, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub


#Region "Member Variables"

#End Region

#Region "Methods"

    Public Overrides Sub CalculateExit(bLong As Boolean, oDP As CNSDPBase, oIndicators As CIndicatorLibBase,
                           lEntryRec As Integer, fEntryPrice As Single, bCloseThruStop As Boolean,
                           anLongAdvisor() As Short, anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sNativeStackTrace As String = String.Empty

        Try
            Dim afClose() As Single
            Dim afRSI() As Single
            Dim fBand As Single
            Dim lLastRec As Integer
            Dim nPeriods As Integer = 2
            Dim lRec As Integer

            fBand = 30
            afRSI = Nothing

            ' The RSI needs more records than its period, so with 2 periods at least 3 records
            ' must exist.
            If oDP.NumRec <= nPeriods Then
                Exit Sub
            End If
            If lEntryRec <= 0 Then
                Exit Sub
            End If
            If nPeriods < 1 Then
                Exit Sub
            End If

            afClose = oDP.ArrClose
            lLastRec = oDP.NumRec
            ' Bars after the current exit bar are never scanned, so the RSI is computed only
            ' through it; with 500 records and nExitBar 120, 121 records are computed.
            If tExitInfo.nExitBar + 1 < lLastRec Then
                lLastRec = tExitInfo.nExitBar + 1
            End If

            'load RSI value array
            If Not oIndicators.indRelStrengthIndex(0, lLastRec, afClose, nPeriods, afRSI) Then
                Exit Sub
            End If

            ' Moves an early entry forward so the scan starts where the RSI has its period of
            ' history; an entry at record 1 starts at record 2.
            If lEntryRec < nPeriods Then
                lEntryRec = nPeriods
            End If

            ' Set before scanning, so the stop counts as active even when no bar qualifies and
            ' nExitBar keeps its incoming value.
            tExitInfo.bActive = True

            If bLong Then
                For lRec = lEntryRec To tExitInfo.nExitBar
                    ' With fBand 30 the long threshold is 100 - 30 = 70.
                    If afRSI(lRec) > 100 - fBand Then
                        ' A bar dated before today always qualifies; a bar dated today qualifies
                        ' only when the clock is after 15:20 or before 08:30.
                        If oDP.ArrDate(lRec).Date <> Now.Date Or Now.TimeOfDay > New TimeSpan(15, 20, 0) Or
                           Now.TimeOfDay < New TimeSpan(8, 30, 0) Then
                            tExitInfo.nExitBar = lRec
                            tExitInfo.nSigExit = enuStops.enuStopSystemDefined
                            Exit Sub
                        End If
                    End If
                Next
                ' Keeps a long position from reaching the short test below.
                Exit Sub
            End If

            For lRec = lEntryRec To tExitInfo.nExitBar
                ' Short exits compare directly against 30, with the same time gate.
                If afRSI(lRec) < fBand Then
                    If oDP.ArrDate(lRec).Date <> Now.Date Or Now.TimeOfDay > New TimeSpan(15, 20, 0) Or
                       Now.TimeOfDay < New TimeSpan(8, 30, 0) Then
                        tExitInfo.nExitBar = lRec
                        tExitInfo.nSigExit = enuStops.enuStopSystemDefined
                        Exit Sub
                    End If
                End If
            Next

        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            ' Appends the native stack trace captured by the filter; tExitInfo keeps whatever was
            ' written before the failure.
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf &
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace,
                     False)
        End Try

    End Sub

    Public Overrides Sub Plot(oDP As CNSDPBase,
                              oSignals As CSignalsBase, oIndicators As CIndicatorLibBase,
                              oPlot As CSystemPlotBase,
                              anLongAdvisor() As Short, anShortAdvisor() As Short)
        Dim sNativeStackTrace As String = String.Empty

        Try

        Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
            LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf &
                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace,
                     False)
        End Try

    End Sub

#End Region

#Region "Properties"
    ''' <summary>
    ''' Returns the same name given to InitializeDescription.
    ''' </summary>
    Public Overrides ReadOnly Property Summary As String
        Get
            Dim sNativeStackTrace As String = String.Empty

            Try

                Summary = "CTX1 Stop"

            Catch oExcept As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackTrace)
                LogError(oExcept, Err.Number, Err.Description, oExcept.StackTrace & vbCrLf & vbCrLf &
                                                        "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace,
                     False)
            End Try
        End Get
    End Property
#End Region


End Class
