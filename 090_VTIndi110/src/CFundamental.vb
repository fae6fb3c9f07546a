Option Explicit On
Option Strict On

Imports ZenveLor
Imports VTUtil110

Public NotInheritable Class CFundamental
  Inherits CIndicatorBase

  Public Sub New()
    InitializeDescription("Fundamental", "FUND", "One historical fundamental field of the symbol.")
    InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
    InitializeParameters(1, New String() {"Field"}, _
                         New enuParamType() {enuParamType.enuParamTypeEnum}, _
                         New Single() {1})
    InitializeParameterDisplaySettings(New Single() {1}, New Single() {14}, Nothing, New Integer() {15}, _
                                       New Integer()() {New Integer() {0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13, 14}}, _
                                       New String()() {New String() {"Not Set", "Basic EPS", "Net Income", "Operating Income", "Cash and Equivalents", "Free Cash Flow", "Net Cash from Operating Activities", "Total Debt/Equity Ratio", "Operating Profit", "Operating Income before Depreciation", "Gross Margin", "LTM Profit Margin from Total Operations", "Earnings Date", "Earnings Estimate", "Days to Earnings"}})
    InitializeDisplaySettings(1, New String() {"Fundamental"})
  End Sub

  Public ReadOnly Property Description() As String
    Get

      Dim sNative As String = String.Empty

      Try
        ' The parameter value, rounded to Integer, indexes the first name list directly.
        Description = masEnumNames(0)(CInt(mafParamValue(0)))

      Catch oEx As Exception When _
      FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)

        LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

      End Try

    End Get

  End Property

  Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

    Dim sNative As String = String.Empty

    Try
      Dim afFund() As Single

      ' Parameter 0 is cast straight to enuFundamentalHistoricalField. When the data source
      ' returns Nothing, nothing is drawn.
      afFund = oDP.ArrFundamentalsSingle(CType(mafParamValue(0), enuFundamentalHistoricalField))
      If (afFund IsNot Nothing) Then
        With oPlot
          ' The series itself is passed as both the min and the max array, so the scale follows
          ' its own values.
          .PlotFullIndicator(0, oDP.NumRec - 1, afFund, ManLineColor(0), ManLineStyle(0), ManLineWidth(0), _
                                                        afFund, afFund)
        End With
      End If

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
      ' The accepted range is 1 to 14 inclusive, so 0 and 15 are rejected. A fractional value
      ' such as 2.5 passes this check.
      If (mafParamValue(0) < 1) OrElse (mafParamValue(0) > 14) Then
        sErrorDescription = "Invalid fundamental field."
        Return False
      End If

      Return True

    Catch oEx As Exception When _
    FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)

      ' After a logged exception the function falls through and returns False.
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
        afLongIndicator = oDP.ArrFundamentalsSingle(CType(mafParamValue(0), enuFundamentalHistoricalField))
        ' Short shares the same array reference as long rather than a clone, so a change to one
        ' shows in the other.
        afShortIndicator = afLongIndicator
        bSeperateArrays = False
        ' Returns False when the data source has no array for the field; both outputs are then
        ' Nothing.
        Return (afLongIndicator IsNot Nothing)
      End With

    Catch oEx As Exception When _
    FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative)

      LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative, False)

    End Try

  End Function

End Class
