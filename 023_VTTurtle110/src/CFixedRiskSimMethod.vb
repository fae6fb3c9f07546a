' Sizes a new position so that a stop a set number of ATRs from entry would lose a fixed percent
' of current equity. CalculateInvestment finds the entry bar from the first order's date, gets the
' per-unit stop distance from CalculateRisk, and divides the equity at risk by that distance.
' PositionUnit reports the result as shares. A missing entry bar, an unsupported symbol type or a
' zero risk all leave the default result of 0.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CFixedRiskSimMethod
    Inherits CSimulationMethodBase

    Public Sub New()
        InitializeDescription("Fixed Risk", "FixedRisk", "Sizes each position so that a stop of a number of ATRs risks a fixed percent of equity.")
        InitializeParameters(0, "Risk Percent", enuParamType.enuParamTypeFloat, 1)
        InitializeParameters(1, "Stop ATRs", enuParamType.enuParamTypeFloat, 2)
        InitializeParameters(2, "ATR Periods", enuParamType.enuParamTypePeriod, 20)
    End Sub

    Public Overrides Function CalculateInvestment(ByVal oDP As ZenveLor.CNSDPBase, ByVal oParameters As ZenveLor.CEquityParameters, ByVal oEquityRunDetails As ZenveLor.CEquityRunDetails, ByVal aoEquityOrder() As ZenveLor.CEquityOrder, ByVal dMargin As Double, ByVal aoAllEquityOrder() As ZenveLor.CEquityOrder) As Double

        Const csPROCEDURE As String = "CFixedRiskSimMethod::CalculateInvestment"

        Dim nEntryRec As Integer
        Dim fRisk As Single
        Dim sETrace As String = String.Empty

        Try

            ' Only the first order's date fixes the entry bar. A date with no record gives a
            ' negative index, and the function exits returning 0.
            nEntryRec = oDP.FindRecordByDate(aoEquityOrder(0).dDate)
            If nEntryRec < 0 Then Exit Function

            fRisk = CalculateRisk(oDP, nEntryRec, CInt(ParameterValue(2)), ParameterValue(1))
            If fRisk = 0 Then Exit Function

            ' Fix truncates toward zero to give a whole size. Example: equity 100000, risk percent
            ' 1, ATR 2.5 and 2 stop ATRs give a risk of 5, so the size is 100000 * 1 / (100 * 5) =
            ' 200.
            CalculateInvestment = Fix(oEquityRunDetails.dCurrentEquity * ParameterValue(0) / (100 * fRisk))

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sETrace)

            ' Only exceptions the native filter accepts are logged, and the function then returns
            ' 0; all other exceptions propagate to the caller.
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine _
                                                        & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sETrace, False)
        End Try

    End Function

    ''' <summary>
    ''' Uses the ATR of the bar before entry, so the size rests only on data available before the
    ''' entry bar.
    ''' </summary>
    Private Function CalculateRisk(ByVal oDP As ZenveLor.CNSDPBase, ByVal nEntryRec As Integer, ByVal nATRPeriods As Integer, ByVal fATRs As Single) As Single

        If (oDP.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeStock) Or (oDP.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeFuture) Then
            CalculateRisk = oDP.ATREx(nEntryRec - 1, nATRPeriods) * fATRs
        ElseIf (oDP.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeForex) Or (oDP.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeIndex) Or (oDP.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption) Then
            ' These symbol types also multiply the distance by PriceFactor; stocks and futures use
            ' the raw ATR distance.
            CalculateRisk = CSng(oDP.ProfitData.PriceFactor * fATRs * oDP.ATREx(nEntryRec - 1, nATRPeriods))
        Else
            CalculateRisk = 0
        End If

    End Function

    Public Overrides ReadOnly Property PositionUnit() As ZenveLor.enuPositionUnit
        Get

            Const csPROCEDURE As String = "CFixedRiskSimMethod::PositionUnit"
            Dim sETrace As String = String.Empty

            Try

                Return enuPositionUnit.enuShares

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sETrace)

                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine _
                                                        & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sETrace, False)

            End Try
        End Get
    End Property

End Class
