' Obtains an assembly enumerator into ppAsmCache by forwarding only the flags to
' CreateAssemblyEnum, and returns that call's integer result unchanged.
Option Explicit On
Imports System
Namespace AssemblyCache
Public Class Controllers
    Public Shared Function GetEnumerator(ByRef ppAsmCache As IAssemblyEnum, ByVal pAppCtx As IntPtr, ByVal pName As IntPtr, ByVal dwFlags As CacheFlags, ByVal pvReserved As IntPtr) As Integer
        ' Fusion.dll's CreateAssemblyEnum, through its stand-in (stubs/Fusion).
        Return FusionStandIn.CreateAssemblyEnum(ppAsmCache, dwFlags)
    End Function
End Class
End Namespace
