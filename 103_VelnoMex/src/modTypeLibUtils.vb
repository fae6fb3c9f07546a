Option Strict On
Option Explicit On

Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

''' <summary>
''' The .NET half of the plug-in finder, where its callers look for it (VelnoMex.modTypeLibUtils:
''' 096 CEquity finds its money-management methods with it, 084 modSDK its libraries, indicators,
''' systems and stops). The whole module, with the COM typelib half and the binding-redirect check
''' of the program's config, stands in 054_VTLoadSave110 under that part's namespace.
''' </summary>
Public Module modTypeLibUtils

    ''' <summary>
    ''' Lists as "Namespace.Class" the public concrete classes of the DLL whose base chain holds
    ''' oBaseClassType (the same loaded Type). asProgIDs grows by one per match; nCount is the number
    ''' found.
    ''' </summary>
    Public Function GetObjectsByBaseTypeNET(ByVal sObjectsFile As String, ByVal oBaseClassType As Type, ByRef asProgIDs() As String, ByRef nCount As Short) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            Dim bIsAbstract As Boolean, asm As System.Reflection.Assembly, ty As Type, tyBase As Type
            Dim oTypes() As Object

            Try
                If oBaseClassType Is Nothing Then
                    Return False
                End If

                nCount = 0
                asm = Assembly.LoadFrom(sObjectsFile)
                oTypes = GetTypes(asm)

                For Each ty In oTypes
                    bIsAbstract = False

                    tyBase = ty.BaseType
                    Do While tyBase IsNot Nothing
                        bIsAbstract = bIsAbstract Or (tyBase Is oBaseClassType)
                        tyBase = tyBase.BaseType
                    Loop

                    If bIsAbstract AndAlso (Not ty.IsAbstract) Then
                        ReDim Preserve asProgIDs(nCount)
                        asProgIDs(nCount) = ty.Namespace & "." & ty.Name
                        nCount += 1S
                    End If
                Next ty

                Return True
            Catch oEx As Exception
                Log("GetObjectsByBaseTypeNET(" & sObjectsFile & "). Exception: " & oEx.Message)
                Throw New Exception(oEx.Message)
            End Try
        Catch exError As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' The public (or nested public) classes and interfaces of every module of the assembly.
    ''' </summary>
    Private Function GetTypes(ByVal oAssembly As System.Reflection.Assembly) As Object()
        Dim list As ArrayList = New ArrayList
        Dim cur As Type
        Dim module_Renamed As System.Reflection.Module = Nothing

        If oAssembly Is Nothing Then
            Throw New ArgumentNullException("assembly")
        End If

        Try
            For Each module_Renamed In oAssembly.GetModules()
                For Each cur In module_Renamed.GetTypes()
                    If (cur.IsPublic Or cur.IsNestedPublic) And (cur.IsClass Or cur.IsInterface) Then
                        list.Add(cur)
                    End If
                Next cur
            Next module_Renamed
        Catch ex As Exception
            If module_Renamed Is Nothing Then
                Log("Module GetTypes(Nothing). Exception: " & ex.Message)
            Else
                Log("Module GetTypes(" & module_Renamed.Name & "). Exception: " & ex.Message)
            End If
            Throw New Exception(ex.Message)
        End Try

        Return list.ToArray()
    End Function

    ''' <summary>
    ''' With bComObj the object is made by its ProgID; otherwise sProgID is the type name in the
    ''' assembly at sPath.
    ''' </summary>
    Public Function CreateDotNetObject(ByVal sProgID As String, ByVal sPath As String, ByVal bComObj As Boolean) As Object
        Dim sNativeStack As String = String.Empty

        Try
            Dim oObjHandle As System.Runtime.Remoting.ObjectHandle

            Try
                If bComObj Then
                    CreateDotNetObject = CreateObject(sProgID)
                Else
                    oObjHandle = Activator.CreateInstanceFrom(sPath, sProgID)
                    CreateDotNetObject = oObjHandle.Unwrap
                End If

                Return CreateDotNetObject
            Catch ex As Exception
                Log("Failed to create {0} object. ProgId={1}, Dll={2}", CStr(IIf(bComObj, "COM", ".NET")), sProgID, sPath)
                Throw
            End Try
        Catch exError As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(exError, Err.Number, Err.Description, exError.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

End Module
