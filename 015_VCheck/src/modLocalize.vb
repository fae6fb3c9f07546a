' TL turns a message into display text. It passes the text through TranslateString, turns \n and
' \t into a line break and a tab, and replaces %1, %2 and so on with the matching argument.
' InitializeLocalization's Try block is empty.
Option Strict On
Option Explicit On

Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.Runtime.InteropServices

Public Module modLocalize

    'If translation doesn't exist, returns sFormat
    Public Function TL(ByVal sFormat As String, ByVal ParamArray asArguments() As Object) As String

        Dim sError As String = String.Empty

        Try

            sFormat = TranslateString(sFormat)

            ' CompareMethod.Text makes the match case-insensitive, so \N and \T are converted too.
            sFormat = Replace(sFormat, "\n", vbCrLf, Compare:=CompareMethod.Text)
            sFormat = Replace(sFormat, "\t", vbTab, Compare:=CompareMethod.Text)
            'Span all specific occurances of the %1...%x: arguments,
            'then span the generic %1...%x: arguments.
            For iArg As Integer = UBound(asArguments) To 0 Step -1
                If (asArguments(iArg) Is Nothing) Then
                    sFormat = Replace(sFormat, "%" & (iArg + 1), "(nothing)", 1, -1, CompareMethod.Binary)
                Else
                    sFormat = Replace(sFormat, "%" & (iArg + 1), asArguments(iArg).ToString(), 1, -1, CompareMethod.Binary)
                End If
            Next

            Return sFormat

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns its input unchanged.
    ''' </summary>
    Private Function TranslateString(ByVal sFormat As String) As String
        Return sFormat
    End Function

    Public Sub InitializeLocalization(ByVal sPath As String, ByVal sADOCNS As String)

        Dim sError As String = String.Empty

        Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
        End Try

    End Sub

End Module
