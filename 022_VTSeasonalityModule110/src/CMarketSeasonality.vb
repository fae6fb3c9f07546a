''' <summary>
''' Provides the seasonality indicator for daily bars. From the start to end years it builds an
''' average course of the year for each bar, optionally measured against a reference symbol. Plot
''' and GetEntryFilterData both go through PlotIndicator, which checks the data and parameters,
''' calls the indicator library, and draws only when bPlot is set. Parameter values live in the
''' base-class arrays, and the reference symbol is the first string value.
''' </summary>
Public NotInheritable Class CMarketSeasonality
   Inherits ZenveLor.CIndicatorBase

   Public Sub New()
      InitializeDescription("Seasonality", "SEA", "The average course of a year: the mean daily change of the close on each trading day of the year over the start to end years, compounded from the year's first trading day; market relative, less that of the reference symbol.")
      ' Four parameters, in this order: start year (default 1990), end year (default is the
      ' current year at construction), market relative flag (default off) and reference symbol.
      ' The numeric values are held as Single, so later code converts them with CInt.
      InitializeParameters(4, New String() {"Start Year", "End Year", "Market Relative", "Reference Symbol"}, New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypeInteger, ZenveLor.enuParamType.enuParamTypeInteger, ZenveLor.enuParamType.enuParamTypeBoolean, ZenveLor.enuParamType.enuParamTypeString}, New Single() {1990, Now.Year, 0, 0})
      ' Parameter index 3 is the only string-valued one and defaults to "$SPX". It is read back as
      ' masParamValueString(0).
      InitializeParametersString(1, New Integer() {3}, New String() {"$SPX"})
      InitializeDisplaySettings(1, New String() {"Seasonality"})
   End Sub

   ''' <summary>
   ''' Returns False with a message when the end year is before the start year, or when market
   ''' relative is on and the symbol is blank. Equal start and end years pass. An exception accepted
   ''' by the native filter is logged, and the result stays False.
   ''' </summary>
   Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
      Dim sErr As String = String.Empty

      Try

         If (Me.mafParamValue(1) < Me.mafParamValue(0)) Then
            sErrorDescription = "End year cannot be before the start year."
            Exit Function
         End If

         If (Me.mafParamValue(2) <> 0) Then
            If (Me.masParamValueString(0).Trim.Length = 0) Then
               sErrorDescription = "Please enter a valid reference symbol from the focus list."
               Exit Function
            End If
         End If

         ValidParameters = True

      Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
         ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
      End Try
   End Function

   Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
      Dim sErr As String = String.Empty

      Try
         ' Long and short results are the same array object, so a change to one shows in the
         ' other.
         bSeperateArrays = False

         ' Passing Nothing as the plot works only because PlotIndicator reads oPlot inside its
         ' bPlot branch alone.
         If PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False) = False Then Exit Function
         afShortIndicator = afLongIndicator

         GetEntryFilterData = True

      Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
         ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
      End Try
   End Function

   Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotExBase, ByVal oSignals As ZenveLor.CVoteLineBase)
      Dim sErr As String = String.Empty
      Dim afPlot() As Single

      Try
         ' The Boolean result is not checked, so a failed guard draws nothing and reports no
         ' error.
         PlotIndicator(oDP, afPlot, oIndicators, oPlot, True)

      Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
         ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
      End Try
   End Sub

   ''' <summary>
   ''' There is no Try here, so exceptions reach the caller's Catch. Every Exit Function returns
   ''' False, the Boolean default.
   ''' </summary>
   Private Function PlotIndicator(ByVal oDP As ZenveLor.CNSDPBase, ByRef afSeasonality() As Single, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean) As Boolean
      Dim oYieldCurveCol As VTProcess110.CRTData = Nothing
      Dim oYieldDataPacket As ZenveLor.CNSDPBase = Nothing
      Dim oSeasonalityModule As CyraLia.CSeasonalityModule = VelnoMex.modUtilityMain.goGlobals.goSeasonalityModule
      Dim oIndLib As New VTIndi110.CIndicatorLib

         '   Check for valid data
         If oDP.NumRec < 0 Then Exit Function
         ' Only daily bars with compression 1 get through. A NumRec of zero still passes the test
         ' above.
         If oDP.Periodicity <> ZenveLor.enuPeriodicity.enuPeriodDaily Then Exit Function
         If oDP.Compression <> 1 Then Exit Function
         ' A blank reference symbol stops the calculation even when market relative is off,
         ' although ValidParameters rejects it only with the flag on.
         If (Me.masParamValueString(0).Trim.Length = 0) Then Exit Function
         If CInt(Me.mafParamValue(1)) < CInt(Me.mafParamValue(0)) Then Exit Function

         ' Any nonzero flag value means market relative. GetDPRef fills oYieldCurveCol and
         ' oYieldDataPacket by reference for the symbol, and the packet goes to the relative
         ' Seasonality overload.
         If (Me.mafParamValue(2) <> 0) Then
            CyraLia.CSeasonalityModule.GetDPRef(Me.masParamValueString(0), oYieldCurveCol, oYieldDataPacket)
            If Not oIndLib.Seasonality(oDP, oYieldDataPacket, CInt(Me.mafParamValue(0)), CInt(Me.mafParamValue(1)), True, True, afSeasonality) Then Exit Function
         Else
            If Not oIndLib.Seasonality(oDP, CInt(Me.mafParamValue(0)), CInt(Me.mafParamValue(1)), True, True, afSeasonality) Then Exit Function
         End If

         If bPlot Then
            ' The seasonality array is also passed as both scaling arrays, so the drawn range
            ' follows its own values.
            oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afSeasonality, manLineColor(0), manLineStyle(0), manLineWidth(0), afSeasonality, afSeasonality)
            oPlot.PlotFullScaleAuto(afSeasonality, afSeasonality)
         End If


         Return True

   End Function

End Class
