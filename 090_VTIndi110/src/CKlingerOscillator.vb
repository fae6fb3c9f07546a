' Computes the Klinger volume oscillator and its signal line from the high, low, close and volume
' series of the data path object, and either draws both lines or hands the oscillator to entry
' filters. The constructor registers one Periods parameter (default 13), a zero-based display and
' two lines: line settings at index 0 are used for the oscillator and index 1 for the signal. Plot
' and GetEntryFilterData each fetch the four price arrays and call the library's Klinger routine
' on their own. They share no state beyond the parameter values that ValidParameters guards.
Option Strict Off
Option Explicit On
Imports ZenveLor
Imports VelnoMex

Public Class CKlingerOscillator
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        InitializeDescription("Klinger Oscillator", "KVO", "Klinger's volume oscillator with its signal line.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {13})
        InitializeDisplaySettings(2, New String() {"Klinger Oscillator", "Signal"})
    End Sub

    ''' <summary>
    ''' Equals the negative of the largest finite Single value.
    ''' </summary>
    Public Const FLT_FLOOR As Single = -3.4028235E+38

#Region "OVERRIDES"
    '*****
    ' See VTIndicator.cls
    '///
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        '*****
        ' verify that periods is not less than 2
        ' Periods is parameter 0
        '///
        Const sBLANK_STRING As String = ""
        Dim sNative As String = sBLANK_STRING

        Try
            ' The test is on the raw Single, so 1.9 is rejected while 2.4 passes and is rounded
            ' later when Plot converts it to an Integer.
            If ParameterValue(0) < 2.0# Then
                sErrorDescription = "Periods cannot be less than two."
                ValidParameters = False
                Exit Function
            End If

            ValidParameters = True
            Exit Function

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try

    End Function

    '*****
    ' See VTIndicator.cls
    '///
    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)
        '*****
        ' used to plot the indicator on the chart
        '///
        Const sBLANK_STRING As String = ""
        Dim sNative As String = sBLANK_STRING

        Try
            Dim afKO() As Single
            Dim nPeriods As Integer
            Dim afKOSignal() As Single
            Dim afHigh() As Single
            Dim afLow() As Single
            Dim afClose() As Single
            Dim afVolume() As Single
            Dim bRes As Boolean
            Dim afMin() As Single
            Dim afMax() As Single


            With oDP
                ' With Option Strict Off the Single parameter is implicitly rounded to an Integer,
                ' with ties going to the even value, so 12.5 becomes 12.
                nPeriods = ParameterValue(0)

                '*****
                ' get the data to calculate KO from the datapath object
                '///
                afHigh = .ArrHigh()
                afLow = .ArrLow()
                afClose = .ArrClose()
                afVolume = .ArrVolume()

                '*****
                ' get the klinger oscillator and signal (average of KO)
                '///
                bRes = oIndicators.indKlingerOscillator(0, .NumRec - 1, nPeriods, afHigh, afLow, afClose, afVolume, afKO, afKOSignal)
                If bRes Then
                    '*****
                    '   get the min/max of the indicator values and plot
                    '///
                    afMin = oIndicators.indMinArray(0, oDP.NumRec, afKO, afKOSignal)
                    afMax = oIndicators.indMaxArray(0, oDP.NumRec, afKO, afKOSignal)

                    oPlot.PlotFullIndicator(55, .NumRec - 1, afKO, manLineColor(0), LineStyle(0), LineWidth(0), afMin, afMax)
                    ' The signal line starts nPeriods bars after the oscillator: with the default
                    ' 13, the oscillator is drawn from bar 55 and the signal from bar 68.
                    oPlot.PlotFullIndicator(55 + nPeriods, .NumRec - 1, afKOSignal, manLineColor(1), LineStyle(1), LineWidth(1), afMin, afMax)
                    oPlot.PlotFullScaleAuto(afMin, afMax)
                End If
            End With

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try

    End Sub


    ' See CIndicatorBase.cls
    '///
    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        '*****
        ' returns data for use by entry filters
        '///
        Const sBLANK_STRING As String = ""
        Dim sNative As String = sBLANK_STRING

        Try
            Dim nPeriods As Integer
            Dim afIndicator() As Single
            Dim afClose() As Single
            Dim afHigh() As Single
            Dim afLow() As Single
            Dim afVolume() As Single
            Dim bRes As Boolean


            With oDP
                nPeriods = ParameterValue(0)

                '*****
                ' get the data to calculate KO from the datapath object
                '///
                afHigh = .ArrHigh()
                afLow = .ArrLow()
                afClose = .ArrClose()
                afVolume = .ArrVolume()

                '*****
                ' calculate KO
                '///
                bRes = oIndicators.indKlingerOscillator(0, .NumRec - 1, nPeriods, afHigh, afLow, afClose, afVolume, afIndicator, Nothing)
                ' Clone gives each side its own copy of the values, so a filter that changes the
                ' long array leaves the short one intact; bSeperateArrays False then tells the
                ' caller both carry the same data.
                afLongIndicator = CType(afIndicator.Clone(), Single())
                afShortIndicator = CType(afIndicator.Clone(), Single())
                bSeperateArrays = False
                ' The library's success flag becomes the result.
                GetEntryFilterData = bRes

            End With

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try

    End Function
#End Region
End Class
