' Thins a Single array in place so that only turning points survive, overwriting the rest with
' FLT_FLOOR. The maxima pass floors each value that starts or continues a fall and each value left
' behind by a rise, so a peak keeps only the first entry of its plateau; the minima pass mirrors
' this with the comparisons reversed. All state lives in locals: the tracked value, the index of
' the seed entry, a look-back index for the start of a plateau, and a flag marking a run in the
' discarding direction. Entries already at FLT_FLOOR are stepped over and never become the tracked
' value.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Module modCommonMinMax
    ''' <summary>
    ''' Same value as Single.MinValue; entries holding it count as already removed and are detected
    ''' through IsZero rather than with =.
    ''' </summary>
    Private Const FLT_FLOOR As Single = -3.402823466E+38!
    ''' <summary>
    ''' Tolerance for IsZero; at magnitudes near 3.4E+38 adjacent Single values differ by far more
    ''' than this, so only an exact FLT_FLOOR passes the test.
    ''' </summary>
    Private Const ALMOST_ZERO As Double = 0.000001

    Public Sub FindMaximaFirstEq(ByRef afDataHi() As Single)
        '  FUNCTION:
        '   Replaces the redundant entries of the array with FLT_FLOOR
        '   when searching for maxima.  Entries already equal to
        '   FLT_FLOOR are skipped.

        '  NOTE #1:
        '   FLT_FLOOR within Float.h In MSVC++ = -3.40282347E+38F.

        Dim sMsg As String = String.Empty

        Try

            Dim lnSize As Integer
            Dim lnPtr As Integer
            Dim lnLookBack As Integer
            Dim lnEqualityPtr As Integer
            ' ** PROCESS REASSIGNMENTS:

            lnSize = UBound(afDataHi, 1)
            lnPtr = 0
            lnLookBack = -1
            ' True means the last step went down (or nothing has been compared yet), so an equal
            ' value continues the fall and is floored rather than treated as a plateau.
            Dim lbTransition As Boolean = True

            ' ** SKIP PAST LEADING FloorVal ENTRIES, if any:
            While lnPtr < lnSize AndAlso IsZero(afDataHi(lnPtr) - FLT_FLOOR)
                lnPtr += 1
            End While

            ' The first non-floor entry seeds the tracked value; if every entry is floor, the skip
            ' loop stops at the last index and the main loop never runs.
            Dim lfVarEquality As Double = afDataHi(lnPtr)
            lnEqualityPtr = lnPtr
            Dim lnOrigFirstEqPos As Integer = lnPtr
            lnPtr += 1
            Dim lbDeferredAssign As Boolean

            While lnPtr <= lnSize
                ' ** CHECK FOR FloorVal:
                If Not IsZero(afDataHi(lnPtr) - FLT_FLOOR) Then
                    ' ** VARIABLE DOES NOT = FloorVal:

                    If afDataHi(lnPtr) < lfVarEquality OrElse (afDataHi(lnPtr) = lfVarEquality And lbTransition) Then
                        ' A strict drop clears the seed index, so a later rise has nothing to
                        ' floor through it.
                        If afDataHi(lnPtr) < lfVarEquality Then
                            lnEqualityPtr = -1
                        End If
                        lfVarEquality = afDataHi(lnPtr)
                        ' Example [1,3,2]: the 2 at index 2 is below 3, so it is floored and the 3
                        ' at index 1 survives as the peak.
                        afDataHi(lnPtr) = FLT_FLOOR
                        lnLookBack = -1
                        lnOrigFirstEqPos = lnPtr
                        lbTransition = True

                    Else
                        If afDataHi(lnPtr) = lfVarEquality Then
                            If lnLookBack = -1 Then
                                ' Remembers the index just before this repeat, the first entry of
                                ' the plateau, until a rise shows it was not a peak.
                                lnLookBack = lnPtr - 1
                            End If
                            afDataHi(lnPtr) = FLT_FLOOR
                        Else
                            ' On a rise the kept first entry of a plateau is no longer a peak, so
                            ' it is floored; with no plateau the seed entry is floored instead.
                            ' Example [1,3,3,5]: index 2 was floored as a repeat, and 5 floors
                            ' index 1.
                            If lnLookBack <> -1 Then
                                afDataHi(lnLookBack) = FLT_FLOOR
                                lnLookBack = -1
                            Else
                                If lnEqualityPtr <> -1 Then
                                    afDataHi(lnEqualityPtr) = FLT_FLOOR
                                    lnEqualityPtr = -1
                                End If
                            End If
                            lfVarEquality = afDataHi(lnPtr)
                            If lbDeferredAssign Then
                                lbDeferredAssign = False
                            Else
                                ' Floors the previous candidate, which this higher value has just
                                ' superseded.
                                afDataHi(lnOrigFirstEqPos) = FLT_FLOOR
                            End If
                        End If
                        ' The current entry becomes the candidate peak, and clearing lbTransition
                        ' makes an equal neighbour count as a plateau.
                        lnOrigFirstEqPos = lnPtr
                        lbTransition = False
                    End If
                End If

                lnPtr += 1

            End While

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            ' ** LOG/DISPLAY:
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sMsg, False)
        End Try

    End Sub

    Public Sub FindMinimaFirstEq(ByRef afDataLo() As Single)
        '  FUNCTION:
        '   Replaces the redundant entries of the whole array with FLT_FLOOR
        '   when searching for minima.  Entries already equal to
        '   FLT_FLOOR are skipped.

        Dim sMsg As String = String.Empty

        Try

            ' Covers the whole array by passing its upper bound to the overload.
            FindMinimaFirstEq(afDataLo, UBound(afDataLo, 1))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            ' ** LOG/DISPLAY:
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sMsg, False)
        End Try

    End Sub

    ''' <summary>
    ''' Same walk as FindMaximaFirstEq with the comparisons reversed, over indices 0 through nUBound
    ''' only, so a caller can thin a prefix of a larger array.
    ''' </summary>
    Public Sub FindMinimaFirstEq(ByRef afDataLo() As Single, nUBound As Integer)
        ' ** REF:  See Note in FindMinimaFirstEq().

        Dim sMsg As String = String.Empty

        Try

            Dim lnPtr As Integer
            Dim lnEqualityPtr As Integer
            Dim lnLookBack As Integer

            lnPtr = 0
            lnLookBack = -1
            Dim lbTransition As Boolean = True

            ' ** SKIP PAST LEADING FloorVal ENTRIES, if any:
            While lnPtr < nUBound AndAlso IsZero(afDataLo(lnPtr) - FLT_FLOOR)
                lnPtr += 1
            End While

            Dim lfVarEquality As Double = afDataLo(lnPtr)
            lnEqualityPtr = lnPtr
            Dim lnOrigFirstEqPos As Integer = lnPtr
            lnPtr += 1

            While lnPtr <= nUBound
                ' ** CHECK FOR FloorVal:
                If Not IsZero(afDataLo(lnPtr) - FLT_FLOOR) Then
                    ' ** VARIABLE DOES NOT = FloorVal:

                    If afDataLo(lnPtr) > lfVarEquality OrElse (afDataLo(lnPtr) = lfVarEquality And lbTransition) Then
                        If afDataLo(lnPtr) > lfVarEquality Then
                            lnEqualityPtr = -1
                        End If
                        lfVarEquality = afDataLo(lnPtr)
                        ' Example [3,1,2]: 1 is below 3, so index 0 is floored; then 2 is above 1
                        ' and is floored here, leaving the trough at index 1.
                        afDataLo(lnPtr) = FLT_FLOOR
                        lnLookBack = -1
                        lnOrigFirstEqPos = lnPtr
                        lbTransition = True

                    Else
                        If afDataLo(lnPtr) = lfVarEquality Then
                            If lnLookBack = -1 Then
                                lnLookBack = lnPtr - 1
                            End If
                            afDataLo(lnPtr) = FLT_FLOOR
                        Else
                            If lnLookBack <> -1 Then
                                afDataLo(lnLookBack) = FLT_FLOOR
                                lnLookBack = -1
                            Else
                                If lnEqualityPtr <> -1 Then
                                    afDataLo(lnEqualityPtr) = FLT_FLOOR
                                    lnEqualityPtr = -1
                                End If
                            End If
                            lfVarEquality = afDataLo(lnPtr)
                            ' Floors the previous candidate on every descent to a new lower value.
                            afDataLo(lnOrigFirstEqPos) = FLT_FLOOR
                        End If
                        lnOrigFirstEqPos = lnPtr
                        lbTransition = False
                    End If
                End If

                lnPtr += 1

            End While

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sMsg)
            ' ** LOG/DISPLAY:
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbNewLine + vbNewLine + "NATIVE EXCEPTION INFO/STACK:" + vbNewLine + sMsg, False)
        End Try

    End Sub

    ''' <summary>
    ''' Almost zero (absolute value of arg less than 0.000001), implicit full double precision
    ''' </summary>
    Private Function IsZero(fArg As Double) As Boolean
        ' Takes a Double, so Single arguments are widened before the absolute value is compared.
        Return Math.Abs(fArg) < ALMOST_ZERO

    End Function

End Module
