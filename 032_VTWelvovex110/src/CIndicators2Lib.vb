' Composite indicator calculations built on the primitives of a ZenveLor.CIndicatorLibBase that
' the caller passes in: rates of change, simple and exponential moving averages, and RSI.
' indKnowSureThing combines four smoothed rates of change. indKnowSureThingHistoGram builds on it
' by averaging that line exponentially twice and subtracting, and
' indRelativeStrengthIndexMovingAverage smooths an RSI. Each function works in absolute record
' indices from nStartRec, fills warm-up records with Single.MinValue, returns False on too little
' data or a failed step, and logs exceptions that pass the native filter. The class keeps no state
' between calls.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CIndicators2Lib
   ''' <summary>
   ''' Takes four price rates of change of afClose, averages each with a simple moving average, and
   ''' sums them with weights 1 to 4 into afIndicator, which is indexed by absolute record number.
   ''' Returns False without filling afIndicator when there are no records, too few records, or any
   ''' library failure.
   ''' </summary>
   Public Function indKnowSureThing( _
            ByVal nStartRec As Integer, _
            ByVal nNumRec As Integer, _
            ByVal afClose() As Single, _
            ByVal nP1 As Integer, _
            ByVal nP2 As Integer, _
            ByVal nP3 As Integer, _
            ByVal nP4 As Integer, _
            ByVal nP5 As Integer, _
            ByVal nP6 As Integer, _
            ByRef afIndicator() As Single, _
            ByVal oIndicators As ZenveLor.CIndicatorLibBase) As Boolean
      '--- purpose: calculate Know Sure Thing Indicator
      '    parameters: - nStartRec = first record of data to calculate
      '                - nNumRec = total # of data to calculate
      '                - afClose = array containing close
      '                - other params = indicator parameters
      '                - oIndicator is an instance of the indicator library to use
      '    returns: true= successful, false = error caculating indicator
      Dim bRetVal As Boolean, afROC1() As Single, afROC2() As Single
      Dim afROC3() As Single, afROC4() As Single, afSMA1() As Single
      Dim afSMA2() As Single, afSMA3() As Single, afSMA4() As Single
      Dim I As Integer, nRec As Integer
      Dim sErrorString As String = String.Empty
      Try
         ' A zero or negative count leaves at once with False.
         If nNumRec <= 0 Then Exit Function
         ' Rate-of-change lengths 1 to 3 are each smoothed over nP5 and the fourth over nP6. For
         ' example, 10, 15, 20, 30, 9 and 6 give max(19, 24, 29, 36) = 36.
         Dim iMaxPeriod As Integer = Math.Max( _
                     Math.Max(nP1 + nP5, nP2 + nP5), _
                     Math.Max(nP3 + nP5, nP4 + nP6))
         If nNumRec < iMaxPeriod Then Exit Function
         ' Each step below exits on failure, so reaching a later step means every earlier one
         ' succeeded and the And with bRetVal changes nothing.
         bRetVal = oIndicators.indPriceRateOfChange(nStartRec, nNumRec, _
                     afClose, nP1, afROC1)
         If Not bRetVal Then Exit Function
         bRetVal = bRetVal And oIndicators.indPriceRateOfChange(nStartRec, nNumRec, _
                     afClose, nP2, afROC2)
         If Not bRetVal Then Exit Function
         bRetVal = bRetVal And oIndicators.indPriceRateOfChange(nStartRec, nNumRec, _
                     afClose, nP3, afROC3)
         If Not bRetVal Then Exit Function
         bRetVal = bRetVal And oIndicators.indPriceRateOfChange(nStartRec, nNumRec, _
                     afClose, nP4, afROC4)
         If Not bRetVal Then Exit Function
         ' The average starts nP1 records later and covers nP1 fewer, which skips the rate of
         ' change's own warm-up. With nP1 = 10 it begins at record 10.
         bRetVal = bRetVal And oIndicators.indSimpleMovAvg(nStartRec + nP1, nNumRec - nP1, _
                     afROC1, nP5, afSMA1)
         If Not bRetVal Then Exit Function
         ' Marks the skipped leading entries with Single.MinValue; this loop counts from index 0,
         ' not from nStartRec.
         For I = 0 To nP1 - 1
            afSMA1(I) = Single.MinValue
         Next I
         bRetVal = bRetVal And oIndicators.indSimpleMovAvg(nStartRec + nP2, nNumRec - nP2, _
                     afROC2, nP5, afSMA2)
         If Not bRetVal Then Exit Function
         For I = 0 To nP2 - 1
            afSMA2(I) = Single.MinValue
         Next I
         bRetVal = bRetVal And oIndicators.indSimpleMovAvg(nStartRec + nP3, nNumRec - nP3, _
                     afROC3, nP5, afSMA3)
         If Not bRetVal Then Exit Function
         For I = 0 To nP3 - 1
            afSMA3(I) = Single.MinValue
         Next I
         ' The fourth series is smoothed with nP6 rather than nP5.
         bRetVal = bRetVal And oIndicators.indSimpleMovAvg(nStartRec + nP4, nNumRec - nP4, _
                     afROC4, nP6, afSMA4)
         If Not bRetVal Then Exit Function
         For I = 0 To nP4 - 1
            afSMA4(I) = Single.MinValue
         Next I
         ' Do final calcs
         Erase afROC1
         Erase afROC2
         Erase afROC3
         Erase afROC4
         ' Sized to nStartRec + nNumRec so indices are absolute record numbers, matching the
         ' averaged arrays.
         ReDim afIndicator(nStartRec + nNumRec - 1)
         ' The first iMaxPeriod records from nStartRec get Single.MinValue, because at least one
         ' of the averages has no value yet there.
         For nRec = nStartRec To nStartRec + iMaxPeriod - 1
            afIndicator(nRec) = Single.MinValue
         Next nRec
         ' Weighted sum; for example, averages of 1.0, 2.0, 3.0 and 4.0 give 1 + 4 + 9 + 16 = 30.
         For nRec = nStartRec + iMaxPeriod To nStartRec + nNumRec - 1
            afIndicator(nRec) = afSMA1(nRec) + 2 * afSMA2(nRec) + _
                        3 * afSMA3(nRec) + 4 * afSMA4(nRec)
         Next nRec
         indKnowSureThing = True
      Catch exception As System.Exception When modOTError.FilterNativeException _
                  (System.Runtime.InteropServices.Marshal.GetExceptionPointers, _
                   sErrorString)
         ' An exception that passes the native filter is logged, and the function returns False.
         LogError(exception, Err.Number, Err.Description, _
            exception.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrorString, False)
      End Try
   End Function
   ''' <summary>
   ''' Takes exponential averages of the KST line over nPeriods1 and nPeriods2 and subtracts them.
   ''' It needs iMaxPeriod plus the longer of the two periods, which with the defaults is 36 + 13 =
   ''' 49 records.
   ''' </summary>
   Public Function indKnowSureThingHistoGram( _
            ByVal nStartRec As Integer, _
            ByVal nNumRec As Integer, _
            ByVal afClose() As Single, _
            ByVal nP1 As Integer, _
            ByVal nP2 As Integer, _
            ByVal nP3 As Integer, _
            ByVal nP4 As Integer, _
            ByVal nP5 As Integer, _
            ByVal nP6 As Integer, _
            ByVal nPeriods1 As Integer, _
            ByVal nPeriods2 As Integer, _
            ByRef afIndicator() As Single, _
            ByVal oIndicators As ZenveLor.CIndicatorLibBase) As Boolean
      '--- purpose: calculate Know Sure Thing HistoGram Indicator
      '    parameters: - nStartRec = first record of data to calculate
      '                - nNumRec = total # of data to calculate
      '                - afClose = array containing close
      '                - other params = indicator parameters
      '                - oIndicator is an instance of the indicator library to use
      '    returns: true= successful, false = error caculating indicator
      Dim bRetVal As Boolean, afKST() As Single, afKSTMA1() As Single
      Dim afKSTMA2() As Single, I As Integer, nRec As Integer
      Dim afKST2() As Single
      Dim sErrorString As String = String.Empty
      Try
         Dim iMaxPeriod As Integer = _
               Math.Max(Math.Max(nP1 + nP5, nP2 + nP5), _
               Math.Max(nP3 + nP5, nP4 + nP6))
         Dim nTotalPeriod As Integer = iMaxPeriod + _
               Math.Max(nPeriods1, nPeriods2)
         If nNumRec < nTotalPeriod Then Exit Function
         ' The KST line is computed here and again below into afKST2, and each copy feeds one of
         ' the two averages.
         bRetVal = indKnowSureThing(nStartRec, nNumRec, afClose, _
                     nP1, nP2, nP3, nP4, nP5, nP6, afKST, oIndicators)
         If Not bRetVal Then Exit Function
         ' Starts the average at the first KST record that has a value, skipping the
         ' Single.MinValue warm-up.
         bRetVal = oIndicators.indExpMovAvg(nStartRec + iMaxPeriod, _
                     nNumRec - iMaxPeriod, afKST, nPeriods1, afKSTMA1)
         If Not bRetVal Then Exit Function
         bRetVal = indKnowSureThing(nStartRec, nNumRec, afClose, _
                     nP1, nP2, nP3, nP4, nP5, nP6, afKST2, oIndicators)
         If Not bRetVal Then Exit Function
         bRetVal = oIndicators.indExpMovAvg(nStartRec + iMaxPeriod, _
                     nNumRec - iMaxPeriod, afKST2, nPeriods2, afKSTMA2)
         If Not bRetVal Then Exit Function
         ' Do final calcs
         ReDim afIndicator(nStartRec + nNumRec - 1)
         ' Entries before nTotalPeriod get Single.MinValue; with the defaults and nStartRec 0
         ' these are records 0 to 48.
         For nRec = nStartRec To nStartRec + nTotalPeriod - 1
            afIndicator(nRec) = Single.MinValue
         Next nRec
         For nRec = nStartRec + nTotalPeriod To nStartRec + nNumRec - 1
            ' Positive when the nPeriods1 average is above the nPeriods2 average. When the two
            ' periods are equal, as in the defaults, both averages come from the same KST values.
            afIndicator(nRec) = afKSTMA1(nRec) - afKSTMA2(nRec)
         Next nRec
         ' bRetVal is True here, because every failure path has already exited.
         indKnowSureThingHistoGram = bRetVal
      Catch exception As System.Exception When modOTError.FilterNativeException _
                (System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrorString)
         LogError(exception, Err.Number, Err.Description, _
            exception.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrorString, False)
      End Try
   End Function
   ''' <summary>
   ''' Writes a simple moving average, over nMAPeriods, of the RSI of afClose straight into
   ''' afIndicator.
   ''' </summary>
   Public Function indRelativeStrengthIndexMovingAverage( _
            ByVal nStartRec As Integer, _
            ByVal nNumRec As Integer, _
            ByVal afClose() As Single, _
            ByVal nRSPeriods As Integer, _
            ByVal nMAPeriods As Integer, _
            ByRef afIndicator() As Single, _
            ByVal oIndicators As ZenveLor.CIndicatorLibBase) As Boolean
      '--- purpose: calculate Relative Strength Index Moving Average Indicator
      '    parameters: - nStartRec = first record of data to calculate
      '                - nNumRec = total # of data to calculate
      '                - afClose = array containing close
      '                - other params = indicator parameters
      '                - oIndicator is an instance of the indicator library to use
      '    returns: true= successful, false = error caculating indicator
      Dim bRetVal As Boolean, afRSI() As Single, I As Integer
      Dim sErrorString As String = String.Empty
      Try
         ' Needs at least nRSPeriods + nMAPeriods records, for example 14 + 9 = 23.
         If nNumRec < nRSPeriods + nMAPeriods Then Exit Function
         bRetVal = oIndicators.indRelStrengthIndex(nStartRec, nNumRec, _
                     afClose, nRSPeriods, afRSI)
         If Not bRetVal Then Exit Function
         ' The average starts after the RSI's nRSPeriods warm-up records.
         bRetVal = oIndicators.indSimpleMovAvg(nStartRec + nRSPeriods, _
                     nNumRec - nRSPeriods, afRSI, nMAPeriods, afIndicator)
         If Not bRetVal Then Exit Function
         ' Marks nRSPeriods + 1 leading entries, from nStartRec through nStartRec + nRSPeriods
         ' inclusive, with Single.MinValue. With nRSPeriods = 14 and nStartRec 0, that is indices
         ' 0 to 14.
         For I = nStartRec To nStartRec + nRSPeriods
            afIndicator(I) = Single.MinValue
         Next I
         indRelativeStrengthIndexMovingAverage = bRetVal
      Catch exception As System.Exception When modOTError.FilterNativeException _
                (System.Runtime.InteropServices.Marshal.GetExceptionPointers, sErrorString)
         LogError(exception, Err.Number, Err.Description, _
            exception.StackTrace & vbNewLine & vbNewLine & _
            "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sErrorString, False)
      End Try
   End Function
End Class
