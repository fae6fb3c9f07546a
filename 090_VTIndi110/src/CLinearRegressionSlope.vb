' Computes the slope of the least-squares line of closing prices over the chosen periods, and
' either draws it on a zero-based scale or returns it for entry filters. Plot and
' GetEntryFilterData each read Periods, fetch the closes and call the library slope routine on
' their own, with no shared helper or state. The library also fills a second output array, afY,
' which neither method passes on. Only the slope series is drawn or handed to filters.
Option Strict Off
Option Explicit On
Imports ZenveLor
Imports VelnoMex

Public Class CLinearRegressionSlope
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        InitializeDescription("Linear Regression Slope", "LNREG_SLOPE", "The slope of the least-squares line over the periods.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {14})
        InitializeDisplaySettings(1, New String() {"Slope"})
    End Sub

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

            ' The success case is the first branch; a Single value of 1.9 falls to the Else and
            ' receives the message.
            If Me.ParameterValue(0) >= 2.0# Then
                ValidParameters = True
            Else
                sErrorDescription = "Periods cannot be less than two."
                ValidParameters = False
                Exit Function
            End If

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
            '*****
            ' Dim and get parameters
            ' see ParameterValue
            ' Periods is parameter 0
            '///
            Dim nPeriods As Integer
            Dim afClose() As Single
            Dim bRes As Boolean
            Dim afSlope() As Single
            Dim afY() As Single

            With oDP
                ' The Integer conversion rounds the Single parameter with ties going to the even
                ' value, so 14.5 becomes 14.
                nPeriods = Me.ParameterValue(0)

                '*****
                ' calculate the indicator using the DataPath object
                '///
                afClose = oDP.ArrClose
                ' afSlope and afY are filled by reference, and only afSlope is used below.
                bRes = oIndicators.indLinearRegressionSlope(0, .NumRec, nPeriods, afClose, afSlope, afY)
                If bRes Then
                    ' Passing afSlope as both range arrays lets the slope values themselves set
                    ' the vertical scale; both calls are skipped when the library reports failure.
                    oPlot.PlotFullIndicator(0, .NumRec - 1, afSlope, Me.manLineColor(0), Me.LineStyle(0), Me.LineWidth(0), afSlope, afSlope)
                    oPlot.PlotFullScaleAuto(afSlope, afSlope)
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
            Dim afSlope() As Single
            Dim afY() As Single
            Dim bRes As Boolean
            Dim afClose() As Single

            With oDP
                nPeriods = Me.ParameterValue(0)

                afClose = oDP.ArrClose()

                ' Uses the same arguments as Plot, so filters see the same values that are drawn.
                bRes = oIndicators.indLinearRegressionSlope(0, .NumRec, nPeriods, afClose, afSlope, afY)
                ' Clone gives long and short separate copies of the slope values; bSeperateArrays
                ' False tells the caller they hold the same data.
                afLongIndicator = CType(afSlope.Clone(), Single())
                afShortIndicator = CType(afSlope.Clone(), Single())
                bSeperateArrays = False
                ' The result is the library's success flag.
                GetEntryFilterData = bRes
            End With

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try

    End Function
#End Region
End Class
