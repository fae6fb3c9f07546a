' Declares the COM interfaces and cache flags for walking fusion's assembly caches. An
' IAssemblyEnum hands out one IAssemblyName for each assembly, and its getters give that
' assembly's name, version and display name.
Option Explicit On
Imports System
Imports System.Runtime.InteropServices
Imports System.Text

Namespace AssemblyCache
    ''' <summary>
    ''' The assembly caches CreateAssemblyEnum can list (fusion.h ASM_CACHE_FLAGS).
    ''' </summary>
    <Flags()> Public Enum CacheFlags
        ''' <summary>
        ''' The values can be OR-ed together, e.g. ASM_CACHE_GAC Or ASM_CACHE_ZAP gives &amp;H3.
        ''' </summary>
        ASM_CACHE_ZAP = &H1
        ASM_CACHE_GAC = &H2
        ASM_CACHE_DOWNLOAD = &H4
    End Enum

    ''' <summary>
    ''' Fusion's enumerator over the assemblies of a cache (fusion.h IAssemblyEnum).
    ''' </summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("21B8916C-F28E-11D2-A473-00C04F8EF448")> _
    Public Interface IAssemblyEnum
        ''' <summary>
        ''' PreserveSig returns the raw HRESULT instead of throwing. With InterfaceIsIUnknown,
        ''' members bind to vtable slots by their declaration order, so none may be reordered or
        ''' removed.
        ''' </summary>
        <PreserveSig()> Function GetNextAssembly(ByVal pvReserved As IntPtr, <Out()> ByRef ppName As IAssemblyName, ByVal dwFlags As UInteger) As Integer
        <PreserveSig()> Function Reset() As Integer
        <PreserveSig()> Function Clone(<Out()> ByRef ppEnum As IAssemblyEnum) As Integer
    End Interface

    ''' <summary>
    ''' Fusion's name of an assembly (fusion.h IAssemblyName), in its method order.
    ''' </summary>
    <ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("CD193BC0-B4BC-11D2-9833-00C04FC31D2E")> _
    Public Interface IAssemblyName
        <PreserveSig()> Function SetProperty(ByVal PropertyId As UInteger, ByVal pvProperty As IntPtr, ByVal cbProperty As UInteger) As Integer
        <PreserveSig()> Function GetProperty(ByVal PropertyId As UInteger, ByVal pvProperty As IntPtr, ByRef pcbProperty As UInteger) As Integer
        <PreserveSig()> Function FinalizeName() As Integer
        ''' <summary>
        ''' pccDisplayName goes in as the StringBuilder's capacity in characters and comes back as
        ''' the length needed or written.
        ''' </summary>
        <PreserveSig()> Function GetDisplayName(<Out(), MarshalAs(UnmanagedType.LPWStr)> ByVal szDisplayName As StringBuilder, ByRef pccDisplayName As UInteger, ByVal dwDisplayFlags As UInteger) As Integer
        ''' <summary>
        ''' This member is kept only to hold its vtable slot, so that GetName and the members after
        ''' it land on the right entries.
        ''' </summary>
        <PreserveSig()> Function Reserved(ByRef refIID As Guid, ByVal pUnkReserved1 As IntPtr, ByVal pUnkReserved2 As IntPtr, ByVal szReserved As String, ByVal llReserved As Long, ByVal pvReserved As IntPtr, ByVal cbReserved As UInteger, ByRef ppReserved As IntPtr) As Integer
        <PreserveSig()> Function GetName(ByRef lpcwBuffer As UInteger, <Out(), MarshalAs(UnmanagedType.LPWStr)> ByVal pwzName As StringBuilder) As Integer
        <PreserveSig()> Function GetVersion(ByRef pdwVersionHi As UInteger, ByRef pdwVersionLow As UInteger) As Integer
        <PreserveSig()> Function IsEqual(ByVal pName As IAssemblyName, ByVal dwCmpFlags As UInteger) As Integer
        <PreserveSig()> Function Clone(<Out()> ByRef pName As IAssemblyName) As Integer
    End Interface
End Namespace
