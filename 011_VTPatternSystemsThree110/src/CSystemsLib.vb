' Identifies this library of pattern systems to the host through fixed values: its display name,
' the menu category its systems are listed under and its numeric library id.
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CSystemsLib
    Inherits CLibraryBase

    ''' <summary>
    ''' Each getter returns a constant inside the same filtered Try, so a caught exception is logged
    ''' and the property returns its type's default, Nothing or 0.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Const sPROC As String = "SystemsLib.vb:CSystemsLib:Name"
            Dim sTemp As String = String.Empty
            Try

                Name = "Chart Pattern Systems 3"

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTemp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property MenuCategory() As String
        Get
            Const sPROC As String = "SystemsLib.vb:CSystemsLib:LibraryID"
            Dim sTemp As String = String.Empty
            Try

                MenuCategory = "CPS"

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTemp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The host tells libraries apart by this number, so it has to stay the same across builds.
    ''' </summary>
    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Const sPROC As String = "SystemsLib.vb:CSystemsLib:LibraryID"
            Dim sTemp As String = String.Empty
            Try

                LibraryID = 217

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sTemp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTemp, False)
            End Try
        End Get
    End Property

End Class
