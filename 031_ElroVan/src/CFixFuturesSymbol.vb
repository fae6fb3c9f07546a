' Classifies ticker strings as futures contracts and extracts their root, judging only by the last
' two characters: a month letter followed by one digit. FutureRootSymbol calls IsFutureSymbol
' first, so both methods share one rule for what counts as a future. Both are shared and keep no
' state between calls.
Imports ZenveLor.modOTError
Imports System.Runtime.InteropServices

Imports SyvaNo
Imports ZenveLor
Imports VelnoMex
Imports dao

Public Class CFixFuturesSymbol
    Friend ReadOnly FuturesRoot As String
    Friend ReadOnly Exchange As String
    Friend ReadOnly Description As String
    Friend ReadOnly CommissionType As String
    Friend ReadOnly Enabled As Boolean
    Friend ReadOnly Multiplier As Single
    ''' <summary>
    ''' Anything shorter than three characters is rejected, so at least one root character always
    ''' comes before the month letter and digit; "ESZ4" passes on 'Z' and '4', while "Z4" fails on
    ''' length.
    ''' </summary>
    Public Shared Function IsFutureSymbol(ByVal sSymbol As String) As Boolean
        Const PROCNAME As String = "IsFutureSymbol"
        Dim sNativeInfo As String = String.Empty
        Try
            If sSymbol.Length < 3 Then Return False
            ' The character is upper-cased before the month check, so "esz4" is accepted as well.
            Dim sLastChar As String = sSymbol.Substring(sSymbol.Length - 2, 1).ToUpper
            If "FGHJKMNQUVXZ".IndexOf(sLastChar) < 0 Then Return False
            Dim sLastCharNumber As String = sSymbol.Substring(sSymbol.Length - 1, 1).ToUpper
            Dim nDigit As Int32
            Dim sMe As String = sLastCharNumber
            ' Only the single final character is parsed, so "ESZ24" fails earlier because its
            ' second-to-last character '2' is not a month letter.
            If Int32.TryParse(sMe, nDigit) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Shared Function FutureRootSymbol(ByVal sSymbol As String) As String
        Const PROCNAME As String = "FutureRootSymbol"
        Dim sNativeInfo As String = String.Empty
        Try
            If Not CFixFuturesSymbol.IsFutureSymbol(sSymbol) Then Return ""
            If sSymbol.Length <= 2 Then
                Return ""
            End If
            ' Drops the month letter and digit and upper-cases the remainder, so "esz4" becomes
            ' "ES".
            Return sSymbol.Substring(0, sSymbol.Length - 2).ToUpper
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                     "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

End Class
