' Turns the intrinsic trend calculation into a bar count: for each bar, the number of bars since
' the pivot that started its current regression. Plot and GetEntryFilterData both call
' CIntrinsicTrendBase.CalculateIndicator with the sensitivity parameter and a bandwidth of 0. Each
' keeps only the direction and pivot-bar arrays and passes the pivot bars to CalculateLength. Plot
' draws the count in runs colored by trend direction, while GetEntryFilterData returns the same
' count as both long and short filter data. Either path stops early when a calculation step
' returns False.
Imports System
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports System.Drawing

''' <summary>
''' Its one parameter is read through ParameterIndex.Sensivity, and its two line colors serve long
''' and short bars.
''' </summary>
Public Class CIntrinsicTrendIndLength
    Inherits CIndicatorBase

    ''' <summary>
    ''' Registers a zero-based display, one float parameter defaulting to 3, and two colors, where
    ''' slot 0 (green) is used for long bars and slot 1 (red) for short bars.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeDescription("Intrinsic Trend Length", "IT_LENGTH", "Number of bars since the last major pivot, the length of the current intrinsic trend.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
        InitializeParameters(1, New String() {"Major Pivot Sense"}, New enuParamType() {enuParamType.enuParamTypeFloat}, New Single() {3})
        InitializeDisplaySettings(2, New String() {"Up Trend", "Down Trend"}, New Color() {Color.Green, Color.Red})
    End Sub

    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        '====================================================================================
        Const sSOURCE As String = "ValidParameters"
        '-----------------------------------------------------------------
        Dim sCaller As String = String.Empty
        '-----------------------------------------------------------------
        Try
            ' Sensitivity values of 2 or more pass, so the default of 3 is accepted. Anything
            ' lower fills sErrorDescription and returns False, and a filtered exception also ends
            ' in False.
            If Me.ParameterValue(ParameterIndex.Sensivity) >= 2 Then
                Return True

            Else
                sErrorDescription = "Periods cannot be less than two."
                Return False
            End If
        Catch oEx As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCaller)
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller, False)
        End Try
    End Function

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, _
                              ByVal oIndicators As CIndicatorLibBase, _
                              ByVal oPlot As CSystemPlotExBase, _
                              ByVal oSignals As CVoteLineBase _
                              )
        '-----------------------------------------------------------------
        Const sSOURCE As String = "Plot"
        '-----------------------------------------------------------------
        Dim sCaller As String = String.Empty
        '-----------------------------------------------------------------

        Try
            '-------------------------------------------------------------------------------------------------
            'Call and retreive the indicator values for the dataposition/dataserie -1
            '-------------------------------------------------------------------------------------------------
            Dim afCenter() As Single = Nothing
            Dim afUp() As Single = Nothing
            Dim afLow() As Single = Nothing
            Dim abLong() As Boolean = Nothing
            Dim anPivotBar() As Integer = Nothing
            Dim aR() As Single = Nothing
            Dim afLength() As Single = Nothing
            '-------------------------------------------------------------------------------------------------
            Dim anColor(oDP.NumRec() - 1) As Integer
            Dim afSignal1(oDP.NumRec() - 1) As Single
            '-------------------------------------------------------------------------------------------------
            Dim nDPBarIndexC As Integer = 0, nDPBarIndex As Integer
            '-------------------------------------------------------------------------------------------------
            If (Not CIntrinsicTrendBase.CalculateIndicator(oDP, oIndicators, Me.ParameterValue(ParameterIndex.Sensivity), _
                                          0, _
                                          afCenter, afUp, afLow, abLong, _
                                          anPivotBar, aR)) Then
                Exit Sub
            End If
            ' Only anPivotBar is needed here; the center, bands and correlation are computed but
            ' not drawn.
            If Not Me.CalculateLength(anPivotBar, afLength) Then
                Exit Sub
            End If
            '-------------------------------------------------------------------------------------------------
            Dim nMaxLength As Integer, nBarIndex As Integer
            ' nMaxLength starts at 0 and becomes the largest bars-since-pivot length seen across all bars.
            For nBarIndex = 0 To oDP.NumRec - 1
                If (afLength(nBarIndex)) > nMaxLength Then
                    ' CInt loses nothing here because lengths are whole bar counts.
                    nMaxLength = CInt(afLength(nBarIndex))
                End If
            Next nBarIndex
            ' These hold 0 and nMaxLength on every bar and are passed unchanged to every plot call
            ' below.
            Dim afTrendUp(oDP.NumRec() - 1) As Single
            Dim afTrendLow(oDP.NumRec() - 1) As Single
            For nBarIndex = 0 To oDP.NumRec - 1
                afTrendUp(nBarIndex) = 0
                afTrendLow(nBarIndex) = nMaxLength
            Next nBarIndex
            '-----------------------------------------------------------------
            'Plot the color lines
            For nDPBarIndex = 1 To oDP.NumRec - 1
                '===================================================================================
                'BAR LOOP
                '-------------------------------------------------------------------
                anColor(nDPBarIndex) = IIf(abLong(nDPBarIndex) = True, _
                                           Me.manLineColor(0), _
                                           Me.manLineColor(1) _
                                           )
                '-------------------------------------------------------------------
                If (abLong(nDPBarIndex) <> abLong(nDPBarIndex - 1)) Then
                    ' When the direction flips at bar n, the finished run from nDPBarIndexC to n -
                    ' 1 is drawn with its colors, and a new run starts at n. With directions
                    ' short, long, long, short, short, runs 0..0 and 1..2 are drawn at the flips
                    ' on bars 1 and 3, and 3..4 is drawn on the last bar.
                    Call oPlot.PlotFullIndicatorWithColors(nDPBarIndexC, nDPBarIndex - 1, _
                                                           afLength, _
                                                           anColor, _
                                                           Me.manLineStyle(0), _
                                                           Me.manLineWidth(0), _
                                                           afTrendUp, _
                                                           afTrendLow _
                                                           )
                    nDPBarIndexC = nDPBarIndex
                ElseIf nDPBarIndex = oDP.NumRec - 1 Then
                    ' On the last bar, when no flip happens there, this closes the open run.
                    Call oPlot.PlotFullIndicatorWithColors(nDPBarIndexC, nDPBarIndex, _
                                                           afLength, _
                                                           anColor, _
                                                           Me.manLineStyle(0), _
                                                           Me.manLineWidth(0), _
                                                           afTrendUp, _
                                                           afTrendLow _
                                                           )
                End If
            Next nDPBarIndex

            ' afSignal1 is all zeros, so this draws a flat black line at 0 across every bar.
            Call oPlot.PlotFullIndicator(0, oDP.NumRec - 1, _
                                           afSignal1, _
                                           Color.Black.ToArgb(), _
                                           enuLineStyle.enuLineStyleSolid, 1, _
                                           afTrendUp, afTrendLow _
                                           )
            '===================================================================================
        Catch oEx As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCaller)
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller, False)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the same two calculations as Plot without drawing, and returns the bar count as filter
    ''' data.
    ''' </summary>
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        '====================================================================================
        Const sSOURCE As String = "GetEntryFilterData"
        '-----------------------------------------------------------------
        Dim sCaller As String = String.Empty
        '-----------------------------------------------------------------
        Try
            '-------------------------------------------------------------------------------------------------
            Dim afCenter() As Single = Nothing
            Dim afUp() As Single = Nothing
            Dim afLow() As Single = Nothing
            Dim abLong() As Boolean = Nothing
            Dim anPivotBar() As Integer = Nothing
            Dim aR() As Single = Nothing
            '-------------------------------------------------------------------------------------------------
            Dim anColorDefault(oDP.NumRec() - 1) As Integer
            Dim afLength() As Single = Nothing
            '-------------------------------------------------------------------------------------------------
            Dim nDPBarIndexC As Integer = 0, nDPBarIndex As Integer
            '-------------------------------------------------------------------------------------------------
            If (Not CIntrinsicTrendBase.CalculateIndicator(oDP, oIndicators, Me.ParameterValue(ParameterIndex.Sensivity), _
                                          0, _
                                          afCenter, afUp, afLow, abLong, _
                                          anPivotBar, aR)) Then
                Return False
            End If
            '-------------------------------------------------------------------------------------------------
            If Not Me.CalculateLength(anPivotBar, afLength) Then
                Return False
            End If
            '-------------------------------------------------------------------------------------------------
            afLongIndicator = afLength.Clone()
            afShortIndicator = afLength.Clone()
            bSeperateArrays = False
            '-------------------------------------------------------------------------------------------------
            Return True
        Catch oEx As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCaller)
            ' After logging a filtered exception, the function returns False, the Boolean default.
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller, False)
        End Try
    End Function
    ''' <summary>
    ''' The length is the bar index minus the bar where the current regression started, so for a
    ''' pivot at bar 10, bar 14 gets 4. Before any pivot anPivotBar is 0, so the length equals the
    ''' bar index. Index 0 stays 0 because the loop starts at 1, and the function always returns
    ''' True.
    ''' </summary>
    Private Function CalculateLength(ByVal anPivotBar() As Integer, ByRef afLength() As Single) As Boolean
        ' nNumRec is the last index, not the count, so afLength ends up the same size as
        ' anPivotBar.
        Dim nNumRec As Integer = anPivotBar.Length - 1
        ReDim afLength(nNumRec)
        Dim nBarIndex As Integer
        For nBarIndex = 1 To nNumRec
            afLength(nBarIndex) = nBarIndex - anPivotBar(nBarIndex)
        Next nBarIndex
        Return True
    End Function
End Class
