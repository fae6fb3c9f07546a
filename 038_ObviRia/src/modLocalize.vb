' Formats strings: TL passes the format through TranslateString, which returns it unchanged,
' expands \n and \t escape text, then substitutes numbered %1, %2 placeholders from its arguments.
' InitializeLocalization has an empty body and does nothing with its parameters.
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

Public Module modLocalize

    ''' <summary>
    ''' Returns Nothing if an accepted exception is caught.
    ''' </summary>
    Public Function TL(ByVal sFormat As String, ByVal ParamArray asArguments() As Object) As String
        Dim sNativeStackTrace As String
        sNativeStackTrace = String.Empty

        Try
            Dim nIdx As Integer

            sFormat = TranslateString(sFormat)

            ' vbTextCompare makes \N and \T match as well.
            sFormat = Replace(sFormat, "\n", vbNewLine, , , vbTextCompare)
            sFormat = Replace(sFormat, "\t", vbTab, , , vbTextCompare)

            ' Walks from the last argument down, so %10 is replaced before %1 could consume its
            ' prefix. An empty argument list gives UBound -1 and skips the loop. Text inserted for
            ' a higher number is still searched by the later, lower replacements.
            For nIdx = UBound(asArguments) To 0 Step -1
                If asArguments(nIdx) Is Nothing Then
                    sFormat = Replace(sFormat, "%" & CStr(nIdx + 1), "(nothing)", , , vbBinaryCompare)
                Else
                    sFormat = Replace(sFormat, "%" & CStr(nIdx + 1), _
                                    asArguments(nIdx).ToString(), , , vbBinaryCompare)
                End If
            Next

            TL = sFormat
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Function

    Private Function TranslateString(ByVal sFormat As String) As String

        TranslateString = sFormat

    End Function
    Public Sub InitializeLocalization(ByVal sPath As String, ByVal sADOCNS As String)
        Dim sNativeStackTrace As String
        sNativeStackTrace = String.Empty

        Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
        End Try
    End Sub
End Module
