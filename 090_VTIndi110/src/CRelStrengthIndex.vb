' Computes an RSI series over the closing prices, using the single Periods parameter, and either
' draws it or hands it to the entry filter. Plot and GetEntryFilterData both refuse a period
' outside 1..NumRec before calling indRelStrengthIndex. ValidParameters separately demands a
' period of at least two. The plot gets a zero floor, a ceiling built from 100 and the RSI, and
' fixed marks at 70, 50 and 30.
Imports ZenveLor

Public NotInheritable Class CRelStrengthIndex
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Relative Strength Index", "RSI", "Wilder's relative strength index of the close.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        ' There is one parameter, typed as a period, with a default of 14; Plot and
        ' GetEntryFilterData read it at index 0.
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {14})
        InitializeDisplaySettings(1, New String() {"RSI"})
    End Sub

#Region "IndicatorPlot:  Relative Strength Index"

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        Dim sTrace As String = String.Empty
        Dim afRSI() As Single

        Try
            ' The period must lie in (0, NumRec]. For example, a period of 14 on 10 records exits
            ' without drawing anything.
            If Not (MyBase.ParameterValue(0) > 0.0# And MyBase.ParameterValue(0) <= oDP.NumRec) Then Exit Sub
            If oDP.NumRec <= 0 Then Exit Sub
            ' Computes the RSI from index 0 over all NumRec closes into afRSI. Nothing is drawn
            ' when the library returns False.
            If oIndicators.indRelStrengthIndex(0, oDP.NumRec, oDP.ArrClose, CInt(mafParamValue(0)), afRSI) Then
                ' These arrays are sized to the bar count, and afZeros stays all zero as the lower
                ' range array.
                Dim afZeros() As Single = New Single(oDP.NumRec - 1) {}
                Dim afCeiling() As Single = New Single(oDP.NumRec - 1) {}
                Dim i As Integer

                ' The ceiling starts at 100 on every bar and is then replaced by what indMaxArray
                ' returns for it and the RSI.
                For i = 0 To oDP.NumRec - 1
                    afCeiling(i) = 100.0#
                Next
                afCeiling = oIndicators.indMaxArray(0, oDP.NumRec, afCeiling, afRSI)

                ' Draws bars 0 to NumRec-1 in the first line's color, style and width, with
                ' afZeros and afCeiling passed as the range arrays.
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afRSI, manLineColor(0), manLineStyle(0), manLineWidth(0), afZeros, afCeiling)

                ' The leading 3 in the call below is the count of these marks and labels.
                Dim afDefaultMarks() As Single = {70.0#, 50.0#, 30.0#}
                Dim astrDefaultLabels() As String = {"70", "50", "30"}
                oPlot.PlotFullScaleCustom(3, afDefaultMarks, astrDefaultLabels, afZeros, afCeiling, False, oPlot.Palette(enuPCDPalette.enuPalScale))
            End If

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            ' Only exceptions that FilterNativeException accepts reach here. The sTrace it was
            ' handed is appended to the managed stack trace in the log.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Sub
#End Region

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sTrace As String = String.Empty

        Try
            ' A period below 2 sets the message and leaves through Exit Function, so the result
            ' stays at its default, False.
            If mafParamValue(0) < 2 Then
                sErrorDescription = "Periods cannot be less than two (2)."
                Exit Function
            End If

            ValidParameters = True

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function


    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Dim sTrace As String = String.Empty

        Try
            ' This is the same range test as in Plot. A period of 0, or one longer than the data,
            ' returns False.
            If Me.ParameterValue(0) <= 0.0# Or Me.ParameterValue(0) > oDP.NumRec Then Return False
            If oDP.NumRec <= 0 Then Return False

            ' The result is the library's success flag, and on failure afShortIndicator is left as
            ' the caller passed it.
            GetEntryFilterData = oIndicators.indRelStrengthIndex(0, oDP.NumRec, oDP.ArrClose, CInt(mafParamValue(0)), afLongIndicator)
            ' Long and short receive the same array reference, which is why bSeperateArrays is
            ' False.
            If GetEntryFilterData Then afShortIndicator = afLongIndicator
            bSeperateArrays = False

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Function
End Class
