' Runs the scallop pattern as a trading system with two fixed parameters: which scallop code to
' trade, or all of them, and a pattern power. The constructor builds the code choice list from the
' pattern's own codes with "All" in front. CreateSignals and CreatePlot both turn the chosen list
' position back into a code string and pass it, the power, fixed bounds 0 to 1000 and the SML term
' to RunSignals. CreatePlot also copies line styles, scans every record and draws the result.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports System.Runtime.InteropServices
Imports VTPatternEngine110
Imports VTPatternsFour110


Public Class CSystemPATSCL5
    Inherits CSystemBase

    ''' <summary>
    ''' This pattern is created once and shared by every run. Its code list must keep the same order
    ''' between construction and each run, because the chosen enum value is an index into it.
    ''' </summary>
    Dim moPattern As CPatternScallops

    Public Sub New()
        moPattern = New CPatternScallops
        InitializeDescription("Scallop Pattern 5", "PATSCL5", "Long when price breaks above the lip of an ascending scallop, short below that of a descending one, for one scallop code or all (0) of at least the given power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        ' Parameter 0 defaults to 0, the "All" entry, and parameter 1 defaults to the power value
        ' enuPatternPowerOff.
        InitializeParameters(2, New String() {"Pattern Code", "Pattern Power"}, New enuParamType() {enuParamType.enuParamTypeEnum, enuParamType.enuParamTypeInteger}, New Single() {0, enuPatternPower.enuPatternPowerOff})
        ' With "All" inserted at 0, enum value k names the pattern's code k - 1. If the pattern
        ' returns three codes, the values are 0 to 3 and the labels are All plus those three
        ' codes.
        Dim lstCodes As New List(Of String)(moPattern.GetAllPatternCodes())
        lstCodes.Insert(0, "All")
        InitializeParameterEnum(0, Enumerable.Range(0, lstCodes.Count).ToArray(), lstCodes.ToArray())
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
    End Sub

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sNative As String = String.Empty
            Try

                AdvisorText = "a Scallop Pattern"

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNative)

                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

            End Try

        End Get
    End Property

    ''' <summary>
    ''' No warm-up records are reserved, and afMaxParm is not read.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer

        Dim sNative As String = String.Empty
        Try
            WarmupPeriod = 0

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNative)

            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

        End Try

    End Function

    ''' <summary>
    ''' Accepts every parameter combination and leaves sErrorDescription unchanged.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        Dim sNative As String = String.Empty
        Try
            ValidParameters = True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNative)

            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

        End Try
    End Function

    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase)

        Dim sNative As String = String.Empty
        Try
            Dim sAllCodes() As String
            Dim nStartIndex As Integer
            Dim nEndIndex As Integer
            Dim sCode As String
            Dim ePower As enuPatternPower


            ' The bounds 0 and 1000 and the SML term are fixed here and are not user parameters.
            nStartIndex = 0
            nEndIndex = 1000
            sCode = ""

            sAllCodes = moPattern.GetAllPatternCodes()
            ' The enum value is shifted back by one to index the code list: value 2 selects
            ' sAllCodes(1), the second code. Value 0, the "All" entry, leaves sCode empty.
            If Me.ParameterValue(0) > 0 Then
                sCode = sAllCodes(CInt(Me.ParameterValue(0)) - 1)
            End If

            ' The Single parameter value is converted implicitly to the enum under Option Strict
            ' Off.
            ePower = Me.ParameterValue(1)

            ' Scans only the caller's record range, with no plot object and plotting off.
            Call RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, ePower, nStartIndex, nEndIndex, sCode, CPatternPlotManager.enuPatternTerm.enuPatternTermSML)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNative)

            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

        End Try

    End Sub

    Public Overrides Sub CreatePlot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase)

        Dim sNative As String = String.Empty
        Try
            Dim sAllCodes() As String
            Dim nStartIndex As Integer
            Dim nEndIndex As Integer
            Dim sCode As String
            Dim ePower As enuPatternPower
            Dim I As Integer

            Dim result() As CPatternBase.TypePatternResult

            nStartIndex = 0
            nEndIndex = 1000
            sCode = ""

            ' Copies each display line's colour, style and width onto the pattern before the run
            ' so the drawn pattern follows the system's line settings.
            For I = 0 To Me.NumLines - 1
                moPattern.LineColor(I) = Me.LineColor(I)
                moPattern.LineStyle(I) = Me.LineStyle(I)
                moPattern.LineWidth(I) = Me.LineWidth(I)
            Next

            sAllCodes = moPattern.GetAllPatternCodes()
            ' This is the same list-position-to-code mapping as in CreateSignals, so the plot and
            ' the signals select the same patterns.
            If Me.ParameterValue(0) > 0 Then
                sCode = sAllCodes(CInt(Me.ParameterValue(0)) - 1)
            End If

            ePower = Me.ParameterValue(1)

            ' Scans all records, 0 to NumRec - 1, with plotting on, and keeps the results for
            ' PlotSignals.
            result = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, ePower, nStartIndex, nEndIndex, sCode, CPatternPlotManager.enuPatternTerm.enuPatternTermSML)

            PlotSignals(result, oDP, oSignals, oIndicators, oPlot, True, moPattern)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNative)

            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

        End Try

    End Sub

    Public Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As ZenveLor.CNSDPBase, ByVal oSignals As ZenveLor.CSignalsBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal nIndex As Integer, ByRef afMeasurement() As Single)

        Dim sNative As String = String.Empty
        Try
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNative)

            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

        End Try

    End Sub

End Class
