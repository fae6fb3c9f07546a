' Pairs a periodicity with a compression and reduces the pair to an Integer key; the instance Key
' passes both fields to the shared Key, which hashes the text "periodicity;compression".
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Structure tPC
    Dim Periodicity As Byte
    Dim Compression As Byte

    Function Key() As Integer
        Const PH_SOURCE As String = "tPC.Key"
        Dim sNativeInfo As String = String.Empty

        Try
            Key = Key(Periodicity, Compression)

        Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' The separator keeps apart pairs that plain joining would merge: (1, 15) gives "1;15" and
    ''' (11, 5) gives "11;5". String.GetHashCode can differ between runtimes and can collide, so
    ''' keys compare only within one process, and equal keys do not prove equal pairs.
    ''' </summary>
    Public Shared Function Key(nPeriodicity As Byte, nCompression As Byte) As Integer
        Const PH_SOURCE As String = "tPC.Key (Static)"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim sKey As String
        
            sKey = nPeriodicity.ToString & ";" & nCompression.ToString

            Key = sKey.GetHashCode

        Catch excep As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(excep, Err.Number, Err.Description, excep.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
End Structure
