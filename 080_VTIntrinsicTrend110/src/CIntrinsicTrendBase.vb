' Builds, bar by bar, a linear regression channel of typical price that restarts at each major
' pivot, and returns the fitted center, bands, direction, start bar and correlation through ByRef
' arrays. High, low and close come from the data provider. A CPivots object built with the
' sensitivity reports pivot changes one bar at a time, fed with the indicator library's Wilders
' volatility (called with 14) and typical price. On a bar where a pivot is reported, the
' regression sums are rebuilt from the pivot bar. On any other bar the same running sums are
' extended by one point, so bars must be visited in ascending order. The function returns True
' after the loop, and False when a filtered exception is logged.
Imports System
Imports System.Runtime.InteropServices
Imports ZenveLor


''' <summary>
''' Holds only a shared function, so callers use CalculateIndicator without creating an instance.
''' </summary>
Public Class CIntrinsicTrendBase
    ''' <summary>
    ''' Every output array is resized to one slot per bar, which replaces whatever the caller passed
    ''' in. Index 0 of each output keeps its default (0 or False) because the bar loop starts at 1.
    ''' With Bandwidth 0, as the length indicator passes, upper and lower equal the center.
    ''' </summary>
    Public Shared Function CalculateIndicator(ByVal oDP As CNSDPBase, _
                                              ByVal oIndicators As CIndicatorLibBase, _
                                              ByVal Sens As Single, _
                                              ByVal Bandwidth As Single, _
                                              ByRef afCenter() As Single, _
                                              ByRef afUpper() As Single, _
                                              ByRef afLower() As Single, _
                                              ByRef abLong() As Boolean, _
                                              ByRef anPivotBar() As Integer, _
                                              ByRef afR() As Single _
                                              ) As Boolean
        Const sSOURCE As String = "CalculateIndicator"
        '-----------------------------------------------------------------
        Dim sCaller As String = String.Empty
        '-----------------------------------------------------------------
   
        Try
            '----------------------------------------------------------------------------------------------------------------
            ReDim afCenter(oDP.NumRec() - 1)
            ReDim afUpper(oDP.NumRec() - 1)
            ReDim afLower(oDP.NumRec() - 1)
            ReDim abLong(oDP.NumRec() - 1)
            ReDim anPivotBar(oDP.NumRec() - 1)
            ReDim afR(oDP.NumRec() - 1)
            '----------------------------------------------------------------------------------------------------------------
            Dim nRegCount As Integer, nBarIndex As Integer, afPriceIndex() As Single
            ' dRegB1 is the slope and dRegB0 the intercept of the fitted line, and nPChange is the
            ' bar where the current regression starts.
            Dim dRegB1 As Double
            Dim dRegB0 As Double
            Dim nPChange As Integer
            '----------------------------------------------------------------------------------------------------------------
            Dim dXY As Double, dX As Double, dY As Double, dX2 As Double, dYs2 As Double
            ' The running sums and dR keep their values between iterations of the bar loop, so
            ' non-pivot bars extend them instead of resetting them. Before the first pivot they
            ' start at zero with nPChange 0, so the fit collects bars from 1 onward with offset
            ' equal to the bar index.
            Dim dR As Double
            Dim i As Integer
            Dim j As Integer
            '----------------------------------------------------------------------------------------------------------------
            Dim afHigh() As Single
            Dim afLow() As Single
            Dim afClose() As Single
            '----------------------------------------------------------------------------------------------------------------
            Dim afVol() As Single = Nothing
            Dim afTypicalPrice() As Single = Nothing
            Dim oMajorPivots As CPivots
            ' CPivots is built from these same arrays and then queried one bar at a time below.
            afHigh = oDP.ArrHigh()
            afLow = oDP.ArrLow()
            afClose = oDP.ArrClose()
            '----------------------------------------------------------------------------------------------------------------
            oMajorPivots = New CPivots(afHigh, afLow, afClose, 0, Sens)
            '----------------------------------------------------------------------------------------------------------------
            Call oIndicators.indWildersVolatility(0, oDP.NumRec(), afHigh, afLow, afClose, 14, afVol)
            '----------------------------------------------------------------------------------------------------------------
            Call oIndicators.indTypicalPrice(0, oDP.NumRec(), afHigh, afLow, afClose, afTypicalPrice)
            '----------------------------------------------------------------------------------------------------------------
            Dim anMajorPivots(oDP.NumRec() - 1) As Single
            ' The sign of the pivot value picks the branch: positive means the latest major pivot
            ' was a low, negative a high, and zero means no new pivot on this bar. Bar 0 is
            ' evaluated so the pivot object sees it, but no outputs are written for it.
            anMajorPivots(0) = oMajorPivots.bCalculatePivots(afHigh, afLow, afClose, afVol, 0)
            For nBarIndex = 1 To oDP.NumRec - 1
                    anMajorPivots(nBarIndex) = oMajorPivots.bCalculatePivots(afHigh, afLow, afClose, afVol, nBarIndex)
                    '-----------------------------------------------------------------------------------
                    'Determine active regression line
                    '-----------------------------------------------------------------------------------
                    If anMajorPivots(nBarIndex) > 0 Then
                        'Last pivot was lowest
                        dX = 0.0
                        dY = 0.0
                        dX2 = 0
                        dYs2 = 0
                        dXY = 0
                        nRegCount = 0
                        ' anLowBar(0) is read as the bar of the latest low pivot, and the
                        ' regression restarts there.
                        nPChange = oMajorPivots.anLowBar(0)

                        ' Offsets run from 0 at the pivot bar to nBarIndex - nPChange at the
                        ' current bar. For a pivot at bar 10 and current bar 12 the points are x =
                        ' 0, 1, 2, giving nRegCount 3, dX 3 and dX2 5.
                        For i = 0 To nBarIndex - nPChange
                            dX = dX + i
                            dY = dY + afTypicalPrice(nPChange + i)
                            dX2 = dX2 + i * i
                            dYs2 = dYs2 + afTypicalPrice(nPChange + i) _
                                                          * afTypicalPrice(nPChange + i)
                            dXY = dXY + afTypicalPrice(nPChange + i) * i
                            nRegCount = nRegCount + 1
                        Next i
                        ' Least-squares slope from the sums, (Sxy - Sx*Sy/n) / (Sxx - Sx*Sx/n); in
                        ' the example above the denominator is 5 - 9/3 = 2.
                        dRegB1 = (dXY - dX * dY / nRegCount) / _
                                 (dX2 - dX * dX / nRegCount)
                        ' The intercept puts the line through the mean point: mean(y) - slope *
                        ' mean(x).
                        dRegB0 = dY / nRegCount - dRegB1 * dX / nRegCount

                        ' dR becomes the sum of squared residuals of every point in the window
                        ' against the new line.
                        dR = 0.0
                        For j = 0 To nBarIndex - nPChange
                            dR = dR + (dRegB1 * j + dRegB0 - afTypicalPrice(nPChange + j)) * _
                                      (dRegB1 * j + dRegB0 - afTypicalPrice(nPChange + j))
                        Next j
                        ' The center is the fitted value at the current bar's offset, which is the
                        ' end of the regression line.
                        afCenter(nBarIndex) = dRegB1 * (nBarIndex - nPChange) + dRegB0 ' Last regression line return value
                        ' The band half-width is Bandwidth times the root mean squared residual,
                        ' sqrt(dR / nRegCount).
                        afUpper(nBarIndex) = afCenter(nBarIndex) + (Bandwidth * Math.Sqrt(dR / nRegCount))
                        afLower(nBarIndex) = afCenter(nBarIndex) - (Bandwidth * Math.Sqrt(dR / nRegCount))
                        'Caclculate correlation.
                        afR(nBarIndex) = ((nRegCount * dXY - dX * dY) / _
                                           (Math.Sqrt( _
                                            (nRegCount * dX2 - dX * dX) * _
                                            (nRegCount * dYs2 - dY * dY) _
                                            )))
                        ' afR, set just above, is the Pearson correlation of offset against
                        ' typical price over the window. A fit started from a low pivot marks the
                        ' bar long.
                        abLong(nBarIndex) = True
                        anPivotBar(nBarIndex) = nPChange
                    ElseIf anMajorPivots(nBarIndex) < 0 Then
                        'Last pivot was highest
                        dX = 0.0
                        dY = 0.0
                        dX2 = 0.0
                        dYs2 = 0.0
                        dXY = 0.0
                        nRegCount = 0
                        ' This is the same rebuild as the low branch, but it starts at the latest
                        ' high pivot bar and marks the bar short.
                        nPChange = oMajorPivots.anHighBar(0)

                        For i = 0 To nBarIndex - nPChange
                            dX = dX + i
                            dY = dY + afTypicalPrice(nPChange + i)
                            dX2 = dX2 + i * i
                            dYs2 = dYs2 + afTypicalPrice(nPChange + i) _
                                                          * afTypicalPrice(nPChange + i)
                            dXY = dXY + afTypicalPrice(nPChange + i) * i
                            nRegCount = nRegCount + 1
                        Next i
                        dRegB1 = (dXY - dX * dY / nRegCount) / _
                                 (dX2 - dX * dX / nRegCount)
                        dRegB0 = dY / nRegCount - dRegB1 * dX / nRegCount

                        dR = 0.0
                        For j = 0 To nBarIndex - nPChange
                            dR = dR + (dRegB1 * j + dRegB0 - afTypicalPrice(nPChange + j)) * _
                                      (dRegB1 * j + dRegB0 - afTypicalPrice(nPChange + j))
                        Next j
                        afCenter(nBarIndex) = dRegB1 * (nBarIndex - nPChange) + dRegB0 ' Last regression line return value
                        afUpper(nBarIndex) = afCenter(nBarIndex) + (Bandwidth * Math.Sqrt(dR / nRegCount))
                        afLower(nBarIndex) = afCenter(nBarIndex) - (Bandwidth * Math.Sqrt(dR / nRegCount))

                        'Caclculate correlation.
                        afR(nBarIndex) = ((nRegCount * dXY - dX * dY) / _
                                           (Math.Sqrt( _
                                            (nRegCount * dX2 - dX * dX) * _
                                            (nRegCount * dYs2 - dY * dY) _
                                            )))
                        abLong(nBarIndex) = False
                        anPivotBar(nBarIndex) = nPChange
                    Else
                        ' No new pivot, so direction and start bar carry over from the previous
                        ' bar and only the current bar is added to the running sums.
                        abLong(nBarIndex) = abLong(nBarIndex - 1)
                        anPivotBar(nBarIndex) = anPivotBar(nBarIndex - 1)

                        ' The new point's offset is nBarIndex - nPChange, where nPChange still
                        ' holds the start bar from the last pivot branch.
                        dX = dX + (nBarIndex - nPChange)
                        dY = dY + afTypicalPrice(nBarIndex)
                        dX2 = dX2 + (nBarIndex - nPChange) * (nBarIndex - nPChange)
                        dYs2 = dYs2 + afTypicalPrice(nBarIndex) * afTypicalPrice(nBarIndex)
                        dXY = dXY + afTypicalPrice(nBarIndex) * (nBarIndex - nPChange)
                        nRegCount = nRegCount + 1
                        ' With a single point, dX2 - dX*dX/1 is zero whatever the offset, so the
                        ' slope is set to 0 instead of dividing.
                        If (dX2 - dX * dX / nRegCount <> 0) Then
                            dRegB1 = (dXY - dX * dY / nRegCount) / _
                                     (dX2 - dX * dX / nRegCount)
                        Else
                            dRegB1 = 0
                        End If
                            dRegB0 = dY / nRegCount - dRegB1 * dX / nRegCount
                            ' Only the newest point's residual is added, measured against the line
                            ' as refitted on this bar. Earlier points keep the residuals they got
                            ' on their own bars.
                            dR = dR + (dRegB1 * (nBarIndex - nPChange) + dRegB0 - afTypicalPrice(nBarIndex)) * (dRegB1 * (nBarIndex - nPChange) + dRegB0 - afTypicalPrice(nBarIndex))
                            afCenter(nBarIndex) = dRegB1 * (nBarIndex - nPChange) + dRegB0 ' Last regression line return value
                            afUpper(nBarIndex) = afCenter(nBarIndex) + (Bandwidth * Math.Sqrt(dR / nRegCount))
                            afLower(nBarIndex) = afCenter(nBarIndex) - (Bandwidth * Math.Sqrt(dR / nRegCount))
                            'Caclculate correlation.
                            afR(nBarIndex) = ((nRegCount * dXY - dX * dY) / _
                                               (Math.Sqrt( _
                                                (nRegCount * dX2 - dX * dX) * _
                                                (nRegCount * dYs2 - dY * dY) _
                                                )))
                    End If
            Next nBarIndex
            '----------------------------------------------------------------------------------------------------------------
            Return True
        Catch oEx As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCaller)
            ' The When filter means only exceptions accepted by FilterNativeException are caught
            ' here. After logging, the function falls through and returns False, the Boolean
            ' default.
            Call modOTError.LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sCaller, False)
        End Try
    End Function
End Class
