Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Chart indicator that plots the Know Sure Thing histogram as bars and supplies it as entry-filter
''' data. The parameter slots follow the template block at the end of the class.
''' </summary>
Public Class CIndKnowSureThingHistogram
   Inherits ZenveLor.CIndicatorBase
   Private oIndicators2 As CIndicators2Lib

   Public Sub New()
      InitializeDescription("Know Sure Thing Histogram", "KSTH", "Difference between two exponential moving averages of the Know Sure Thing line.")
      InitializeIndicator(enuIndicatorType.enuIndicatorTypeZeroBased)
      InitializeParameters(8, New String() {"KST ROC 1", "KST ROC 2", "KST ROC 3", "ROC 4", "SMA 1", "SMA 2", "HG Period 1", "HG Period 2"}, _
         New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypePeriod}, _
         New Single() {10, 15, 20, 30, 9, 6, 13, 13})
      InitializeOptimization(New Single() {1, 1, 1, 1, 1, 1, 1, 1}, New Single() {50, 50, 50, 50, 50, 50, 50, 50}, New Single() {1, 1, 1, 1, 1, 1, 1, 1}, New Boolean(7) {})
      InitializeDisplaySettings(1, New String() {"Know Sure Thing Hist"})
      oIndicators2 = New CIndicators2Lib
   End Sub

   ''' <summary>
   ''' Stops at the first line parameter below 3 or histogram period below 1, sets its message and
   ''' returns False. The six line parameters are checked against 3 because PlotIndicator
   ''' requires at least 3 for them.
   ''' </summary>
   Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
      Dim sErrorString As String = String.Empty
      Try
         If CInt(mafParamValue(0)) < 3 Then
            sErrorDescription = "KST ROC 1 must be greater than or equal " + _
                "to three (3)."
            Exit Function
         End If
         If CInt(mafParamValue(1)) < 3 Then
            sErrorDescription = "KST ROC 2 must be greater than or equal " + _
                "to three (3)."
            Exit Function
         End If
         If CInt(mafParamValue(2)) < 3 Then
            sErrorDescription = "KST ROC 3 must be greater than or equal " + _
                "to three (3)."
            Exit Function
         End If
         If CInt(mafParamValue(3)) < 3 Then
            sErrorDescription = "KST ROC 4 must be greater than or equal " + _
                "to three (3)."
            Exit Function
         End If
         If CInt(mafParamValue(4)) < 3 Then
            sErrorDescription = "KST SMA 1 must be greater than or equal to " + _
                "three (3)."
            Exit Function
         End If
         If CInt(mafParamValue(5)) < 3 Then
            sErrorDescription = "KST SMA 2 must be greater than or equal to " + _
                "three (3)."
            Exit Function
         End If
         ' Slots 6 and 7 are the two averaging periods of the histogram.
         If mafParamValue(6) < 1 Then
            sErrorDescription = "Histogram Period 1 must be greater than or equal to " + _
                "one (1)."
            Exit Function
         End If
         If mafParamValue(7) < 1 Then
            sErrorDescription = "Histogram Period 2 must be greater than or equal to " + _
                "one (1)."
            Exit Function
         End If
         ValidParameters = True
      Catch exception As System.Exception When modOTError.FilterNativeException _
                (System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrorString)
         LogError(exception, Err.Number, Err.Description, _
            exception.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrorString, False)
      End Try
   End Function
   Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
         ByVal oPlot As ZenveLor.CSystemPlotExBase, _
         ByVal oSignals As ZenveLor.CVoteLineBase)
      Dim sErrorString As String = String.Empty
      Dim afInd() As Single   ' Dummy variable
      Try
         ' A False result from PlotIndicator draws nothing and is not reported to the caller.
         PlotIndicator(oDP, afInd, oIndicators, oPlot, True)
      Catch exception As System.Exception When modOTError.FilterNativeException _
                (System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrorString)
         LogError(exception, Err.Number, Err.Description, _
            exception.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrorString, False)
      End Try
   End Sub
   Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, _
            ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
            ByRef afLongIndicator() As Single, _
            ByRef afShortIndicator() As Single, _
            ByRef bSeperateArrays As Boolean) As Boolean
      '--- purpose: calculate indicator for entry filter
      '    parameters: oDP - reference to data Object
      '                afLongIndicator - array to put long indicator data
      '                                  (set to nothing if same indicator
      '                                  used for both)
      '                afShortIndicator - array to put short indicator data
      '                bSeperateArrays - return true if indicator value in
      '                                  afIndicator and afShortIndicator different,
      '                                  for same, return false
      '    returns: true= successful, false = error caculating indicator
      Dim sErrorString As String = String.Empty
      Try
         Dim bRetVal As Boolean
         ' No plot object is given and bShouldPlot is False, so PlotIndicator only computes.
         bRetVal = PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False)
         If bRetVal Then
            ' Clone gives the short side its own copy of the values, so changing one array leaves
            ' the other as it was.
            afShortIndicator = CType(afLongIndicator.Clone(), Single())
         End If
         ' Both sides carry the same values.
         bSeperateArrays = False
         GetEntryFilterData = bRetVal
      Catch exception As System.Exception When modOTError.FilterNativeException _
                (System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrorString)
         LogError(exception, Err.Number, Err.Description, _
            exception.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrorString, False)
      End Try
   End Function
   ''' <summary>
   ''' Returns False without computing when a line parameter is below 3, a histogram period is below
   ''' 1, or there are fewer than nMinRecReq + nMaxPeriod records. In that case afIndicator is left
   ''' as it came in.
   ''' </summary>
   Private Function PlotIndicator(ByVal oDP As ZenveLor.CNSDPBase, _
            ByRef afIndicator() As Single, _
            ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
            ByVal oPlot As ZenveLor.IOTSystemPlot, _
            ByVal bShouldPlot As Boolean) As Boolean
      '--- purpose: Calculate and/or plot indicator
      '    parameters: oDP - DP object
      '                afIndicator - indicator data array
      '                oIndicators - indicator library object
      '                oPlot - plot object
      '                bShouldPlot - True to plot
      '    returns: true= successful, false = error calculating indicator
      Dim bRetVal As Boolean, afDummy() As Single, nRoc1 As Integer
      Dim nRoc2 As Integer, nRoc3 As Integer, nRoc4 As Integer
      Dim sma1 As Integer, sma2 As Integer, nPeriod1 As Integer
      Dim nPeriod2 As Integer, nMinRecReq As Integer, nMaxPeriod As Integer
      ' CInt rounds to the nearest integer with halves going to even, so 2.5 becomes 2 and then
      ' fails the check below.
      nRoc1 = CInt(mafParamValue(0))
      nRoc2 = CInt(mafParamValue(1))
      nRoc3 = CInt(mafParamValue(2))
      nRoc4 = CInt(mafParamValue(3))
      sma1 = CInt(mafParamValue(4))
      sma2 = CInt(mafParamValue(5))
      nPeriod1 = CInt(mafParamValue(6))
      nPeriod2 = CInt(mafParamValue(7))
      nMinRecReq = Math.Max(Math.Max(nRoc1 + sma1, nRoc2 + sma1), _
               Math.Max(nRoc3 + sma1, nRoc4 + sma2))
      ' The longer averaging period sets how many further records are needed. With the defaults
      ' this is 36 + 13 = 49.
      nMaxPeriod = Math.Max(nPeriod1, nPeriod2)
      If nRoc1 >= 3 AndAlso nRoc2 >= 3 AndAlso nRoc3 >= 3 AndAlso _
            nRoc4 >= 3 AndAlso sma1 >= 3 AndAlso sma2 >= 3 AndAlso _
            oDP.NumRec >= nMinRecReq + nMaxPeriod AndAlso _
            nPeriod1 >= 1 AndAlso nPeriod2 >= 1 Then
         bRetVal = oIndicators2.indKnowSureThingHistoGram(0, oDP.NumRec, _
               oDP.ArrClose(), nRoc1, nRoc2, nRoc3, nRoc4, _
               sma1, sma2, nPeriod1, nPeriod2, afIndicator, oIndicators)
         If Not bRetVal Then
            Exit Function
         ElseIf bShouldPlot Then
            ReDim afDummy(oDP.NumRec - 1)
            ' Bars start at index 49 with the defaults, the first value not marked with
            ' Single.MinValue, and are drawn against a baseline of zero.
            oPlot.PlotFullHistogram(nMinRecReq + nMaxPeriod, _
               oDP.NumRec - 1, 0.0#, afIndicator, manLineColor(0), _
               manLineStyle(0), manLineWidth(0), afDummy, afIndicator)
            oPlot.PlotFullScaleAuto(afDummy, afIndicator)
         End If
         PlotIndicator = True
      End If
   End Function
' ------------------------------------------------------------
' INDICATOR TEMPLATE PARAMETERS
'
' ParamName0=KST ROC 1
' ParamDefault0=10
' ParamMin0=1
' ParamMax0=50
' ParamStep0=1
'
' ParamName1=KST ROC 2
' ParamDefault1=15
' ParamMin1=1
' ParamMax1=50
' ParamStep1=1
'
' ParamName2=KST ROC 3
' ParamDefault2=20
' ParamMin2=1
' ParamMax2=50
' ParamStep2=1
'
' ParamName3=ROC 4
' ParamDefault3=30
' ParamMin3=1
' ParamMax3=50
' ParamStep3=1
'
' ParamName4=SMA 1
' ParamDefault4=9
' ParamMin4=1
' ParamMax4=50
' ParamStep4=1
'
' ParamName5=SMA 2
' ParamDefault5=6
' ParamMin5=1
' ParamMax5=50
' ParamStep5=1
'
' ParamName6=HG Period 1
' ParamDefault6=13
' ParamMin6=1
' ParamMax6=50
' ParamStep6=1
'
' ParamName7=HG Period 2
' ParamDefault7=13
' ParamMin7=1
' ParamMax7=50
' ParamStep7=1
'
' LineName0=Know Sure Thing Hist
' LineName1=NONE
' LineName2=NONE
' LineName3=NONE
' LineName4=NONE
' LineName5=NONE
' LineName6=NONE
' LineName7=NONE
' LineName8=NONE
' LineName9=NONE
' ------------------------------------------------------------
End Class
