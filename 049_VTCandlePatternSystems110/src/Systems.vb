' Defines four trading systems, each of which turns one candle-pattern detector into long and
' short signals, plots and per-record measurements. Each class builds its detector once in its
' constructor and keeps it in moPattern. It then hands that detector, with the Pattern Power
' parameter, to the base class's RunSignals, PlotSignals and RunSystemMeasurements, so the four
' classes differ only in the detector and the text they register. CreateSignals fills oSignals for
' a requested record range without drawing, while CreatePlot first copies the chosen line looks
' onto the detector and then scans every record with drawing on. Every overridden member wraps its
' work in the same exception filter and logs what it catches.
Option Strict Off
Option Explicit On

Imports ZenveLor

''' <summary>
''' The intent of this system is to signal when a Kicking Candle Pattern occurs.
''' </summary>
Public Class CSystemPATCNKCK
    Inherits CSystemBase
    ''' <summary>
    ''' The detector this system delegates to; it is created once per instance and reused by every
    ''' signal, plot and measurement call, so line settings copied onto it in CreatePlot stay on it
    ''' until the next copy.
    ''' </summary>
    Private moPattern As CPatternBase

    ''' <summary>
    ''' The detector must exist before InitializeSystemMeasurements runs, because that call reads
    ''' its measurement count and names from it; the single Pattern Power parameter defaults to the
    ''' off level, and the two display lines are registered as Bearish then Bullish.
    ''' </summary>
    Public Sub New()
        moPattern = New CyvoVio.CPatternCandleKCK
        InitializeDescription("Kicking Candle Pattern", "PATCNKCK", "Long at the close of the bar that completes a bullish kicking, short at a bearish one, for patterns of at least the given power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeParameters(1, New String() {"Pattern Power"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {enuPatternPower.enuPatternPowerOff})
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' Builds one name per measurement index, so with three measurements this yields the names
        ' for indexes 0, 1 and 2, and with none it yields an empty array.
        InitializeSystemMeasurements(moPattern.NumMeasurements, Enumerable.Range(0, moPattern.NumMeasurements).Select(Function(i) moPattern.MeasurementName(i)).ToArray())
    End Sub

    ''' <summary>
    ''' Returns a fixed phrase naming the pattern; if the filter catches an exception the getter
    ''' falls through and returns Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sSource As String = String.Empty

            ' The When filter runs before the stack unwinds, so the native exception pointers are
            ' still valid to inspect; exceptions it rejects propagate to the caller, and caught
            ' ones are logged with the text left in sSource appended to the managed stack trace.
            Try

                AdvisorText = "a Kicking Candle Pattern"
            Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                modOTError.LogError(oError, Err.Number, Err.Description, _
                        oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Asks for a fixed five-record warm-up whatever the parameter maxima in afMaxParm hold; a
    ''' caught exception makes it return 0 instead.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sSource As String = String.Empty

        Try

            WarmupPeriod = 5
        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function
    ''' <summary>
    ''' No parameter value is rejected here, so sErrorDescription is never written; only a caught
    ''' exception yields False, the Boolean default.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sSource As String = String.Empty

        Try

            ValidParameters = True

        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function
    ''' <summary>
    ''' Scans lStartRec through lEndRec with no plot object and drawing turned off; the Single
    ''' parameter is cast to enuPatternPower, and the result array RunSignals returns is not kept.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sSource As String = String.Empty

        Try
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, CType(MyBase.ParameterValue(0), enuPatternPower), 0, 250)
        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Works over the whole series rather than a requested range, from record 0 through oDP.NumRec
    ''' - 1, so a series of 100 records is scanned from 0 to 99.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sSource As String = String.Empty

        Try
            Dim nPlot As Integer, aoSignals() As CPatternBase.TypePatternResult

            ' Copies each display line's colour, style and width onto the detector before
            ' RunSignals, so the drawing done with oPlot follows the settings chosen for this
            ' system.
            For nPlot = 0 To NumLines - 1
                moPattern.LineColor(nPlot) = Me.LineColor(nPlot)
                moPattern.LineStyle(nPlot) = Me.LineStyle(nPlot)
                moPattern.LineWidth(nPlot) = Me.LineWidth(nPlot)
            Next

            ' Unlike CreateSignals this keeps the returned results and passes them with the same
            ' detector to PlotSignals, so the marks drawn come from the scan just made.
            aoSignals = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, CType(MyBase.ParameterValue(0), enuPatternPower), 0, 250)
            PlotSignals(aoSignals, oDP, oSignals, oIndicators, oPlot, True, moPattern)
        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Fills afMeasurement for measurement nIndex over the given range; oSignals is accepted but
    ''' not passed on, and a caught exception leaves afMeasurement as the caller supplied it.
    ''' </summary>
    Public Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer, ByRef afMeasurement() As Single)
        Dim sSource As String = String.Empty

        Try
            afMeasurement = RunSystemMeasurements(lStartRec, lEndRec, oDP, oIndicators, moPattern, nIndex)
        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
End Class
''' <summary>
''' The intent of this system is to signal when a Morning/Evening Star Candle Pattern occurs.
''' </summary>
Public Class CSystemPATCNMES
    Inherits CSystemBase
    ''' <summary>
    ''' Holds the morning/evening star detector, built once and shared by the signal, plot and
    ''' measurement overrides exactly as in the kicking system.
    ''' </summary>
    Private moPattern As CPatternBase

    ''' <summary>
    ''' Keeps the same order as the other constructors: the detector first, because
    ''' InitializeSystemMeasurements asks it for a count and names.
    ''' </summary>
    Public Sub New()
        moPattern = New CyvoVio.CPatternCandleMES
        InitializeDescription("Morning/Evening Star Candle Pattern", "PATCNMES", "Long at the close of the bar that completes a morning star, short at an evening star, for patterns of at least the given power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeParameters(1, New String() {"Pattern Power"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {enuPatternPower.enuPatternPowerOff})
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        InitializeSystemMeasurements(moPattern.NumMeasurements, Enumerable.Range(0, moPattern.NumMeasurements).Select(Function(i) moPattern.MeasurementName(i)).ToArray())
    End Sub

    ''' <summary>
    ''' Fixed phrase; Nothing comes back if the filter catches an exception.
    ''' </summary>
    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sSource As String = String.Empty

            ' Same filter as elsewhere: native details are gathered into sSource before unwinding,
            ' and only exceptions the filter accepts are logged and swallowed.
            Try

                AdvisorText = "a Morning/Evening Star Candle Pattern"
            Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                modOTError.LogError(oError, Err.Number, Err.Description, _
                        oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Five records of warm-up regardless of afMaxParm, or 0 after a caught exception.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sSource As String = String.Empty

        Try

            WarmupPeriod = 5
        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function
    ''' <summary>
    ''' Every parameter value passes; False appears only when an exception is caught.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sSource As String = String.Empty

        Try

            ValidParameters = True

        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function
    ''' <summary>
    ''' Range-limited scan with drawing off; the returned results are dropped and only the work done
    ''' on oSignals remains.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sSource As String = String.Empty

        Try
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, CType(MyBase.ParameterValue(0), enuPatternPower), 0, 250)
        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Copies the line settings before scanning all records, then draws from the scan's own
    ''' results.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sSource As String = String.Empty

        Try
            Dim nPlot As Integer, aoSignals() As CPatternBase.TypePatternResult

            ' One pass per display line, matching the detector's line index to this system's.
            For nPlot = 0 To NumLines - 1
                moPattern.LineColor(nPlot) = Me.LineColor(nPlot)
                moPattern.LineStyle(nPlot) = Me.LineStyle(nPlot)
                moPattern.LineWidth(nPlot) = Me.LineWidth(nPlot)
            Next

            aoSignals = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, CType(MyBase.ParameterValue(0), enuPatternPower), 0, 250)
            PlotSignals(aoSignals, oDP, oSignals, oIndicators, oPlot, True, moPattern)
        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Measurement nIndex for the range; afMeasurement is untouched if the call fails and the
    ''' filter catches it.
    ''' </summary>
    Public Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer, ByRef afMeasurement() As Single)
        Dim sSource As String = String.Empty

        Try
            afMeasurement = RunSystemMeasurements(lStartRec, lEndRec, oDP, oIndicators, moPattern, nIndex)
        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
End Class
''' <summary>
''' The intent of this system is to signal when a Piercing/Dark Cloud Cover Candle Pattern occurs.
''' </summary>
Public Class CSystemPATCNPL
    Inherits CSystemBase
    ''' <summary>
    ''' Holds the piercing line/dark cloud cover detector for the life of this system instance.
    ''' </summary>
    Private moPattern As CPatternBase

    ''' <summary>
    ''' Detector first, then the registrations that read from it; the power parameter again starts
    ''' at the off level.
    ''' </summary>
    Public Sub New()
        moPattern = New CyvoVio.CPatternCandlePL
        InitializeDescription("Piercing/Dark Cloud Cover Candle Pattern", "PATCNPL", "Long at the close of the bar that completes a piercing line, short at a dark cloud cover, for patterns of at least the given power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeParameters(1, New String() {"Pattern Power"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {enuPatternPower.enuPatternPowerOff})
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' The measurement names are taken from the detector rather than fixed here, so they follow
        ' whatever count the detector reports.
        InitializeSystemMeasurements(moPattern.NumMeasurements, Enumerable.Range(0, moPattern.NumMeasurements).Select(Function(i) moPattern.MeasurementName(i)).ToArray())
    End Sub

    ''' <summary>
    ''' Fixed phrase, or Nothing after a caught exception.
    ''' </summary>
    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sSource As String = String.Empty

            Try

                AdvisorText = "a Piercing/Dark Cloud Cover Candle Pattern"
            Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                modOTError.LogError(oError, Err.Number, Err.Description, _
                        oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Fixed warm-up of five records; afMaxParm is ignored.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sSource As String = String.Empty

        Try

            WarmupPeriod = 5
        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function
    ''' <summary>
    ''' No checks are made, so True is returned unless an exception is caught.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sSource As String = String.Empty

        Try

            ValidParameters = True

        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function
    ''' <summary>
    ''' Drawing is off and the plot object is Nothing, so only the signal store is affected for
    ''' lStartRec through lEndRec.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sSource As String = String.Empty

        Try
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, CType(MyBase.ParameterValue(0), enuPatternPower), 0, 250)
        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Line settings are copied onto the shared detector here, and they stay on it after this call
    ''' returns.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sSource As String = String.Empty

        Try
            Dim nPlot As Integer, aoSignals() As CPatternBase.TypePatternResult

            For nPlot = 0 To NumLines - 1
                moPattern.LineColor(nPlot) = Me.LineColor(nPlot)
                moPattern.LineStyle(nPlot) = Me.LineStyle(nPlot)
                moPattern.LineWidth(nPlot) = Me.LineWidth(nPlot)
            Next

            ' Full-series scan with drawing on; its results feed PlotSignals directly below.
            aoSignals = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, CType(MyBase.ParameterValue(0), enuPatternPower), 0, 250)
            PlotSignals(aoSignals, oDP, oSignals, oIndicators, oPlot, True, moPattern)
        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Delegates measurement nIndex to the base helper using this system's detector and the
    ''' indicator library.
    ''' </summary>
    Public Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer, ByRef afMeasurement() As Single)
        Dim sSource As String = String.Empty

        Try
            afMeasurement = RunSystemMeasurements(lStartRec, lEndRec, oDP, oIndicators, moPattern, nIndex)
        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
End Class
''' <summary>
''' The intent of this system is to signal when the Candle Pattern that has occurred is either a Stick Sandwich or Side by Side White Lines 
''' Pattern.
''' </summary>
Public Class CSystemPATCNSSS
    Inherits CSystemBase
    ''' <summary>
    ''' Holds the stick sandwich/side-by-side white lines detector, the one piece that sets this
    ''' system apart from the other three.
    ''' </summary>
    Private moPattern As CPatternBase

    ''' <summary>
    ''' Same construction order as the other classes, since the measurement registration depends on
    ''' the detector already existing.
    ''' </summary>
    Public Sub New()
        moPattern = New CyvoVio.CPatternCandleSSS
        InitializeDescription("Stick Sandwich/Side by Side White Lines Candle Pattern", "PATCNSSS", "Long at the close of the bar that completes a stick sandwich, short at side-by-side white lines, for patterns of at least the given power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        InitializeParameters(1, New String() {"Pattern Power"}, New enuParamType() {enuParamType.enuParamTypeInteger}, New Single() {enuPatternPower.enuPatternPowerOff})
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
        ' A detector with two measurements would register two names here, taken in index order 0
        ' then 1.
        InitializeSystemMeasurements(moPattern.NumMeasurements, Enumerable.Range(0, moPattern.NumMeasurements).Select(Function(i) moPattern.MeasurementName(i)).ToArray())
    End Sub

    ''' <summary>
    ''' Fixed phrase naming both patterns, or Nothing if an exception is caught.
    ''' </summary>
    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Dim sSource As String = String.Empty

            Try

                AdvisorText = "a Stick Sandwich/Side by Side White Lines Candle Pattern"
            Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                modOTError.LogError(oError, Err.Number, Err.Description, _
                        oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Five-record warm-up, the same for all four systems.
    ''' </summary>
    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Dim sSource As String = String.Empty

        Try

            WarmupPeriod = 5
        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function
    ''' <summary>
    ''' Always valid unless an exception is caught, in which case the result is False.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Dim sSource As String = String.Empty

        Try

            ValidParameters = True

        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function
    ''' <summary>
    ''' The Pattern Power parameter, read as Single, is converted to enuPatternPower for each call,
    ''' so a changed parameter takes effect on the next scan.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
        Dim sSource As String = String.Empty

        Try
            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False, moPattern, CType(MyBase.ParameterValue(0), enuPatternPower), 0, 250)
        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Plots the whole series; the detector must carry this system's line looks before RunSignals
    ''' draws.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Dim sSource As String = String.Empty

        Try
            Dim nPlot As Integer, aoSignals() As CPatternBase.TypePatternResult

            ' Per-line copy of colour, style and width onto the detector.
            For nPlot = 0 To NumLines - 1
                moPattern.LineColor(nPlot) = Me.LineColor(nPlot)
                moPattern.LineStyle(nPlot) = Me.LineStyle(nPlot)
                moPattern.LineWidth(nPlot) = Me.LineWidth(nPlot)
            Next

            ' Results are kept this time so that PlotSignals can draw them with the same detector.
            aoSignals = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, CType(MyBase.ParameterValue(0), enuPatternPower), 0, 250)
            PlotSignals(aoSignals, oDP, oSignals, oIndicators, oPlot, True, moPattern)
        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Returns measurement nIndex for the range through afMeasurement; a caught exception is logged
    ''' and the array keeps its previous contents.
    ''' </summary>
    Public Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal nIndex As Integer, ByRef afMeasurement() As Single)
        Dim sSource As String = String.Empty

        Try
            afMeasurement = RunSystemMeasurements(lStartRec, lEndRec, oDP, oIndicators, moPattern, nIndex)
        Catch oError As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            modOTError.LogError(oError, Err.Number, Err.Description, _
                    oError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
End Class
