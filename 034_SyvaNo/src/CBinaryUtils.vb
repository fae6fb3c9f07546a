' Writes a string as a one-byte length followed by its characters, and reads it back in the same
' form through a BinaryWriter and BinaryReader pair. StringFromBinary must read at the point in
' the stream where StringToBinary wrote, using a matching encoding. Exceptions that
' FilterNativeException accepts are logged.
Option Explicit On
Option Strict On
Imports ZenveLor.modOTError
Imports System.IO
Imports System.Runtime.InteropServices

Public Class CBinaryUtils

    '*****************************************************************
    '* Name:
    '*      String To Binary
    '* Description:
    '*      Serialization Utility
    '* Exceptions:
    '*
    '*****************************************************************
    Public Shared Sub StringToBinary(sString As String, oBin As BinaryWriter)
        Dim sNativeStack As String = String.Empty

        Try
            ' Nothing is written as length zero, so it reads back as an empty string, not Nothing.
            If sString Is Nothing Then sString = ""

            ' The length prefix is one byte, so the string may hold 0 to 255 characters; longer
            ' ones make CByte overflow. For example, "abc" is written as 3 followed by three
            ' characters in the writer's encoding.
            oBin.Write(CByte(sString.Length))
            oBin.Write(sString.ToCharArray)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

    '*****************************************************************
    '* Name:
    '*      String From Binary
    '* Description:
    '*      Deserialization Utility
    '* Exceptions:
    '*
    '*****************************************************************
    Public Shared Function StringFromBinary(oBin As BinaryReader) As String
        Dim sNativeStack As String = String.Empty
        Dim sString As String = Nothing

        Try
            Dim bByte As Byte

            bByte = oBin.ReadByte
            ' ReadChars decodes the prefixed number of characters. If the stream ends early, it
            ' returns fewer characters.
            sString = New String(oBin.ReadChars(CInt(bByte)))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try

        ' Stays Nothing when the filter caught an exception during the read.
        Return sString
    End Function
End Class
