Imports System.Runtime.InteropServices
Imports VelnoMex, ZenveLor, System.Drawing

' Purpose: This class is responsible for calculating the number of days until
'          the next earning's report (next FQUENTRY after the current date).

Public NotInheritable Class CDaysToEarnings
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("DaysToEarnings", "DTE", "The number of days left to the next earnings report.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
        InitializeDisplaySettings(1, New String() {"Days To Earnings"})
    End Sub


    'Inherited from Indicator Base class
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        ' Values come straight from the fundamentals history. Nothing is computed here and no
        ' parameters are used.
        Const sPROCEDURE As String = "CDaysToEarnings.Plot"
        Dim sNativeStackInfo As String = [String].Empty

        Try

            Dim afDaysToEndEarningsCycle() As Single

            'Call indicator calculation routine
            afDaysToEndEarningsCycle = oDP.ArrFundamentalsSingle(enuFundamentalHistoricalField.enuDaysToEarnings)

            'Plot results in passed chart
            If afDaysToEndEarningsCycle IsNot Nothing Then
                ' The series serves as its own min and max, so the scale spans only its values.
                ' The array must cover NumRec entries for the end index NumRec - 1.
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afDaysToEndEarningsCycle, manLineColor(0), manLineStyle(0), manLineWidth(0), afDaysToEndEarningsCycle, afDaysToEndEarningsCycle)
            End If

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            ' Only exceptions accepted by the native filter are caught here. After logging, the
            ' sub ends without plotting.
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)
        End Try

    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sPROCEDURE As String = "CDaysToEarnings.ValidParameters"
        Dim sNativeStackInfo As String = [String].Empty

        Try
            ' There are no parameters, so validation always passes.
            Return True

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)
        End Try

    End Function

    'Override for the EntryFilter
    ''' <summary>
    ''' GetEntryFilterData
    ''' </summary>
    ''' <param name="oDP"></param>
    ''' <param name="oIndicators"></param>
    ''' <param name="afLongIndicator"></param>
    ''' <param name="afShortIndicator"></param>
    ''' <param name="bSeperateArrays"></param>
    ''' <returns>Boolean</returns>
    ''' <remarks>
    ''' Used to populate indicator arrays that will participate in an
    ''' EntryFilter formula. If TRUE then the indicator values populated
    ''' in the afLongIndicator and afShortIndicator arrays will be used to
    ''' populate Value1..3 fields of EntryFilter records.
    ''' </remarks>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const sPROCEDURE As String = "CDaysToEarnings.GetEntryFilterData"
        Dim sNativeStackInfo As String = [String].Empty
        Try

            'Call indicator calculation routine
            With oDP
                afLongIndicator = oDP.ArrFundamentalsSingle(enuFundamentalHistoricalField.enuDaysToEarnings)
                'Results are only stored in the afLongIndicator sub-array, so assign the same
                'values to the afShortIndicator array by reference...
                afShortIndicator = afLongIndicator

                'BCS does not support Seperate Arrays for Long and Short Side of Indicator
                bSeperateArrays = False

                ' afShortIndicator and bSeperateArrays are set even when no fundamentals data
                ' exist. Only the return value tells the caller whether the arrays can be used.
                Return afLongIndicator IsNot Nothing
            End With

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            ' After logging, the function falls through and returns False.
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)
        End Try

    End Function

End Class
