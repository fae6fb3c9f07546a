' Exposes a few shared helpers to COM clients. ComClass publishes the class with fixed class and
' interface GUIDs, and COM sees only instance members, so each function here is an instance
' wrapper that forwards to a shared routine or to tSymbol.Key. Each catches an exception only when
' FilterNativeException returns True, then logs it and returns its type's default value.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

<ComClass("CA0E3D7E-D06E-423B-9A0D-FCBCB3D1C845", "9ED266D0-BC28-49AD-BABF-CA660155C4FE")>
Partial Public Class CMWUtils

    ''' <summary>
    ''' Passes symbol, country and type to tSymbol.Key; the result stays 0 after a caught exception
    ''' because it is assigned only inside the Try.
    ''' </summary>
    Public Function CreateSymbolId(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As Byte) As Integer
        Dim sNativeInfo As String = String.Empty
        Try

            CreateSymbolId = tSymbol.Key(sSymbol, sCountry, nType)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' The native details that the filter wrote into sNativeInfo are appended below the
            ' managed stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
    Public Function GetListNameFromIdEx(ByVal nListId As enuScanList) As String
        Dim sNativeInfo As String = String.Empty
        Try

            ' Returns Nothing for an id the shared mapping does not recognise.
            GetListNameFromIdEx = GetListNameFromId(nListId)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function
    Public Function GetListIdFromNameEx(ByVal sListName As String) As enuScanList
        Dim sNativeInfo As String = String.Empty
        Try

            GetListIdFromNameEx = GetListIdFromName(sListName)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Function FixDateEx(ByVal dDate As Date) As Date
        Dim sNativeInfo As String = String.Empty
        Try

            FixDateEx = FixDate(dDate)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

End Class
