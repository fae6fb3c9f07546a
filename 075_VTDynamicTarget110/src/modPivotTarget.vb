' Wraps the dynamic-target calculation of a data provider. It packs the pivot and target settings
' into a Single array and fetches the matching calculation from the provider. It runs that
' calculation when its result length is out of step with the provider's record count, then returns
' two output series through the ByRef arrays. The result is True only when the calculation is
' current and both series exist. Exceptions passing the native-exception filter are logged, and
' the function returns False.
Option Strict On
Imports ZenveLor

Public Class modPivotTarget

#Region "Public Method CalculatePivotTarget"
    Public Shared Function CalculatePivotTarget(ByVal fPivotSense As Single, _
                                         ByVal nATRPeriods As Integer, _
                                         ByVal nPivotCount As Integer, _
                                         ByVal bAllCycles As Boolean, _
                                         ByVal fTargetPercent As Single, _
                                         ByVal oDP As CNSDPBase, _
                                         ByVal bHigh As Boolean, _
                                         ByRef afIndicator() As Single, _
                                         ByRef afEights() As Single) As Boolean

        Dim sNativeInfo As String = String.Empty

        Try

            ' Set first so that the early exit and the exception path both report failure.
            CalculatePivotTarget = False

            Dim oCalculations As CCalculationsBase
            Dim oOTDP As COTDPBase

            oOTDP = DirectCast(oDP, COTDPBase)

            ' CInt turns True into -1 and False into 0, so the two Boolean settings travel in the
            ' array as -1.0 or 0.0 next to the numeric settings.
            oCalculations = oOTDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationDynamicTarget, _
                                                   enuTerm.enuTermNone, _
                                                   New Single() {CSng(nATRPeriods), _
                                                                 CSng(nPivotCount), _
                                                                 fPivotSense, _
                                                                 CSng(CInt(bAllCycles)), _
                                                                 CSng(CInt(bHigh)), _
                                                                 fTargetPercent})
            With oCalculations

                ' A record count that differs from the provider's means the stored result does not
                ' cover the current data, so it is recalculated from the first record.
                If .ArrayNumRec(0) <> oDP.NumRec Then
                    .Calculate(oOTDP, 0)
                End If

                ' If the count still differs after calculating, the function gives up and leaves
                ' the caller's arrays untouched.
                If .ArrayNumRec(0) <> oDP.NumRec Then
                    Exit Function
                End If

                afIndicator = .ArraySingleData(0)
                afEights = .ArraySingleData(1)
            End With

            CalculatePivotTarget = (DirectCast(afIndicator, Array) IsNot Nothing) _
                                            AndAlso (DirectCast(afEights, Array) IsNot Nothing)

            Exit Function

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeInfo)

            ' The native details filled in by the exception filter are appended after the managed
            ' stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)

        End Try

    End Function
#End Region

End Class
