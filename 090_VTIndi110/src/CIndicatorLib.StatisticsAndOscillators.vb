Partial Public Class CIndicatorLib
    Inherits ZenveLor.CIndicatorLibBase

#Region "Public Methods"

#Region "Statistic Functions"
#Region "indStdDevSample "

    ''' <summary>
    ''' Sample standard deviation over trailing windows of nPeriods records, written from nStartRec
    ''' through nStartRec + nNumRec - 1.
    ''' </summary>
    Public Overrides Function indStdDevSample(ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
                                              ByRef afData() As Single, ByVal nPeriods As Integer, ByRef afStdDev() As Single) As Boolean

        Dim bSuccess As Boolean
        Dim nEndRec As Integer
        Dim nRec As Integer
        ' Left unallocated here; indVariance sizes and fills it through its ByRef argument.
        Dim afVariance() As Single

        Dim strNativeExceptionInfo As String = String.Empty

        Try
            'Error Check
            If nPeriods <= 1 Then
                ' nPeriods of 1 would divide by zero in the sample conversion below.
                indStdDevSample = False
                Exit Function
            End If

            'Calculation of variance couldn't fail
            bSuccess = indVariance(nStartRec, nNumRec, afData, nPeriods, afVariance)

            ' Early exits leave the result at its default, False.
            If bSuccess = False Then
                indStdDevSample = False
                Exit Function
            End If

            'Resize output array to accomodate output values
            ReDim Preserve afStdDev(0 To (nStartRec + nNumRec - 1))

            'Fill with 'FLT_FLOOR' values
            'Standard Deviation is defined only for records which have 'nPeriods'
            'records before them [including 'nPeriods'th record which is considered
            'as starting record]
            'So make records with indices less than 'nStartRec + nPeriods - 1' invalid
            nEndRec = System.Math.Min(nStartRec + nPeriods - 2, nStartRec + nNumRec - 1)
            ' Records without a full window get the marker. Min keeps the fill inside the output
            ' when nNumRec is shorter than the window.
            For nRec = nStartRec To nEndRec
                afStdDev(nRec) = FLT_FLOOR
            Next nRec

            'Calculation
            For nRec = (nStartRec + nPeriods - 1) To (nStartRec + nNumRec - 1)
                ' Population variance times nPeriods / (nPeriods - 1) gives the sample variance.
                ' For 2 and 4 with nPeriods 2, indVariance gives 1, this gives 2, and the result
                ' is about 1.414. The loop starts at the first full window, so the negative marker
                ' never reaches Sqrt, which would return NaN.
                afStdDev(nRec) = CSng(Math.Sqrt((afVariance(nRec) * nPeriods) / (nPeriods - 1)))
            Next nRec

            'Success
            indStdDevSample = True

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfo)
            ' The When filter runs before the stack unwinds, so GetExceptionPointers still refers
            ' to this exception; exceptions the filter rejects propagate. After logging, the
            ' function returns its default, False.
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeExceptionInfo)
        End Try

    End Function
#End Region

#Region "indStdErrReg "
    Public Overrides Function indStdErrReg(ByVal lStartRec As Integer, _
                                          ByVal lNumRec As Integer, _
                                          ByRef afData() As Single, ByVal nPeriods As Integer, _
                                          ByRef afStdErr() As Single) As Boolean

        Dim strNativeExceptionInfo As String = String.Empty

        Try
            ' check for calculation limits
            If lNumRec <= 0 Then Exit Function
            ' Requires 1 <= nPeriods <= lStartRec + lNumRec - 1; failing exits with the default
            ' False.
            If (nPeriods > (lStartRec + lNumRec - 1) Or (nPeriods <= 0)) Then Exit Function

            ' change redim to match what the ta_lib standard timeseries do
            ReDim Preserve afStdErr(0 To lStartRec + lNumRec - 1)

            ' The output is sized first so that afStdErr(lStartRec) exists when the element is
            ' passed. CBool turns any nonzero result into True.
            indStdErrReg = CBool(indStdErrRegCPP(afData, nPeriods,
                                                    afStdErr, lNumRec, lStartRec))

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeExceptionInfo)
        End Try

    End Function
#End Region

#End Region

#Region "Correlation Functions"
#Region "indCorrelation "
    ''' <summary>
    ''' Correlation of two series over trailing windows of nPeriods. The output is reallocated
    ''' without Preserve, so values below nStartRec come back as 0.
    ''' </summary>
    Public Overrides Function indCorrelation(ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
                                             ByVal afData1() As Single, ByVal afData2() As Single, ByVal nPeriods As Integer, _
                                             ByRef afCorrelation() As Single) As Boolean

        'Reference/Implementation - Technical Analysis From A To Z [Second Edition] - Steven B. Achelis

        Dim bSuccess As Boolean
        Dim dblpSum1(), dblpSum2(), dblpSumSqr1(), dblpSumSqr2(), dblpProduct() As Double
        Dim afStdDev1(), afStdDev2(), afCovariance() As Single
        Dim nRec As Integer

        Dim strNativeExceptionInfo As String = String.Empty

        Try
            ' nStartRec + nNumRec is one past the last record read, so it may equal but not exceed
            ' either length. With length 100 and nStartRec 10, nNumRec may be up to 90.
            If (((nStartRec + nNumRec) > afData1.Length) OrElse ((nStartRec + nNumRec) > afData2.Length)) Then
                indCorrelation = False
                Exit Function
            End If

            'Error Check
            If (nPeriods > afData1.Length) OrElse (nPeriods > afData2.Length) Then
                indCorrelation = False
                Exit Function
            End If

            'Calculation of covariance and standard deviation couldn't fail
            bSuccess = indCoVariance(nStartRec, nNumRec, afData1, afData2, nPeriods, afCovariance)
            If bSuccess = False Then
                indCorrelation = False
                Exit Function
            End If

            bSuccess = indStdDev(nStartRec, nNumRec, afData1, nPeriods, afStdDev1)
            If bSuccess = False Then
                indCorrelation = False
                Exit Function
            End If

            bSuccess = indStdDev(nStartRec, nNumRec, afData2, nPeriods, afStdDev2)
            If bSuccess = False Then
                indCorrelation = False
                Exit Function
            End If

            'Resize output array to accomodate output values
            ReDim afCorrelation(0 To (nStartRec + nNumRec - 1))

            'Fill with 'FLT_FLOOR' values
            'Correlation is defined only for records which have 'nPeriods'
            'records before them [including 'nPeriods'th record which is considered
            'as starting record]
            'So make records with indices less than 'nStartRec + nPeriods - 1' invalid

            For nRec = nStartRec To (nStartRec + nNumRec - 1)
                ' CBool on a Single is True for any nonzero value, so a zero deviation gives 0
                ' instead of a division by zero. Records before the first full window, below
                ' nStartRec + nPeriods - 1, also get 0, not the marker.
                If (nRec >= nStartRec + nPeriods - 1) AndAlso (CBool(afStdDev1(nRec))) AndAlso (CBool(afStdDev2(nRec))) Then
                    ' Covariance over the product of the two deviations. indCoVariance divides by
                    ' nPeriods, so the deviations need the same divisor for the ratio to stay
                    ' within -1 and 1.
                    afCorrelation(nRec) = afCovariance(nRec) / (afStdDev1(nRec) * afStdDev2(nRec))
                Else
                    afCorrelation(nRec) = 0
                End If

                ' Rounding in Single can push the ratio just past 1 or -1; clamping keeps the
                ' output in range.
                If afCorrelation(nRec) > 1 Then
                    afCorrelation(nRec) = 1
                End If

                If afCorrelation(nRec) < -1 Then
                    afCorrelation(nRec) = -1
                End If

            Next nRec

            'Success
            indCorrelation = True

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeExceptionInfo)
        End Try

    End Function
#End Region

#Region "indCorrelationNormalized "
    Public Overrides Function indCorrelationNormalized(ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
                                             ByVal afTargetClose() As Single, ByVal afReferenceClose() As Single, _
                                             ByVal nPeriods As Integer, ByRef afCorrelation() As Single) As Boolean


        'This indicator accepts the close prices of the target instrument and reference instruments as afTargetClose() and
        'afReferenceClose() respectively. These values are not used directly for correlation calcuation. This indicator 
        'first calculates the percent price change for the closes prices, afTargetROC() and afReferenceROC(), 
        'and will use these derived values for the correlation calculation.

        Dim bSuccess As Boolean
        Dim afTargetROC(), afReferenceROC() As Single 'arrays to store ROCs of the target and reference instruments
        Dim nRec As Integer

        Dim strNativeExceptionInfo As String = String.Empty

        Try

            'error check for 0 records
            If nNumRec <= 0 Then
                ' nNumRec - 1 records are passed on below, so at least one record is required.
                indCorrelationNormalized = False
                Exit Function
            End If

            'making sure the target and reference close arrays are of the same size
            If ((afTargetClose Is Nothing) OrElse (afReferenceClose Is Nothing)) OrElse (afTargetClose.Length <> afReferenceClose.Length) Then
                ' Both close series must exist and have the same length, since records are paired
                ' by index.
                indCorrelationNormalized = False
                Exit Function
            End If

            'Getting the ROCs for the target and reference instrucments! nPeriods = 1 for calculating the day by day ROCs
            bSuccess = indPriceRateOfChange(nStartRec, nNumRec, afTargetClose, 1, afTargetROC)
            ' nPeriods of 1 compares each close with the one before it.
            If bSuccess = False Then
                indCorrelationNormalized = False
                Exit Function
            End If

            bSuccess = indPriceRateOfChange(nStartRec, nNumRec, afReferenceClose, 1, afReferenceROC)
            If bSuccess = False Then
                indCorrelationNormalized = False
                Exit Function
            End If

            'The LookBack for the STDDEV, AVG and Covariance functions used for the correlation calculation is set to
            'nStartRec+nPeriods-1. For the records with index less than nStartRec+nPeriods2-1, the function
            'ta_STDDEV() sets the 'FLT_MIN' values in the afStdDev array. This in turn makes Covariance function to
            'store 'FLT_MIN' values in the afCovariance array! This check has been added because we don't want the correlation
            'function to muddle with 'FLT_MIN' values

            For nRec = nStartRec To nNumRec - 1
                ' Marker values are set to 0 so the -3.4E+38 floor does not enter the running sums
                ' of the covariance and deviations.
                If afTargetROC(nRec) = FLT_FLOOR Then afTargetROC(nRec) = 0

                If afReferenceROC(nRec) = FLT_FLOOR Then afReferenceROC(nRec) = 0
            Next nRec

            'Using the previously used indCorrelation to calculate the correlation
            bSuccess = indCorrelation(nStartRec + 1, nNumRec - 1, afTargetROC, _
                                        afReferenceROC, nPeriods, afCorrelation)

            ' Correlation starts one record later, at nStartRec + 1, because the first one-period
            ' change has no earlier close. afCorrelation(nStartRec) is left at 0 by the
            ' reallocation in indCorrelation.
            indCorrelationNormalized = bSuccess

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeExceptionInfo)
        End Try

    End Function
#End Region

#End Region

#Region "indStochastic"
    '----------------------------------------------------------
    ' CALCULATES VARIABLE indStochastic
    '----------------------------------------------------------
    Public Overrides Function indStochastic(ByVal lStartRec As Integer, _
                                            ByVal lNumRec As Integer, _
                                            ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, _
                                            ByVal nPeriodK As Integer, ByVal nPeriodKslow As Integer, ByVal nPeriodD As Integer, _
                                            ByRef afKPerc() As Single, ByRef afDPerc() As Single) As Boolean

        Dim strNativeExceptionInfo As String = String.Empty

        Try
            ' check for calculation limits
            If lNumRec <= 0 Then Exit Function

            ' Each of the three periods must lie between 1 and the last record index; any failure
            ' exits with False before the outputs are resized.
            If (nPeriodK > (lStartRec + lNumRec - 1) Or (nPeriodK <= 0)) Then Exit Function
            If (nPeriodKslow > (lStartRec + lNumRec - 1) Or (nPeriodKslow <= 0)) Then Exit Function
            If (nPeriodD > (lStartRec + lNumRec - 1) Or (nPeriodD <= 0)) Then Exit Function

            ' redim to conform to other indicator allocation of array elements
            ReDim Preserve afKPerc(0 To (lStartRec + lNumRec - 1))
            ReDim Preserve afDPerc(0 To (lStartRec + lNumRec - 1))

            ' Both outputs are resized first so that the records from lStartRec exist when written.
            ' Preserve keeps values below lStartRec.
            indStochastic = CBool(indStochasticCPP(afHigh, afLow, afClose,
                                                    nPeriodK, nPeriodKslow, nPeriodD, afKPerc, afDPerc,
                                                    lNumRec, lStartRec))

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeExceptionInfo)
        End Try

    End Function
#End Region

#Region "indTrix "
    Public Overrides Function indTrix(ByVal lStartRec As Integer, _
                                        ByVal lNumRec As Integer, _
                                        ByRef afClose() As Single, ByVal nPeriods As Integer, _
                                        ByRef afTrix() As Single) As Boolean

        Dim strNativeExceptionInfo As String = String.Empty

        Try
            If lNumRec <= 0 Then Exit Function

            ReDim Preserve afTrix(0 To (lStartRec + lNumRec - 1))
            ' Only lNumRec is checked here; nPeriods is passed on as given.
            indTrix = CBool(indTrixCPP(afClose, nPeriods, afTrix, lNumRec, lStartRec))

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeExceptionInfo)
        End Try

    End Function
#End Region

#Region "indTrixMomentum "
    Public Overrides Function indTrixMomentum(ByVal lStartRec As Integer, _
                                                ByVal lNumRec As Integer, _
                                                ByRef afClose() As Single, ByVal nPeriods As Integer, _
                                                ByRef afTrixMomentum() As Single) As Boolean

        Dim strNativeExceptionInfo As String = String.Empty

        Try
            ' check for calculation limits
            If lNumRec <= 0 Then Exit Function
            If (nPeriods > (lStartRec + lNumRec - 1) Or (nPeriods <= 0)) Then Exit Function

            ' change redim to match what the ta_lib standard timeseries do
            ReDim Preserve afTrixMomentum(0 To lStartRec + lNumRec - 1)

            indTrixMomentum = CBool(indTrixMomentumCPP(afClose, nPeriods,
                                                        afTrixMomentum, lNumRec, lStartRec))

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeExceptionInfo)
        End Try

    End Function
#End Region

#Region "indTrueRange "
    ''' <summary>
    ''' True range per record; the output keeps earlier values through Preserve.
    ''' </summary>
    Public Overrides Function indTrueRange(ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
                                                ByRef afHigh() As Single, ByRef afLow() As Single, ByRef afClose() As Single, _
                                                ByRef afTrueRange() As Single) As Boolean

        '        From: Technical Analysis from A to Z, 2001
        '        by Steven B. Achelis
        '        TRUE RANGE

        '        'True Range. The greatest of the following: 
        '        'a) Current High less the current Low. 
        '        'b) The absolute value of the current High less the previous Close. 
        '        'c) The absolute value of the current Low less the previous Close.

        Dim nRec As Integer

        Dim strNativeExceptionInfo As String = String.Empty

        Try
            If nNumRec <= 0 Then
                indTrueRange = False
                Exit Function
            End If

            ReDim Preserve afTrueRange(0 To (nStartRec + nNumRec - 1))

            ' The first record has no previous close in range, so its true range is high minus
            ' low.
            afTrueRange(nStartRec) = afHigh(nStartRec) - afLow(nStartRec)

            For nRec = nStartRec + 1 To nStartRec + nNumRec - 1
                ' Previous close below the low extends the range down to it. High 10, low 8,
                ' previous close 6 gives 4.
                If afClose(nRec - 1) < afLow(nRec) Then
                    afTrueRange(nRec) = afHigh(nRec) - afClose(nRec - 1)
                ElseIf afClose(nRec - 1) > afHigh(nRec) Then
                    ' Previous close above the high extends the range up to it. High 10, low 8,
                    ' previous close 12 gives 4.
                    afTrueRange(nRec) = afClose(nRec - 1) - afLow(nRec)
                Else
                    ' With the previous close inside the bar, high minus low is the largest of the
                    ' three.
                    afTrueRange(nRec) = afHigh(nRec) - afLow(nRec)
                End If
            Next nRec

            indTrueRange = True

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeExceptionInfo)
        End Try

    End Function
#End Region

#Region "indVariance "
    ''' <summary>
    ''' Population variance over trailing windows, using running sums so each record costs a
    ''' constant amount of work.
    ''' </summary>
    Public Overrides Function indVariance(ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
                                          ByRef afData() As Single, ByVal nPeriods As Integer, _
                                          ByRef afVariance() As Single) As Boolean

        Dim nEndRec As Integer
        Dim nRec As Integer
        Dim dSum, dSumSqr As Double

        Dim strNativeExceptionInfo As String = String.Empty

        Try
            'Error Check
            If nNumRec <= 0 Then
                indVariance = False
                Exit Function
            End If

            'Error Check
            If nPeriods < 1 Then
                indVariance = False
                Exit Function
            End If

            'Resize output array to accomodate output values
            ReDim Preserve afVariance(0 To (nStartRec + nNumRec - 1))

            'Fill with 'FLT_FLOOR' values
            'Variance is defined only for records which have 'nPeriods'
            'records before them [including 'nPeriods'th record which is considered
            'as starting record]
            'So make records with indices less than 'nStartRec + nPeriods - 1' invalid
            nEndRec = System.Math.Min(nStartRec + nNumRec - 1, nStartRec + nPeriods - 1)
            ' Accumulates the first window and marks its records. The last of them, nStartRec +
            ' nPeriods - 1, is overwritten below once the window is full.
            For nRec = nStartRec To nEndRec
                dSum += afData(nRec)
                dSumSqr += (afData(nRec) * afData(nRec))
                afVariance(nRec) = FLT_FLOOR
            Next nRec

            If (nStartRec + nPeriods - 1) <= (nStartRec + nNumRec - 1) Then
                ' Population variance from running sums: (sum of squares - sum * sum / n) / n. For
                ' 2, 4, 6 with n 3: (56 - 144 / 3) / 3 = 8 / 3, about 2.667. When nNumRec <
                ' nPeriods this is skipped and every record stays marked.
                afVariance(nStartRec + nPeriods - 1) = CSng((dSumSqr - (dSum * dSum) / nPeriods) / nPeriods)

                ' Cancellation in the subtraction can leave a tiny negative result; clamping to 0
                ' keeps the square root in indStdDevSample from returning NaN.
                If (afVariance(nStartRec + nPeriods - 1) < 0) Then
                    afVariance(nStartRec + nPeriods - 1) = 0
                End If
            End If

            'Calculation
            For nRec = (nStartRec + nPeriods) To (nStartRec + nNumRec - 1)
                ' Slide the window one record: drop nRec - nPeriods and add nRec, so the sums
                ' cover nRec - nPeriods + 1 through nRec.
                dSum -= afData(nRec - nPeriods)
                dSum += afData(nRec)

                dSumSqr -= (afData(nRec - nPeriods) * afData(nRec - nPeriods))
                dSumSqr += (afData(nRec) * afData(nRec))

                afVariance(nRec) = CSng((dSumSqr - (dSum * dSum) / nPeriods) / nPeriods)

                If (afVariance(nRec) < 0) Then
                    afVariance(nRec) = 0
                End If
            Next nRec

            'Success
            indVariance = True

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeExceptionInfo)
        End Try

    End Function
#End Region

#Region "indCoVariance "
    Public Overrides Function indCoVariance(ByVal nStartRec As Integer, ByVal nNumRec As Integer, _
                                            ByVal afData1() As Single, ByVal afData2() As Single, _
                                            ByVal nPeriods As Integer, _
                                            ByRef afCoVariance() As Single) As Boolean

        Dim nEndRec As Integer
        Dim nRec As Integer
        Dim dSum1, dSum2, dSumProduct As Double

        Dim strNativeExceptionInfo As String = String.Empty

        Try
            'Error Check
            If nNumRec <= 0 Then
                indCoVariance = False
                Exit Function
            End If

            'Error Check
            If nPeriods < 1 Then
                indCoVariance = False
                Exit Function
            End If

            'Resize output array to accomodate output values
            ReDim Preserve afCoVariance(0 To (nStartRec + nNumRec - 1))

            'Fill with 'FLT_FLOOR' values
            'Variance is defined only for records which have 'nPeriods'
            'records before them [including 'nPeriods'th record which is considered
            'as starting record]
            'So make records with indices less than 'nStartRec + nPeriods - 1' invalid
            nEndRec = System.Math.Min(nStartRec + nNumRec - 1, nStartRec + nPeriods - 1)
            For nRec = nStartRec To nEndRec
                dSum1 += afData1(nRec)
                dSum2 += afData2(nRec)
                dSumProduct += (afData1(nRec) * afData2(nRec))
                afCoVariance(nRec) = FLT_FLOOR
            Next nRec

            If (nStartRec + nPeriods - 1) <= (nStartRec + nNumRec - 1) Then
                ' Same formula with cross products. There is no clamp here because covariance may
                ' be negative: 1, 2, 3 against 3, 2, 1 with n 3 gives (10 - 36 / 3) / 3, about
                ' -0.667.
                afCoVariance(nStartRec + nPeriods - 1) = CSng((dSumProduct - (dSum1 * dSum2) / nPeriods) / nPeriods)
            End If

            'Calculation
            For nRec = (nStartRec + nPeriods) To (nStartRec + nNumRec - 1)
                ' The window moves as in indVariance; all three sums drop the same leaving record.
                dSum1 -= afData1(nRec - nPeriods)
                dSum1 += afData1(nRec)

                dSum2 -= afData2(nRec - nPeriods)
                dSum2 += afData2(nRec)

                dSumProduct -= (afData1(nRec - nPeriods) * afData2(nRec - nPeriods))
                dSumProduct += (afData1(nRec) * afData2(nRec))

                afCoVariance(nRec) = CSng((dSumProduct - (dSum1 * dSum2) / nPeriods) / nPeriods)
            Next nRec

            'Success
            indCoVariance = True

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeExceptionInfo)
        End Try

    End Function
#End Region

#Region "indVolAccumulation "
    Public Overrides Function indVolAccumulation(ByVal lStartRec As Integer, _
                                                 ByVal lNumRec As Integer, _
                                                 ByRef afOpen() As Single, ByRef afHigh() As Single, _
                                                 ByRef afLow() As Single, ByRef afClose() As Single, _
                                                 ByRef afVolume() As Single, ByVal nPeriods As Integer, _
                                                 ByVal nType As Integer, ByRef afVolAccumulation() As Single) As Boolean

        Dim strNativeExceptionInfo As String = String.Empty

        Try
            If lNumRec <= 0 Then Exit Function

            ReDim Preserve afVolAccumulation(0 To lStartRec + lNumRec - 1)

            ' Arguments go open, close, high, low, volume, which differs from this method's
            ' parameter order; the positional order here decides which series the routine reads.
            ' nType comes after lNumRec.
            indVolAccumulation = CBool(indVolAccumulationCPP(afOpen, afClose, afHigh, _
                                                              afLow, afVolume, nPeriods, afVolAccumulation, lNumRec, nType, lStartRec))

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeExceptionInfo)
        End Try

    End Function
#End Region

#Region "indVolOsc "
    Public Overrides Function indVolOsc(ByVal lStartRec As Integer, _
                                        ByVal lNumRec As Integer, _
                                        ByRef afVolume() As Single, ByVal nPeriods1 As Integer, _
                                        ByVal nPeriods2 As Integer, ByRef afVolOsc() As Single) As Boolean

        'Reference/Implementation - Technical Analysis From A To Z [Second Edition] - Steven B. Achelis

        Dim strNativeExceptionInfo As String = String.Empty

        Try
            If lNumRec <= 0 Then Exit Function

            ReDim Preserve afVolOsc(0 To lStartRec + lNumRec - 1)
            indVolOsc = CBool(indVolOscCPP(afVolume, nPeriods1, nPeriods2, _
                                         afVolOsc, lNumRec, lStartRec))

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeExceptionInfo)
        End Try

    End Function
#End Region

#Region "indWeightedMovAvg "
    Public Overrides Function indWeightedMovAvg(ByVal lStartRec As Integer, ByVal lNumRec As Integer, _
                                                ByRef afData() As Single, ByVal nPeriods As Integer, _
                                                ByRef afWeightedMovAvg() As Single) As Boolean

        Dim strNativeExceptionInfo As String = String.Empty

        Try
            If lNumRec <= 0 Then Exit Function

            ReDim Preserve afWeightedMovAvg(0 To lStartRec + lNumRec - 1)
            indWeightedMovAvg = CBool(indWeightedMovAvgCPP(afData, nPeriods, _
                                                            afWeightedMovAvg, lNumRec, lStartRec))

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeExceptionInfo)
        End Try

    End Function
#End Region

#Region "indWillR "
    '----------------------------------------------------------
    ' CALCULATES VARIABLE indWillR
    '----------------------------------------------------------
    Public Overrides Function indWillR(ByVal lStartRec As Integer, _
                                       ByVal lNumRec As Integer, ByRef afHigh() As Single, _
                                       ByRef afLow() As Single, ByRef afClose() As Single, _
                                       ByVal nPeriods As Integer, ByRef afWILLR() As Single) As Boolean
        Dim i As Integer
        Dim strNativeExceptionInfo As String = String.Empty

        Try
            If lNumRec <= 0 Then Exit Function

            ReDim Preserve afWILLR(0 To lStartRec + lNumRec - 1)
            indWillR = CBool(indWILLRCPP(afHigh, afLow, afClose, nPeriods, afWILLR, lNumRec, lStartRec))

            ' negate return values
            For i = lStartRec To lStartRec + lNumRec - 1
                ' Values are negated, so 80 from the routine is reported as -80. This runs
                ' whatever result the routine returned.
                afWILLR(i) = -afWILLR(i)
            Next i

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeExceptionInfo)
        End Try

    End Function
#End Region

#Region "indMin "
    Public Overrides Function indMin(ByVal nStartRec As Integer, _
                                              ByVal nNumRec As Integer, _
                                              ByRef afValues() As Single) As Single

        Dim nRec As Integer
        Dim fMin As Single

        Dim strNativeExceptionInfo As String = String.Empty

        Try
            'Error Check
            If nNumRec <= 0 Then
                ' Returns 0, the default Single, here and after a logged exception.
                Exit Function
            End If

            'Retreive minimum value
            fMin = afValues(nStartRec)
            For nRec = nStartRec + 1 To nStartRec + nNumRec - 1
                If afValues(nRec) < fMin Then
                    fMin = afValues(nRec)
                End If
            Next nRec
            indMin = fMin

        Catch e As Exception When ZenveLor.modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strNativeExceptionInfo)
            ZenveLor.modOTError.LogError(e, Err.Number, Err.Description, e.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeExceptionInfo)
        End Try

    End Function
#End Region

#End Region


#Region "Protected Methods"

#End Region

End Class
