' Wraps the volume pattern from CPatternVolume3 as a pattern system whose parameters are the
' pattern's editable parameters plus a trailing Pattern Power. CreateSignals and CreatePlot copy
' those values into the shared moPattern in editable-parameter order, then call RunSignals with
' fixed lengths of 0 to 250 records. A signal therefore falls at the close of the record where a
' qualifying pattern ends, and CreatePlot then draws the kept patterns through PlotSignals.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTPatternEngine110
Imports VTPatternsThree110

Public Class CSystemPATVOL3
	Inherits CSystemBase

    ''' <summary>
    ''' Reused across calls; its editable parameters are rewritten from the system's on every
    ''' CreateSignals and CreatePlot call, and its line settings only in CreatePlot.
    ''' </summary>
    Private moPattern As CPatternVolume3

    Public Sub New()
        moPattern = New CPatternVolume3
        InitializeDescription("Volume Pattern 3", "PATVOL3", "Long at the close of the bar that completes a bullish volume pattern, short at a bearish one, with the settings of the volume pattern and a minimum pattern power.")
        InitializeSystem(enuSystemClass.enuSystemClassPattern)
        Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afDefault() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing
        ' Pattern Power is appended after the pattern's editable parameters, which is why the
        ' signal methods read it at NumParameters - 1.
        InitializeParameters(PatternSystemParameters(moPattern, asName, anType, afDefault, anEnumCount, anEnumValues, asEnumNames), asName, anType, afDefault)
        InitializeParameterDisplaySettings(mafMinDisplayValue, mafMaxDisplayValue, Nothing, anEnumCount, anEnumValues, asEnumNames)
        ' Two display lines. CreatePlot copies each line's color, style and width into moPattern
        ' at the same index.
        InitializeDisplaySettings(2, New String() {"Bearish", "Bullish"})
    End Sub
  
#Region "Advisor Text"

	Public Overrides ReadOnly Property AdvisorText() As String
		Get
			Const sPROC As String = "NSystem.vb:CSystemPATVOL3:AdvisorText"
			Dim sTemp As String = String.Empty
			Try

				AdvisorText = "a Volume Pattern"

			Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTemp)
				LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
			End Try
		End Get

	End Property

	Public Overrides Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
		Const sPROC As String = "NSystem.vb:CSystemPATVOL3:WarmupPeriod"
		Dim sTemp As String = String.Empty
		Try

			'nothing to do with a pattern
            WarmupPeriod = 0


		Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTemp)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
		End Try
	End Function

	''' <summary>
	''' Accepts any parameter set; sErrorDescription is never assigned.
	''' </summary>
	Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
		Const sPROC As String = "NSystem.vb:CSystemPatternOne991224:ValidParameters"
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
	''' The length limits are fixed at 0 and 250 rather than read from parameters. A pattern
	''' starting and ending on record 40 (length 0) can signal, but one from record 40 to 291
	''' (length 251) cannot. The power is the last system parameter, converted from Single to
	''' enuPatternPower.
	''' </summary>
	Public Overrides Sub CreateSignals(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
										ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
										ByVal oIndicators As CIndicatorLibBase)
		Const sPROC As String = "NSystem.vb:CSystemPatternOne991224:CreateSignals"
		Dim sTemp As String = String.Empty
		Dim lCtr As Integer
		Dim lUserCtr As Integer

		Try
			'-------------------------------------------------
			'Copy parameters for generating patterns and signals
			'-------------------------------------------------
            lUserCtr = 0
            ' Unlike the trend-line system, no pattern parameter is overridden after this copy, so
            ' the pattern runs with exactly the user's values.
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

            RunSignals(lStartRec, lEndRec, oDP, oSignals, oIndicators, Nothing, False, _
                             moPattern, ParameterValue(NumParameters - 1), 0, 250)


        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTemp)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
		End Try

	End Sub

	Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
									ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
		Const sPROC As String = "NSystem.vb:CSystemPatternOne991224:CreatePlot"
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


            ' The result holds only the patterns that produced a signal, or Nothing if the search
            ' found none.
            atResults = RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moPattern, _
                                     ParameterValue(NumParameters - 1), 0, 250)

            ' Draws each kept pattern whose start and end dates both map to records, then the
            ' signal marks. Nothing is drawn when oPlot is Nothing.
            PlotSignals(atResults, oDP, oSignals, oIndicators, oPlot, True, moPattern)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTemp)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
		End Try
	End Sub


#End Region

#Region "Measurements"
    Public Overrides Sub CalculateSystemMeasurements(ByVal lStartRec As Integer, ByVal lEndRec As Integer, _
                                                    ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, _
                                                    ByVal oIndicators As CIndicatorLibBase, _
                                                    ByVal nIndex As Integer, ByRef afMeasurement() As Single)
        Const sPROC As String = "NSystem.vb:CSystemPatternOne991224:CalculateSystemMeasurements"
        Dim sTemp As String = String.Empty

        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTemp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
        End Try
    End Sub

#End Region


End Class
