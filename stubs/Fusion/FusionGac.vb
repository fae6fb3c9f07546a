' Lists global-cache assemblies by walking the gac folder beside the core library's folder, making
' an AssemblyName from each Name\Version__Token directory. It then serves them in order through an
' enumerator whose name objects copy text into caller buffers.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports System.Text

Namespace AssemblyCache

    ''' <summary>
    ''' Stand-in for Fusion.dll's CreateAssemblyEnum, which this machine can't have: it lists the
    ''' runtime's global assembly cache (Mono keeps it as gac\Name\Version__Token\Name.dll beside its
    ''' framework folder) through the program's IAssemblyEnum and IAssemblyName. Built into the
    ''' program's utility library with the interop declarations it answers to.
    ''' </summary>
    Friend NotInheritable Class FusionStandIn

        Private Sub New()
        End Sub

        ''' <summary>HRESULT S_OK with the enumerator, or E_INVALIDARG for another cache than the GAC.</summary>
        Friend Shared Function CreateAssemblyEnum(ByRef ppAsmCache As IAssemblyEnum, ByVal dwFlags As CacheFlags) As Integer
            If (dwFlags And CacheFlags.ASM_CACHE_GAC) = 0 Then Return &H80070057
            Dim oNames As New List(Of AssemblyName)
            Dim sGac As String = Path.Combine(Path.GetDirectoryName(GetType(Object).Assembly.Location), Path.Combine("..", "gac"))
            If Directory.Exists(sGac) Then
                For Each sName As String In Directory.GetDirectories(sGac)
                    For Each sVersion As String In Directory.GetDirectories(sName)
                        Dim asParts() As String = Path.GetFileName(sVersion).Split(New String() {"__"}, StringSplitOptions.None)
                        If asParts.Length = 2 Then
                            oNames.Add(New AssemblyName(Path.GetFileName(sName) & ", Version=" & asParts(0) & ", Culture=neutral, PublicKeyToken=" & asParts(1)))
                        End If
                    Next
                Next
            End If
            ppAsmCache = New CAssemblyEnum(oNames)
            Return 0
        End Function

        Private NotInheritable Class CAssemblyEnum
            Implements IAssemblyEnum

            Private ReadOnly moNames As List(Of AssemblyName)
            Private mnNext As Integer

            Friend Sub New(ByVal oNames As List(Of AssemblyName))
                moNames = oNames
            End Sub

            ''' <summary>S_OK with the next name, S_FALSE at the end.</summary>
            Public Function GetNextAssembly(ByVal pvReserved As IntPtr, ByRef ppName As IAssemblyName, ByVal dwFlags As UInteger) As Integer Implements IAssemblyEnum.GetNextAssembly
                If mnNext >= moNames.Count Then
                    ppName = Nothing
                    Return 1
                End If
                ppName = New CAssemblyName(moNames(mnNext))
                mnNext += 1
                Return 0
            End Function

            Public Function Reset() As Integer Implements IAssemblyEnum.Reset
                mnNext = 0
                Return 0
            End Function

            Public Function Clone(ByRef ppEnum As IAssemblyEnum) As Integer Implements IAssemblyEnum.Clone
                ppEnum = New CAssemblyEnum(moNames)
                Return 0
            End Function
        End Class

        Private NotInheritable Class CAssemblyName
            Implements IAssemblyName

            Private Const E_NOTIMPL As Integer = &H80004001
            Private ReadOnly moName As AssemblyName

            Friend Sub New(ByVal oName As AssemblyName)
                moName = oName
            End Sub

            Private Shared Function Fill(ByVal sText As String, ByRef nSize As UInteger, ByVal oBuffer As StringBuilder) As Integer
                Dim nNeeded As UInteger = CUInt(sText.Length + 1)
                If nSize < nNeeded Then
                    nSize = nNeeded
                    Return &H8007007A ' ERROR_INSUFFICIENT_BUFFER
                End If
                oBuffer.Length = 0
                oBuffer.Append(sText)
                nSize = nNeeded
                Return 0
            End Function

            ''' <summary>The simple name of the assembly.</summary>
            Public Function GetName(ByRef lpcwBuffer As UInteger, ByVal pwzName As StringBuilder) As Integer Implements IAssemblyName.GetName
                Return Fill(moName.Name, lpcwBuffer, pwzName)
            End Function

            ''' <summary>
            ''' dwDisplayFlags is ignored here, whereas the system's GetDisplayName uses them to
            ''' choose which parts of the name appear; this one always returns the full name.
            ''' </summary>
            Public Function GetDisplayName(ByVal szDisplayName As StringBuilder, ByRef pccDisplayName As UInteger, ByVal dwDisplayFlags As UInteger) As Integer Implements IAssemblyName.GetDisplayName
                Return Fill(moName.FullName, pccDisplayName, szDisplayName)
            End Function

            ''' <summary>Major and minor in the high word, build and revision in the low word.</summary>
            Public Function GetVersion(ByRef pdwVersionHi As UInteger, ByRef pdwVersionLow As UInteger) As Integer Implements IAssemblyName.GetVersion
                pdwVersionHi = CUInt(moName.Version.Major) << 16 Or CUInt(moName.Version.Minor)
                pdwVersionLow = CUInt(moName.Version.Build) << 16 Or CUInt(moName.Version.Revision)
                Return 0
            End Function

            ''' <summary>
            ''' dwCmpFlags is ignored, and only names from this class can match, by full name,
            ''' whereas the system's IsEqual compares the parts the flags select.
            ''' </summary>
            Public Function IsEqual(ByVal pName As IAssemblyName, ByVal dwCmpFlags As UInteger) As Integer Implements IAssemblyName.IsEqual
                Dim oOther As CAssemblyName = TryCast(pName, CAssemblyName)
                Return If(oOther IsNot Nothing AndAlso oOther.moName.FullName = moName.FullName, 0, 1)
            End Function

            Public Function Clone(ByRef pName As IAssemblyName) As Integer Implements IAssemblyName.Clone
                pName = New CAssemblyName(moName)
                Return 0
            End Function

            Public Function SetProperty(ByVal PropertyId As UInteger, ByVal pvProperty As IntPtr, ByVal cbProperty As UInteger) As Integer Implements IAssemblyName.SetProperty
                Return E_NOTIMPL
            End Function

            ''' <summary>
            ''' Unlike the system's IAssemblyName, which returns name properties here, this answers
            ''' E_NOTIMPL.
            ''' </summary>
            Public Function GetProperty(ByVal PropertyId As UInteger, ByVal pvProperty As IntPtr, ByRef pcbProperty As UInteger) As Integer Implements IAssemblyName.GetProperty
                Return E_NOTIMPL
            End Function

            Public Function FinalizeName() As Integer Implements IAssemblyName.FinalizeName
                Return 0
            End Function

            Public Function Reserved(ByRef refIID As Guid, ByVal pUnkReserved1 As IntPtr, ByVal pUnkReserved2 As IntPtr, ByVal szReserved As String, ByVal llReserved As Long, ByVal pvReserved As IntPtr, ByVal cbReserved As UInteger, ByRef ppReserved As IntPtr) As Integer Implements IAssemblyName.Reserved
                Return E_NOTIMPL
            End Function
        End Class
    End Class
End Namespace
