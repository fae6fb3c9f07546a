' Provides a base for libraries in which subclasses supply LibraryID and Name and inherit defaults
' for Proprietary, MenuCategory and AppPath, plus thin wrappers over the modOTError error state
' and filter list. Each implemented getter and method except the AppPath setter runs inside a Try
' whose Catch has a When filter calling modOTError.FilterNativeException with
' Marshal.GetExceptionPointers. The filter runs before the stack unwinds, so the pointers still
' describe the exception being thrown. Only exceptions the filter accepts are logged; the rest
' reach the caller.
Imports System.Runtime.InteropServices

Public MustInherit Class CLibraryBase
    ''' <summary>
    ''' Left unset it is Nothing, which Visual Basic's = compares equal to "", so AppPath falls back
    ''' to the assembly location.
    ''' </summary>
    Private msAppPath As String

    Public MustOverride ReadOnly Property LibraryID() As Integer

    Public MustOverride ReadOnly Property Name() As String

    Public Overridable ReadOnly Property Proprietary() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' If the filter catches, the getter falls through and still yields the Boolean
                ' default, False.
                Return False
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overridable ReadOnly Property MenuCategory() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' After a caught exception the getter returns Nothing, since its implicit return
                ' variable was never assigned.
                MenuCategory = Name
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Property AppPath() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If msAppPath = "" Then
                    ' Location is the full path of the executing assembly file, file name
                    ' included; setting AppPath to "" brings this default back.
                    AppPath = System.Reflection.Assembly.GetExecutingAssembly.Location
                Else
                    AppPath = msAppPath
                End If
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(Value As String)
            msAppPath = Value
        End Set
    End Property

    Public Overridable Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
        Dim sNativeInfo As String = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The error state of the library (the program's one error log), which the voting engine asks
    ''' each library it creates for.
    ''' </summary>
    Public Function ErrorOccurred() As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            ' If the filter catches, no Return runs and the result is the Boolean default, False.
            Return modOTError.ErrorOccurred()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Sub ResetError()
        Dim sNativeInfo As String = String.Empty
        Try
            modOTError.ResetError()
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        Dim sNativeInfo As String = String.Empty
        Try
            ' IIf returns Object, hence CInt: the number is -1 when bErrorHasBeenSolved is True,
            ' otherwise -2, with the runtime type name in the source; Err.Raise throws, which
            ' exercises the filter and logging path.
            Err.Raise(CInt(IIf(bErrorHasBeenSolved, -1, -2)), Me.GetType().Name & ".TestErrorHandling", "Testing error handling")
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Sub AddFilterException(ByVal sExceptionTypeName As String)
        Dim sNativeInfo As String = String.Empty
        Try
            modOTError.AddFilterException(sExceptionTypeName)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards like the one-argument overload but also passes nErrorNr.
    ''' </summary>
    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
        Dim sNativeInfo As String = String.Empty
        Try
            modOTError.AddFilterException(sExceptionTypeName, nErrorNr)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
End Class
