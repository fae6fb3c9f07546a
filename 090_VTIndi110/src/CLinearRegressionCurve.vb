' Computes a linear regression curve from closing prices and either draws it or returns it for
' entry filters. Plot and GetEntryFilterData both go through the private PlotIndicator, which
' checks the period and the bar count, calls the library routine and draws only when asked. Plot
' discards the computed array. GetEntryFilterData receives the values through its long array and
' copies them to the short side.
Option Strict Off
Option Explicit On
Imports ZenveLor


Public NotInheritable Class CLinearRegressionCurve
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Linear Regression Curve", "LNREG", "The end point of the least-squares line over the periods, bar by bar.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {14})
        InitializeDisplaySettings(1, New String() {"Linear Regression"})
    End Sub

    Private Const mnPARAM_PERIODS As Integer = 0


#Region "OVERRIDES"
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Const sBLANK_STRING As String = ""
        Dim sNative As String = sBLANK_STRING

        Try

            ' Exiting here leaves the return value at its default False, so a Periods value below
            ' 2 is rejected along with the message.
            If mafParamValue(0) < 2.0# Then
                sErrorDescription = "Periods must be greater than 1."
                Exit Function
            End If

            Return True

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try

    End Function

    Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)

        Const sBLANK_STRING As String = ""
        Dim sNative As String = sBLANK_STRING

        Try

            ' Nothing is passed as the output array because only the drawing is needed here.
            PlotIndicator(oDP, Nothing, oIndicators, oPlot, True)

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try

    End Sub


    Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        Const sBLANK_STRING As String = ""
        Dim sNative As String = sBLANK_STRING

        Try

            ' Set before the calculation so the caller sees False even when PlotIndicator fails.
            bSeperateArrays = False
            ' The long array receives the curve by reference; on failure the function exits and
            ' returns its default False.
            If Not PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) Then
                Exit Function
            End If
            ' Clone gives the short side its own copy, so a change to one array does not show in
            ' the other.
            afShortIndicator = CType(afLongIndicator.Clone(), Single())

            Return True

        Catch ex As System.Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)
        End Try

    End Function
#End Region

#Region "PRIVATE"
    Private Function PlotIndicator(ByVal oDP As ZenveLor.CNSDPBase, ByRef afIndicator() As Single, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bShouldPlot As Boolean) As Boolean


        '*****
        ' validate
        '***
        If oDP.NumRec <= 0 Or oDP.NumRec < mafParamValue(0) Or mafParamValue(0) < 2.0# Then Exit Function

        With oIndicators
            PlotIndicator = .indLinearRegressionCurve(0, oDP.NumRec, oDP.ArrClose(), mafParamValue(0), afIndicator)

            ' oPlot is Nothing only when bShouldPlot is False, and the drawing call runs only when
            ' both operands are True, so the entry filter path never touches the plot object.
            If PlotIndicator And bShouldPlot Then Call oPlot.PlotPriceIndicator(0, oDP.NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0))
        End With

    End Function
#End Region

End Class
