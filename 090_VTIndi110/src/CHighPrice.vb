Option Explicit On
Option Strict On

Imports VTUtil110
Imports ZenveLor

''' <summary>
''' Simply a copy of thhe prices (now masks from big O code).
''' HighPrice prices don't have to be added to a system to use them
''' with indicator combinations.
''' </summary>
Public NotInheritable Class CHighPrice
  Inherits CIndicatorBase

  Public Sub New()
    InitializeDescription("High", "HIGH", "The high prices.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypePriceBased)
    InitializeDisplaySettings(1, New String() {"High"})
  End Sub

  ''' <summary>
  ''' Draws the high price of every bar, unchanged.
  ''' </summary>
  Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

    Dim sNative As String = String.Empty

    Try
      With oDP
        ' PlotPriceIndicator takes no min and max arrays, unlike the PlotFullIndicator calls in
        ' the other indicators.
        oPlot.PlotPriceIndicator(0, .NumRec - 1, oDP.ArrHigh, ManLineColor(0), ManLineStyle(0), ManLineWidth(0))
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

      ' No parameter values are read, so there is nothing to reject.
      Return True

    Catch oEx As Exception When _
    FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)

      ' After a logged exception the function returns its default, False.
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

    Try

      With oDP
        ' Both outputs receive what ArrHigh returns, without a Clone. The other indicators copy
        ' their long array into the short one instead.
        afLongIndicator = oDP.ArrHigh
        afShortIndicator = oDP.ArrHigh
        bSeperateArrays = False
        ' Always True, even when the series has no records.
        GetEntryFilterData = True
      End With

    Catch oEx As Exception When _
    FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)

      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

    End Try

  End Function

End Class
