' Orders option contracts for an IComparer-based sort, by expiration date first and strike price
' second, both ascending. For example, two contracts with the same expiration and strikes 50 and
' 55 compare as -1, so the 50 strike comes first.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class COptionContractDateStrikeComparer
    Implements IComparer
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

        Dim lReturnValue As Integer
        Dim sNativeInfo As String = String.Empty
        Try

            ' Option Strict Off lets these assignments convert the Object arguments at run time,
            ' so an argument that is not an IOptionContract throws here.
            Dim oLeft As IOptionContract = x
            Dim oRight As IOptionContract = y

            If (oLeft.Contract.Call <> oRight.Contract.Call) Then
            End If
            If (oLeft.Contract.ExpirationDate > oRight.Contract.ExpirationDate) Then
                lReturnValue = 1
            ElseIf (oLeft.Contract.ExpirationDate < oRight.Contract.ExpirationDate) Then
                lReturnValue = -1
            ElseIf (oLeft.Contract.StrikePrice > oRight.Contract.StrikePrice) Then
                lReturnValue = 1
            ElseIf (oLeft.Contract.StrikePrice < oRight.Contract.StrikePrice) Then
                lReturnValue = -1
            Else
                ' Equal date and strike give 0, so the two contracts count as equal for sorting.
                lReturnValue = 0
            End If
            Return lReturnValue

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Only exceptions accepted by the FilterNativeException filter reach here; after
            ' logging, the function ends without a Return, so it yields Integer's default 0.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

End Class
