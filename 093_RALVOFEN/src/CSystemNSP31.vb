' Defines a CCI trendline-break pattern system and the library entry that exposes it under the
' name "NSP-31". The constructor builds a CCI indicator and a trendline pattern object, then lays
' out one parameter list and one line list: first the entries those two objects own, then the
' system's own entries appended after them. CreateSignals and CreatePlot both copy the current
' parameter values back into the two objects, compute the CCI over every bar, and pass it through
' RunSignals, FilterSignals and RecordSignals in that order. CreatePlot also runs over the whole
' series and draws the CCI and the signals.
Option Strict Off
Option Explicit On

Imports ZenveLor

Public Class CSystemNSP31
  Inherits CSystemBase
  ''' <summary>
  ''' Count of parameters owned by the CCI and the trendlines, which is also the index of the first
  ''' system parameter in this object's parameter list.
  ''' </summary>
  Private mnSystemParms As Integer
  Private mnSystemLines As Integer
  ''' <summary>
  ''' Counts of the system's own parameters and lines, filled by PrepTALNERIAParms in the
  ''' constructor and appended after the indicator and trendline entries.
  ''' </summary>
  Private mnNumSystemParms As Integer
  Private mnNumSystemLines As Integer

  Private Const mfLOWEST_VALUE As Single = -100
  Private Const mfCENTER_VALUE As Single = 0
  Private Const mfHIGHEST_VALUE As Single = 100
  Private Const mfINCREMENT_VALUE As Single = 20

  Private Const mfSHORT_ABOVE As Single = 80
  Private Const mfLONG_BELOW As Single = -80

  ''' <summary>
  ''' Both moInd and moTrendlines are created once in the constructor and reused by every signal or
  ''' plot run, so each run must refresh their settings first.
  ''' </summary>
  Private moInd As VTIndi110.CCCI
  Private moTrendlines As CPatternTrendlines

  ''' <summary>
  ''' The parameters are the CCI's, the trendlines' editable ones, then Short Above and Long Below;
  ''' the lines the CCI's, the trendlines' and the pivots'.
  ''' </summary>
  Public Sub New()
    Dim tSysParms As modTALNERIASystemUtils.structParms
    Dim tSysLines As modTALNERIASystemUtils.structLines
    Dim asName() As String = Nothing, anType() As enuParamType = Nothing, afValue() As Single = Nothing
    Dim afMin() As Single = Nothing, afMax() As Single = Nothing, anEnumCount() As Integer = Nothing, anEnumValues()() As Integer = Nothing, asEnumNames()() As String = Nothing

    moInd = New VTIndi110.CCCI
    moTrendlines = New CPatternTrendlines
    ' The center, range, step and threshold constants are passed in here to describe the system
    ' parameters, along with the counts and the structures that later feed LoadParms and
    ' LoadLines.
    modTALNERIASystemUtils.PrepTALNERIAParms(mfCENTER_VALUE, mfLOWEST_VALUE, mfHIGHEST_VALUE, mfINCREMENT_VALUE, mfSHORT_ABOVE, mfLONG_BELOW, mnNumSystemParms, mnNumSystemLines, tSysParms, tSysLines)
    ' Sizes are taken from the indicator and trendline objects, so the offsets adjust if either
    ' one adds parameters or lines.
    mnSystemParms = moInd.NumParameters + moTrendlines.NumUserParms
    mnSystemLines = moInd.NumLines + moTrendlines.NumLines

    InitializeDescription("NSP-31", "NSP31", "Trendline breaks of the CCI: buys when the CCI breaks up through a falling trendline below Long Below, sells when it breaks down through a rising one above Short Above.")
    InitializeSystem(enuSystemClass.enuSystemClassPattern)
    InitializeParameters(modTALNERIASystemUtils.LoadParms(moInd, moTrendlines, tSysParms, asName, anType, afValue, afMin, afMax, anEnumCount, anEnumValues, asEnumNames), asName, anType, afValue)
    InitializeParameterDisplaySettings(afMin, afMax, Nothing, anEnumCount, anEnumValues, asEnumNames)
    ' Each line array holds the indicator and trendline lines first, then the system lines. For
    ' example, with 1 CCI line, 2 trendline lines and 1 system line, the arrays have 4 slots,
    ' indexed 0 to 3.
    Dim asLineName(mnSystemLines + mnNumSystemLines - 1) As String, aoLineColor(mnSystemLines + mnNumSystemLines - 1) As System.Drawing.Color, anLineStyle(mnSystemLines + mnNumSystemLines - 1) As enuLineStyle
    ' asLineName.Length is passed as the total, so the filled count matches the arrays' size.
    modTALNERIASystemUtils.LoadLines(moInd, moTrendlines, asLineName.Length, asLineName, aoLineColor, anLineStyle, tSysLines)
    InitializeDisplaySettings(asLineName.Length, asLineName, aoLineColor, anLineStyle, Nothing)
  End Sub

  ''' <summary>
  ''' The CCI is computed over all bars, so values before nStartRec exist. Signals are run, filtered
  ''' and recorded only within nStartRec to nEndRec. If the indicator call returns False, nothing is
  ''' recorded.
  ''' </summary>
  Public Overrides Sub CreateSignals(ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase)
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      Dim oSignalValues() As CPatternBase.TypePatternResult
      Dim bUseFilter As Boolean
      Dim bUseDefaultFilters As Boolean
      Dim afIndicator() As Single
      Dim fFilterOverBoughtAbove As Single
      Dim fFilterOverBoughtBelow As Single

      bUseFilter = False
      bUseDefaultFilters = True

      ' Keep this ahead of the first read of moInd or moTrendlines; both feed the signal run
      ' below.
      modTALNERIASystemUtils.WriteParametersBack(Me, moInd, moTrendlines)

      Dim nCCI_Period As Integer = CInt(moInd.ParameterValue(0))

      ' System parameters start at mnSystemParms; the first two are the filter's overbought
      ' bounds.
      fFilterOverBoughtAbove = Me.ParameterValue(mnSystemParms + 0)
      fFilterOverBoughtBelow = Me.ParameterValue(mnSystemParms + 1)

      ' The CCI period comes from this object's own first parameter, which is the CCI's first
      ' parameter because the CCI's entries come first. The range starts at bar 0 rather than
      ' nStartRec, so the look-back bars before nStartRec have values.
      If oIndicators.indCCIDalriza(0, oDP.NumRec, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, CInt(mafParamValue(0)), afIndicator) Then
        ' Nothing and False are passed where CreatePlot passes oPlot and True, so this run records
        ' signals without drawing anything.
        oSignalValues = modTALNERIASystemUtils.RunSignals(nStartRec, nEndRec, oDP, oSignals, oIndicators, Nothing, False, moTrendlines, moInd, afIndicator)
        ' Filtering works on the run's output, and only the filtered set is recorded.
        oSignalValues = modTALNERIASystemUtils.FilterSignals(nStartRec, nEndRec, fFilterOverBoughtAbove, fFilterOverBoughtBelow, 0, bUseDefaultFilters, oDP, afIndicator, oSignalValues)
        modTALNERIASystemUtils.RecordSignals(oSignalValues, oDP, oSignals, afIndicator)
      End If

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      ' The When filter runs before the stack unwinds, so GetExceptionPointers still refers to the
      ' live exception and FilterNativeException can fill sNativeExceptionInfo. If the filter
      ' returns False, the exception is not caught here and moves on to the caller.
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Repeats the signal pipeline over bars 0 to NumRec - 1 instead of a caller's range, then draws
  ''' the CCI and the filtered signals onto oPlot.
  ''' </summary>
  Public Overrides Sub CreatePlot(ByVal oDP As CNSDPBase, ByVal oSignals As CSignalsBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotBase)
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      Dim afLowestPrice() As Single
      Dim afHighestPrice() As Single
      Dim oSignalValues() As CPatternBase.TypePatternResult
      Dim bUseDefaultFilters As Boolean
      Dim bPlotLines As Boolean
      Dim afIndicator() As Single
      Dim fFilterOverBoughtAbove As Single
      Dim fFilterOverBoughtBelow As Single

      bUseDefaultFilters = True
      bPlotLines = False

      modTALNERIASystemUtils.WriteParametersBack(Me, moInd, moTrendlines)
      ' Line colors and styles are written back as well as parameters, because this path draws
      ' lines and CreateSignals does not.
      modTALNERIASystemUtils.WriteLinesBack(Me, moInd, moTrendlines)

      Dim nCCI_Period As Integer = CInt(moInd.ParameterValue(0))

      fFilterOverBoughtAbove = Me.ParameterValue(mnSystemParms + 0)
      fFilterOverBoughtBelow = Me.ParameterValue(mnSystemParms + 1)

      ' A CCI period that is zero, negative or longer than the series leaves the chart empty.
      If moInd.ParameterValue(0) <= 0 Or moInd.ParameterValue(0) > oDP.NumRec Then Exit Sub
      If oDP.NumRec <= 0 Then Exit Sub

      ' This is the same CCI call as in CreateSignals, again starting at bar 0 with the period
      ' from the first parameter.
      If oIndicators.indCCIDalriza(0, oDP.NumRec, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, mafParamValue(0), afIndicator) Then
        ' Both names refer to the same array, not copies, so PlotSignals gets the indicator as
        ' both bounds.
        afHighestPrice = afIndicator
        afLowestPrice = afIndicator
        ' This covers the whole series and passes oPlot, so signals are drawn as well as recorded.
        oSignalValues = modTALNERIASystemUtils.RunSignals(0, oDP.NumRec - 1, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moInd, afIndicator)
        oSignalValues = modTALNERIASystemUtils.FilterSignals(0, oDP.NumRec - 1, fFilterOverBoughtAbove, fFilterOverBoughtBelow, 0, bUseDefaultFilters, oDP, afIndicator, oSignalValues)
        modTALNERIASystemUtils.RecordSignals(oSignalValues, oDP, oSignals, afIndicator)

        ' The CCI is drawn through the indicator's own Plot, which uses the line settings just
        ' written back to moInd.
        moInd.Plot(oDP, oIndicators, oPlot, Nothing)

        ' Signals are plotted from the filtered set, so only the signals that were recorded appear
        ' on the chart.
        modTALNERIASystemUtils.PlotSignals(oSignalValues, oDP, oSignals, oIndicators, oPlot, True, moTrendlines, moInd, afIndicator, afHighestPrice, afLowestPrice, False)

        ' When pivots are drawn, mnSystemLines is used as their line index, placing them in the
        ' first slot after the indicator and trendline lines. The pivot term is the trendlines'
        ' first parameter, converted from Single to Integer and then to the enum.
        If bPlotLines Then modTALNERIASystemUtils.PlotPivots(afIndicator, CType(CInt(moTrendlines.ParameterValue(0)), CTrendline.enuPivotTerms), mnSystemLines _
          , mnSystemLines, oPlot, oDP, manLineColor, manLineStyle, manLineWidth, afHighestPrice, afLowestPrice, oIndicators)
      End If

    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
    End Try
  End Sub
End Class

''' <summary>
''' Library wrapper that reports fixed identity values and sets up error logging for the systems in
''' this assembly.
''' </summary>
Public Class CSystemsLib
  Inherits CLibraryBase

  ''' <summary>
  ''' Passes the path and log file to modOTError, which is the same module every catch block in this
  ''' file logs through.
  ''' </summary>
  Public Overrides Sub InitError(ByVal sPath As String, sLogFile As String)
    Dim sNativeExceptionInfo As String = String.Empty
    Try
      modOTError.InitError(sPath, sLogFile)
    Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' A fixed identifier for this library, returned the same way on every call.
  ''' </summary>
  Public Overrides ReadOnly Property LibraryID() As Integer
    Get
      Dim sNativeExceptionInfo As String = String.Empty
      Try
        Return 215
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
      End Try
    End Get
  End Property
  Public Overrides ReadOnly Property Proprietary() As Boolean
    Get
      Dim sNativeExceptionInfo As String = String.Empty
      Try
        Return True
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Returns the same "NSP-31" string that the system passes to InitializeDescription as its
  ''' display name.
  ''' </summary>
  Public Overrides ReadOnly Property Name() As String
    Get
      Dim sNativeExceptionInfo As String = String.Empty
      Try
        Return "NSP-31"
      Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExceptionInfo)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo, False)
      End Try
    End Get
  End Property
End Class
