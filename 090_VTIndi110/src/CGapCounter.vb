Option Strict On
Option Explicit On

Imports ZenveLor
Imports VTUtil110

''' <summary>
''' Returns the number of periods since there was a significant gap up
''' or down.
''' </summary>
Public NotInheritable Class CGapCounter
  Inherits CIndicatorBase

  Public Sub New()
    InitializeDescription("Gap Counter", "GAPCNT", "The number of bars since the last significant gap up or down.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
    InitializeParameters(5, New String() {"Periods", "Gap Size", "Units", "ATR Periods", "Gap Method"}, _
                         New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeInteger, enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeInteger}, _
                         New Single() {20, 1, 1, 14, 2})
    InitializeDisplaySettings(1, New String() {"Gap Counter"})
  End Sub

  ''' <summary>
  ''' The values match parameter 4, which ValidParameters limits to 0 through 2.
  ''' </summary>
  Public Enum enuGapMethod
    enuGapUp = 0
    enuGapDown = 1
    enuGapEither = 2
  End Enum

  ''' <summary>
  ''' True if the parameters specified to this object are valid.
  ''' </summary>
  Public Overrides Function ValidParameters( _
      ByRef sErrorDescription As String) As Boolean

    Dim sNative As String = String.Empty

    Try
      ' Both Or operands are always evaluated. Exit Function leaves the result at its default,
      ' False, so each failed check returns False with sErrorDescription set.
      If (ParameterValue(0) < 1) Or (ParameterValue(3) < 1) Then
        sErrorDescription = "Periods cannot be less than one (1)."
        Exit Function
      End If

      ' Parameter 4 is later cast to enuGapMethod, so only its three defined values are
      ' accepted.
      If (ParameterValue(4) < 0) Or (ParameterValue(4) > 2) Then
        sErrorDescription = "Invalid Gap method value!"
        Exit Function
      End If

      ' Parameter 2 is cast to enuPriceUnit in Plot and GetEntryFilterData, and only 1 to 3
      ' pass.
      If ((ParameterValue(2) < 1) Or (ParameterValue(2) > 3)) Then
        sErrorDescription = "Invalid Price Unit value!"
        Exit Function
      End If

      Return True

    Catch oEx As Exception When _
    FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)

      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

    End Try

  End Function

  Public Overrides Sub Plot(ByVal oDP As CNSDPBase, _
                            ByVal oIndicators As CIndicatorLibBase, _
                            ByVal oPlot As CSystemPlotExBase, _
                            ByVal oSignals As CVoteLineBase)

    Dim sNative As String = String.Empty

    Dim afGapCtr() As Single

    Try
      Dim bDownGap As Boolean
      Dim bUpGap As Boolean
      Dim eGapMethod As enuGapMethod
      Dim eUnit As enuPriceUnit

      ' The method becomes two flags: 0 sets only up, 1 sets only down, and 2 sets both.
      eGapMethod = CType(ParameterValue(4), enuGapMethod)
      eUnit = CType(ParameterValue(2), enuPriceUnit)
      bUpGap = (eGapMethod = enuGapMethod.enuGapEither) Or _
               (eGapMethod = enuGapMethod.enuGapUp)
      bDownGap = (eGapMethod = enuGapMethod.enuGapEither) Or _
               (eGapMethod = enuGapMethod.enuGapDown)

      With oDP
        ' Repeats the period checks, so an empty series or a bad period draws nothing even when
        ' ValidParameters was not called first.
        If (.NumRec <= 0) Or (ParameterValue(0) <= 0) Or (ParameterValue(3) <= 0) Then
          Exit Sub
        End If

        ' Parameters 0 and 3 are rounded to Integer, and parameter 1 is passed as a Single.
        If oIndicators.indGapCounter(0, .NumRec, _
                           .ArrOpen, .ArrHigh, .ArrLow, .ArrClose, _
                           CInt(ParameterValue(0)), ParameterValue(1), eUnit, _
                           CInt(ParameterValue(3)), bUpGap, bDownGap, _
                           afGapCtr) Then

          ' A new Single array is zero-filled. Used as the lower bound, it pins the scale at
          ' zero, with the counter itself as the upper bound.
          Dim oArray As Single() = New Single(afGapCtr.Length - 1) {}

          oPlot.PlotFullScaleAuto(oArray, afGapCtr)
          oPlot.PlotFullIndicator(0, .NumRec - 1, afGapCtr, ManLineColor(0), ManLineStyle(0), ManLineWidth(0), oArray, afGapCtr)
        End If

      End With

    Catch oEx As Exception When _
    FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)

      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

    End Try

  End Sub

  ''' <summary>
  ''' Client System entry filter support.  This is where the object places
  ''' it's calculation results in arrays, etc.  EA Studio will look for
  ''' devx_GetEntryFilterData to become ACSELL_GetEntryFilterData.
  ''' See object callable routine ACSELL_GetEntryFilterData in your
  ''' VoteTronic compatible object.  Your object MUST implement the
  ''' devx_GetEntryFilterData routine if you wish to make your indicator object
  ''' callable from the System entry filter and signal generator.
  ''' It's also very beneficial for device interface developers to customize
  ''' the structures in the underlying NeuroShell code in CClientSystem.vb
  ''' They normally will make their indicator data available from their
  ''' device at the same time they are selling it, putting into your EA Studio
  ''' object route where you want either additional Filter Entry capability,
  ''' or a Signal Trigger such as SharpCharts recognoizes, or both.  This makes
  ''' for a nice additional revenue source by coding a very simple set of
  ''' routines, all of which are taken to the set at a very high level by simpling using
  ''' your device data in your .DLL.
  ''' </summary>
  ''' <param name="oDP">Callers data pointer</param>
  ''' <param name="afLongIndicator">Long ODs array -- fill if available else return false</param>
  ''' <param name="afShortIndicator">Short ODs array -- fill if available else return false</param>
  ''' <param name="bSeperateArrays">(Currently must be false)</param>
  ''' <returns>True if arrays have valid data.  False if not.</returns>
  Public Overrides Function GetEntryFilterData( _
      ByVal oDP As CNSDPBase, _
      ByVal oIndicators As CIndicatorLibBase, _
      ByRef afLongIndicator() As Single, _
      ByRef afShortIndicator() As Single, _
      ByRef bSeperateArrays As Boolean) As Boolean

    Dim sNative As String = String.Empty

    Try
      Dim bUpGap As Boolean
      Dim bDownGap As Boolean
      Dim eGapMethod As enuGapMethod
      Dim eUnit As enuPriceUnit

      eGapMethod = CType(ParameterValue(4), enuGapMethod)
      eUnit = CType(ParameterValue(2), enuPriceUnit)
      bUpGap = (eGapMethod = enuGapMethod.enuGapEither) Or _
               (eGapMethod = enuGapMethod.enuGapUp)
      bDownGap = (eGapMethod = enuGapMethod.enuGapEither) Or _
                 (eGapMethod = enuGapMethod.enuGapDown)

      With oDP
        ' An empty series or a non-positive parameter 0 returns False with no data.
        If (.NumRec <= 0) Or _
           (ParameterValue(0) <= 0) Then

          GetEntryFilterData = False
          Exit Function
        End If

        ' The arguments match Plot, so the filter values match the drawn line.
        GetEntryFilterData = oIndicators.indGapCounter(0, .NumRec, _
                              .ArrOpen, .ArrHigh, .ArrLow, .ArrClose, _
                              CInt(ParameterValue(0)), ParameterValue(1), _
                              eUnit, CInt(ParameterValue(3)), _
                              bUpGap, bDownGap, _
                              afLongIndicator)
        If GetEntryFilterData Then
          ' Short gets its own copy. On failure it is left as the caller passed it.
          afShortIndicator = CType(afLongIndicator.Clone, Single())
        End If

        bSeperateArrays = False

      End With

    Catch oEx As Exception When _
    FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)

      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

    End Try

  End Function

End Class 'CGapCounter
