Option Strict On
Option Explicit On

Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports TLI
Imports ZenveLor.modOTError

''' <summary>
''' The members of modTypeLibUtils (054_VTLoadSave110/src/modTypeLibUtils.vb, built here) that its
''' other functions and 084 call and that the module lacks: the ProgID to CLSID lookup and the
''' searches of a library's classes by the interfaces they implement.
''' </summary>
Partial Module modTypeLibUtils

    ''' <summary>
    ''' True when a class answers to sProgID, with its CLSID in tCLSID: a COM registration
    ''' (HKCR\ProgID\CLSID), or else a class of the program that CreateObject makes by that ProgID
    ''' (its ProgId attribute or full name), found where CreateObject looks for it: in the .dll and
    ''' .exe files of the program folder and of this library's folder.
    ''' </summary>
    Public Function GetCLSID(ByVal sProgID As String, ByRef tCLSID As System.Guid) As Boolean
        Dim oKey As RegistryKey = Registry.ClassesRoot.OpenSubKey(sProgID & "\CLSID")

        If oKey IsNot Nothing Then
            tCLSID = New System.Guid(CStr(oKey.GetValue("")))
            Return True
        End If

        For Each sFolder As String In New String() {AppDomain.CurrentDomain.BaseDirectory, Path.GetDirectoryName(GetType(modTypeLibUtils).Assembly.Location)}
            For Each sFile As String In Directory.GetFiles(sFolder, "*.dll").Concat(Directory.GetFiles(sFolder, "*.exe"))
                Dim atTypes() As Type
                Try
                    atTypes = Assembly.LoadFrom(sFile).GetTypes()
                Catch ex As ReflectionTypeLoadException
                    atTypes = ex.Types
                Catch ex As Exception
                    Continue For
                End Try
                For Each ty As Type In atTypes
                    If ty Is Nothing OrElse Not ty.IsClass OrElse ty.IsAbstract Then Continue For
                    Dim oProgId As ProgIdAttribute = CType(Attribute.GetCustomAttribute(ty, GetType(ProgIdAttribute), False), ProgIdAttribute)
                    If String.Equals(If(oProgId Is Nothing, ty.FullName, oProgId.Value), sProgID, StringComparison.OrdinalIgnoreCase) Then
                        tCLSID = ty.GUID
                        Return True
                    End If
                Next ty
            Next sFile
        Next sFolder

        Return False
    End Function

    ''' <summary>
    ''' The coclasses of the type library in sObjectsFile that implement every interface in
    ''' asInterfaceGUID, as "sCOMPrefix.ClassName"; with bCheckRegistrationLocation only those
    ''' registered under that ProgID with the coclass's CLSID.
    ''' </summary>
    Public Function GetObjectsByInterfaceCOM(ByVal sObjectsFile As String, ByVal asInterfaceGUID() As String, ByVal sCOMPrefix As String, ByVal bCheckRegistrationLocation As Boolean, ByRef asProgIDs() As String, ByRef nCount As Short) As Boolean
        Dim oTypeLib As TypeLibInfo = New TLIApplication().TypeLibInfoFromFile(sObjectsFile)

        nCount = 0
        For Each oClass As CoClassInfo In oTypeLib.CoClasses
            Dim bAll As Boolean = True
            For Each sGUID As String In asInterfaceGUID
                Dim bFound As Boolean = False
                For Each oInterface As InterfaceInfo In oClass.Interfaces
                    bFound = bFound OrElse New System.Guid(oInterface.GUID).Equals(New System.Guid(sGUID))
                Next oInterface
                bAll = bAll AndAlso bFound
            Next sGUID

            Dim sProgID As String = sCOMPrefix & "." & oClass.Name
            If bAll AndAlso (Not bCheckRegistrationLocation OrElse CheckRegistryProgId(sProgID, New System.Guid(oClass.GUID))) Then
                ReDim Preserve asProgIDs(nCount)
                asProgIDs(nCount) = sProgID
                nCount += 1S
            End If
        Next oClass

        Return True
    End Function

    ''' <summary>
    ''' The public concrete classes of the assembly in sObjectsFile that derive from oBaseType (when
    ''' given) and implement every interface in asInterfaceGUID, by their ProgIDs; with
    ''' bCheckRegistrationLocation only those registered under that ProgID with their CLSID.
    ''' </summary>
    Public Function GetObjectsByInterfaceNET(ByVal sObjectsFile As String, ByVal asInterfaceGUID() As String, ByVal oBaseType As System.Type, ByVal bCheckRegistrationLocation As Boolean, ByRef asProgIDs() As String, ByRef nCount As Short) As Boolean
        Dim atyInterfaceId() As System.Guid = Array.ConvertAll(asInterfaceGUID, Function(s As String) New System.Guid(s))

        nCount = 0
        For Each ty As Type In GetTypes(Assembly.LoadFrom(sObjectsFile))
            If ty.IsClass AndAlso Not ty.IsAbstract AndAlso (oBaseType Is Nothing OrElse ty.IsSubclassOf(oBaseType)) AndAlso ImplementsInterfaceNET(sObjectsFile, ty, atyInterfaceId) Then
                Dim sProgID As String = GetProgIdNET(ty)
                If Not bCheckRegistrationLocation OrElse CheckRegistryProgId(sProgID, ty.GUID) Then
                    ReDim Preserve asProgIDs(nCount)
                    asProgIDs(nCount) = sProgID
                    nCount += 1S
                End If
            End If
        Next ty

        Return True
    End Function

End Module
