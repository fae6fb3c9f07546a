' Orders option contracts by expiration date ascending, then, within one expiration, by how far
' each strike sits on the in-the-money side of the price held in mfStock. Calls measure mfStock
' minus strike and puts measure strike minus mfStock, so both kinds use one scale. A larger value
' sorts first. Contracts with equal values compare as 0.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class COptionContractITMComparer
    Implements IComparer

    ''' <summary>
    ''' The reference price that every strike is measured against; no code in this file assigns it,
    ''' so its value must come from elsewhere before Compare is used.
    ''' </summary>
    Private mfStock As Single

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

        Dim lReturnValue As Integer
        Dim fLeftStrikeRelativeToStock As Single
        Dim fRightStrikeRelativeToStock As Single
        Dim sNativeInfo As String = String.Empty
        Try

            Dim oLeft As IOptionContract = x
            Dim oRight As IOptionContract = y

            'We want to keep distance from the stock price for both puts and calls.
            If (oLeft.Contract.Call <> oRight.Contract.Call) Then
            End If
            ' Expiration dominates, so moneyness only decides order between contracts that expire
            ' on the same date.
            If (oLeft.Contract.ExpirationDate > oRight.Contract.ExpirationDate) Then
                lReturnValue = 1
            ElseIf (oLeft.Contract.ExpirationDate < oRight.Contract.ExpirationDate) Then
                lReturnValue = -1
            Else
                'ITM puts are above the stock price
                'ITM calls are below the stock price

                If (oLeft.Contract.Call) Then
                    ' Example with mfStock = 100: a call struck at 90 gives 10 (in the money), and
                    ' a call struck at 110 gives -10.
                    fLeftStrikeRelativeToStock = mfStock - oLeft.Contract.StrikePrice
                Else
                    ' Example with mfStock = 100: a put struck at 95 gives -5, and a put struck at
                    ' 105 gives 5.
                    fLeftStrikeRelativeToStock = oLeft.Contract.StrikePrice - mfStock
                End If
                If (oRight.Contract.Call) Then
                    fRightStrikeRelativeToStock = mfStock - oRight.Contract.StrikePrice
                Else
                    fRightStrikeRelativeToStock = oRight.Contract.StrikePrice - mfStock
                End If

                ' Single values are compared exactly, so only identical distances give 0.
                If (fLeftStrikeRelativeToStock = fRightStrikeRelativeToStock) Then
                    lReturnValue = 0
                Else
                    ' The larger distance sorts first: a left value of 10 against a right value of
                    ' -5 passes -1, so the deeper in-the-money contract precedes.
                    lReturnValue = modUtility.TIIf((fLeftStrikeRelativeToStock < fRightStrikeRelativeToStock), 1, -1)

                End If

            End If
            Return lReturnValue

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Only filtered exceptions are logged here; the function then returns Integer's
            ' default 0.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

End Class
