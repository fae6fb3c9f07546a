' Holds one tSymbol value for a COM-visible watch list entry through a read/write property. The
' getter wraps the read in the project's native-exception filter and logging. The setter stores
' the value directly.
Option Strict Off
Option Explicit On
Imports ZenveLor
Imports VTGateway110
Imports VelnoMex
Imports VTInteractiveBrokers110
Imports VTDalveDex110
<Microsoft.VisualBasic.ComClass("D4524B84-AE02-4863-B56F-C1901C10BA86", "52A733B0-5CAF-4002-97AD-C377A46AAE65")> Public Class CVTWatchList

    Private mtSymbolInfo As tSymbol
    Public Property SymbolInfo() As tSymbol
        Get
            Dim sNativeException As String = String.Empty

            Try
                SymbolInfo = mtSymbolInfo

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeException)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
            End Try
        End Get
        Set(ByVal value As tSymbol)
            mtSymbolInfo = value
        End Set
    End Property

End Class
