Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class COTUSRBreak
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("SRBreak", "SRBreak", "Percent by which the close breaks above the Donchian channel high or below its low, where that edge has not moved over the last Periods / Divisor bars.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeParameters(0, "Periods", enuParamType.enuParamTypePeriod, 20)
        InitializeParameters(1, "Divisor", enuParamType.enuParamTypeFloat, 4)
        InitializeDisplaySettings(1, New String() {"SR Break"})
    End Sub

#Region "Methods"
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sErrorString As String = String.Empty
        Try
            ' The checks run in order, so only the first rule that fails is reported.
            If Me.ParameterValue(0) < 1 Then
                sErrorDescription = "Periods must be positive"
                Return False
            End If
            If Me.ParameterValue(1) <= 0 Then
                sErrorDescription = "Divisor must be positive"
                Return False
            End If

            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorString) = True
            ' On a caught exception the function returns False and leaves sErrorDescription
            ' unchanged.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                          "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrorString, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Dim sErrorString As String = String.Empty
        Try
            'This indicator stores results in afLong, return is +/-
            Dim afLong(oDP.NumRec - 1) As Single
            Dim afShort(oDP.NumRec - 1) As Single
            Dim bSeparateArrays As Boolean
            ' GetEntryFilterData takes afLong ByRef and replaces it, so the array plotted is the
            ' one it fills; on False nothing is drawn.
            If GetEntryFilterData(oDP, oIndicators, afLong, afShort, bSeparateArrays) = True Then
                oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afLong, Me.ArrLineColor(0), Me.ArrLineStyle(0), Me.ArrLineWidth(0), afLong, afLong)
                oPlot.PlotFullScaleAuto(afLong, afLong)
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorString) = True
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                          "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrorString, False)
        End Try
    End Sub

    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Dim sErrorString As String = String.Empty
        Try
            'This routine takes oDP and calculates the indicator
            bSeperateArrays = False 'set flag to signal 1 array

            'Calculate the indicator for everything
            If Me.CalculateSRBreak(oDP, oIndicators, afLongIndicator, afShortIndicator) = True Then
                'Passing same array for short since we're only using the long array right now
                afShortIndicator = afLongIndicator
                ' afShortIndicator now refers to the same array as afLongIndicator, so a write
                ' through either shows in the other.
                GetEntryFilterData = True
            Else
                GetEntryFilterData = False
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrorString) = True
            ' On a caught exception the function returns False.
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & _
                          "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrorString, False)
        End Try
    End Function

    Private Function CalculateSRBreak(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single) As Boolean

        'We could calculate this directly off of the high/low arrays, but this time we'll just call the standard donchian channel function
        Dim nPrd As Integer = Me.ParameterValue(0)

        Dim nDiv As Single = Me.ParameterValue(1)

        Dim nDivCount As Integer
        ' Reached only when ValidParameters was not enforced; 20 periods give 5 bars.
        If nDiv <= 0 Then
            'Just make up something (Period/4)
            nDivCount = CInt(nPrd / 4.0)
        Else
            ' CInt rounds half to even, so 20 / 3 = 6.67 gives 7 bars and 10 / 4 = 2.5 gives 2.
            nDivCount = CInt(nPrd / nDiv)
        End If

        Dim afClose() As Single = oDP.ArrClose 'We compare to the single close rather than the high-low numbers

        Dim afHigh() As Single = oDP.ArrHigh
        Dim afLow() As Single = oDP.ArrLow

        Dim afDcHigh() As Single
        Dim afDcLow() As Single
        'Call the Donchian Channel function on the high/low arrays
        If oIndicators.indDonchianChannels(0, oDP.NumRec, afHigh, afLow, nPrd, 2, afDcHigh, afDcLow) = False Then Return False

        Dim nLoop As Integer

        ' ReDim replaces the caller's array with a zeroed one of NumRec elements; bars with no
        ' break keep 0.
        ReDim afLongIndicator(oDP.NumRec - 1)
        ' Starting at nDivCount keeps nLoop - nDivCount at 0 or more. Earlier bars stay 0, and if
        ' nDivCount is above NumRec - 1 no bar is set. With nDivCount 0 the flatness test compares
        ' a value with itself and always passes.
        For nLoop = nDivCount To oDP.NumRec - 1
            ' Closes of 0 or below are skipped, which also avoids dividing by zero. Close 105 over
            ' a channel high of 100 gives 100 * 5 / 105 = 4.76; breaks below give negative values.
            If afClose(nLoop) > 0 Then
                'Check if it crosses the high OR low of the previous period, but not more recently than nDivCount
                If afClose(nLoop) < afDcLow(nLoop) AndAlso afDcLow(nLoop - nDivCount) = afDcLow(nLoop) Then
                    'Price difference below donchian break
                    afLongIndicator(nLoop) = 100.0! * (afClose(nLoop) - afDcLow(nLoop)) / (afClose(nLoop))
                ElseIf afClose(nLoop) > afDcHigh(nLoop) AndAlso afDcHigh(nLoop - nDivCount) = afDcHigh(nLoop) Then
                    'Price difference above donchian break
                    afLongIndicator(nLoop) = 100.0! * (afClose(nLoop) - afDcHigh(nLoop)) / (afClose(nLoop))
                End If
            End If
        Next

        Return True
    End Function

#End Region
End Class
