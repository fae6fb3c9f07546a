' Wraps the Williams %R oscillator for the indicator framework. The constructor registers the
' name, oscillator type, one "Periods" parameter defaulting to 14 and a single "%R" line.
' ValidParameters is the gate for that period. Plot and GetEntryFilterData each fill their own
' array through oIndicators.indWillR over the whole high, low and close series. Plot then draws
' the line plus two reference lines, and GetEntryFilterData hands the same series back for both
' long and short filtering.
Option Explicit On
Imports ZenveLor
Imports VelnoMex

Public NotInheritable Class CWILLR
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Williams %R", "WILR", "Where the close lies in the high-low range of the periods, from -100 to 0.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeOscillator)
        ' One parameter; its value is later read as mafParamValue(0) and rounded with CInt, so a
        ' stored 14.6 is used as 15.
        InitializeParameters(1, New String() {"Periods"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod}, _
                             New Single() {14})
        InitializeDisplaySettings(1, New String() {"%R"})
    End Sub

    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)
        Const CSUBNAME As String = "CWILLR.Plot"
        Dim sProcName As String = String.Empty

        Try

            Dim lNumRec As Integer
            Dim afIndicator() As Single
            Dim a80 As Single
            Dim a20 As Single
            Dim afRefLines(1) As Single
            Dim asRefLines(1) As String
            With oDP
                ' Calculation starts at record 0 and covers all NumRec records; nothing is drawn
                ' when indWillR returns False.
                If oIndicators.indWillR(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, CInt(mafParamValue(0)), afIndicator) Then
                    oPlot.PlotFullIndicator(0, .NumRec - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)
                    a80 = -80.0#
                    a20 = -20.0#
                    ' Slot 0 holds -20 and slot 1 holds -80, each paired with the label at the
                    ' same index in asRefLines, giving the count of 2 passed below.
                    afRefLines(1) = a80
                    afRefLines(0) = a20
                    asRefLines(1) = "-80"
                    asRefLines(0) = "-20"
                    oPlot.PlotFullScaleCustom(2, afRefLines, asRefLines, afIndicator, afIndicator, False, oPlot.Palette(enuPCDPalette.enuPalScale))
                End If
            End With

        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
        End Try

    End Sub
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Const CSUBNAME As String = "CWILLR.ValidParameters"
        Dim sProcName As String = String.Empty

        Try
            ' A fractional value such as 1.5 is rejected here even though CInt would round it to
            ' 2. When the check fails, the function returns its default of False.
            If mafParamValue(0) < 2 Then
                sErrorDescription = "Periods cannot be less than two (2)."
                Exit Function
            End If

            ' Reached only when every check passes; an exception caught below also leaves the
            ' result False.
            ValidParameters = True
        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
        End Try
    End Function
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
        Const CSUBNAME As String = "CWILLR.GetEntryFilterData"
        Dim sProcName As String = String.Empty

        Try
            With oDP
                GetEntryFilterData = oIndicators.indWillR(0, .NumRec, .ArrHigh, .ArrLow, .ArrClose, CInt(mafParamValue(0)), afLongIndicator)
                ' Arrays are reference types, so both outputs point to one array, and changes
                ' through one are visible through the other.
                If GetEntryFilterData Then afShortIndicator = afLongIndicator
                ' Set on success and failure alike, telling the caller a single series serves both
                ' sides.
                bSeperateArrays = False
            End With
        Catch exc As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sProcName)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sProcName, False)
        End Try
    End Function
End Class
