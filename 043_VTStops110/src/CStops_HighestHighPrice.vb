Option Explicit On
Option Strict On

Imports ZenveLor

''' <summary>
''' The look-back length of the Orders block's entry rules: CBlockStops numbers this stop's
''' parameters after the TimeBoundary rows of its entry parameters, and reads parameter 0 as the
''' periods of the "Highest High Price" and "Lowest Low Price" indicators it enters at. As a stop
''' it sets no exit of its own.
''' </summary>
Public Class CStops_HighestHighPrice : Inherits CStopBase
    Public Sub New()
        InitializeDescription(CStopsLib.gnLibraryID, "Highest High Price", "Highest High", "The highest high (long) or lowest low (short) of the periods that the entry rules enter at.")
        InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {20})
        InitializeStop(False, True, enuPriceUnit.enuPriceUnitNone, False, True, False, INSStops.enuEntryCalcOptions.enuEntry, False)
    End Sub
End Class
