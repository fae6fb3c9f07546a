Imports System.Runtime.InteropServices
Imports VelnoMex, ZenveLor, System.Drawing

''' <summary>
''' Detrended price oscillator computed over closing prices. Parameter 0 is the period count and
''' must be at least 1.
''' </summary>
Public NotInheritable Class CDetrendedPriceOscillator
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Detrended Price Oscillator", "DPO", "The close less its moving average shifted back half the periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {20})
        InitializeDisplaySettings(1, New String() {"DPO"})
    End Sub

    ' Purpose: Call indicator calculation procedures and plot results
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Const sPROCEDURE As String = "CDetrendedPriceOscillator.Plot"
        Dim sNativeStackInfo As String = [String].Empty

        Try
            Dim afDetrendedPriceOscillator() As Single


            'Call indicator calculation routine
            With oDP

                ' The second argument is NumRec, while the plot ends at NumRec - 1. CInt rounds
                ' half to even, so 2.5 periods becomes 2 and 3.5 becomes 4.
                If oIndicators.indDetrendedPriceOscillator(0, .NumRec, .ArrClose(), CInt(mafParamValue(0)), afDetrendedPriceOscillator) Then

                    'Plot results in passed chart
                    oPlot.PlotFullIndicator(0, .NumRec - 1, afDetrendedPriceOscillator, manLineColor(0), manLineStyle(0), manLineWidth(0), afDetrendedPriceOscillator, afDetrendedPriceOscillator)

                    ' The oscillator array serves as both min and max, so the scale fits its own
                    ' values alone.
                    oPlot.PlotFullScaleAuto(afDetrendedPriceOscillator, afDetrendedPriceOscillator)
                End If
            End With

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)
        End Try

    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sPROCEDURE As String = "CDetrendedPriceOscillator.ValidParameters"
        Dim sNativeStackInfo As String = [String].Empty

        Try
            ' A value of 0.6 is rejected, but 1.4 passes and is then used as 1 after CInt.
            If mafParamValue(0) < 1 Then
                ' The message is set and execution falls through, so the function returns False.
                sErrorDescription = "Periods cannot be less than one (1)."
            Else
                Return True
            End If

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
        Const sPROCEDURE As String = "CDetrendedPriceOscillator.GetEntryFilterData"
        Dim sNativeStackInfo As String = [String].Empty
        Dim bRetVal As Boolean

        Try


            'Call indicator calculation routine
            With oDP
                ' The arguments match Plot, so entry-filter values equal the plotted line.
                bRetVal = oIndicators.indDetrendedPriceOscillator(0, .NumRec, .ArrClose, CInt(mafParamValue(0)), afLongIndicator)

                If bRetVal Then
                    'Results are only stored in the afLongIndicator sub-array, so assign the same
                    'values to the afShortIndicator array by reference...
                    afShortIndicator = afLongIndicator
                End If
                'BCS does not support Seperate Arrays for Long and Short Side of Indicator
                bSeperateArrays = False
            End With

            ' On failure afShortIndicator keeps whatever the caller passed in.
            Return bRetVal

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStackInfo)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStackInfo, False)
        End Try

    End Function
End Class
