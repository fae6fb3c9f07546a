' Wraps the trend-line pattern from CPatternTrendlines3 as a pattern system whose parameters are
' the pattern's editable parameters followed by a pattern power. CreateSignals, CreatePlot and
' CalculateSystemMeasurements each first copy the system's values into the shared moPattern, then
' set pattern parameter 14 to turn the pattern's own plotting off or on. Signals and drawings go
' through RunSignals and PlotSignals, which put a signal at the close of the record where a
' qualifying pattern ends, and measurements go through RunSystemMeasurements.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTPatternsThree110

Public Class CSystemPATTDL
    Inherits CSystemBase

    ''' <summary>
    ''' Created once in the constructor and reused by every call. Its editable parameters and
    ''' parameter 14 are rewritten at the start of each run, but line color, style and width are set
    ''' only in CreatePlot.
    ''' </summary>
    Private moPattern As CPatternTrendlines3

    Public Sub New()
        moPattern = New CPatternTrendlines3
        InitializeDescription("Trendline Pattern", "PATTDL", "Long when price breaks a trend line upward, short when it breaks one downward, for lines between the minimum and maximum length, with the settings of the trend-line pattern and a minimum pattern power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afDefault() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing
        ' PatternSystemParameters fills these arrays from moPattern's editable parameters in index
        ' order, appends Pattern Power last and returns the count. The copy loops below depend on
        ' that same order.
        InitializeParameters(PatternSystemParameters(moPattern, asName, anType, afDefault, anEnumCount, anEnumValues, asEnumNames), asName, anType, afDefault)
        InitializeParameterDisplaySettings(mafMinDisplayValue, mafMaxDisplayValue, Nothing, anEnumCount, anEnumValues, asEnumNames)
        InitializeDisplaySettings(6, New String() {"Bearish Line", "Bullish Line", "Bearish Extension", "Bullish Extension", "Forming Line", "ATR Band"})
        ' Measurement count and names come from the pattern itself, so nIndex in
        ' CalculateSystemMeasurements indexes the pattern's own measurement array. With zero
        ' measurements the name array is empty.
        InitializeSystemMeasurements(moPattern.NumMeasurements, Enumerable.Range(0, moPattern.NumMeasurements).Select(Function(i) moPattern.MeasurementName(i)).ToArray())
    End Sub
  
#Region "Advisor Text"

    Public Overrides ReadOnly Property AdvisorText() As String
        Get
            Const sPROC As String = "NSystem.vb:CSystemPATTDL:AdvisorText"
            Dim sTemp As String = String.Empty
            ' Only exceptions for which FilterNativeException returns True are caught, and it
            ' fills sTemp with native detail for the log. After a caught exception the property
            ' returns Nothing.
            Try

                AdvisorText = "a Trendline Pattern"

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTemp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
            End Try
        End Get

    End Property

    Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
        Const sPROC As String = "System.vb:CSystemPATTDL:WarmupPeriod"
        Dim sTemp As String = String.Empty
        Try

            'nothing to do with a pattern
            WarmupPeriod = 0

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTemp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
        End Try
    End Function

    ''' <summary>
    ''' Accepts every parameter set and leaves sErrorDescription untouched; lengths and power only
    ''' filter patterns later, in IsSignal.
    ''' </summary>
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
        Const sPROC As String = "System.vb:CSystemPATTDL:ValidParameters"
        Dim sTemp As String = String.Empty
        Try

            ValidParameters = True

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTemp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
        End Try
    End Function

#End Region


#Region "Create Signals"

    ''' <summary>
    ''' Adds signals for lStartRec to lEndRec without plotting. The power is read at system index
    ''' NumUserParms of moPattern, and system parameters 3 and 4 act as minimum and maximum length,
    ''' converted from Single to Integer. For example, with lengths 20 and 120, a line from record
    ''' 100 to 130 (length 30) can signal but one from 100 to 110 (length 10) cannot.
    ''' </summary>
    Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                                        ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
                                        ByVal oIndicators As CIndicatorLibBase)
        Const sPROC As String = "System.vb:CSystemPATTDL:CreateSignals"
        Dim sTemp As String = String.Empty
        Dim lCtr As Integer
        Dim lUserCtr As Integer

        Try
            '-------------------------------------------------
            'Copy parameters for generating patterns and signals
            '-------------------------------------------------
            lUserCtr = 0
            ' System value lUserCtr goes to the lUserCtr-th editable pattern parameter. If
            ' parameters 0, 1 and 3 are editable and 2 is not, system values 0, 1 and 2 land in
            ' pattern parameters 0, 1 and 3, and parameter 2 keeps its own value.
            For lCtr = 0 To moPattern.NumParameters - 1
                If moPattern.ParameterEditable(lCtr) Then
                    If moPattern.ParameterType(lCtr) = enuParamType.enuParamTypeString _
                        Then
                        moPattern.ParameterValueString(lCtr) = Me.ParameterValueString(lUserCtr)

                    Else
                        moPattern.ParameterValue(lCtr) = Me.ParameterValue(lUserCtr)

                    End If

                    'increment the user ctr 
                    lUserCtr = lUserCtr + 1
                End If


            Next lCtr
            ' Comes after the copy loop so it overrides whatever the loop wrote to parameter 14;
            ' CreatePlot sets 1 instead.
            moPattern.ParameterValue(14) = -1 'dont plot
            '-------------------------------------------------

            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False,
                             moPattern, ParameterValue((moPattern.NumUserParms)), ParameterValue(3), ParameterValue(4))


        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTemp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
        End Try

    End Sub

    ''' <summary>
    ''' Searches the whole series, records 0 to oDP.NumRec - 1, with plotting on, then draws the
    ''' kept patterns and the signal marks. When no pattern is found, RunSignals returns Nothing and
    ''' PlotSignals draws nothing.
    ''' </summary>
    Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
                                    ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
        Const sPROC As String = "System.vb:CSystemPATTDL:CreatePlot"
        Dim sTemp As String = String.Empty
        Dim atResults As CPatternBase.TypePatternResult()
        Dim lLineCtr As Integer
        Dim lParamCtr As Integer
        Dim lUserCtr As Integer

        Try

            'copy line parameters
            For lLineCtr = 0 To NumLines - 1
                moPattern.LineColor(lLineCtr) = LineColor(lLineCtr)
                moPattern.LineStyle(lLineCtr) = LineStyle(lLineCtr)
                moPattern.LineWidth(lLineCtr) = LineWidth(lLineCtr)
            Next lLineCtr

            'copy user parameters
            lUserCtr = 0

            For lParamCtr = 0 To moPattern.NumParameters - 1
                If moPattern.ParameterEditable(lParamCtr) Then
                    If moPattern.ParameterType(lParamCtr) = enuParamType.enuParamTypeString _
                        Then
                        moPattern.ParameterValueString(lParamCtr) = Me.ParameterValueString(lUserCtr)

                    Else
                        moPattern.ParameterValue(lParamCtr) = Me.ParameterValue(lUserCtr)

                    End If

                    'increment the user ctr 
                    lUserCtr = lUserCtr + 1
                End If


            Next lParamCtr

            ' Must follow the copy loop, or a copied value for parameter 14 would replace it.
            moPattern.ParameterValue(14) = 1 'always plot

            atResults = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, _
                                  ParameterValue(moPattern.NumUserParms), ParameterValue(3), ParameterValue(4))

            ' Draws only the results RunSignals kept, one per added signal, so patterns rejected
            ' by length, power or term are not drawn.
            PlotSignals(atResults, oDP, oSignals, oIndicators, oPlot, True, moPattern)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTemp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
        End Try
    End Sub


#End Region

#Region "Measurements"
    ''' <summary>
    ''' Each pattern found stores measurement nIndex at its end record, in an array of lEndRec + 2
    ''' entries. Records where no pattern ends stay 0, and a later pattern ending on the same record
    ''' replaces an earlier one. Power and length limits are not applied here.
    ''' </summary>
    Public Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                                                    ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
                                                    ByVal oIndicators As CIndicatorLibBase, _
                                                    ByVal nIndex As Integer, ByRef afMeasurement() As Single)
        Const sPROC As String = "System.vb:CSystemPATTDL:CalculateSystemMeasurements"
        Dim sTemp As String = String.Empty
        Dim lCtr As Integer
        Dim lUserCtr As Integer

        Try
            '-------------------------------------------------
            'Copy parameters for generating patterns and signals
            '-------------------------------------------------
            lUserCtr = 0
            For lCtr = 0 To moPattern.NumParameters - 1
                If moPattern.ParameterEditable(lCtr) Then
                    If moPattern.ParameterType(lCtr) = enuParamType.enuParamTypeString _
                        Then
                        moPattern.ParameterValueString(lCtr) = Me.ParameterValueString(lUserCtr)

                    Else
                        moPattern.ParameterValue(lCtr) = Me.ParameterValue(lUserCtr)

                    End If

                    'increment the user ctr 
                    lUserCtr = lUserCtr + 1
                End If


            Next lCtr
            '-------------------------------------------------

            moPattern.ParameterValue(14) = -1 'dont plot

            afMeasurement = RunSystemMeasurements(lStartRec, lEndRec, oDP, oIndicators, moPattern, nIndex)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTemp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
        End Try
    End Sub

#End Region

End Class
