' Implements a take-profit exit that closes a trade at the first bar where the close crosses its
' simple moving average of closes, using a single Period parameter. CalculateExit reads the close
' array and, through GetMovingAvg, the SMA array from the data provider's calculation service. It
' then scans forward from the entry bar to the exit bar already held in tExitInfo. It can only
' move that exit bar earlier or leave it unchanged. Plot draws nothing, and ValidParameters
' rejects periods below 2.
Option Strict On
Option Explicit On

Imports ZenveLor

Public Class CStops_SMAProfitTarget : Inherits CStopBase
    Public Sub New()
        InitializeDescription(CStopsLib.gnLibraryID, "SMA Profit Target", "SMA Target", "Takes profit when the close crosses the simple moving average of closes.")
        ' Period is stored as a Single with a default of 20.
        InitializeParameters(1, New String() {"Period"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {20})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitNone, False, False, False, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub

    Public Overrides Sub CalculateExit(ByVal bLong As Boolean, ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lEntryRec As Integer, ByVal fEntryPrice As Single, ByVal bCloseThruStop As Boolean, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short, ByRef tExitInfo As INSStops.TypeExitInfo)
        Dim sSource As String = String.Empty
        Dim nSMAPeriod As Integer
        Dim afPriceData() As Single
        Dim afSMAData() As Single

        Try
            ' CInt rounds to the nearest integer, with halves going to the even value, so a Period
            ' of 20.5 gives 20.
            nSMAPeriod = CInt(mafParamValue(0))

            ' There must be more records than the period; with Period 20 and exactly 20 records
            ' the method returns before bActive is set.
            If oDP.NumRec <= nSMAPeriod Then Exit Sub

            If lEntryRec <= 0 Then Exit Sub

            afPriceData = oDP.ArrClose()

            '   Calculate the moving average array
            GetMovingAvg(oDP, nSMAPeriod, afSMAData)

            ' Entries earlier than the period are pushed forward, so the scan skips bars within
            ' the first period of records; with Period 20 an entry at record 5 starts scanning at
            ' record 20.
            If lEntryRec < nSMAPeriod Then
                lEntryRec = nSMAPeriod
            End If

            ' This is set only after the early-exit checks, so a return before this point leaves
            ' the stop inactive for the trade.
            tExitInfo.bActive = True

            '---------------------------------------------------------------------------------------
            '   Look forward until the price crosses the moving average.
            If bLong Then
                Dim lRec As Integer
                ' The upper bound is the exit bar the caller supplied; any exit found is at or
                ' before it, and if the entry is past it the loop does not run.
                For lRec = lEntryRec To tExitInfo.nExitBar

                    ' A long exits on the first close strictly above the SMA, and an equal close
                    ' does not trigger. With a close of 101 against an SMA of 100.5 at record 37,
                    ' the exit bar becomes 37.
                    If afPriceData(lRec) > afSMAData(lRec) Then
                        tExitInfo.nExitBar = lRec
                        tExitInfo.nSigExit = enuStops.enuStopMovAvgXOver
                        Exit For
                    End If
                Next lRec
            Else
                Dim lRec As Integer
                For lRec = lEntryRec To tExitInfo.nExitBar
                    ' This mirrors the long case: a short exits on the first close strictly below
                    ' the SMA.
                    If afPriceData(lRec) < afSMAData(lRec) Then
                        tExitInfo.nExitBar = lRec
                        tExitInfo.nSigExit = enuStops.enuStopMovAvgXOver
                        Exit For
                    End If
                Next lRec
            End If

            Exit Sub
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, String.Format("{0}{2}{2}NATIVE EXCEPTION INFO/STACK:{2}{1}", ex.StackTrace, sSource, vbNewLine), False)

        End Try

    End Sub

    ''' <summary>
    ''' The CType to COTDPBase throws InvalidCastException if the provider is another type. The
    ''' period and the close selector are passed as Singles in the parameter array, and the first
    ''' data array of the result becomes the SMA series.
    ''' </summary>
    Private Shared Sub GetMovingAvg(ByVal oDP As CNSDPBase, ByVal nParam As Integer, ByRef afMovAvg() As Single)

        Dim vDPCalculated As CCalculationsBase = CType(oDP, COTDPBase).GetDPCalculation(enuDPCalculationType.enuDPCalculationTypeSimpleMovAvg, _
                                                                                        enuTerm.enuTermLong, _
                                                                                        New Single() {nParam, enuPrice.enuClose})
        afMovAvg = vDPCalculated.ArraySingleData(0)
    End Sub


#Region " Properties "
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase, ByVal anLongAdvisor() As Short, ByVal anShortAdvisor() As Short)
        Dim sSource As String = String.Empty

        Try
            ' No stop line is plotted for this target.
            Exit Sub
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, String.Format("{0}{2}{2}NATIVE EXCEPTION INFO/STACK:{2}{1}", ex.StackTrace, sSource, vbNewLine), False)

        End Try
    End Sub

    Public Overrides ReadOnly Property Summary() As String
        Get
            Dim sSource As String = String.Empty

            Try
                Return "SMA Profit Target"

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, String.Format("{0}{2}{2}NATIVE EXCEPTION INFO/STACK:{2}{1}", ex.StackTrace, sSource, vbNewLine), False)

            End Try
        End Get
    End Property

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sSource As String = String.Empty

        Try
            ' A Period of 1.5 is rejected here, while 2 passes.
            If mafParamValue(0) < 2 Then
                sErrorDescription = ZenveLor.TL("Invalid Parameter")
                Return False
            Else
                Return True
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, String.Format("{0}{2}{2}NATIVE EXCEPTION INFO/STACK:{2}{1}", ex.StackTrace, sSource, vbNewLine), False)

        End Try
    End Function

#End Region

End Class
