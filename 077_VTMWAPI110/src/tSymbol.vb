' Identifies a symbol and reduces it to Integer keys by hashing its fields joined with ";". Key
' uses symbol, country and type, and FullKey adds exchange, so listings of one symbol on two
' exchanges share a Key but not a FullKey. Each instance method forwards its own fields to the
' shared overload of the same name.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

Public Structure tSymbol
    ''' <summary>
    ''' SymbolId, VendorSymbol and VendorExchange take part in neither key.
    ''' </summary>
    Dim SymbolId As Integer
    Dim Symbol As String
    Dim VendorSymbol As String
    Dim Country As String
    Dim Exchange As String
	Dim VendorExchange As String
	Dim Type As Byte
	
    Function Key() As Integer
        Const PH_SOURCE As String = "tSymbol.Key"
        Dim sNativeInfo As String = String.Empty

        Try
            Key = Key(Symbol, Country, Type)

        Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Symbol "ABC", country "US" and type 1 hash the text "ABC;US;1". The &amp; operator treats a
    ''' Nothing string as empty, so Nothing and "" give the same key.
    ''' </summary>
    Shared Function Key(sSymbol As String, sCountry As String, nType As Byte) As Integer
        Const PH_SOURCE As String = "tSymbol.Key (Static)"
        Dim sNativeInfo As String = String.Empty
        Dim sKey As String

        Try
            sKey = sSymbol & ";" & sCountry & ";" & nType.ToString

            Key = sKey.GetHashCode()

        Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Function FullKey() As Integer
        Const PH_SOURCE As String = "tSymbol.FullKey"
        Dim sNativeInfo As String = String.Empty

        Try
            FullKey = FullKey(Symbol, Country, Exchange, Type)

        Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Exchange sits between country and type, so the text differs from Key's even when exchange is
    ''' empty ("ABC;US;;1"). As with Key, the hash can vary between runtimes and can collide.
    ''' </summary>
    Shared Function FullKey(sSymbol As String, sCountry As String, sExchange As String, nType As Byte) As Integer
        Const PH_SOURCE As String = "tSymbol.FullKey (Static)"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim sKey As String

            sKey = sSymbol & ";" & sCountry & ";" & sExchange & ";" & nType.ToString

            Return sKey.GetHashCode()

        Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
End Structure
