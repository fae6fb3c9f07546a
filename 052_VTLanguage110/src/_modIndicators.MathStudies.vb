#Region " Option Statements "

Option Explicit On
Option Strict On

#End Region

#Region " Imports "

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTIndi110

#End Region

Partial Public Module _modIndicators

#Region " Declarations "

#End Region

#Region " Studies: MidPoint "

  '---------------------------------------------------------------------------
  ''' -----------------------------------------------------------------------
  ''' <summary>
  ''' Calculates and returns a midpoint value between the highest and 
  ''' lowest close over a specified time period in the past.
  ''' </summary>
  ''' 
  ''' <param name="nPeriods">The number of periods to use to calculate the midpoint.</param>
  ''' 
  ''' <returns>
  ''' Array of midpoint values that will have a value if there is a full
  ''' nPeriods of data.
  ''' </returns>
  ''' -----------------------------------------------------------------------
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("MID", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function MidPoint(ByVal nPeriods As Integer) As Single()
    ' sNativeInfo is declared outside the Try so that the filter expression and the Catch body use
    ' the same variable.
    Dim sNativeInfo As String = String.Empty
    Try
      ' This overload only selects the close prices. The array overload does the work and has its
      ' own failure path.
      Return MidPoint(SymbolData.ArrClose, nPeriods)
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      ' After logging, execution reaches End Function with no Return, so a caught exception leaves
      ' the caller holding Nothing instead of an array.
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  '---------------------------------------------------------------------------
  ''' -----------------------------------------------------------------------
  ''' <summary>
  ''' Calculates and returns a midpoint value between the highest and 
  ''' lowest value of the selected data over a specified time period in the past.
  ''' </summary>
  ''' 
  ''' <param name="afData">The array of data to calculate the midpoint of.</param>
  ''' <param name="nPeriods">The number of periods to use to calculate the midpoint.</param>
  ''' 
  ''' <returns>
  ''' An array of midpoint values that will have a value if there is a full
  ''' nPeriods of data.
  ''' </returns>
  ''' -----------------------------------------------------------------------
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("MID", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function MidPoint( _
          ByVal afData() As Single, _
          ByVal nPeriods As Integer) _
      As Single()
    Dim sNativeInfo As String = String.Empty
    Try
      Dim afResult() As Single
      Dim nStart As Integer = 0
      ' The whole array is processed, so 100 bars give nStart = 0 and nEnd = 99. An empty array
      ' gives nEnd = -1. A Nothing array throws here, before the library is reached.
      Dim nEnd As Integer = afData.Length - 1

      ' afResult is handed back as the library left it only when this call returns True. On False
      ' it is replaced below.
      If moIndicators.indMidPoint(nStart, nEnd, nPeriods, afData, afResult) Then
        ' When CleanData returns False, only the failure flag is set. The array is still returned
        ' to the script.
        If CIndicatorLib.CleanData(afResult) = False Then
          _SetVBAFailure(True)
        End If
      Else
        ' A failed library call still yields an array of the input's length. For example, 100
        ' input bars give indices 0 to 99, all zero, so per-bar indexing in the script stays in
        ' range. An empty input gives an empty result.
        _SetVBAFailure(True)
        ReDim afResult(afData.Length - 1)
      End If

      Return afResult
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(If(afData Is Nothing, 0, afData.Length) - 1) {}
    End Try
  End Function


#End Region

#Region " Studies: Mode "

  '---------------------------------------------------------------------------
  ''' -----------------------------------------------------------------------
  ''' <summary>
  ''' Returns the most common close value over the specified periods.
  ''' </summary>
  ''' 
  ''' <param name="nPeriods">The number of periods to use to calculate the mode.</param>
  ''' <param name="nType">The calculation type.</param>
  ''' 
  ''' <returns>
  ''' Array of floating point number of the mode values.
  ''' </returns>
  ''' -----------------------------------------------------------------------
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("MODE", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function Mode(ByVal nPeriods As Integer, ByVal nType As Integer) As Single()
    Dim sNativeInfo As String = String.Empty
    Try
      ' This overload selects the close prices and forwards nType unchanged.
      Return Mode(SymbolData.ArrClose, nPeriods, nType)
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  '---------------------------------------------------------------------------
  ''' -----------------------------------------------------------------------
  ''' <summary>
  ''' Returns the most common value of the data over the specified periods.
  ''' </summary>
  ''' 
  ''' <param name="afData">The array of values to return the mode of.</param>
  ''' <param name="nPeriods">The number of periods to use to calculate the mode.</param>
  ''' <param name="nType">The calculation type.</param>
  ''' 
  ''' <returns>
  ''' Array of floating point number of the mode values.
  ''' </returns>
  ''' -----------------------------------------------------------------------
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("MODE", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function Mode( _
          ByVal afData() As Single, _
          ByVal nPeriods As Integer, _
          ByVal nType As Integer) _
      As Single()

    Dim sNativeInfo As String = String.Empty
    Try
      Dim afResult() As Single
      Dim nStart As Integer = 0
      Dim nEnd As Integer = afData.Length - 1

      ' nPeriods and nType are passed without any range check here, so their limits are whatever
      ' indMode accepts. The failure path matches MidPoint.
      If moIndicators.indMode(nStart, nEnd, nPeriods, nType, afData, afResult) Then
        If CIndicatorLib.CleanData(afResult) = False Then
          _SetVBAFailure(True)
        End If
      Else
        _SetVBAFailure(True)
        ReDim afResult(afData.Length - 1)
      End If

      Return afResult
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(If(afData Is Nothing, 0, afData.Length) - 1) {}
    End Try
  End Function


#End Region

#Region " Studies: POWER "

  '---------------------------------------------------------------------------
  ''' -----------------------------------------------------------------------
  ''' <summary>
  ''' Raise a array of values to a given power and return the results in a 
  ''' array.
  ''' </summary>
  ''' 
  ''' <param name="afData">The Data Sent.</param>
  ''' <param name="dblExponent">The power to which the data is to be raised.</param>
  ''' 
  ''' <returns>
  ''' An array of the raised values of each element.
  ''' </returns>
  ''' -----------------------------------------------------------------------
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("POWER", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function Power(ByVal afData() As Single, ByVal dblExponent As Double) As Single()
    ' The failure path matches MidPoint: a zero-filled array of the input's length with the
    ' failure flag set.
    Dim sNativeInfo As String = String.Empty
    Try
      Dim afResult() As Single
      Dim nStart As Integer = 0
      Dim nEnd As Integer = afData.Length - 1

      ' The exponent stays Double for the call, while every input and result value is Single.
      If moIndicators.indRaiseToPower(nStart, nEnd, dblExponent, afData, afResult) Then
        If CIndicatorLib.CleanData(afResult) = False Then
          _SetVBAFailure(True)
        End If
      Else
        _SetVBAFailure(True)
        ReDim afResult(afData.Length - 1)
      End If


      Return afResult
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(If(afData Is Nothing, 0, afData.Length) - 1) {}
    End Try
  End Function


#End Region

#Region " Studies: ROUND "
  '---------------------------------------------------------------------------
  ''' -----------------------------------------------------------------------
  ''' <summary>
  ''' Pass across a array of number and round off the number values.
  ''' </summary>
  ''' 
  ''' <param name="afData">The Array of values to round.</param>
  '''
  ''' <returns>
  ''' An array of the rounded values of each element.
  ''' </returns>
  ''' -----------------------------------------------------------------------
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("ROUND", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function Round(ByVal afData() As Single) As Single()
    ' This follows the same call, clean and fallback sequence as MidPoint.
    Dim sNativeInfo As String = String.Empty
    Try
      Dim nStart As Integer = 0
      Dim nEnd As Integer = afData.Length - 1
      Dim afResult() As Single

      If moIndicators.indRoundTheArray(nStart, nEnd, afData, afResult) Then
        If CIndicatorLib.CleanData(afResult) = False Then
          _SetVBAFailure(True)
        End If
      Else
        _SetVBAFailure(True)
        ReDim afResult(afData.Length - 1)
      End If


      Return afResult
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(If(afData Is Nothing, 0, afData.Length) - 1) {}
    End Try
  End Function


#End Region

#Region " Studies: SIN "


  '----------------------------------------------------------------------------
  ''' -----------------------------------------------------------------------
  ''' <summary>
  ''' Pass across a array of values and the SINE of each element is returned
  ''' in a new array.
  ''' </summary>
  ''' 
  ''' <param name="afData">The Array of values to use to return the SINE function of.</param>
  ''' 
  ''' <returns>
  ''' An array of SINE values of each element.
  ''' </returns>
  ''' -----------------------------------------------------------------------
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("SIN", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function Sine(ByVal afData() As Single) As Single()
    ' This follows the same call, clean and fallback sequence as MidPoint.
    Dim sNativeInfo As String = String.Empty
    Try
      Dim nStart As Integer = 0
      Dim nEnd As Integer = afData.Length - 1
      Dim afResult() As Single

      If moIndicators.indSine(nStart, nEnd, afData, afResult) Then
        If CIndicatorLib.CleanData(afResult) = False Then
          _SetVBAFailure(True)
        End If
      Else
        _SetVBAFailure(True)
        ReDim afResult(afData.Length - 1)
      End If

      Return afResult
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(If(afData Is Nothing, 0, afData.Length) - 1) {}
    End Try
  End Function

#End Region

#Region " Studies: SINH "


  '----------------------------------------------------------------------------
  ''' -----------------------------------------------------------------------
  ''' <summary>
  ''' Pass across a array of values and the SINEH of each element is returned 
  ''' in a new array.
  ''' </summary>
  ''' 
  ''' <param name="afData">The Array of values to use to return the SINEH function of.</param>
  ''' 
  ''' <returns>
  ''' An array of SINEH values of each element.
  ''' </returns>
  ''' -----------------------------------------------------------------------
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("SINH", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function SineH(ByVal afData() As Single) As Single()
    ' This follows the same call, clean and fallback sequence as MidPoint.
    Dim sNativeInfo As String = String.Empty
    Try
      Dim nStart As Integer = 0
      Dim nEnd As Integer = afData.Length - 1
      Dim afResult() As Single

      If moIndicators.indSineH(nStart, nEnd, afData, afResult) Then
        If CIndicatorLib.CleanData(afResult) = False Then
          _SetVBAFailure(True)
        End If
      Else
        _SetVBAFailure(True)
        ReDim afResult(afData.Length - 1)
      End If


      Return afResult
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(If(afData Is Nothing, 0, afData.Length) - 1) {}
    End Try
  End Function

#End Region

#Region " Studies: SQRT "

  '----------------------------------------------------------------------------
  ''' -----------------------------------------------------------------------
  ''' <summary>
  ''' Returns the square roots of the values that are equal to or greater than 
  ''' zero.
  ''' </summary>
  ''' 
  ''' <param name="afData">The values to return the square roots of.</param>
  ''' 
  ''' <returns>
  ''' An array of Square roots of each element.
  ''' </returns>
  ''' -----------------------------------------------------------------------
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("SQRT", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function SquareRoot(ByVal afData() As Single) As Single()
    Dim sNativeInfo As String = String.Empty
    Try
      Dim nStart As Integer = 0
      Dim nEnd As Integer = afData.Length - 1
      Dim afResult() As Single

      ' Negative inputs are not removed here. The whole array goes to indSquareRoot, and any
      ' result CleanData rejects only sets the failure flag.
      If moIndicators.indSquareRoot(nStart, nEnd, afData, afResult) Then
        If CIndicatorLib.CleanData(afResult) = False Then
          _SetVBAFailure(True)
        End If
      Else
        _SetVBAFailure(True)
        ReDim afResult(afData.Length - 1)
      End If


      Return afResult
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(If(afData Is Nothing, 0, afData.Length) - 1) {}
    End Try
  End Function


#End Region

#Region " Studies: SUM "

  '---------------------------------------------------------------------------
  ''' -----------------------------------------------------------------------
  ''' <summary>
  ''' Returns the sums of the close values over the specified periods.
  ''' </summary>
  ''' 
  ''' <param name="nPeriods">The number of periods in the array USED FOR SUMMATION</param>
  ''' 
  ''' <returns>
  ''' Array of floating point number of the SUM values.
  ''' </returns>
  ''' -----------------------------------------------------------------------
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("SUM", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function Summation(ByVal nPeriods As Integer) As Single()
    Dim sNativeInfo As String = String.Empty
    Try
      ' This overload selects the close prices. The array overload handles the period and failure
      ' logic.
      Return Summation(SymbolData.ArrClose, nPeriods)
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Function

  '---------------------------------------------------------------------------
  ''' -----------------------------------------------------------------------
  ''' <summary>
  ''' Returns the sums of data points in the array.
  ''' </summary>
  ''' 
  ''' <param name="afData">The values to return the sums of.</param>
  ''' <param name="nPeriods">The number of periods in the array USED FOR SUMMATION</param>
  ''' 
  ''' <returns>
  ''' An array of sum values.
  ''' </returns>
  ''' -----------------------------------------------------------------------
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("SUM", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function Summation( _
          ByVal afData() As Single, _
          ByVal nPeriods As Integer) _
          As Single()
    Dim sNativeInfo As String = String.Empty
    Try

      Dim afResult() As Single
      Dim nStart As Integer = 0
      Dim nEnd As Integer = afData.Length - 1

      ' nPeriods is not checked here. A value the library rejects takes the zero-filled fallback
      ' below.
      If moIndicators.indSummation(nStart, nEnd, nPeriods, afData, afResult) Then
        If CIndicatorLib.CleanData(afResult) = False Then
          _SetVBAFailure(True)
        End If
      Else
        _SetVBAFailure(True)
        ReDim afResult(afData.Length - 1)
      End If


      Return afResult
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(If(afData Is Nothing, 0, afData.Length) - 1) {}
    End Try
  End Function

#End Region

#Region " Studies: TAN "
  '----------------------------------------------------------------------------
  ''' -----------------------------------------------------------------------
  ''' <summary>
  ''' Pass across a array of values and the TAN of each element is returned 
  ''' in a new array.
  ''' </summary>
  ''' 
  ''' <param name="afData">The Array of values to use to return the TAN function of.</param>
  ''' 
  ''' <returns>
  ''' An array of TAN values of each element.
  ''' </returns>
  ''' -----------------------------------------------------------------------
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("TAN", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function Tangent(ByVal afData() As Single) As Single()
    Dim sNativeInfo As String = String.Empty
    Try
      Dim nStart As Integer = 0
      Dim nEnd As Integer = afData.Length - 1
      Dim afResult() As Single

      ' The inputs are passed through unchanged, with no conversion between degrees and radians in
      ' this method.
      If moIndicators.indTan(nStart, nEnd, afData, afResult) Then
        If CIndicatorLib.CleanData(afResult) = False Then
          _SetVBAFailure(True)
        End If
      Else
        _SetVBAFailure(True)
        ReDim afResult(afData.Length - 1)
      End If


      Return afResult
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(If(afData Is Nothing, 0, afData.Length) - 1) {}
    End Try
  End Function

#End Region

#Region " Studies: TANH "

  '---------------------------------------------------------------------------
  ''' <summary>Calculates the hyperbolic tangent of each element of an array.</summary> 
  ''' <param name="afData">An array containing the values to perform the 
  '''                      operation on.</param>
  ''' <returns>Returns an array of the hyperbolic tangent values.</returns>
  ''' <remarks> 
  ''' The results are checked for Infinity or NaN values.
  ''' </remarks>
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("TANH", "", "Math", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function Tangenth(ByVal afData() As Single) As Single()
    Dim sNativeInfo As String = String.Empty
    Try
      Dim nStart As Integer = 0
      Dim nEnd As Integer = afData.Length - 1
      Dim afResult() As Single

      ' This follows the same call, clean and fallback sequence as MidPoint.
      If moIndicators.indTanH(nStart, nEnd, afData, afResult) Then
        If CIndicatorLib.CleanData(afResult) = False Then
          _SetVBAFailure(True)
        End If
      Else
        _SetVBAFailure(True)
        ReDim afResult(afData.Length - 1)
      End If


      Return afResult
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(If(afData Is Nothing, 0, afData.Length) - 1) {}
    End Try
  End Function
#End Region

#Region " TREND BREAK "

  ''' <summary>  
  ''' <p style="font-size:9pt;"><b>Plugin - Trend Break Indicator</b></p></summary>
  ''' <remarks>    
  ''' <p style="font-size:9pt;"><u>Description</u>:</p>
  ''' <p style="font-size:8pt; margin-left:20px;">The trend break indicates when and 
  ''' where a price trend will start or stop.<br />
  ''' </p>
  ''' <p style="font-size:9pt;"><u>Section:</u></p>
  ''' <p style="font-size:8pt; margin-left:20px;">Plugins</p>
  ''' </remarks>
  ''' <param name="nPeriod">The number of periods.</param>
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("TB", "VTTrendBreak110.CTBIndicator", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function TrendBreak(ByVal nPeriod As Integer) As Single()
    Dim sNativeInfo As String = String.Empty
    Try
      ' nPeriod widens from Integer to Single. That is exact for whole numbers up to 16,777,216,
      ' so normal period counts arrive unchanged.
      Return PluginData("TB Indicator", True, New Single() {nPeriod})
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(SymbolData.NumRec - 1) {}
    End Try
  End Function

#End Region

#Region " PriceRetracement "

  '''<summary> 
  ''' <p style="font-size:9pt;"><b>Plugin - PriceRetracement Indicator</b></p>
  ''' </summary>
  ''' <remarks>
  ''' <p style="font-size:9pt;"><u>Description</u>:</p>
  ''' <p style="font-size:8pt; margin-left:20px;">
  ''' PRT answers the following question: when will a price
  ''' reach a specific value? Hence, it will help you to predict future
  ''' prices.<br />
  ''' </p>    
  ''' <p style="font-size:9pt;"><u>Section</u>:</p>
  ''' <p style="font-size:8pt; margin-left:20px;">Plugins</p>
  ''' </remarks>
  ''' <param name="nPoint">The point value.</param>
  ''' <param name="nPriceType">The price type.</param>
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("PRT", "TradabilityIndex110.CPriceRetracement", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function PriceRetracement(ByVal nPoint As Integer, ByVal nPriceType As Integer) As Single()
    Dim sNativeInfo As String = String.Empty
    Try
      ' nPoint goes first and nPriceType second. The order is all that tells the two values apart.
      Return PluginData("Price Retracement", True, New Single() {nPoint, nPriceType})
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(SymbolData.NumRec - 1) {}
    End Try
  End Function

#End Region

#Region " Retracement "

  ''' <summary>   
  ''' <p style="font-size:9pt;"><b>Plugin - Retracement Indicator </b></p>
  ''' </summary>
  ''' <remarks>
  ''' <p style="font-size:9pt;"><u>Description</u>:</p>
  ''' <p style="font-size:8pt; margin-left:20px;">
  ''' "RET" answers one simple question, Is the price retracting and if so what
  ''' percentage of the change. That is given a period what is the percent 
  ''' price retraced after that period begins for n points.<br />
  ''' </p>      
  ''' <p style="font-size:9pt;"><u>Section</u>:</p>
  ''' <p style="font-size:8pt; margin-left:20px;">Plugins</p>
  ''' </remarks>
  ''' <param name="nTerm">The term in bars.</param>
  ''' <param name="nPoint">The point value.</param>
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("RET", "TradabilityIndex110.CRetracement", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function Retracement(ByVal nTerm As Integer, ByVal nPoint As Integer) As Single()
    Dim sNativeInfo As String = String.Empty
    Try
      ' nTerm goes first and nPoint second. This is the reverse of the PriceRetracement layout,
      ' which also carries a point value.
      Return PluginData("Retracement", True, New Single() {nTerm, nPoint})
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(SymbolData.NumRec - 1) {}
    End Try
  End Function

#End Region

#Region " Tradability Filter "

  ''' <summary>
  ''' <p style="font-size:9pt;"><b>Plugin - Tradability Index Filter Plugin</b></p>
  ''' </summary>
  ''' <remarks>
  ''' <p style="font-size:9pt;"><u>Description</u>:</p>
  ''' <p style="font-size:8pt; margin-left:20px;">
  ''' TI plots the percent change in a moving average of prices. 
  ''' It can be used as a trend-following indicator.</p>
  '''   
  ''' <p style="font-size:9pt;"><u>Section</u>:</p>
  ''' <p style="font-size:8pt; margin-left:20px;">Plugins</p>     
  ''' </remarks>
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("TI", "TradabilityIndex110.CTradabilityIndex", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function TradabilityIndex(ByVal nLookbackPeriod As Integer, ByVal nShortPeriod As Integer, ByVal nLongPeriod As Integer, ByVal fTILevel As Single) As Single()
    Dim sNativeInfo As String = String.Empty
    Try
      ' The three periods widen from Integer to Single. fTILevel is passed as given, and it stays
      ' fourth in the array.
      Return PluginData("Tradability Index Filter", True, New Single() {nLookbackPeriod, nShortPeriod, nLongPeriod, fTILevel})
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(SymbolData.NumRec - 1) {}
    End Try
  End Function

#End Region

#Region " KST "

  ''' <summary>
  ''' Calculates the Know Sure Thing.
  ''' </summary>
  ''' <param name="nROCPeriod1">the period used in the first Rate Of Change.</param>
  ''' <param name="nROCPeriod2">the period used in the second Rate Of Change.</param>
  ''' <param name="nROCPeriod3">the period used in the third Rate Of Change.</param>
  ''' <param name="nROCPeriod4">the period used in the fourth Rate Of Change.</param>
  ''' <param name="nSMAPeriod1">the period used in the first Moving Average.</param>
  ''' <param name="nSMAPeriod2">the period used in the second Moving Average.</param>
  ''' <returns>the calculated values for the KST.</returns>
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("KST", "VTWelvovex110.CIndKnowSureThing", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function KnowSureThing(ByVal nROCPeriod1 As Integer, _
                                ByVal nROCPeriod2 As Integer, _
                                ByVal nROCPeriod3 As Integer, _
                                ByVal nROCPeriod4 As Integer, _
                                ByVal nSMAPeriod1 As Integer, _
                                ByVal nSMAPeriod2 As Integer) As Single()
    Dim sNativeInfo As String = String.Empty
    Try
      ' The parameter array carries no names, only positions. Reordering these six values changes
      ' which period lands in which slot.
      Return PluginData("Know Sure Thing", True, _
                        New Single() { _
                            nROCPeriod1, _
                            nROCPeriod2, _
                            nROCPeriod3, _
                            nROCPeriod4, _
                            nSMAPeriod1, _
                            nSMAPeriod2})
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(SymbolData.NumRec - 1) {}
    End Try
  End Function

#End Region

#Region " Know Sure Thing Histogram "

  ''' <summary>
  ''' Calculates the Know Sure Thing histogram.
  ''' </summary>
  ''' <param name="nROCPeriod1">the period used in the first Rate Of Change.</param>
  ''' <param name="nROCPeriod2">the period used in the second Rate Of Change.</param>
  ''' <param name="nROCPeriod3">the period used in the third Rate Of Change.</param>
  ''' <param name="nROCPeriod4">the period used in the fourth Rate Of Change.</param>
  ''' <param name="nSMAPeriod1">the period used in the first Moving Average.</param>
  ''' <param name="nSMAPeriod2">the period used in the second Moving Average.</param>
  ''' <param name="nHistPeriod1">the first period used for the histogram.</param>
  ''' <param name="nHistPeriod2">the second period used for the histogram.</param>
  ''' <returns>the calculated values for the KST histogram.</returns>
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("KSTH", "VTWelvovex110.CIndKnowSureThingHistogram", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function KnowSureThingHistogram(ByVal nROCPeriod1 As Integer, _
                                         ByVal nROCPeriod2 As Integer, _
                                         ByVal nROCPeriod3 As Integer, _
                                         ByVal nROCPeriod4 As Integer, _
                                         ByVal nSMAPeriod1 As Integer, _
                                         ByVal nSMAPeriod2 As Integer, _
                                         ByVal nHistPeriod1 As Integer, _
                                         ByVal nHistPeriod2 As Integer) As Single()
    Dim sNativeInfo As String = String.Empty
    Try
      ' Same layout as KnowSureThing, with the two histogram periods appended as the seventh and
      ' eighth values. The first six must stay in the KnowSureThing order.
      Return PluginData("Know Sure Thing Histogram", True, _
                        New Single() { _
                            nROCPeriod1, _
                            nROCPeriod2, _
                            nROCPeriod3, _
                            nROCPeriod4, _
                            nSMAPeriod1, _
                            nSMAPeriod2, _
                            nHistPeriod1, _
                            nHistPeriod2})
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(SymbolData.NumRec - 1) {}
    End Try
  End Function

#End Region

#Region " GMMAOscillator "

  ''' <summary>   
  ''' <p style="font-size:9pt;"><b>Plugin - Guppy Multiple Moving Averages Oscillator</b></p>
  ''' </summary>
  ''' <remarks>
  ''' <p style="font-size:9pt;"><u>Description</u>:</p>
  ''' <p style="font-size:8pt; margin-left:20px;">
  ''' The Guppy Multiple Moving Averages Oscillator identifies the increasing or decreasing activity of different
  ''' trader groups.<br />
  ''' </p>    
  ''' <p style="font-size:9pt;"><u>Section</u>:</p>
  ''' <p style="font-size:8pt; margin-left:20px;">Plugins</p>
  ''' </remarks>
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("GAMSOsc", "VTGMMA110.CGAMSOInd", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function GAMSOscillator() As Single()

    Dim sNativeInfo As String = String.Empty
    Try
      ' A plugin with no parameters still gets an empty array, not Nothing.
      Return PluginData("GAMS Oscillator", True, New Single() {})
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(SymbolData.NumRec - 1) {}
    End Try
  End Function

#End Region

#Region " GMMASep "

  ''' <summary>   
  ''' <p style="font-size:9pt;"><b>Plugin - Guppy Multiple Moving Averages Separation</b></p>
  ''' </summary>
  ''' <remarks>
  ''' <p style="font-size:9pt;"><u>Description</u>:</p>
  ''' <p style="font-size:8pt; margin-left:20px;">
  ''' The Guppy Multiple Moving Averages Separation is to identify the difference between long-term and 
  ''' short-term traders at a particular moment in time, plot the percentage difference between short-term 
  ''' and long-term traders.<br />
  ''' </p>    
  ''' <p style="font-size:9pt;"><u>Section</u>:</p>
  ''' <p style="font-size:8pt; margin-left:20px;">Plugins</p>
  ''' </remarks>
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("GASep", "VTGMMA110.CGASepInd", "Plugins", "", "", "", Editor.CProperty.enuLongsShorts.NoLongsNoShorts)> _
  Public Function GASeparation(ByVal nPeriod1 As Integer, _
                               ByVal nPeriod2 As Integer, _
                               ByVal nPeriod3 As Integer) As Single()
    Dim sNativeInfo As String = String.Empty
    Try
      ' The three periods are passed in signature order.
      Return PluginData("GA Separation", True, New Single() {nPeriod1, nPeriod2, nPeriod3})
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(SymbolData.NumRec - 1) {}
    End Try
  End Function

#End Region

#Region " GMMADUpper "

  ''' <summary> 
  ''' <p style="font-size:9pt;"><b>Plugin - GMMAD Upper Indicator</b></p>
  ''' </summary>
  ''' <remarks>
  ''' <p style="font-size:9pt;"><u>Description</u>:</p>
  ''' <p style="font-size:8pt; margin-left:20px;">"GMMAD": Guppy Multiple Moving Averages for Divergence
  ''' The Guppy Multiple Moving Averages for Divergence is to identify the differences between short-term and 
  ''' long-term traders at a particular moment in time.</p>  
  ''' 
  ''' <p style="font-size:9pt;"><u>Section</u>:</p>
  ''' <p style="font-size:8pt; margin-left:20px;">Plugins</p>         
  ''' </remarks>
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("GMMAD_Upper", "VTGMMA110.CGMMADInd", "Plugins", _
                    "", "", "", _
                    Editor.CProperty.enuLongsShorts.LongsOnly)> _
  Public Function GMMADivergence_Upper() As Single()

    Dim sNativeInfo As String = String.Empty
    Try
      ' This shares the plugin name "GMMAD Indicator" with GMMADivergence_Lower. Only the Boolean
      ' differs: True here pairs with the LongsOnly attribute, and False there pairs with
      ' ShortsOnly. Keep the two in step if either changes.
      Return PluginData("GMMAD Indicator", True, New Single() {})
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(SymbolData.NumRec - 1) {}
    End Try
  End Function

#End Region

#Region " GMMADLower "

  ''' <summary>  
  ''' <p style="font-size:9pt;"><b>Plugin - GMMAD Lower Indicator</b></p>
  ''' </summary>
  ''' <remarks>
  ''' <p style="font-size:9pt;"><u>Description</u>:</p>
  ''' <p style="font-size:8pt; margin-left:20px;">"GMMAD": Guppy Multiple Moving Averages for Divergence
  ''' The Guppy Multiple Moving Averages for Divergence is to identify the differences between short-term and 
  ''' long-term traders at a particular moment in time.</p>
  '''    
  ''' <p style="font-size:9pt;"><u>Section</u>:</p>
  ''' <p style="font-size:8pt; margin-left:20px;">Plugins</p>
  ''' </remarks>
  <Editor.COTLanguageFunctions(), _
   Editor.CProperty("GMMAD_Lower", "VTGMMA110.CGMMADInd", "Plugins", _
                    "", "", "", _
                    Editor.CProperty.enuLongsShorts.ShortsOnly)> _
  Public Function GMMADivergence_Lower() As Single()

    Dim sNativeInfo As String = String.Empty
    Try
      ' False selects the other side of the same "GMMAD Indicator" plugin used by
      ' GMMADivergence_Upper, matching the ShortsOnly attribute.
      Return PluginData("GMMAD Indicator", False, New Single() {})
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      modOTError.LogError(ex, Err.Number, Err.Description, _
                          ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      _SetVBAFailure(True)
      Return New Single(SymbolData.NumRec - 1) {}
    End Try
  End Function

#End Region

End Module
