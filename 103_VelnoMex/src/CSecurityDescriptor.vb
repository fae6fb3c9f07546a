Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

<ComClass("78CD9681-6020-41FB-9F4B-9F0C2C99569C", "8E000D0B-D060-40B1-B3E1-DD38378D17B7")> Public Class CSecurityDescriptor
    Private ReadOnly mabKey() As Byte
    Private mbAuthorized As Boolean

    Public Function Authorized() As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            Authorized = mbAuthorized

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Sub SetAuthorization(ByVal sKey As String, ByVal bAuthorized As Boolean)
        Static bExplicitlySet As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            'NOTE: this method should be called once and only once to set the authorization status

            'Checks
            If bExplicitlySet Then
                'Already set, will not change any more
                Exit Sub
            Else
                bExplicitlySet = True
            End If

            If bAuthorized Then
                'Given bAuthorized = true, no authorization necessary
                Exit Sub
            End If


            'bAuthorized set to false,
            'Checks successful, perform actual test for valid key

            If ValidKey(sKey) = False Then
                Exit Sub
            Else

                'Positive validation)
                mbAuthorized = True
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub


    Private Function ValidKey(ByVal sKey As String) As Boolean
        'After validation signal this class to reject all further requests
        'NOTE: the original code checks each 13th char in 1-based strings (!) which
        '      defeats the purpose of using 13th position to show quality of the key... Neither uses neither 13th nor 1-base.
        Dim nIndex As Integer
        Dim nChecksum As Integer
        Const nMaxKeySize As Integer = 13
        Const nMod As Integer = 5
        Dim sCheckSum As String

        'Create checksum
        nChecksum = nMaxKeySize
        For nIndex = 0 To mabKey.Length - 1
            'NOTE: skip every 5th key [byte value]
            If mabKey(nIndex) Mod nMod > 0 Then
                nChecksum = (nChecksum + mabKey(nIndex)) Mod 1000000
            End If
        Next nIndex

        sCheckSum = nChecksum.ToString

        'Check if it is valid
        If Len(sCheckSum) * nMaxKeySize < Len(sKey) Then
            For nIndex = 0 To sCheckSum.Length - 1
                If sCheckSum.Chars(nIndex) <> sKey.Chars(nMaxKeySize * (nIndex + 1)) Then
                    'Unexpected character detected
                    Exit Function
                End If
            Next nIndex
            'Passed test with expected result
            ValidKey = True
        End If

    End Function

End Class
