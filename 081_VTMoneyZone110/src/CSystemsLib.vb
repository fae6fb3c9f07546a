' Describes this library to the framework through CLibraryBase overrides: a fixed numeric
' identifier, a display name, a menu category and a hook that sets up error logging. Each member
' wraps its work in the same filtered catch used by the systems, so a failure the filter accepts
' is logged with its native stack rather than thrown to the caller.
Imports ZenveLor

Public Class CSystemsLib
    Inherits ZenveLor.CLibraryBase

    ''' <summary>
    ''' Nothing needs setting up, because every member either returns a constant or forwards to
    ''' modOTError.
    ''' </summary>
    Public Sub New()
        ' Do nothing.
    End Sub


    ' *********************************************************************************
    '  Public Method:  InitError()
    '
    '  Description:
    '   Initialize the error trapper module - this MUST be called before any error trapping
    '   takes place. It is normally called in the SETTINGS window Form_load event 
    '   initialization routine.
    '
    '  Parameters:
    '   sLogFile [I/O], String containing the app path + error log file.
    '   sPath    [I/O], String containing the app path.
    ' *********************************************************************************
    Public Overrides Sub InitError(ByVal sPath As String, ByVal sLogFile As String)

        Const sPROC_NAME As String = "InitError()"
        Dim sNativeStack As String = String.Empty

        Try

            ' Both strings go straight to the shared error module, path first and log file second,
            ' which is the reverse of the header's listing.
            Call modOTError.InitError(sPath, sLogFile)

        Catch oExcept As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
            Call modOTError.LogError(oExcept, Err.Number, Err.Description, _
                                          oExcept.StackTrace & vbNewLine & vbNewLine & _
                                           "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
        End Try

    End Sub

    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Const sPROC_NAME As String = "LibraryID()"
            Dim sNativeStack As String = String.Empty

            Try

                ' The identifier is a constant and is the same on every call.
                Return 226

            Catch oExcept As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                Call modOTError.LogError(oExcept, Err.Number, Err.Description, _
                                              oExcept.StackTrace & vbNewLine & vbNewLine & _
                                               "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
            End Try
        End Get

    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Const sPROC_NAME As String = "DisplayName()"
            Dim sNativeStack As String = String.Empty

            Try
                ' This returns a fixed display string for the library.
                Return "Money Zone Indicators"

            Catch oExcept As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                Call modOTError.LogError(oExcept, Err.Number, Err.Description, _
                                              oExcept.StackTrace & vbNewLine & vbNewLine & _
                                               "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property MenuCategory() As String
        Get
            Const sPROC_NAME As String = "MenuCategory()"
            Dim sNativeStack As String = String.Empty

            Try
                ' This returns the fixed menu category string, which is separate from the display
                ' name above.
                Return "Money Zone"

            Catch oExcept As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeStack)
                Call modOTError.LogError(oExcept, Err.Number, Err.Description, _
                                              oExcept.StackTrace & vbNewLine & vbNewLine & _
                                               "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeStack)
            End Try
        End Get
    End Property

End Class
