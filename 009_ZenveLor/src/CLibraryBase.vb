Imports System.Runtime.InteropServices

Public MustInherit Class CLibraryBase
    Private msAppPath As String

    ''' <summary>
    ''' Every library must supply an integer ID.
    ''' </summary>
    Public MustOverride ReadOnly Property LibraryID() As Integer

    ''' <summary>
    ''' Name also supplies the default MenuCategory.
    ''' </summary>
    Public MustOverride ReadOnly Property Name() As String

    ''' <summary>
    ''' If the filter catches an exception, the getter ends without a Return, so it yields the
    ''' Boolean default False. Overrides decide what True means.
    ''' </summary>
    Public Overridable ReadOnly Property Proprietary() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            ' The When filter runs before the stack unwinds, so Marshal.GetExceptionPointers still
            ' sees the faulting context when FilterNativeException fills sNativeInfo. If the
            ' filter returns False, the Catch is skipped and the exception propagates to the
            ' caller.
            Try
                Return False
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Defaults to Name. If an exception is caught, the getter returns Nothing.
    ''' </summary>
    Public Overridable ReadOnly Property MenuCategory() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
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
                ' A string that was never set is Nothing, and VB treats Nothing = "" as True. So
                ' the path falls back to the assembly location until a non-empty value is
                ' assigned, and assigning "" restores the fallback.
                If msAppPath = "" Then
                    ' GetExecutingAssembly is the assembly that holds this base class, not
                    ' necessarily the assembly of a derived library. Location is the full file
                    ' path including the file name, not a folder.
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

    ''' <summary>
    ''' The base body runs nothing, so any setup from sPath or sLogFile must come from an override.
    ''' </summary>
    Public Overridable Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
        Dim sNativeInfo As String = String.Empty
        Try

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
End Class
