' Builds derived price series from other series and clears a series' stored data. CreateSpreadDP
' lines up two input series on their shared dates and combines each pair of opens and closes with
' weights, using one of six operator codes. It keeps the weights and copies of both legs, which
' the pair properties later read back. CreateCCDP joins a list of contract series into one
' continuous series, with each contract cut off at its fnDate. It can shift earlier prices at each
' roll so they line up with the next contract. Dispose and RemoveCalculations change the price
' arrays and the calculation collection only while holding the moDataLock writer lock.
Option Strict Off
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Diagnostics
Imports System.Threading
Imports VB = Microsoft.VisualBasic

Imports VelnoMex
Imports ZenveLor
Imports VTLanguage110
Imports VTIndi110
Imports VTStop110
Imports VTGraph110
Imports VTDataStoreAPI110

Partial Public Class CDP
    Inherits COTDPBase

#Region " Local Constants "
    ''' <summary>
    ''' Starting record capacity for a continuous series. CreateCCDP doubles it whenever it fills,
    ''' so 200 grows to 400 and then 800. At the end it trims the series to the records actually
    ''' written.
    ''' </summary>
    Private Const DEF_CC_DP_SIZE As Integer = 200
#End Region

#Region " Class Variable Declarations "
    'Closing Data Definitions.
    'Arrays are numbered from 0.

#End Region


#Region " RemoveCalculation "
    ''' <summary>
    ''' Disposes calculations and removes them from mcolCalculations. When bIncludeNative is False,
    ''' zig-zag and trend-line calculations stay in place and every other calculation is removed.
    ''' </summary>
    Public Overrides Sub RemoveCalculations(bIncludeNative As Boolean)
        Dim sCurrentBug As String = String.Empty
        Try

            ' IDs are collected here and removed after the loop ends, so the collection is not
            ' changed while its Values are being enumerated.
            Dim colCalcIDs As New Collections.Specialized.StringCollection()

            moDataLock.AcquireWriterLock(TIMEOUT)
            Try

                For Each oCalc As INSCalculations In mcolCalculations.Values
                    ' Each calculation that passes this test is removed, and it is disposed too if
                    ' it implements IDisposable.
                    If bIncludeNative = True OrElse (Not TypeOf oCalc Is VTIndi110.CCalc_DPZigZags AndAlso Not TypeOf oCalc Is VTIndi110.CCalc_DPTrendLines) Then
                        colCalcIDs.Add(oCalc.UniqueID)

                        If TypeOf oCalc Is IDisposable Then
                            DirectCast(oCalc, IDisposable).Dispose()
                        End If
                    End If
                Next oCalc

                ' When everything is removed, one Clear call replaces the removals by ID.
                If bIncludeNative Then
                    mcolCalculations.Clear()
                Else
                    For Each sID As String In colCalcIDs
                        mcolCalculations.Remove(sID)
                    Next sID
                End If

            Finally
                moDataLock.ReleaseWriterLock()
            End Try

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentBug)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentBug, False)
        End Try

    End Sub

#End Region

#Region " Dispose "
    ''' <summary>
    ''' Empties every price array, drops all calculations including the native ones, and resets the
    ''' OHLC flags, all under one writer lock. The object stays usable afterwards, with zero
    ''' records.
    ''' </summary>
    Public Shadows Sub Dispose() Implements IDisposable.Dispose
        Dim sCurrentBug As String = String.Empty
        Try
            moDataLock.AcquireWriterLock(TIMEOUT)
            Try
                mlNumRec = 0

                mafOpen = Nothing
                ' ReDim to -1 leaves an empty array rather than Nothing. Code that later reads
                ' Length or loops over the array sees zero elements and does not hit a null.
                ReDim mafOpen(-1)
                mafHigh = Nothing
                ReDim mafHigh(-1)
                mafLow = Nothing
                ReDim mafLow(-1)
                mafClose = Nothing
                ReDim mafClose(-1)
                mafVolume = Nothing
                ReDim mafVolume(-1)
                madDate = Nothing
                ReDim madDate(-1)
                ' Close dates are cleared only when a period is set and that period is not time
                ' based.
                If Not moPeriod Is Nothing Then
                    If Not moPeriod.TimeBased Then
                        madCloseDate = Nothing
                        ReDim madCloseDate(-1)
                    End If
                End If
                mafOpenInt = Nothing
                ReDim mafOpenInt(-1)
                malTBO = Nothing
                ReDim malTBO(-1)

                ' This call takes the writer lock again from the same thread that already holds it
                ' here.
                RemoveCalculations(True)

                ' Marks the data as OHLC but not yet calculated, so a later fill starts from a
                ' fresh state.
                mbOHLC = True
                mbOHLCCalculated = False

            Finally
                moDataLock.ReleaseWriterLock()
            End Try
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentBug)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentBug, False)
        End Try
    End Sub

#End Region

#Region " Spread Creation "
    '===================================================================================================================
    '
    '                               Functions to Create Spread and Continuous Contracts
    '
    '===================================================================================================================
    Public Function CreateSpreadDpVB60(ByVal oDP1 As IOTDP, ByVal oDP2 As IOTDP, ByVal sSymbol As String, _
                   ByVal nSymbolType As enuSymbolType, ByVal nPeriod As enuPeriodicity, _
                    ByVal nOperator As Integer, ByVal fWeight1 As Single, ByVal fWeight2 As Single, oDPMgr As IOTDPMgr) As IOTDP
        ' Instance entry point that passes every argument on to the shared CreateSpreadDP. The
        ' instance it is called on plays no part in the result.
        Dim sCurrentBug As String = String.Empty
        Try


            Return CreateSpreadDP(oDP1, oDP2, sSymbol, nSymbolType, nPeriod, nOperator, fWeight1, fWeight2, oDPMgr)

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentBug)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentBug, False)
        End Try

    End Function
    ''' <summary>
    ''' Returns Nothing unless the periodicity is daily or weekly, both legs have records in that
    ''' periodicity, and the legs share a date both near their start and near their end. Otherwise
    ''' the result has one bar for each date found in both legs, built from their weighted opens and
    ''' closes.
    ''' </summary>
    Public Shared Function CreateSpreadDP(ByVal oDP1 As IOTDP, ByVal oDP2 As IOTDP, ByVal sSymbol As String, _
                    ByVal nSymbolType As enuSymbolType, ByVal nPeriod As enuPeriodicity, _
                    ByVal nOperator As Integer, ByVal fWeight1 As Single, ByVal fWeight2 As Single, oDPMgr As IOTDPMgr) As IOTDP

        Dim nOpen As Single
        Dim nClose As Single
        Dim sCurrentBug As String = String.Empty
        Try
            Dim nDp1 As Integer
            Dim nDP2 As Integer
            Dim nDp1Last As Integer
            Dim nDP2Last As Integer
            Dim nStart1 As Integer
            Dim nStart2 As Integer
            Dim nHigh As Single
            Dim nLow As Single
            Dim fVolume As Single
            Dim dDate1 As Date
            Dim dDate2 As Date
            Dim fTickSize As Double
            Dim afRatios() As Single
            Dim alTBO() As Integer
            Dim nRec As Integer
            Dim oDP As CDP
            Dim lPadSize As Integer
            Dim Dbfmerge As StreamWriter
            Dim sFile As String
            Dim sLine As String
            Dim bPairTrader As Boolean
            Dim vPeriod As IPeriod
            Dim nInterval As Integer


            oDP = New CDP
            nDp1 = 0
            nDP2 = 0
            nDp1Last = 0
            nDP2Last = 0
            nStart1 = 0
            nStart2 = 0
            nRec = 0
            sFile = ""
            Dbfmerge = Nothing
            alTBO = Nothing
            fTickSize = 0

            ' Only daily and weekly series can be combined. Any other periodicity returns Nothing
            ' before any work is done.
            If nPeriod <> enuPeriodicity.enuPeriodDaily AndAlso nPeriod <> enuPeriodicity.enuPeriodWeekly Then
                Return Nothing
            End If
            'Check to make sure both have the same periodicity
            If oDP1.NumRec < 1 OrElse oDP2.NumRec < 1 Then
                Return Nothing
            End If
            ' The legs are not converted. Both must already be in nPeriod.
            If oDP1.Periodicity <> nPeriod OrElse oDP2.Periodicity <> nPeriod Then
                Return Nothing
            End If

            ' The tick size comes from leg 1 only, and only when leg 1 is a future. Otherwise it
            ' stays 0.
            If oDP1.SymbolType = enuSymbolType.enuSymbolTypeFuture Then
                fTickSize = oDP1.TickSize
            End If

            'Get the first and last date for the spread 
            dDate1 = TIIf(oDP1.Date(0) > oDP2.Date(0), oDP1.Date(0), oDP2.Date(0))
            dDate2 = TIIf(oDP1.Date(oDP1.NumRec - 1) < oDP2.Date(oDP2.NumRec - 1), oDP1.Date(oDP1.NumRec - 1), oDP2.Date(oDP2.NumRec - 1))


            'Initialize the DP
            oDP.Initialize(sSymbol, oDP1.Country, oDP1.Exchange, nSymbolType, _
                           fTickSize, New CPeriod(nPeriod, oDP1.Compression), oDP1.TradePeriodPC, oDPMgr, Nothing, Nothing, True)

            ' Because this is False, PairWeight1 on the result returns the stored fWeight1 rather
            ' than a ratio.
            oDP.IsPairTrader = False

            'Find the first record in each that is the same date.
            Do While nDp1 < oDP1.NumRec AndAlso nDP2 < oDP2.NumRec AndAlso oDP1.Date(nDp1) <> oDP2.Date(nDP2)
                ' Moves whichever leg has the earlier date forward until both dates match. For
                ' example, if leg 1 has Jan 2, 3, 4 and leg 2 has Jan 3, 4, the loop ends with
                ' nStart1 = 1 and nStart2 = 0.
                If oDP1.Date(nDp1) < oDP2.Date(nDP2) Then
                    nDp1 += 1
                Else
                    nDP2 += 1
                End If
            Loop
            ' If either leg runs out before a common date is found, the legs do not overlap and
            ' nothing is built.
            If nDp1 < oDP1.NumRec AndAlso nDP2 < oDP2.NumRec AndAlso oDP1.Date(nDp1) = oDP2.Date(nDP2) Then
                nStart1 = nDp1
                nStart2 = nDP2
            Else
                Return Nothing
            End If

            nDp1 = oDP1.NumRec - 1
            nDP2 = oDP2.NumRec - 1
            ' Walks back from the end of each leg to their last common date, never going below the
            ' start indexes. This sets the range the merge loop below covers.
            Do While nDp1 >= 0 AndAlso nDp1 >= nStart1 AndAlso nDP2 >= 0 AndAlso _
                nDP2 >= nStart2 AndAlso oDP1.Date(nDp1) <> oDP2.Date(nDP2)
                If oDP1.Date(nDp1) > oDP2.Date(nDP2) Then
                    nDp1 -= 1
                Else
                    nDP2 -= 1
                End If
            Loop
            If oDP1.Date(nDp1) = oDP2.Date(nDP2) AndAlso nDp1 >= nStart1 AndAlso nDP2 >= nStart2 Then
                nDp1Last = nDp1
                nDP2Last = nDP2
            Else
                Return Nothing
            End If

            'Set the array size to the right size it is going to be.
            oDP.SetNumRec(Math.Min(nDP2Last - nStart2, nDp1Last - nStart1) + 1)

            ' The capacity is the shorter of the two matched spans plus one, which is an upper
            ' bound on the number of shared dates. For example, leg 1 from index 0 to 9 and leg 2
            ' from index 1 to 8 give Min(7, 9) + 1 = 8 slots.
            If oDP.NumRec <= 0 Then
                Return Nothing
            End If
            ' The operator is stored as an enuSpreadOperation, while the Select below switches on
            ' the raw codes 1 to 6.
            oDP.SpreadOperation = CType(nOperator, enuSpreadOperation)

            nDp1 = nStart1
            nDP2 = nStart2

            ' When the dates differ, the leg that is behind is moved forward and Continue Do
            ' checks the pair again. Only bars whose dates match in both legs reach the pricing
            ' code.
            Do While nDp1 <= nDp1Last AndAlso nDP2 <= nDP2Last
                If oDP1.Date(nDp1) <> oDP2.Date(nDP2) Then
                    'Check to see if the dates are the same yet.
                    If oDP1.Date(nDp1) < oDP2.Date(nDP2) Then
                        ' This catches up past dates that exist in one leg only. The outer loop
                        ' then rechecks until both indices land on the same date.
                        Do While oDP1.Date(nDp1) < oDP2.Date(nDP2) AndAlso nDp1 <= nDp1Last
                            nDp1 += 1
                        Loop
                    Else
                        Do While oDP1.Date(nDp1) > oDP2.Date(nDP2) AndAlso nDP2 <= nDP2Last
                            nDP2 += 1
                        Loop
                    End If
                    Continue Do
                End If

                ' The codes work as follows: 1 is the weighted sum, 2 is leg 1 minus leg 2, 3 is
                ' leg 2 minus leg 1, 4 is the product, 5 is leg 1 divided by leg 2, and 6 is leg 2
                ' divided by leg 1. For example, with code 2, an open of 100 with weight 1 and an
                ' open of 40 with weight 2 give 100 - 80 = 20.
                Select Case nOperator
                    Case 1
                        ' Keeps writes inside the capacity set above.
                        If nRec < oDP.NumRec Then
                            oDP.SetDate(nRec, oDP1.ArrDate()(nDp1))
                            nOpen = oDP1.Open(nDp1) * fWeight1 + oDP2.Open(nDP2) * fWeight2
                            nClose = oDP1.Close(nDp1) * fWeight1 + oDP2.Close(nDP2) * fWeight2

                        End If
                    Case 2
                        If nRec < oDP.NumRec Then
                            oDP.SetDate(nRec, oDP1.Date(nDp1))
                            nOpen = oDP1.Open(nDp1) * fWeight1 - oDP2.Open(nDP2) * fWeight2
                            nClose = oDP1.Close(nDp1) * fWeight1 - oDP2.Close(nDP2) * fWeight2

                        End If

                    Case 3
                        If nRec < oDP.NumRec Then
                            oDP.SetDate(nRec, oDP2.ArrDate()(nDP2))
                            nOpen = oDP2.Open(nDP2) * fWeight2 - oDP1.Open(nDp1) * fWeight1
                            nClose = oDP2.Close(nDP2) * fWeight2 - oDP1.Close(nDp1) * fWeight1

                        End If

                    ' Both weights multiply the product, so this works out to p1 * p2 * w1 * w2.
                    ' With w1 = 2 and w2 = 3, the product of the prices is scaled by 6.
                    Case 4
                        If nRec < oDP.NumRec Then
                            oDP.SetDate(nRec, oDP1.ArrDate()(nDp1))
                            nOpen = oDP1.Open(nDp1) * fWeight1 * oDP2.Open(nDP2) * fWeight2
                            nClose = oDP1.Close(nDp1) * fWeight1 * oDP2.Close(nDP2) * fWeight2

                        End If

                    Case 5
                        If nRec < oDP.NumRec Then
                            oDP.SetDate(nRec, oDP1.ArrDate()(nDp1))
                            ' The weighted second leg is the divisor, so this is (p1 * w1) /
                            ' (p2 * w2). With p1=100, w1=1, p2=50, w2=2 the result is 1. A zero price
                            ' in the divisor yields Infinity or NaN, not an exception.
                            nOpen = oDP1.Open(nDp1) * fWeight1 / (oDP2.Open(nDP2) * fWeight2)
                            nClose = oDP1.Close(nDp1) * fWeight1 / (oDP2.Close(nDP2) * fWeight2)

                        End If

                    Case 6
                        If nRec < oDP.NumRec Then
                            oDP.SetDate(nRec, oDP2.ArrDate()(nDP2))
                            ' Same as case 5 with the legs swapped: (p2 * w2) / (p1 * w1), so
                            ' fWeight1 scales the divisor.
                            nOpen = oDP2.Open(nDP2) * fWeight2 / (oDP1.Open(nDp1) * fWeight1)
                            nClose = oDP2.Close(nDP2) * fWeight2 / (oDP1.Close(nDp1) * fWeight1)

                        End If
                End Select


                ' The spread's volume is the mean of the two legs' volumes, so 1000 and 3000 give
                ' 2000. Open interest is written as 0.
                fVolume = (oDP1.Volume(nDp1) + oDP2.Volume(nDP2)) / 2
                ' High and low come only from the combined open and close, and the legs' own highs
                ' and lows are not used. An open of 20 and a close of 25 give a high of 25 and a
                ' low of 20.
                nHigh = Math.Max(nOpen, nClose)
                nLow = Math.Min(nOpen, nClose)

                'Set the prices.
                oDP.SetPrice(nRec, nOpen, nHigh, nLow, nClose, fVolume, 0)

                ' After a matched bar, both legs move forward together, so each shared date is
                ' used once.
                nRec = nRec + 1

                nDp1 += 1
                nDP2 += 1
            Loop

            ' Trims the series to the bars actually written. This can be fewer than the capacity
            ' when some dates exist in one leg only.
            oDP.SetNumRec(nRec)

            bPairTrader = True

            ' The weights and copies of both legs are stored so that PairDP1, PairDP2, PairPrice1
            ' and PairPrice2 can read them later.
            oDP.RightEdgePairWeight1 = fWeight1
            oDP.RightEdgePairWeight2 = fWeight2
            oDP.PairDP1 = oDP1.Copy
            oDP.PairDP2 = oDP2.Copy

            ' One ratio per record. A new Single array starts with every element at zero.
            ReDim afRatios(oDP.NumRec - 1)
            oDP.SetArrPairRatio(afRatios)

            'Process the DP
            oDP.ProcessDP(True, True, 0, False)

            'Return the DP
            Return oDP

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentBug)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentBug, False)
        End Try
        ' Reached only after a filtered exception has been logged, so the caller sees Nothing.
        Return Nothing
    End Function

    Public Function CreateCCDPVB60(ByVal sSymbol As String, ByVal nSymbolType As enuSymbolType, ByVal oTP As INSTradePeriodPC, _
           ByVal nPeriod As enuPeriodicity, ByRef atContracts() As TypeCCSymbol, ByVal nMethod As Integer, oDPMgr As IOTDPMgr) As IOTDP
        ' Instance entry point that passes the arguments on to the shared CreateCCDP.
        Dim sCurrentBug As String = String.Empty
        Try

            Return CreateCCDP(sSymbol, nSymbolType, oTP, nPeriod, atContracts, nMethod, oDPMgr)

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentBug)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentBug, False)
        End Try

    End Function
    ''' <summary>
    ''' Joins the contracts in array order. Each contract adds its records dated on or before its
    ''' fnDate, and only dates later than the last one written are added. This skips dates that
    ''' overlap the previous contract.
    ''' </summary>
    Public Shared Function CreateCCDP(ByVal sSymbol As String, ByVal nSymbolType As enuSymbolType, ByVal oTP As INSTradePeriodPC, _
   ByVal nPeriod As enuPeriodicity, ByVal atContracts() As TypeCCSymbol, ByVal nMethod As Integer, oDPMgr As IOTDPMgr) As IOTDP

        Dim sCurrentBug As String = String.Empty
        Try

            Dim lDP As Integer
            Dim nNumDPs As Integer
            Dim nDP As Integer = 0
            Dim nRec As Integer = 0
            Dim lRec As Integer
            Dim dDate As Date = Date.MinValue
            Dim fOpenDiff As Single
            Dim oDP As CDP = New CDP

            ' As with spreads, only daily and weekly series are accepted.
            If nPeriod <> enuPeriodicity.enuPeriodDaily AndAlso nPeriod <> enuPeriodicity.enuPeriodWeekly Then
                Return Nothing
            End If

            ' With an empty array the check loop does nothing, and the atContracts(0) lookup below
            ' raises an exception that goes to the catch filter.
            nNumDPs = atContracts.Length

            For nDP = 0 To nNumDPs - 1
                ' Every contract must already be in the requested periodicity.
                If atContracts(nDP).dp.Periodicity <> nPeriod Then
                    Return Nothing
                End If
            Next

            ' The country and exchange come from the first contract. The tick size is 0 and the
            ' compression is 1.
            oDP.Initialize(sSymbol, atContracts(0).dp.Country, atContracts(0).dp.Exchange, _
                nSymbolType, 0, New CPeriod(nPeriod, 1), oTP, oDPMgr, Nothing, Nothing, True)

            oDP.SetNumRec(DEF_CC_DP_SIZE)

            For nDP = 0 To nNumDPs - 1
                With atContracts(nDP)
                    If .dp.NumRec > 0 Then
                        For lDP = 0 To .dp.NumRec - 1
                            ' Records after this contract's fnDate end its part, and the next
                            ' contract carries the series on from there.
                            If .dp.Date(lDP) > .fnDate Then
                                Exit For
                            End If

                            ' Doubles the capacity when it runs out, so appends never write past
                            ' the end.
                            If nRec >= oDP.NumRec Then
                                oDP.SetNumRec(oDP.NumRec * 2)
                            End If

                            ' The first record of the first contract that has data sets dDate.
                            ' Because nRec is 0 at that point, that record still passes the test
                            ' below.
                            If dDate = Date.MinValue AndAlso .dp.NumRec > 0 Then
                                dDate = .dp.Date(0)
                            End If
                            ' Keeps dates strictly in ascending order. For example, if the last
                            ' date written is Mar 10, the next contract's bars up to Mar 10 are
                            ' skipped.
                            If nRec = 0 OrElse .dp.Date(lDP) > dDate Then
                                oDP.SetDate(nRec, .dp.Date(lDP))
                                oDP.SetPrice(nRec, .dp.Open(lDP), .dp.High(lDP), .dp.Low(lDP), .dp.Close(lDP), .dp.Volume(lDP), .dp.OpenInt(lDP))
                                dDate = .dp.Date(lDP)

                                ' This is the roll bar: the last bar on or before fnDate, when a
                                ' later contract exists and nMethod is not 0.
                                If lDP < .dp.NumRec - 1 AndAlso .dp.Date(lDP + 1) > .fnDate AndAlso nMethod <> 0 AndAlso nDP < nNumDPs - 1 Then
                                    fOpenDiff = 0

                                    ' Finds the next contract's last bar on or before this
                                    ' contract's fnDate. The gap is that bar's close minus the
                                    ' current close. Setting lRec past the loop limit ends the
                                    ' search at the first match.
                                    For lRec = 0 To atContracts(nDP + 1).dp.NumRec - 1
                                        If atContracts(nDP + 1).dp.Date(lRec) <= .fnDate AndAlso lRec < atContracts(nDP + 1).dp.NumRec - 1 AndAlso atContracts(nDP + 1).dp.Date(lRec + 1) > .fnDate Then
                                            fOpenDiff = atContracts(nDP + 1).dp.Close(lRec) - .dp.Close(lDP)

                                            lRec = atContracts(nDP + 1).dp.NumRec + 1
                                        End If
                                    Next lRec

                                    ' Only method 1 applies the gap. It shifts the open, high, low
                                    ' and close of every record written so far, including this
                                    ' one, so they line up with the next contract's price level.
                                    ' For example, closes of 100 and 103 give +3 on every earlier
                                    ' bar. Volume and open interest stay the same.
                                    If nMethod = 1 AndAlso fOpenDiff <> 0 Then
                                        For lRec = 0 To nRec
                                            oDP.SetPrice(lRec, oDP.Open(lRec) + fOpenDiff, oDP.High(lRec) + fOpenDiff, oDP.Low(lRec) + fOpenDiff, oDP.Close(lRec) + fOpenDiff, oDP.Volume(lRec), oDP.OpenInt(lRec))
                                        Next
                                    End If
                                End If

                                nRec = nRec + 1
                            End If
                        Next
                    End If
                End With
            Next nDP

            ' Trims the doubled capacity down to the records actually written.
            oDP.SetNumRec(nRec)

            'Process the DP
            oDP.ProcessDP(True, True, 0, False)

            'Return the DP
            Return oDP

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentBug)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentBug, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Backing flag that switches PairWeight1 between the stored weight and the ratio per record.
    ''' </summary>
    Public Overrides Property IsPairTrader() As Boolean
        Get
            Dim sCurrentBug As String = String.Empty
            Try
                Return mbPairTrader
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentBug)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentBug, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbPairTrader = Value
        End Set
    End Property
    ''' <summary>
    ''' The spread operator that CreateSpreadDP stores from its numeric code.
    ''' </summary>
    Public Overrides Property SpreadOperation() As enuSpreadOperation
        Get

            Dim sCurrentBug As String = String.Empty
            Try

                Return mnSpreadoperator
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentBug)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentBug, False)
            End Try
        End Get
        Set(ByVal Value As enuSpreadOperation)
            mnSpreadoperator = Value

        End Set
    End Property
    ''' <summary>
    ''' Looks up a bar by its date through FindRecordByDate. A null series, a date with no record,
    ''' and an unhandled price type all return 0, which cannot be told apart from a real price of 0.
    ''' Volume and open interest are returned as Single.
    ''' </summary>
    Private Function GetSpreadSymbolPriceDate(ByVal oDp As IOTDP, ByVal nPriceType As enuPrice, ByVal dDate As Date) As Single
        Dim nRec As Integer

        If oDp Is Nothing Then
            Return 0
        End If

        nRec = oDp.FindRecordByDate(dDate)
        If nRec < 0 Then
            Return 0
        End If

        Select Case nPriceType
            Case enuPrice.enuClose
                Return oDp.Close(nRec)

            Case enuPrice.enuHigh
                Return oDp.High(nRec)

            Case enuPrice.enuLow
                Return oDp.Low(nRec)

            Case enuPrice.enuOpen
                Return oDp.Open(nRec)

            Case enuPrice.enuVolume
                Return oDp.Volume(nRec)

            Case enuPrice.enuOpenInterest
                Return oDp.OpenInt(nRec)

        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Reads from moDp1, which the PairDP1 setter fills. CreateSpreadDP puts a copy of leg 1 there.
    ''' </summary>
    Public Overrides ReadOnly Property PairPrice1(ByVal nPriceType As enuPrice, ByVal dDate As Date) As Single
        Get
            Dim sCurrentBug As String = String.Empty
            Try

                Return GetSpreadSymbolPriceDate(moDp1, nPriceType, dDate)
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentBug)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentBug, False)
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Same as PairPrice1, but for the second leg held in moDP2.
    ''' </summary>
    Public Overrides ReadOnly Property PairPrice2(ByVal nPriceType As enuPrice, ByVal dDate As Date) As Single
        Get
            Dim sCurrentBug As String = String.Empty
            Try


                Return GetSpreadSymbolPriceDate(moDP2, nPriceType, dDate)
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentBug)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentBug, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' The getter returns its value by assigning to the property name.
    ''' </summary>
    Public Overrides Property PairDP1() As IOTDP
        Get
            Dim sCurrentBug As String = String.Empty
            Try

                PairDP1 = moDp1
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentBug)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentBug, False)
            End Try
        End Get
        Set(ByVal Value As IOTDP)

            moDp1 = Value
        End Set
    End Property
    Public Overrides Property PairDP2() As IOTDP
        Get
            Dim sCurrentBug As String = String.Empty
            Try

                PairDP2 = moDP2
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentBug)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentBug, False)
            End Try
        End Get
        Set(ByVal Value As IOTDP)
            moDP2 = Value

        End Set
    End Property
    ''' <summary>
    ''' Returns 0 when the array is Nothing or too short for nRec, instead of reading past its end.
    ''' </summary>
    Private Function GetSpreadSymbolPrice(ByVal afValues() As Single, ByVal nRec As Integer) As Single
        Dim fReturn As Single

        fReturn = 0

        If Not afValues Is Nothing AndAlso afValues.Length > nRec Then
            fReturn = afValues(nRec)
        End If

        Return fReturn
    End Function

    ''' <summary>
    ''' Weight for leg 1 that CreateSpreadDP stores. PairWeight1 returns it directly when the series
    ''' is not a pair trader.
    ''' </summary>
    Public Property RightEdgePairWeight1() As Single
        Get
            Dim sCurrentBug As String = String.Empty
            Try

                Return mfPairWt1
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentBug)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentBug, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            mfPairWt1 = Value

        End Set
    End Property
    ''' <summary>
    ''' Weight for leg 2 that CreateSpreadDP stores alongside the first.
    ''' </summary>
    Public Property RightEdgePairWeight2() As Single
        Get

            Dim sCurrentBug As String = String.Empty
            Try
                Return mfPairWt2
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentBug)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentBug, False)
            End Try

        End Get
        Set(ByVal Value As Single)
            mfPairWt2 = Value

        End Set
    End Property

    ''' <summary>
    ''' For a pair trader, a weight of exactly 1.0 gives 1. Otherwise it gives the negated ratio for
    ''' the record, so a ratio of 0.5 gives -0.5, and a missing or too-short ratio array gives 0. A
    ''' series that is not a pair trader always returns the stored weight.
    ''' </summary>
    Public Overrides ReadOnly Property PairWeight1(ByVal nRec As Integer) As Single
        Get
            Dim sCurrentBug As String = String.Empty
            Try


                If mbPairTrader Then
                    If mfPairWt1 = 1.0F Then
                        PairWeight1 = 1
                    ElseIf mafRatios Is Nothing OrElse mafRatios.Length <= nRec Then
                        PairWeight1 = 0
                    Else
                        PairWeight1 = -mafRatios(nRec)
                    End If
                Else
                    PairWeight1 = mfPairWt1
                End If
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sCurrentBug)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCurrentBug, False)
            End Try
        End Get
    End Property


#End Region

End Class
