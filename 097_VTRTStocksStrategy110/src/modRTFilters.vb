' Builds the RT filter indicator up to a given record and returns its BolVol,70 and SDCIB series
' through ByRef arrays.
Option Strict On

Imports ZenveLor

Module modRTFilters

    Function GetRTFilters(ByVal lCurrentRecordNumber As Integer, _
        ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afBolFilter As Single(), _
        ByRef afSDCIBFilter As Single()) As Boolean

        Try

            If oIndicators Is Nothing = True Then Return False

            Dim oRTFilters As New CIndicatorRTFilters

            If oIndicators.CheckIndicator(oRTFilters, lCurrentRecordNumber) = True Then

                afBolFilter = oIndicators.GetSinglePrices(oRTFilters.GetIndicatorID("BolVol,70"))
                afSDCIBFilter = oIndicators.GetSinglePrices(oRTFilters.GetIndicatorID("SDCIB"))
                GetRTFilters = True

            Else
                GetRTFilters = False

            End If

        Catch ex As Exception
            ' Any exception is logged and the function returns its default False, because True is
            ' set only after both fetches. afBolFilter may already have been replaced by then.
            LogError(ex)

        End Try

    End Function

End Module
