Option Strict On
Option Explicit On

Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor

Partial Public Class CIndicatorLib
    Inherits ZenveLor.CIndicatorLibBase


    ''' <summary>
    '''        Computes the arc cosine of a number. The arc cosine is the angle whose cosine is number
    ''' </summary>
    ''' 
    ''' <param name="nStartBar">First bar index to process</param>
    ''' <param name="nEndBar">Last bar index to process</param>
    ''' <param name="afData">Input values</param>
    ''' <param name="afACoSine">Arc cosines  of input values</param>
    ''' <returns>True on success</returns>
    ''' 
    Public Overrides Function indACoSine(ByVal nStartBar As Integer, _
                                         ByVal nEndBar As Integer, _
                                         ByRef afData() As Single, _
                                         ByRef afACoSine() As Single) _
                                        As Boolean

        Dim bReturn As Boolean

        Const cFuncName As String = "CIndicatorLib.indACoSine"

        Dim sNativeMethod = String.Empty

        Try
            ' A bad range skips straight to NoParms, where bReturn still holds its default of
            ' False and the output array is untouched.
            If nStartBar < 0 Or nStartBar > nEndBar Then
                GoTo NoParms
            End If

            If nEndBar < 0 Then
                GoTo NoParms
            End If

            ' ReDim Preserve keeps earlier values and creates the array if it is Nothing. It trims
            ' or extends the array to nEndBar + 1 elements. afData must also have at least nEndBar
            ' + 1 elements.
            ReDim Preserve afACoSine(nEndBar)

            ' True is set only after the whole loop, so an exception caught mid-loop still returns
            ' False.
            bReturn = False

            For nBar As Integer = nStartBar To nEndBar
                ' Inputs outside [-1, 1] produce NaN rather than an exception.
                afACoSine(nBar) = CSng(Acos(CDbl(afData(nBar))))
            Next nBar

            bReturn = True

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMethod)

            ' Log the error
            ZenveLor.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeMethod, False)

        End Try

NoParms:
        Return bReturn

    End Function

    ''' <summary>
    '''        Computes the arc sine of a number. The arc sine is the angle whose sine is number
    ''' </summary>
    ''' 
    ''' <param name="nStartBar">First bar index to process</param>
    ''' <param name="nEndBar">Last bar index to process</param>
    ''' <param name="afData">Input values</param>
    ''' <param name="afASine">Arc sines  of input values</param>
    ''' <returns>True on success</returns>
    ''' 
    Public Overrides Function indASine(ByVal nStartBar As Integer, _
                                       ByVal nEndBar As Integer, _
                                       ByRef afData() As Single, _
                                       ByRef afASine() As Single) _
                                      As Boolean

        Dim bReturn As Boolean

        Const cFuncName As String = "CIndicatorLib.indASine"

        Dim sNativeMethod = String.Empty

        Try
            If nStartBar < 0 Or nStartBar > nEndBar Then
                GoTo NoParms
            End If

            If nEndBar < 0 Then
                GoTo NoParms
            End If
            
            ReDim Preserve afASine(nEndBar)

            bReturn = False

            For nBar As Integer = nStartBar To nEndBar
                ' Inputs outside [-1, 1] produce NaN rather than an exception.
                afASine(nBar) = CSng(Math.Asin(CDbl(afData(nBar))))
            Next nBar

            bReturn = True

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMethod)

            ' Log the error
            ZenveLor.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeMethod, False)

        End Try

NoParms:
        Return bReturn

    End Function

    ''' <summary> 
    '''        Computes the arc tangent of a number. The arc tangent is the angle whose tangent is number
    ''' </summary>
    ''' 
    ''' <param name="nStartBar">First bar index to process</param>
    ''' <param name="nEndBar">Last bar index to process</param>
    ''' <param name="afData">Input values</param>
    ''' <param name="afATan">Arc tangents  of input values</param>
    ''' <returns>True on success</returns>
    ''' 
    Public Overrides Function indATan(ByVal nStartBar As Integer, _
                                      ByVal nEndBar As Integer, _
                                      ByRef afData() As Single, _
                                      ByRef afATan() As Single) _
                                     As Boolean

        Dim bReturn As Boolean

        Const cFuncName As String = "CIndicatorLib.indATan"

        Dim sNativeMethod = String.Empty

        Try
            If nStartBar < 0 Or nStartBar > nEndBar Then
                GoTo NoParms
            End If

            If nEndBar < 0 Then
                GoTo NoParms
            End If

            ReDim Preserve afATan(nEndBar)

            bReturn = False

            For nBar As Integer = nStartBar To nEndBar
                afATan(nBar) = CSng(Math.Atan(CDbl(afData(nBar))))
            Next nBar

            bReturn = True

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMethod)

            ' Log the error
            ZenveLor.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeMethod, False)

        End Try

NoParms:
        Return bReturn

    End Function

    ''' <summary>
    '''        Computes the angle whose tangent is the quotient of two specified numbers. The tangent is the quotient of two sides of a right triangle
    ''' </summary>
    ''' 
    ''' <param name="nStartBar">First bar index to process</param>
    ''' <param name="nEndBar">Last bar index to process</param>
    ''' <param name="afData1">Y values </param>
    ''' <param name="afData2">X values</param>
    ''' <param name="afATan2">Returned angle .</param>
    ''' <returns>True on success</returns>
    ''' 
    Public Overrides Function indATan2(ByVal nStartBar As Integer, _
                                       ByVal nEndBar As Integer, _
                                       ByRef afData1() As Single, _
                                       ByRef afData2() As Single, _
                                       ByRef afATan2() As Single) _
                                      As Boolean
        Dim bReturn As Boolean

        Const cFuncName As String = "CIndicatorLib.indATan2"

        Dim sNativeMethod = String.Empty

        Try

            If nStartBar < 0 Or nStartBar > nEndBar Then
                GoTo NoParms
            End If

            If nEndBar < 0 Then
                GoTo NoParms
            End If
            
            ReDim Preserve afATan2(nEndBar)

            bReturn = False

            For nBar As Integer = nStartBar To nEndBar
                ' Y comes first and X second. The result is in [-π, π], and (0, 0) gives 0.
                afATan2(nBar) = CSng(Math.Atan2(CDbl(afData1(nBar)), CDbl(afData2(nBar))))
            Next nBar

            bReturn = True

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMethod)

            ' Log the error
            ZenveLor.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeMethod, False)

        End Try

NoParms:
        Return bReturn

    End Function

    ''' <summary>
    '''        Returns the hyperbolic cosine of the specified . A hyperbolic cosine is derived from the exponential function 
    ''' </summary>
    ''' 
    ''' <param name="nStartBar">First bar index to process</param>
    ''' <param name="nEndBar">Last bar index to process</param>
    ''' <param name="afData">Input values</param>
    ''' <param name="afCoSineH">Hyperbolic cosines .</param>
    ''' <returns>True on success</returns>
    ''' 
    Public Overrides Function indCoSineH(ByVal nStartBar As Integer, _
                                         ByVal nEndBar As Integer, _
                                         ByRef afData() As Single, _
                                         ByRef afCoSineH() As Single) _
                                        As Boolean

        Dim bReturn As Boolean

        Const cFuncName As String = "CIndicatorLib.indCoSineH"

        Dim sNativeMethod = String.Empty

        Try
            If nStartBar < 0 Or nStartBar > nEndBar Then
                GoTo NoParms
            End If

            If nEndBar < 0 Then
                GoTo NoParms
            End If
            
            ReDim Preserve afCoSineH(nEndBar)

            bReturn = False

            For nBar As Integer = nStartBar To nEndBar
                ' Large inputs overflow Single when narrowed with CSng, giving positive infinity.
                afCoSineH(nBar) = CSng(Math.Cosh(CDbl(afData(nBar))))
            Next nBar

            bReturn = True

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMethod)

            ' Log the error
            ZenveLor.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeMethod, False)

        End Try

NoParms:
        Return bReturn

    End Function
    ''' <summary>
    '''        Returns the hyperbolic sine of the specified . A hyperbolic sine is derived from the exponential function .
    ''' </summary>
    ''' 
    ''' <param name="nStartBar">First bar index to process</param>
    ''' <param name="nEndBar">Last bar index to process</param>
    ''' <param name="afData">Input values</param>
    ''' <param name="afSineH">Hyperbolic sines .</param>
    ''' <returns>True on success</returns>
    ''' 
    Public Overrides Function indSineH(ByVal nStartBar As Integer, _
                                       ByVal nEndBar As Integer, _
                                         ByRef afData() As Single, _
                                         ByRef afSineH() As Single) _
                                        As Boolean

        Dim bReturn As Boolean

        Const cFuncName As String = "CIndicatorLib.indSineH"

        Dim sNativeMethod = String.Empty

        Try
            If nStartBar < 0 Or nStartBar > nEndBar Then
                GoTo NoParms
            End If

            If nEndBar < 0 Then
                GoTo NoParms
            End If

            ReDim Preserve afSineH(nEndBar)

            bReturn = False

            For nBar As Integer = nStartBar To nEndBar
                ' Large inputs overflow Single when narrowed with CSng, giving signed infinity.
                afSineH(nBar) = CSng(Math.Sinh(CDbl(afData(nBar))))
            Next nBar

            bReturn = True

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMethod)

            ' Log the error
            ZenveLor.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeMethod, False)

        End Try

NoParms:
        Return bReturn

    End Function

    ''' <summary>
    '''        Returns the hyperbolic tangent of the specified value. A hyperbolic tangent  is derived from the exponential function.
    ''' </summary>
    ''' 
    ''' <param name="nStartBar">First bar index to process</param>
    ''' <param name="nEndBar">Last bar index to process</param>
    ''' <param name="afData">Input values</param>
    ''' <param name="afTanH">Hyperbolic tangents .</param>
    ''' <returns>True on success</returns>
    ''' 
    Public Overrides Function indTanH(ByVal nStartBar As Integer, _
                                      ByVal nEndBar As Integer, _
                                      ByRef afData() As Single, _
                                      ByRef afTanH() As Single) _
                                     As Boolean

        Dim bReturn As Boolean

        Const cFuncName As String = "CIndicatorLib.indTanH"

        Dim sNativeMethod = String.Empty

        Try
            If nStartBar < 0 Or nStartBar > nEndBar Then
                GoTo NoParms
            End If

            If nEndBar < 0 Then
                GoTo NoParms
            End If

            ReDim Preserve afTanH(nEndBar)

            bReturn = False

            For nBar As Integer = nStartBar To nEndBar
                afTanH(nBar) = CSng(Math.Tanh(CDbl(afData(nBar))))
            Next nBar

            bReturn = True

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMethod)

            ' Log the error
            ZenveLor.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeMethod, False)

        End Try

NoParms:
        Return bReturn

    End Function

    ''' <summary>
    '''        Returns the base 10 logarithm of a specified number.
    ''' </summary>
    ''' 
    ''' <param name="nStartBar">First bar index to process</param>
    ''' <param name="nEndBar">Last bar index to process</param>
    ''' <param name="afData">Input values</param>
    ''' <param name="afLog10">Logarithm base 10 of input values.</param>
    ''' <returns>True on success</returns>
    ''' 
    Public Overrides Function indLog10(ByVal nStartBar As Integer, _
                                       ByVal nEndBar As Integer, _
                                       ByRef afData() As Single, _
                                       ByRef afLog10() As Single) _
                                      As Boolean

        Dim bReturn As Boolean

        Const cFuncName As String = "CIndicatorLib.indLog10"

        Dim sNativeMethod = String.Empty

        Try
            If nStartBar < 0 Or nStartBar > nEndBar Then
                GoTo NoParms
            End If

            If nEndBar < 0 Then
                GoTo NoParms
            End If

            ReDim Preserve afLog10(nEndBar)

            bReturn = False

            For nBar As Integer = nStartBar To nEndBar
                ' Zero gives negative infinity and negative inputs give NaN, with no exception.
                afLog10(nBar) = CSng(Math.Log10(CDbl(afData(nBar))))
            Next nBar

            bReturn = True

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMethod)

            ' Log the error
            ZenveLor.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeMethod, False)

        End Try

NoParms:
        Return bReturn

    End Function

#Region "Money Zone"

    ''' <summary>
    ''' Computes Market Profile data such as Value Area, Value Area High, Value Area Low, and Point Of Control .
    ''' </summary>
    ''' 
    ''' <param name="oDP">Data Physical handle.</param>
    ''' <param name="nStartRec">Start record number to process</param>
    ''' <param name="nEndRec">End record number to process</param>
    ''' <param name="afTPOPriceScale">Data structure contains list of prices starting with lowest price.
    ''' The difference between two sequential prices creates  unit.</param>
    ''' <param name="fValueAreaLow">Value Area Low price.</param>
    ''' <param name="fPointOfControl">Poin Of Control (POC) price.</param>
    ''' <param name="fValueAreaHigh">Value Area High price.</param>
    ''' <param name="nValueAreaLowIndex">Indexer of Value Area Low price.</param>
    ''' <param name="nPOCIndex">Indexer of Point Of Control (POC) price.</param>
    ''' <param name="nValueAreaHighIndex">Indexer of Value Area High price.</param>
    ''' 
    ''' <returns>True on success</returns>
    Public Overrides Function indMoneyZoneData(ByVal oDP As ZenveLor.CNSDPBase, _
                                           ByVal nStartRec As Integer, _
                                           ByVal nEndRec As Integer, _
                                           ByVal afTPOPriceScale() As Single, _
                                           ByRef afTPOCount() As Single, _
                                           ByRef fValueAreaLow As Single, _
                                           ByRef fPointOfControl As Single, _
                                           ByRef fValueAreaHigh As Single, _
                                           ByRef nValueAreaLowIndex As Integer, _
                                           ByRef nPOCIndex As Integer, _
                                           ByRef nValueAreaHighIndex As Integer _
                                           ) As Boolean
        Const cFuncName As String = "CIndicatorLib.indMoneyZoneData"
        ' Native method
        Dim sNativeMethod = String.Empty

        ' It must start at 0, because CalculateMarketProfile only adds to it when there is more
        ' than one level.
        Dim nTPOSum As Integer

        Try

            ' The empty Then branch sends any negative record number to Return False. Only
            ' non-negative numbers with nStartRec <= nEndRec reach NoError1.
            If nStartRec < 0 OrElse nEndRec < 0 Then
            Else
                If nStartRec <= nEndRec Then
                    GoTo NoError1
                End If
            End If

            Return False

NoError1:
            ' Record numbers are checked against each other but not against NumRec.
            If oDP Is Nothing OrElse oDP.NumRec <= 0 Then
                Return False
            End If

            If afTPOPriceScale Is Nothing Then
                Return False
            End If

            ' nTPOSum and nPOCIndex from the profile are inputs to the value-area step, so the
            ' profile must be built first.
            If Not CalculateMarketProfile(oDP, nStartRec, nEndRec, _
                  afTPOPriceScale, fPointOfControl, afTPOCount, nPOCIndex, nTPOSum) Then
                Return False
            End If

            CalculateValueArea(afTPOPriceScale, afTPOCount, nPOCIndex, nTPOSum, _
                  fValueAreaLow, fValueAreaHigh, nValueAreaLowIndex, nValueAreaHighIndex)

            Return True

    Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMethod)

        ' Log the error
        LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeMethod, False)

        Return False      ' Indicate that the function aborted.

    End Try

    End Function

    ''' <summary>
    ''' Computes the summation of volume per share",  for each price in range of prices - commonly known as a Money Zone Volume data.
    ''' </summary>
    ''' 
    ''' <param name="oDP">Data Physical handle.</param>
    ''' <param name="nStartRec">Start record number to process</param>
    ''' <param name="nEndRec">End record number to process</param>
    ''' <param name="afTPOPriceScale">Data structure contains list of prices starting with lowest price.
    ''' The difference between two sequential prices creates a unit.</param>
    ''' <param name="fMaxVolumePrice">Price having the most volume among all other prices.</param>
    ''' <param name="nMVPIndex">Indexer of Maximum Volume Price.</param>
    ''' <param name="afTPOVolume">Volume of shares for every price.</param>
    ''' <param name="fMaxVolume">The highest volume among all other volumes.</param>
    '''  
    ''' <returns>True on success</returns>
    Public Overrides Function indMoneyZoneVolumeData(ByVal oDP As ZenveLor.CNSDPBase, _
                                               ByVal nStartRec As Integer, _
                                               ByVal nEndRec As Integer, _
                                               ByVal afTPOPriceScale() As Single, _
                                               ByRef afTPOVolume() As Single, _
                                               ByRef fMaxVolumePrice As Single, _
                                               ByRef nMVPIndex As Integer, _
                                               ByRef fMaxVolume As Single _
                                               ) As Boolean
        Const cFuncName As String = "CIndicatorLib.indMoneyZoneVolumeData"
        ' Native method
        Dim sNativeMethod = String.Empty
        Try

            If nStartRec < 0 OrElse nEndRec < 0 Then
            Else
                If nStartRec <= nEndRec Then
                    GoTo NoError1
                End If
            End If

            Return False

NoError1:
            If oDP Is Nothing OrElse oDP.NumRec <= 0 Then
                Return False
            End If

            If afTPOPriceScale Is Nothing Then
                Return False
            End If

            ' The result comes straight from CalculateVolumeProfile. The checks above only guard
            ' the record range, the data object and the scale.
            Return CalculateVolumeProfile(oDP, nStartRec, nEndRec, _
                  afTPOPriceScale, fMaxVolumePrice, afTPOVolume, nMVPIndex, fMaxVolume)

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMethod)

            ' Log the error
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeMethod, False)

            Return False      ' Indicate that the function aborted.
        End Try

    End Function

    ''' <summary>
    ''' Computes range of prices or Money Zone Scale.
    ''' </summary>
    ''' 
    ''' <param name="oDP">Data Physical handle.</param>
    ''' <param name="nStartRec">Start record number to process</param>
    ''' <param name="nEndRec">End record number to process</param>
    ''' <param name="fTPOIncrement">The number of units at each price level. The additional parameter
    ''' is used for dynamic unit adjustment.</param>
    ''' <param name="nUnit">Unit's type. enuMoneyZoneUnit.mzuDollars - monetary unit, Cents.
    ''' </param>
    ''' <param name="afTPOPriceScale">Data structure contains list of prices starting with lowest price.
    ''' The difference between two sequential prices creates  unit.</param>
    ''' 
    ''' <returns>True on success</returns>
    Public Overrides Function indMoneyZoneScale(ByVal oDP As ZenveLor.CNSDPBase, _
                                         ByVal nStartRec As Integer, _
                                         ByVal nEndRec As Integer, _
                                         ByVal fTPOIncrement As Single, _
                                         ByVal nUnit As ZenveLor.enuMoneyZoneUnit, _
                                         ByRef afTPOPriceScale() As Single _
                                         ) As Boolean
        Const cFuncName As String = "CIndicatorLib.indMoneyZoneScale"
        ' Native method
        Dim sNativeMethod = String.Empty
        Try
            If nStartRec < 0 OrElse nEndRec < 0 Then
            Else
                If nStartRec <= nEndRec Then
                    GoTo NoError1
                End If
            End If

            Return False

NoError1:
            If oDP Is Nothing OrElse oDP.NumRec <= 0 Then
                Return False
            End If

            ' -------------------------------------------------------------
            ' Preparation
            ' -------------------------------------------------------------

            Dim afHigh() As Single = oDP.ArrHigh
            Dim afLow() As Single = oDP.ArrLow
            Dim afClose() As Single = oDP.ArrClose

            Dim fTPOSize As Single

            If nUnit <> ZenveLor.enuMoneyZoneUnit.enuMoneyZoneUnitIncrements Then
                ' The subroutine replaces a size that is not positive with 0.0000000001
                fTPOSize = CalculateTPOSize(oDP, nStartRec, fTPOIncrement, nUnit)
                If fTPOSize <= 0 Then
                    Return False
                End If
            End If

            Dim nRangesNumber As Integer

            Dim fProfileMin, fProfileMax As Single
            ' In the points case fTPOSize is still 0 when passed here; it is set only further
            ' down.
            Dim fProfileCenter As Single = CalculateProfileCenter(afLow, afHigh, _
                  nStartRec, nEndRec, fTPOSize, fProfileMin, fProfileMax)

            Dim fPricesRange As Single = fProfileMax - fProfileMin

            ' Outside the capped branch, CInt rounds the level count to nearest with halves to
            ' even. Example: range 2.5 with size 1 gives 2, and range 0.4 with size 1 gives 0,
            ' which is raised to 1 below.
            If nUnit <> ZenveLor.enuMoneyZoneUnit.enuMoneyZoneUnitIncrements Then
                ' Decrease amount of units if the range is big
                If fPricesRange / fTPOSize > 1000 Then
                    ' The cap keeps the scale at 1001 prices. The size is stretched to range /
                    ' 1001. Example: range 50 with size 0.01 would give 5000 levels, so the size
                    ' becomes about 0.04995.
                    nRangesNumber = 1000 ' Max ranges number
                    fTPOSize = CSng(fPricesRange / (nRangesNumber + 1)) 'Normalization of height + Margin
                Else
                    ' Number of ranges
                    nRangesNumber = CInt(fPricesRange / fTPOSize)
                End If
            Else
                ' Point's case
                ' Number of ranges could be fractions of pt
                ' Check if number of ranges is less than maximum
                nRangesNumber = CInt(fTPOIncrement) - 1
                ' In points, fTPOIncrement is the number of scale prices wanted. The level count
                ' is one less, and it is capped at 1000.
                If nRangesNumber > 1000 Then
                    ' Assign max value 
                    nRangesNumber = 1000
                End If
                ' Example: increment 10 over a range of 5 gives 9 ranges and a size of 0.5. The
                ' scale then runs from min to min + 4.5. Here and in the capped case the top entry
                ' stays below fProfileMax.
                fTPOSize = CSng(fPricesRange / (nRangesNumber + 1))
            End If

            ' This is reached in points when CInt(fTPOIncrement) is 0 or less, for example an
            ' increment of 0.4.
            If nRangesNumber < 0 Then
                Return False
            End If

            ' No fractions of pts
            If nRangesNumber = 0 Then
                ' When points gives 0 ranges (an increment of 1), fTPOSize was already set to the
                ' full range. The scale becomes exactly [min, max].
                nRangesNumber = 1
            End If

            ' -------------------------------------------------------------
            ' Price scale
            ' -------------------------------------------------------------

            ReDim afTPOPriceScale(nRangesNumber)

            ' The scale has nRangesNumber + 1 prices, evenly spaced by fTPOSize from fProfileMin.
            ' CalculateMarketProfile relies on entries 0 and 1 to recover the block size.
            For nScaleIndex As Integer = 0 To nRangesNumber
                afTPOPriceScale(nScaleIndex) = fProfileMin + fTPOSize * nScaleIndex
            Next

            Return True

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMethod)

            ' Log the error
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & _
                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeMethod, False)

            Return False      ' Indicate that the function aborted.
        End Try

    End Function

    ''' <summary>
    ''' Determines the start and end record positions based on the 'Lookback', 'Historical' and 'Number of Records'.
    ''' </summary>
    ''' 
    ''' <param name="oDP">Data Physical handle.</param>
    ''' <param name="nLookback">The number of days back from the starting position.</param>
    ''' <param name="nHistorical">Historical flag. If set to mzhSinceEarly then the start point
    ''' follows the most recent boundary; otherwise the 'Lookback' value determines
    ''' the start point.</param>
    ''' <param name="nNumRec">The value of last bar (start point).</param>
    ''' <param name="nStartRec">Start record number to process.</param>
    ''' <param name="nEndRec">End record number to process.</param>     
    Public Overrides Sub indDetermineMoneyZoneRecordRange(ByVal oDP As ZenveLor.COTDPBase, _
                                                     ByVal nLookback As Integer, _
                                                     ByVal nHistorical As ZenveLor.enuMoneyZoneHistorical, _
                                                     ByVal nNumRec As Integer, _
                                                     ByRef nStartRec As Integer, _
                                                     ByRef nEndRec As Integer)
        Const cFuncName As String = "CIndicatorLib.indDetermineMoneyZoneRecordRange"
        ' Native method
        Dim sNativeMethod = String.Empty
        Try
            ' This is the same as indDetermineMoneyZoneRecordRange2 with mzbComplete boundaries.
            indDetermineMoneyZoneRecordRange2(oDP, nLookback, nHistorical, nNumRec, enuMoneyZoneBoundaries.enuDefault, nStartRec, nEndRec)

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMethod)
            ' log the error
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & _
                     vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeMethod, False)
        End Try
    End Sub

    ''' <summary>
    ''' Determines the start and end record positions based on the 'Lookback', 'Historical', 'Boundary type' and 'Number of Records'.
    ''' </summary>
    ''' 
    ''' <param name="oDP">Data Physical handle.</param>
    ''' <param name="nLookback">The number of days back from the starting position.</param>
    ''' <param name="nHistorical">Historical flag. If set to mzhSinceEarly then the start point
    ''' follows the most recent boundary; otherwise the 'Lookback' value determines
    ''' the start point.</param>
    ''' <param name="nNumRec">The value of last bar (start point).</param>
    ''' <param name="nStartRec">Start record number to process.</param>
    ''' <param name="nEndRec">End record number to process.</param>
    ''' <param name="nBoundary">Boundary enumerator to define start and end position.
    ''' mzbComplete-Used for historical data. The start and end are the complete days.
    ''' For intraday data, the start date is the same as the start date of the most recent day.
    ''' mzbPartial-The start and end values are based on the min and max values based on the
    ''' Periodicity value of the provided data.</param>    
    ''' 
    Public Overrides Sub indDetermineMoneyZoneRecordRange2(ByVal oDP As ZenveLor.COTDPBase, _
                                                     ByVal nLookback As Integer, _
                                                     ByVal nHistorical As ZenveLor.enuMoneyZoneHistorical, _
                                                     ByVal nNumRec As Integer, _
                                                     ByVal nBoundary As ZenveLor.enuMoneyZoneBoundaries, _
                                                     ByRef nStartRec As Integer, _
                                                     ByRef nEndRec As Integer _
                                                     )
        Const cFuncName As String = "CIndicatorLib.indDetermineMoneyZoneRecordRange2"
        ' Native method
        Dim sNativeMethod = String.Empty
        Try

            Dim adDates() As Date = oDP.ArrDate
            ' With bComplete True this is the first record of the last boundary period, not the
            ' last record.
            Dim nMinEndRange As Integer = DetermineMoneyZoneEndRec(oDP.TradePeriodPC, _
                adDates, nNumRec, True, nBoundary)

            If nHistorical = enuMoneyZoneHistorical.enuCurrent Then
                ' Since-early starts just after that period's first record. If that record is also
                ' the last one, nStartRec ends up past nEndRec, and the money zone functions then
                ' return False.
                nStartRec = nMinEndRange + 1
            Else
                ' The lookback is counted in daily periods back from that period's first record.
                nStartRec = DetermineMoneyZoneStartRec(oDP.TradePeriod(enuPeriodicity.enuPeriodDaily, 1), _
                      adDates, nMinEndRange, nLookback)
            End If

            ' nEndRec is the last period's first record only for mzhSinceStart. For any other
            ' setting it is nNumRec - 1, the last record.
            nEndRec = DetermineMoneyZoneEndRec(oDP.TradePeriodPC, adDates, nNumRec, _
                                 nHistorical = enuMoneyZoneHistorical.enuHistorical, nBoundary)

        Catch e As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMethod)
            ' log the error
            LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & _
                     vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeMethod, False)
        End Try
    End Sub

    ' ---------------------------------------------------------
    ' Utility
    ' ---------------------------------------------------------
    Private Function DetermineMoneyZoneEndRec(ByVal oTP As ZenveLor.INSTradePeriodPC, _
                                              ByVal adDates() As Date, _
                                              ByVal nNumRec As Integer, _
                                              ByVal bComplete As Boolean, _
                                              ByVal nBoundary As ZenveLor.enuMoneyZoneBoundaries) As Integer
        ' Callers must pass nNumRec >= 1. This branch returns the last record index, and the other
        ' reads adDates(nNumRec - 1).
        If Not bComplete Then
            ' Start
            Return nNumRec - 1
        Else
            ' End
            Dim dtEndRange As Date = adDates(nNumRec - 1)
            ' mzbComplete truncates the last date to its day for intraday data, and to the first
            ' of its month otherwise. The search then lands on the first record of that period.
            If nBoundary = enuMoneyZoneBoundaries.enuDefault Then
                If oTP.Periodicity = ZenveLor.enuPeriodicity.enuPeriodMinutes Then
                    dtEndRange = dtEndRange.Date
                Else
                    ' Not intraday: end at beginning of month
                    dtEndRange = New Date(dtEndRange.Year, dtEndRange.Month, 1)
                End If
            Else
                Select Case nBoundary
                    ' Any other boundary keeps the last record's own date.
                    Case ZenveLor.enuMoneyZoneBoundaries.enuWeekly, ZenveLor.enuMoneyZoneBoundaries.enuMonthly
                        dtEndRange = New Date(dtEndRange.Year, dtEndRange.Month, 1)
                End Select
            End If
            dtEndRange = oTP.MakeTradeDate(dtEndRange)

            ' Find where this day starts
            Dim nEndRange As Integer = Array.BinarySearch(adDates, 0, nNumRec, dtEndRange)
            ' BinarySearch needs adDates in ascending order over the first nNumRec records. On a
            ' miss it returns the bitwise complement of the insertion point, and Xor -1 turns that
            ' into the first record later than the target. Example: a target between records 0 and
            ' 1 returns -2, which becomes 1. If several records equal the target, any one of them
            ' may be returned.
            If nEndRange < 0 Then nEndRange = nEndRange Xor -1
            ' A target later than every record yields nNumRec, so the result is pulled back to the
            ' last record.
            If nEndRange > nNumRec - 1 Then nEndRange = nNumRec - 1
            If nEndRange < 0 Then nEndRange = 0
            Return nEndRange
        End If

    End Function

    ''' <summary>
    ''' Steps back nLookBack - 1 daily trade periods from the day of nEndRec. A lookback of 1 keeps
    ''' that day, and 5 starts 4 days earlier. This search covers the whole adDates array, not just
    ''' the first nNumRec records.
    ''' </summary>
    Private Function DetermineMoneyZoneStartRec(ByVal oTPDaily As ZenveLor.INSTradePeriodPC, _
                       ByVal adDates() As Date, _
                       ByVal nEndRec As Integer, _
                       ByVal nLookBack As Integer) As Integer

        ' Start at end record
        Dim dtStartRange As Date = adDates(nEndRec)

        ' compute date represented by start of 'end' day
        dtStartRange = oTPDaily.MakeTradeDate(dtStartRange)

        ' starting point for lookback
        dtStartRange = oTPDaily.DateBarsAfter(dtStartRange, -(nLookBack - 1))

        ' Find where this day starts
        Dim nStartRange As Integer = Array.BinarySearch(adDates, dtStartRange)
        ' Same complement trick as in DetermineMoneyZoneEndRec: a miss gives the first record
        ' after the computed date.
        If nStartRange < 0 Then nStartRange = nStartRange Xor -1
        ' This keeps the start at or before nEndRec, whatever date the lookback produced,
        ' including the +1 step passed when nLookBack is 0.
        If nStartRange > nEndRec Then nStartRange = nEndRec

        Return nStartRange
    End Function

    Private Function CalculateTPOSize(ByVal oDP As ZenveLor.CNSDPBase, _
                                     ByVal nStartRec As Integer, _
                                     ByVal fTPOIncrement As Single, _
                                     ByVal nUnit As ZenveLor.enuMoneyZoneUnit) As Single
        Dim fTPOSize As Single

        ' Dollars use the increment as a price step, and cents scale it by the instrument's tick
        ' size. Points, and any other value, leave the size at 0, which is replaced below.
        Select Case nUnit

            Case ZenveLor.enuMoneyZoneUnit.enuMoneyZoneUnitPointsPerIncrement
                fTPOSize = fTPOIncrement

            Case ZenveLor.enuMoneyZoneUnit.enuMoneyZoneUnitTicksPerIncrement
                fTPOSize = CSng(fTPOIncrement * oDP.TickSize)

            Case ZenveLor.enuMoneyZoneUnit.enuMoneyZoneUnitIncrements
            End Select

        ' Exception for TPO
        If fTPOSize <= 0 Then
            ' Callers dividing by this size never see zero. A zero or negative increment becomes
            ' this tiny positive step instead.
            fTPOSize = 0.0000000001!
        End If

        Return fTPOSize
    End Function

    ''' <summary>
    ''' Calculates Market Profile (MP) data for a defined range of prices where application of the market profile is important to these prices
    ''' </summary>
    ''' <param name="oDP">Interface to physical data source</param>
    ''' <param name="nStartRec">Start record number to process</param>
    ''' <param name="nEndRec">End record number to process</param>
    ''' <param name="afPriceScale">List of all prices in current range staring with lowest.
    ''' As output parameter - display prices for plot Market Profile. The difference
    ''' between sequential prices represents a size of block</param>
    ''' <param name="fPointOfControl">As Output parameter - price where was recorded
    ''' maximum TPO</param>
    ''' <param name="afTPOCount">List of TPO corresponded to each price in scale list</param>
    ''' <param name="nPOCIndex">Index of max TPO in afTPOCount </param>
    ''' <param name="nTPOSum">Sum of all TPOs</param>
    ''' <returns>True on success</returns>
    ''' <remarks>Impact on values - 1pt</remarks>

    Private Function CalculateMarketProfile(ByVal oDP As ZenveLor.CNSDPBase, _
                                            ByVal nStartRec As Integer, _
                                            ByVal nEndRec As Integer, _
                                            ByVal afPriceScale() As Single, _
                                            ByRef fPointOfControl As Single, _
                                            ByRef afTPOCount() As Single, _
                                            ByRef nPOCIndex As Integer, _
                                            ByRef nTPOSum As Integer _
                                            ) As Boolean

        ' nPOCIndex is reset here, but fPointOfControl and nTPOSum are not.
        nPOCIndex = 0

        If afPriceScale Is Nothing Then
            Return False
        End If

        ' Last index
        Dim nLastIndex As Integer = afPriceScale.Length - 1

        ' The array is replaced without Preserve. The caller's contents are dropped, and counts
        ' start at zero with one slot per scale price.
        ReDim afTPOCount(nLastIndex)

        ' There is only one price range
        If nLastIndex = 0 Then
            fPointOfControl = afPriceScale(0)
            ' With a single level, every bar in the range counts once. Example: records 10 to 19
            ' give a count of 10, and nTPOSum is set, not added to.
            afTPOCount(0) = nEndRec - nStartRec + 1
            nPOCIndex = 0
            nTPOSum = CInt(afTPOCount(0))
            Return True
        End If

        Dim afHigh() As Single = oDP.ArrHigh
        Dim afLow() As Single = oDP.ArrLow
        Dim afClose() As Single = oDP.ArrClose

        ' Scale boundary - first price in list
        Dim fScaleMin As Single = afPriceScale(0)

        ' One block's size
        Dim fTPOSize As Single = afPriceScale(1) - afPriceScale(0)

        ' A scale whose first two prices are equal is rejected. This happens when the points
        ' branch of indMoneyZoneScale sees a zero price range: every entry then equals
        ' fProfileMin.
        If fTPOSize <= 0 Then
            Return False
        End If

        ' Finds price in center of price range

        Dim fProfileMin, fProfileMax As Single
        Dim fProfileCenter As Single = CalculateProfileCenter(afLow, afHigh, nStartRec, _
              nEndRec, fTPOSize, fProfileMin, fProfileMax)

        Dim nScaleStartIndex, nScaleEndIndex As Integer

        For nBar = nStartRec To nEndRec

            ' Build up list of TPOs
            ' Find place on scale for high and low of day
            nScaleStartIndex = CInt(DiscretizePriceValue(afLow(nBar) - fScaleMin, fTPOSize) / fTPOSize)
            ' Each end of the bar becomes a scale index by dividing its offset from the scale
            ' bottom by the block size. CInt rounds to the nearest integer, with halves going to
            ' even, so 2.5 becomes 2 and 3.5 becomes 4.
            nScaleEndIndex = CInt(DiscretizePriceValue(afHigh(nBar) - fScaleMin, fTPOSize) / fTPOSize)

            ' Put this day's TPO's into Totals list
            For nIndex = Math.Max(0, nScaleStartIndex) To Math.Min(nScaleEndIndex, nLastIndex)
                afTPOCount(nIndex) += 1
                ' nTPOSum is added to, never reset, on this path. The total is correct only if the
                ' caller passes 0. indMoneyZoneData passes a fresh local, which starts at 0.
                nTPOSum += 1
            Next

        Next

        If nLastIndex <= 0 Then
            Return False
        End If
        ' Find price value having the most TPO's - 'Point Of Control'; on a tie the price
        ' nearest to the profile center wins
        Dim nMaxCount As Integer
        ' nMaxCount starts at 0, so levels with a zero count enter only through the tie rule. The
        ' first tie is compared against whatever fPointOfControl held on entry, because that value
        ' is not reset here.
        For i = 0 To nLastIndex

            ' A strictly higher count always wins. On equal counts the level closer to
            ' fProfileCenter wins. Example: scale 10, 11, 12, counts 2, 5, 5, center 11.8. Level
            ' 11 takes over from level 10 (5 > 2). Level 12 then ties, and |11 - 11.8| = 0.8 > |12
            ' - 11.8| = 0.2, so the POC is 12 with nPOCIndex 2.
            If afTPOCount(i) > nMaxCount OrElse _
                (afTPOCount(i) = nMaxCount AndAlso _
                    Math.Abs(fPointOfControl - fProfileCenter) > Math.Abs(afPriceScale(i) - fProfileCenter)) _
                    Then

                fPointOfControl = afPriceScale(i)
                nMaxCount = CInt(afTPOCount(i))
                nPOCIndex = i

            End If

        Next

        Return True

    End Function

#End Region

End Class
