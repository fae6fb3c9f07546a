' Compares the closes of the loaded data with those of a reference symbol, then either plots the
' result or returns it as entry-filter data. The constructor registers a period (default 20), a
' string parameter for the symbol whose text InitializeParametersString sets, and a unit whose
' value 1 or 2 selects prices or returns. Plot and GetEntryFilterData both go through the private
' PlotIndicator. PlotIndicator fetches the reference closes with GetClose, runs
' indRelativeStrength and draws only when asked to and given a plot object.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public NotInheritable Class CRelativeStrength
  Inherits CIndicatorBase

  Public Sub New()
    InitializeDescription("Relative Strength", "RS", "The closes against the closes of a reference symbol, as prices (1) or returns (2).")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
    InitializeParameters(3, New String() {"Period", "Reference Symbol", "Unit"}, _
                         New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeString, enuParamType.enuParamTypeInteger}, _
                         New Single() {20, 0, 1})
    ' Gives parameter slot 1 its default text; ValidParameters checks only the period and unit
    ' slots, never this one.
    InitializeParametersString(1, New Integer() {1}, New String() {"$SPX"})
    InitializeDisplaySettings(1, New String() {"Relative Strength"})
  End Sub

  Private Const mnPARAM_PERIOD As Integer = 0
  Private Const mnPARAM_SYMBOL As Integer = 1
  Private Const mnPARAM_UNIT As Integer = 2

  ''' <summary>
  ''' Value written into padded entries that lie past the computed range.
  ''' </summary>
  Private Const FLT_FLOOR As Single = Single.MinValue

  Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

    Dim sCodeLocation As String

    sCodeLocation = ""

    Try
      ' Period must be within 2 to 100 and Unit must be 1 or 2; e.g. Unit 3 passes the period
      ' checks, fails the third check and returns the default False.
      If ParameterValue(mnPARAM_PERIOD) < 2 Then ' PERIOD LESS THAN 2
        sErrorDescription = "Period must be greater than two (2)."
        Exit Function
      End If

      If ParameterValue(mnPARAM_PERIOD) > 100 Then ' PERIOD GREATER THAN 100
        sErrorDescription = "Period cannot be greater than one hundred (100)."
        Exit Function
      End If

      If (ParameterValue(mnPARAM_UNIT) < 1 Or ParameterValue(mnPARAM_UNIT) > 2) Then  ' INCORRECT UNIT TYPE
        sErrorDescription = "Invalid Unit value!"
        Exit Function
      End If

      ValidParameters = True

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCodeLocation)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCodeLocation, False)
    End Try
  End Function

  Public Overrides Sub Plot( _
  ByVal oDP As CNSDPBase, _
  ByVal oIndicators As CIndicatorLibBase, _
  ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

    Dim afRelativeStrength() As Single
    Dim sCodeLocation As String

    sCodeLocation = ""

    Try
      Call PlotIndicator(oDP, afRelativeStrength, oIndicators, oPlot, True)

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCodeLocation)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCodeLocation, False)
    End Try
  End Sub

  Public Overrides Function GetEntryFilterData( _
      ByVal oDP As CNSDPBase, _
      ByVal oIndicators As CIndicatorLibBase, _
      ByRef afLongIndicator() As Single, _
      ByRef afShortIndicator() As Single, _
      ByRef bSeperateArrays As Boolean _
  ) As Boolean

    Dim sCodeLocation As String

    sCodeLocation = ""

    Try
      ' BUILD THE RELATIVE STRENGTH INDEX INDICATOR
      bSeperateArrays = False
      ' On failure this exits with False and leaves the outputs as PlotIndicator left them; on
      ' success both sides share one array reference.
      If Not PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) Then Exit Function
      afShortIndicator = afLongIndicator
      GetEntryFilterData = True

    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCodeLocation)
      modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sCodeLocation, False)
    End Try
  End Function

  Private Function PlotIndicator( _
      ByVal oDP As CNSDPBase, _
      ByRef afIndicator() As Single, _
      ByVal oIndicators As CIndicatorLibBase, _
      ByVal oPlot As CSystemPlotBase, _
      ByVal bShouldPlot As Boolean _
  ) As Boolean

    Dim nStart As Integer
    Dim nPeriod As Integer
    Dim nRecords As Integer
    Dim eUnit As enuUnitType
    Dim sRelativeSymbol As String
    Dim nIndicator As Integer
    Dim afClose() As Single

    eUnit = CType(ParameterValue(mnPARAM_UNIT), enuUnitType)

    If oDP.NumRec <= 0 Then Exit Function
    nPeriod = CInt(ParameterValue(mnPARAM_PERIOD))
    ' There must be more records than the period: period 20 with 20 records returns False, while
    ' 21 records proceed.
    If nPeriod >= oDP.NumRec Then Exit Function
    sRelativeSymbol = ParameterValueString(mnPARAM_SYMBOL)
    nStart = 0
    nRecords = oDP.NumRec

    afClose = GetClose(oDP, sRelativeSymbol, "", "")

    ' If GetClose returns no closes for the reference symbol, nothing is computed and the function
    ' returns False.
    If afClose Is Nothing = False Then

      PlotIndicator = oIndicators.indRelativeStrength(nStart, nRecords, nPeriod, eUnit, oDP.ArrClose, afClose, afIndicator)

      ' MAKE SURE THE LENGTH OF THE INDICATOR MATCHES THE QUOTE DATA
      If afIndicator.Length < oDP.NumRec Then
        ReDim Preserve afIndicator((oDP.NumRec - 1))
        For nIndicator = nStart + nRecords To oDP.NumRec - 1
          afIndicator(nIndicator) = FLT_FLOOR

          If nIndicator > 0 AndAlso (nIndicator + 1) = oDP.NumRec Then afIndicator(nIndicator) = afIndicator(nIndicator - 1)
        Next
      End If

      If PlotIndicator And bShouldPlot And IsNothing(oPlot) = False Then
        ' INDICATOR PLOTIONS
        oPlot.PlotFullIndicator(nStart + nPeriod, nRecords + nStart - 1, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)

        '  PLOT AS AUTO
        oPlot.PlotFullScaleAuto(afIndicator, afIndicator)
      End If

    End If

  End Function
End Class
