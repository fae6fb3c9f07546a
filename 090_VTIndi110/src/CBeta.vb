Imports ZenveLor

''' <summary>
''' Beta of this symbol's closes against a reference symbol named in the second parameter. Only bars
''' whose dates fall inside both symbols' date ranges get computed values.
''' </summary>
Public NotInheritable Class CBeta
    Inherits ZenveLor.CIndicatorBase

    Public Sub New()
        InitializeDescription("Beta", "BETA", "Beta of the closes against the closes of a reference symbol over the period.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
        InitializeParameters(2, New String() {"Period", "Reference Symbol"}, _
                             New enuParamType() {enuParamType.enuParamTypePeriod, enuParamType.enuParamTypeString}, _
                             New Single() {20, 0})
        InitializeParametersString(1, New Integer() {1}, New String() {"$SPX"})
        InitializeDisplaySettings(1, New String() {"Beta"})
    End Sub

    ''' <summary>
    ''' The lowest finite Single; marks bars with no usable value.
    ''' </summary>
    Private Const FLT_FLOOR As Single = -3.4028235E+38F

   Private Const mnPARAM_PERIOD As Integer = 0
   Private Const mnPARAM_SYMBOL As Integer = 1

   Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

      Dim sMethod As String = String.Empty

      Try

         Dim sSymbol As String

         ' Accepted periods run from 2 to 100 inclusive. Exit Function leaves the result False.
         If Me.ParameterValue(mnPARAM_PERIOD) < 2 Then

            sErrorDescription = "Period must be greater than two (2)."
            Exit Function

         ElseIf Me.ParameterValue(mnPARAM_PERIOD) > 100 Then

            sErrorDescription = "Period must be less than one hundred (100)."
            Exit Function

         End If

         sSymbol = Me.ParameterValueString(mnPARAM_SYMBOL)
         If sSymbol = "" Then

            sErrorDescription = "Please enter a valid reference symbol from the focus list to compare."
            ValidParameters = False
            Exit Function

         Else
            ValidParameters = True
         End If

      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)

         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & _
                        ControlChars.CrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & _
                        sMethod, False)

      End Try

   End Function

   Public Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, _
                             ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                             ByVal oPlot As ZenveLor.CSystemPlotExBase, _
                             ByVal oSignals As ZenveLor.CVoteLineBase)

      Dim sMethod As String = String.Empty

      Dim afIndicatorValues() As Single

      Try
         ' Plot the indicator in the Chart Window
         PlotIndicator(oDP, afIndicatorValues, oIndicators, oPlot, True)

      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)

         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & _
                        ControlChars.CrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & _
                        sMethod, False)

      End Try

   End Sub
   Public Overrides Function GetEntryFilterData(ByVal oDP As ZenveLor.CNSDPBase, _
                                                ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                                ByRef afLongIndicator() As Single, _
                                                ByRef afShortIndicator() As Single, _
                                                ByRef bSeperateArrays As Boolean) As Boolean
      Dim sMethod As String = String.Empty

      Try
         ' Calculate the indicator values and return the result to the Strategy Code

         GetEntryFilterData = PlotIndicator(oDP, afLongIndicator, oIndicators, Nothing, False)

         If GetEntryFilterData Then afShortIndicator = afLongIndicator

         bSeperateArrays = False


      Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMethod)

         LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & _
                        ControlChars.CrLf & _
                        "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & _
                        sMethod, False)

      End Try

   End Function
   Private Function PlotIndicator(ByVal oDP As ZenveLor.CNSDPBase, _
                                  ByRef afIndicator() As Single, _
                                  ByVal oIndicators As ZenveLor.CIndicatorLibBase, _
                                  ByVal oPlot As ZenveLor.CSystemPlotExBase, _
                                  ByVal bShouldPlot As Boolean) As Boolean

      Dim afReferenceCloses() As Single
      Dim afIndicatorValues() As Single

      Dim bOK As Boolean

      Dim nSymbolNumRec As Integer
      Dim nPeriod As Integer
      Dim nOffset As Integer
      Dim nRec As Integer

      'If there is no data, then exit.
      If oDP.NumRec <= 0 Then Exit Function

      ' Parameter 1: Period value.

      nPeriod = CInt(ParameterValue(mnPARAM_PERIOD))

      ' The chart needs more bars than the period. Otherwise the function returns False without
      ' drawing.
      If nPeriod >= oDP.NumRec Then Exit Function
      If nPeriod <= 0 Then Exit Function

      ' Parameter 2: Symbol

      Dim sSymbol As String = ParameterValueString(mnPARAM_SYMBOL)
      ' The reference series is requested at this chart's periodicity and compression.
      Dim oSymbolDP As ZenveLor.CNSDPBase = oDP.GetDPEx(sSymbol, "US", "", ZenveLor.enuSymbolType.enuSymbolTypeInvalid, oDP.Periodicity, oDP.Compression)
      If IsNothing(oSymbolDP) Then Exit Function
      If oSymbolDP.NumRec <= 0 Then Exit Function

      ' Starts as this chart's bar count. GetCloseArrays cuts it down to the number of overlapping
      ' bars and sets nOffset to the first of them.
      nSymbolNumRec = oDP.NumRec
      ' Now move the arrays down to start at the superior symbols start date/bar.
      ' Beta arrays are returned as control arrays, so that an array returned is never
      ' the target for another array.

      bOK = GetCloseArrays(oDP, oSymbolDP, afReferenceCloses, nOffset, nSymbolNumRec)

      If bOK Then

         ' Use the caller's close array as the subject, not the calculation arrays.
         ' These may be different because of data normalization.

         bOK = oIndicators.indBeta(nOffset, nSymbolNumRec, _
                                   nPeriod, _
                                   oDP.ArrClose(), _
                                   afReferenceCloses, _
                                   afIndicator)

         ' Since this is a control array, it cannot be tied to an inferior symbol.
         ' Thus, the return values may not have the same number of elements as the
         ' dependant symbol; so, they must be re-dimensioned to match the dependant
         ' symbol array and the superior symbol bars should be filled with an 
         ' agreed upon value.  After doing this, a caller can use the same array
         ' on the dependant symbol with out worrying to much.

         If afIndicator.Length < oDP.NumRec Then

            ReDim Preserve afIndicator(oDP.NumRec - 1)

            ' Example: with 10 bars, nOffset 2 and nSymbolNumRec 7, only index 9 is filled, and it
            ' copies index 8, the last computed value. With nSymbolNumRec 5, indexes 7 and 8 get
            ' FLT_FLOOR and 9 copies that.
            For nRec = nOffset + nSymbolNumRec To oDP.NumRec - 1
               afIndicator(nRec) = FLT_FLOOR
               If (nRec > 0) AndAlso (nRec + 1 = oDP.NumRec) Then afIndicator(nRec) = afIndicator(nRec - 1)
            Next nRec

         End If

         If bOK And bShouldPlot And Not IsNothing(oPlot) Then

            ' The first nPeriod bars of the overlap are not drawn. With nOffset 2, period 20 and
            ' 100 overlapping bars, bars 22 to 101 are drawn.
            oPlot.PlotFullIndicator(nOffset + nPeriod, _
                                    nOffset + nSymbolNumRec - 1, _
                                    afIndicator, _
                                    manLineColor(0), _
                                    manLineStyle(0), _
                                    manLineWidth(0), _
                                    afIndicator, _
                                    afIndicator)

            oPlot.PlotFullScaleAuto(afIndicator, afIndicator)

         End If

      End If

      oSymbolDP = Nothing

      Return bOK

   End Function
   Private Shared Function FindOverlappingDateRange(ByVal arrDates1() As Date, _
                                                    ByVal arrDates2() As Date, _
                                                    ByRef dateMin As Date, _
                                                    ByRef dateMax As Date) As Boolean

      'This function computes the overlapping date range of symbol 1 and symbol 2
      'and stores the lower end of that range in dateMin.
      'It stores the highest end of the range in dateMax.
      'It returns True if there is a valid range... it returns false if there
      'is no overlapping data range.

      Dim dateMin1 As Date
      Dim dateMin2 As Date
      Dim dateMax1 As Date
      Dim dateMax2 As Date

      ' Both arrays must be non-empty and in ascending date order, since the first and last
      ' elements are taken as each range's ends.
      dateMin1 = arrDates1(0)
      dateMax1 = arrDates1(arrDates1.Length - 1)

      dateMin2 = arrDates2(0)
      dateMax2 = arrDates2(arrDates2.Length - 1)

      If dateMin2 < dateMin1 Then
         dateMin = dateMin1
      Else
         dateMin = dateMin2
      End If

      If dateMax2 > dateMax1 Then
         dateMax = dateMax1
      Else
         dateMax = dateMax2
      End If

      ' The overlap runs from the later start to the earlier end, so starts at days 1 and 5 with
      ' ends at days 10 and 20 give days 5 to 10. A single shared date still counts.
      If dateMax < dateMin Then
         Return False ' No overlapping date range, so return False
      Else
         Return True
      End If

   End Function
   Private Shared Function GetCloseArrays(ByVal oDP As ZenveLor.COTDPBase, _
                                          ByVal oReferenceSymbol As ZenveLor.COTDPBase, _
                                          ByRef afReferenceClose() As Single, _
                                          ByRef nOffset As Integer, _
                                          ByRef nNumRec As Integer) As Boolean

      'This function returns arrays of close values for the indicator and this symbol.
      ' It returns them in such a way that the arrays always have the same
      ' dates (a prerequisite for computing statistcal values like the Standard Devaiation
      ' of the two symbols.)  The only restriction is that nNum records
      ' (passed by ref) be at least the number of overlapping days.

      'This routine is complicated by the fact that the two symbols (throughout the life of
      'a VT2000 portfolio) may have been dragged, merged in, or trimmed to different sizes
      'and ranges.  It is further complicated by the fact that the base symbol may have
      'weekly data and the comparison symbol may have daily data.  Dealing with these 
      'complicated cases makes this routine more complex than first glance might imply.

      'The strategy is to create the array for the base symbol with the same dates
      'as the comparison symbol.  That is, if the base symbol has 200 records of weekly data
      'and the comparison symbol has 500 days of daily data, then create an array for the 
      'base symbol that has 500 weekly values.  The daily values in the calculated base symbol
      'are the same value as the corresponding date in the base symbol.

      'Thus, if the base symbol began in January 1990 on week 1, then the first week of
      'the new array would be enterd into all daily records between week one and week two.

      Dim dateStart As Date, dateEnd As Date
      Dim nSymbolRec As Integer
      Dim nRec As Integer

      ' Sized to this chart, not the reference symbol, so indexes match oDP bars.
      ReDim afReferenceClose(oDP.NumRec - 1)

      If Not FindOverlappingDateRange(oDP.ArrDate(), _
                                      oReferenceSymbol.ArrDate(), _
                                      dateStart, _
                                      dateEnd) Then

         'No reference symbol data found. Must be a date problem.
         Return False

      End If

      ' nOffset is this chart's index of the first overlapping date.
      nOffset = oDP.FindRecordByDate(dateStart)

      For nRec = 0 To nNumRec - 1

         If (oDP.Date(nRec) >= dateStart) And (oDP.Date(nRec) <= dateEnd) Then

            nSymbolRec = oReferenceSymbol.FindRecordByDate(oDP.Date(nRec))
            ' With no reference bar on this date, FindRecordByDate gives the latest earlier one.
            If nSymbolRec >= 0 Then
               afReferenceClose(nRec) = oReferenceSymbol.Close(nSymbolRec)
            End If

         Else

            afReferenceClose(nRec) = FLT_FLOOR

            If oDP.Date(nRec) > dateEnd Then
               ' Example: the overlap covers bars 3 to 7 of 10, so bar 8 ends the loop and nNumRec
               ' = 8 - 3 = 5. Bar 9 is never written.
               nNumRec = nRec - nOffset
               Return True
            End If

         End If

      Next nRec

      ' After a full loop nRec is one past the last index, so nNumRec becomes NumRec minus
      ' nOffset.
      nNumRec = nRec - nOffset
      Return True

   End Function

End Class
