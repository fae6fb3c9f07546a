Option Strict On
Option Explicit On

Imports ZenveLor

''' <summary>
''' Basic price indicator calculation class
''' </summary>
Public NotInheritable Class CTrendIntensityIndex
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Trend Intensity Index", "TRII", "The share of the closes above their major-period average among the minor periods, from 0 to 100.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        InitializeParameters(2, New String() {"Major Periods", "Minor Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
                             New Single() {60, 30})
        InitializeDisplaySettings(1, New String() {"Trend Intensity"})
    End Sub

    ''' <summary>
    ''' Plot the indicator
    ''' </summary>
    ''' <param name="oDP">[in] Data Present to plot</param>
    ''' <param name="oIndicators">[in] Indicator library to use</param>
    ''' <param name="oPlot">[in] Plot object to 'plot' to</param>
    ''' <param name="oSignals">[in] Command signals to plot</param>
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim afIndicator() As Single
        Dim sNativeStack As String = String.Empty

        Try
            Dim afTopLine() As Single
            Dim alineSeries(1) As Single
            Dim afSeries2() As Single
            Dim asLineLabel(1) As String
            Dim lenIndicator As Integer

            ' Plot the indicator
            With oDP
                ' Setting 0 is the major periods and setting 1 is the minor periods. Both are
                ' rounded by CInt.
                If oIndicators.indTrendIntensityIndex(0, .NumRec, .ArrClose, CInt(mafParamValue(0)), CInt(mafParamValue(1)), afIndicator) Then
                    ' ReDim fills afSeries2 with zeros. Passed as the lower series, it pins the
                    ' bottom of the scale at 0.
                    ReDim afSeries2(.NumRec - 1)
                    ReDim afTopLine(.NumRec - 1)
                    ' Every bar gets a top value of 100, so the indicator sits on a fixed 0 to 100
                    ' band. For example, 3 records give {100,100,100} over {0,0,0}.
                    For lenIndicator = 0 To .NumRec - 1
                        afTopLine(lenIndicator) = 100
                    Next lenIndicator
                    oPlot.PlotFullIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afSeries2, afTopLine)
                    ' The two guide lines are at 80 and 20. Each label's text must match its value
                    ' at the same index.
                    alineSeries(0) = 80 : alineSeries(1) = 20
                    asLineLabel(0) = "80" : asLineLabel(1) = "20"
                    ' The first argument is the guide-line count and must equal the length of
                    ' alineSeries and asLineLabel. The same 0 and 100 series keep the scale
                    ' aligned with the indicator plot.
                    oPlot.PlotFullScaleCustom(2, alineSeries, asLineLabel, afSeries2, afTopLine, False, oPlot.Palette(enuPCDPalette.enuPalScale))
                End If
            End With
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    ''' <summary>
    ''' Test for valid parameters
    ''' </summary>
    ''' <param name="sErrorDescription">[out] Error description (if any), or empty string</param>
    ''' <returns>True if the parameters are valid else False</returns>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            With Me
                ' The checks run in order and only the first failing rule is reported. Equal major
                ' and minor periods are allowed.
                If mafParamValue(0) < 2 Then
                    sErrorDescription = "Major Periods cannot be less than two (2)."
                    Exit Function
                End If
                If mafParamValue(1) < 2 Then
                    sErrorDescription = "Minor Periods cannot be less than two (2)."
                    Exit Function
                End If
                ' The major period must be at least the minor one. For example, 10 and 5 pass, and
                ' 5 and 10 fail.
                If mafParamValue(0) < mafParamValue(1) Then
                    sErrorDescription = "Major Periods cannot be less then Minor Periods."
                    Exit Function
                End If

                ValidParameters = True
            End With
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Get the value of this indicator for the symbol entry filter
    ''' </summary>
    ''' <param name="oDP">[in-out] Data present to get filter value from</param>
    ''' <param name="oIndicators">[in-out] Indicator library to use</param>
    ''' <param name="afLongIndicator">[out] The current numeric value of this indicator for a long position (if any)</param>
    ''' <param name="afShortIndicator">[out] The current numeric value of this indicator for a short position (if any)</param>
    ''' <param name="bSeperateArrays">[out] True = the Long and Short values are in different arrays</param>
    ''' <returns>True = Values returned, False = No Values to return</returns>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            ' Set the data
            With oDP
                GetEntryFilterData = oIndicators.indTrendIntensityIndex(0, .NumRec, .ArrClose, CInt(mafParamValue(0)), CInt(mafParamValue(1)), afLongIndicator)
                ' The short array is set only on success, so after False it keeps whatever the
                ' caller passed in.
                If GetEntryFilterData Then afShortIndicator = afLongIndicator
            End With
            bSeperateArrays = False
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function
End Class
