Option Explicit On
Option Strict On

Imports ZenveLor
Imports VTUtil110

''' <summary>
''' The CHighestHigh indicator calculates the highest high price of a given
''' period range.
''' </summary>
Public NotInheritable Class CHighestHigh
  Inherits CIndicatorBase

  Public Sub New()
    InitializeDescription("Highest High Price", "HHV", "The highest high of the periods.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
    InitializeParameters(1, New String() {"Periods"}, _
                         New enuParamType() {enuParamType.enuParamTypePeriod}, _
                         New Single() {20})
    InitializeDisplaySettings(1, New String() {"Highest High"})
  End Sub

  ''' <summary>
  ''' Passes ArrHigh and a window of parameter 0 bars, rounded to Integer, to indHighestHigh. The
  ''' line is drawn only when that call succeeds.
  ''' </summary>
  Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

    Dim sNative As String = String.Empty

    Dim afHighestHigh() As Single

    Try
      With oDP
        If oIndicators.indHighestHigh(0, .NumRec, .ArrHigh, _
                            CInt(mafParamValue(0)), afHighestHigh) Then

          oPlot.PlotPriceIndicator(0, .NumRec - 1, afHighestHigh, ManLineColor(0), ManLineStyle(0), manLineWidth(0))
        End If

      End With

    Catch oEx As Exception When _
    FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)

      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

    End Try
  End Sub

  ''' <summary>
  ''' True if the parameters specified to this object are valid.
  ''' </summary>
  Public Overrides Function ValidParameters( _
      ByRef sErrorDescription As String) As Boolean

    Dim sNative As String = String.Empty

    Try
      ' Windows shorter than one bar are rejected. A fractional 1.4 passes here and rounds to 1
      ' when used.
      If (mafParamValue(0) < 1) Then
        sErrorDescription = "Number of periods needs to be at least 1."
        Return False
      End If
      Return True

    Catch oEx As Exception When _
    FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)

      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

    End Try

  End Function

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

    ' Declared before Try so the Return after End Try can read it. If the library call throws,
    ' bRes is still False. If the Clone throws, bRes is already True.
    Dim bRes As Boolean

    Try
      With oDP
        bRes = oIndicators.indHighestHigh(0, .NumRec, .ArrHigh, _
                               CInt(mafParamValue(0)), afLongIndicator)
        If bRes Then
          ' Short gets its own copy only on success; otherwise it stays as the caller passed it.
          afShortIndicator = CType(afLongIndicator.Clone, Single())
        End If

        bSeperateArrays = False
      End With

    Catch oEx As Exception When _
    FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)

      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

    End Try

    Return bRes

  End Function

End Class
