' Value types for a market symbol and for a periodicity/compression pair, each giving integer
' lookup keys. Each key joins its fields with ";" and returns the string's GetHashCode. The
' instance methods pass their own fields to shared overloads, so callers can compute the same key
' without building a structure. When FilterNativeException accepts an exception, it is logged and
' the function returns 0.
Option Explicit On

Imports ZenveLor.modOTError


Public Structure tSymbol
    Public SymbolId As Integer
    Public Symbol As String
    Public VendorSymbol As String
    Public Country As String
    Public Exchange As String
    Public VendorExchange As String
    Public Type As Byte

    ''' <summary>
    ''' Exchange and the vendor fields are left out, so entries that differ only by exchange share a
    ''' Key; FullKey adds Exchange.
    ''' </summary>
    Public Function Key() As Integer
        Dim sNativeExInfo As String = String.Empty
        Try
            Key = Key(Symbol, Country, Type)
        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExInfo)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' For example, ("ABC", "US", 1) hashes "ABC;US;1". Nothing and "" both concatenate as empty
    ''' and give the same key. Different strings can collide, and String.GetHashCode is not
    ''' guaranteed to be the same across processes or runtime versions.
    ''' </summary>
    Public Shared Function Key(ByVal sSymbol As String, ByVal sCountry As String, ByVal nType As Byte) As Integer
        Dim sKey As String
        Dim sNativeExInfo As String = String.Empty

        Try
            sKey = sSymbol & ";" & sCountry & ";" & nType.ToString()
            Return sKey.GetHashCode()
        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExInfo)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExInfo, False)
        End Try
    End Function

    Public Function FullKey() As Integer
        Dim sNativeExInfo As String = String.Empty
        Try
            FullKey = FullKey(Symbol, Country, Exchange, Type)
        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExInfo)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExInfo, False)
        End Try
    End Function
    Public Shared Function FullKey(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As Byte) As Integer
        Dim sKey As String
        Dim sNativeExInfo As String = String.Empty

        Try
            ' Exchange sits between Country and Type, so ("ABC", "US", "X", 1) hashes
            ' "ABC;US;X;1".
            sKey = sSymbol & ";" & sCountry & ";" & sExchange & ";" & nType.ToString()
            Return sKey.GetHashCode()
        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExInfo)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExInfo, False)
        End Try
    End Function
End Structure

Public Structure tPC
    Public Periodicity As Byte
    Public Compression As Byte

    Public Function Key() As Integer
        Dim sNativeExInfo As String = String.Empty
        Try
            Key = Key(Periodicity, Compression)
        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExInfo)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Periodicity 1 and compression 5 hash the string "1;5".
    ''' </summary>
    Public Shared Function Key(ByVal nPeriodicity As Byte, ByVal nCompression As Byte) As Integer
        Dim sKey As String
        Dim sNativeExInfo As String = String.Empty

        Try
            sKey = nPeriodicity.ToString() & ";" & nCompression.ToString()
            Return (sKey.GetHashCode())
        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeExInfo)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExInfo, False)
        End Try
    End Function
End Structure
