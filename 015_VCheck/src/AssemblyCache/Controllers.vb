Option Explicit On
Imports System
Namespace AssemblyCache
Public Class Controllers
    ''' <summary>
    ''' Returns an HRESULT; zero means ppAsmCache now holds the enumerator.
    ''' </summary>
    Public Declare Auto Function GetEnumerator Lib "Fusion.dll" Alias "CreateAssemblyEnum" (ByRef ppAsmCache As IAssemblyEnum, ByVal pAppCtx As IntPtr, ByVal pName As IntPtr, ByVal dwFlags As CacheFlags, ByVal pvReserved As IntPtr) As Integer
End Class
End Namespace
