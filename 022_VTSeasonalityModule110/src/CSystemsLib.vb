''' <summary>
''' Registers this assembly as a library with the host. It reports a fixed ID and name and passes
''' error-log setup to the shared error module. Each member wraps its body in the same filtered Try,
''' so exceptions the filter accepts are logged rather than thrown.
''' </summary>
Public Class CSystemsLib
    Inherits ZenveLor.CLibraryBase

    ''' <summary>
    ''' The value LibraryID reports. Changing it changes how the library identifies itself to the
    ''' host.
    ''' </summary>
    Public Const gnLibraryID As Integer = 221

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
        Dim sErr As String = String.Empty

        Try
            ' Forwards the path and log file name unchanged.
            ZenveLor.modOTError.InitError(sPath, sLogFile)
        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sErr As String = String.Empty

            Try

                ' Returns the constant; the Try around it only matters if the filter catches
                ' something.
                LibraryID = gnLibraryID

            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sErr As String = String.Empty

            Try

                Name = "Seasonality Module"

            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sErr)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property

End Class
