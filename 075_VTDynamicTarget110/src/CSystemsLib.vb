' Identifies this systems library to the host through the CLibraryBase overrides: a fixed numeric
' ID, a display name, and an InitError hook. The hook forwards the log path and file name to
' modOTError.InitError. Each member logs failures through the same FilterNativeException filter
' used by the stop classes.
Imports ZenveLor

Public Class CSystemsLib
    Inherits ZenveLor.CLibraryBase

    'Library ID
    Public Const gnLibraryID As Integer = 234

    ''' <summary>
    ''' Sets up error logging with the given folder and log file name. Errors that pass the
    ''' native-exception filter are logged rather than raised.
    ''' </summary>
    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)
        Const sPROCEDURE As String = "InitError()"
        
        Dim sNative As String = ""
        
        Try
            'Initialize the error logging file.
            modOTError.InitError(sPath, sLogFile)
            
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, False)
        End Try
        
    End Sub

    ''' <summary>
    ''' Returns the constant gnLibraryID, so the ID is fixed at 234 for every instance.
    ''' </summary>
    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Const sPROCEDURE As String = "LibraryID()"
            
            Dim sNative As String = ""
            
            Try
                LibraryID = gnLibraryID
                
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Display name of the library, a fixed string that does not depend on the systems it contains.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Const sPROCEDURE As String = "Name()"
            
            Dim sNative As String = ""
            
            Try
                Name = "Dynamic Profit"
                
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sNative)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNative, False)
            End Try
        End Get
    End Property
End Class
