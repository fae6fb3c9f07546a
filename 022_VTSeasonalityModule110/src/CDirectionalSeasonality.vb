''' <summary>
''' Directional seasonality, by calendar month: the share of the start to end years in which the
''' month closed up (0.5 to 1), or that share less 1 when most years closed it down (-1 to -0.5),
''' against the reference symbol when parameter 2 is nonzero; each bar gets its month's value.
''' 052's SEAD function asks for it as "Seasonality Direction".
''' </summary>
Public NotInheritable Class CDirectionalSeasonality
   Inherits ZenveLor.CIndicatorBase

   ''' <summary>
   ''' The parameters are start year (default 1990), end year (default the current year), market
   ''' relative (default off) and reference symbol (default "$SPX"), with one display line,
   ''' "Direction".
   ''' </summary>
   Public Sub New()
      InitializeDescription("Seasonality Direction", "SEAD", "How regularly each calendar month has risen over the start to end years (market relative: against the reference symbol): the share of up years, negative when most years fell.")
      ' mafParamValue holds the first three values at indexes 0 to 2. The fourth entry's 0 is only
      ' a slot, because the symbol's text is kept apart.
      InitializeParameters(4, New String() {"Start Year", "End Year", "Market Relative", "Reference Symbol"}, New ZenveLor.enuParamType() {ZenveLor.enuParamType.enuParamTypeInteger, ZenveLor.enuParamType.enuParamTypeInteger, ZenveLor.enuParamType.enuParamTypeBoolean, ZenveLor.enuParamType.enuParamTypeString}, New Single() {1990, Now.Year, 0, 0})
      ' Ties parameter index 3 to string slot 0, which is why the rest of the class reads the
      ' symbol as masParamValueString(0).
      InitializeParametersString(1, New Integer() {3}, New String() {"$SPX"})
      InitializeDisplaySettings(1, New String() {"Direction"})
   End Sub

   ''' <summary>
   ''' Returns False with a message when the end year is before the start year, or when market
   ''' relative is on and the symbol is blank. Equal years pass. Each Exit Function leaves the
   ''' default result False.
   ''' </summary>
   Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean
      Dim sErr As String = String.Empty

      Try
         If (Me.mafParamValue(1) < Me.mafParamValue(0)) Then
            sErrorDescription = "End year cannot be before the start year."
            Exit Function
         End If

         ' The reference symbol is required only when market relative is on.
         If (Me.mafParamValue(2) <> 0) Then
            If (Me.masParamValueString(0).Trim.Length = 0) Then
               sErrorDescription = "Please enter a valid reference symbol from the focus list."
               Exit Function
            End If
         End If

         ValidParameters = True

      Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
         ' The error is logged and not rethrown, so the function returns False.
         ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
      End Try
   End Function

   ''' <summary>
   ''' Computes the values once without drawing. afShortIndicator is given the same array object as
   ''' afLongIndicator, so a change to one shows in both.
   ''' </summary>
   Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean
      Dim sErr As String = String.Empty

      Try
         ' Set before the calculation, so it stays False even when the calculation fails.
         bSeperateArrays = False

         ' Passing Nothing for oPlot is allowed here because bPlot is False and oPlot is never
         ' read.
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
         ' The result and the array are thrown away; only the drawing matters here.
         PlotIndicator(oDP, afPlot, oIndicators, oPlot, True)

      Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
         ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
      End Try
   End Sub

   ''' <summary>
   ''' Daily bars of compression 1 only, as the other seasonality indicators; oPlot is used only
   ''' when bPlot is True.
   ''' </summary>
   Private Function PlotIndicator(ByVal oDP As ZenveLor.CNSDPBase, ByRef afDirection() As Single, ByVal oIndicators As ZenveLor.CIndicatorLibBase, ByVal oPlot As ZenveLor.CSystemPlotBase, ByVal bPlot As Boolean) As Boolean
      Dim afMonths() As Single = Nothing
      Dim adDate() As Date

      ' A count of 0 passes this test: ReDim (0 To -1) then makes an empty array and the loop does
      ' not run.
      If oDP.NumRec < 0 Then Exit Function
      If oDP.Periodicity <> ZenveLor.enuPeriodicity.enuPeriodDaily Then Exit Function
      If oDP.Compression <> 1 Then Exit Function
      ' A blank symbol stops the calculation here even when market relative is off, while
      ' ValidParameters checks the symbol only when it is on.
      If (Me.masParamValueString(0).Trim.Length = 0) Then Exit Function
      ' The years are compared as whole numbers, as they are when the Date arguments below are
      ' built.
      If CInt(Me.mafParamValue(1)) < CInt(Me.mafParamValue(0)) Then Exit Function

      ' The span runs from 1 January of the start year to 31 December of the end year; for
      ' example, 1990 and 2000 cover eleven full years. afMonths comes back filled by calendar
      ' month.
      If CyraLia.CSeasonalityModule.indMonthlySeasonality(oDP, CyraLia.CSeasonalityModule.enuSeasonalityStats.enuDirectional, New Date(Me.mafParamValue(0), 1, 1), New Date(Me.mafParamValue(1), 12, 31), Me.mafParamValue(2), Me.masParamValueString(0), ZenveLor.enuSeasonalityPeriodicity.enuSeasonalityMonthly, afMonths) = False Then Exit Function

      ' One value for each bar of the series.
      ReDim afDirection(0 To (oDP.NumRec - 1))
      adDate = oDP.ArrDate
      For i As Integer = 0 To (oDP.NumRec - 1)
         ' Date.Month runs from 1 to 12, so afMonths must reach index 12 and index 0 is never
         ' read. A bar dated in March gets afMonths(3).
         afDirection(i) = afMonths(adDate(i).Month)
      Next i

      If bPlot Then
         ' Draws every bar, from 0 to NumRec - 1, with the first display line's colour, style and
         ' width.
         oPlot.PlotFullIndicator(0, oDP.NumRec - 1, afDirection, manLineColor(0), manLineStyle(0), manLineWidth(0), afDirection, afDirection)
         oPlot.PlotFullScaleAuto(afDirection, afDirection)
      End If

      ' Reached only after every check and the seasonality call succeed. Any earlier exit returns
      ' False and leaves afDirection unassigned.
      Return True

   End Function

End Class
