' Exposes a COM-visible facade over a shared data store object and the modOTError error module, so
' COM clients can create and release the store and set up, query, clear and test error handling.
' Each public method forwards one call inside a Try whose Catch uses an exception filter. The
' filter receives Marshal.GetExceptionPointers() and sNatStack, and when it accepts, the managed
' stack trace and the native stack text are logged together. Initialize must run before Terminate,
' because Terminate disposes goDataStore directly. Exceptions the filter rejects are not caught
' here and propagate to the COM caller.
Option Strict Off
Option Explicit On

Imports ZenveLor

''' <summary>
''' ComClass makes the public members of this class callable from COM under the ClassId and
''' InterfaceId below.
''' </summary>
<ComClass(CDataStoreLib.ClassId, CDataStoreLib.InterfaceId)> _
Public Class CDataStoreLib

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class
    ' and its COM interfaces. If you change them, existing
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "FE2F90F9-5EAF-466A-9C57-7305EA0B2447"
    Public Const InterfaceId As String = "2475C50D-D338-4EE8-8D65-97FB69AE9774"
#End Region

    Public Sub Initialize()

        Dim sNatStack As String = String.Empty

        Try

            ' Creates the store into goDataStore, which Terminate later disposes; calling
            ' Initialize again replaces the reference held there.
            goDataStore = New CDataStoreAPI
            goDataStore.Initialize()

        Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNatStack, False)
        End Try

    End Sub

    Public Sub Terminate()

        Dim sNatStack As String = String.Empty

        Try

            ' If Initialize has not run, goDataStore is Nothing and this call throws; goDataStore
            ' is then left unchanged because the Nothing assignment is skipped.
            goDataStore.Dispose()
            goDataStore = Nothing

        Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNatStack, False)
        End Try

    End Sub

    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)

        Dim sNatStack As String = String.Empty

        Try

            modOTError.InitError(sPath, sLogFileName)

        Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNatStack, False)
        End Try

    End Sub

    Public Function ErrorOccurred() As Boolean

        Dim sNatStack As String = String.Empty

        Try

            ' When the filter accepts an exception here, the function returns False, the default
            ' for an unassigned Boolean result.
            ErrorOccurred = modOTError.ErrorOccurred()

        Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNatStack, False)
        End Try

    End Function

    Public Sub ResetError()

        Dim sNatStack As String = String.Empty

        Try

            modOTError.ResetError()

        Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNatStack, False)
        End Try

    End Sub

    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)

        Dim sNatStack As String = String.Empty

        Try

            ' IIf picks error number -1 when bErrorHasBeenSolved is True and -2 otherwise;
            ' Err.Raise throws at once, so the Catch below logs the test error with that number in
            ' Err.Number.
            Err.Raise(IIf(bErrorHasBeenSolved, -1, -2), "CDataStoreLib.TestErrorHandling", "Testing error handling")

        Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNatStack, False)
        End Try


    End Sub

    Public Sub AddFilterException(ByVal sExceptionTypeName As String)

        Dim sNatStack As String = String.Empty

        Try

            modOTError.AddFilterException(sExceptionTypeName)

        Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNatStack, False)
        End Try

    End Sub

    ''' <summary>
    ''' Works the same as the one-argument overload, but also passes nErrorNr through to
    ''' modOTError.AddFilterException.
    ''' </summary>
    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)

        Dim sNatStack As String = String.Empty

        Try

            modOTError.AddFilterException(sExceptionTypeName, nErrorNr)

        Catch exc As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNatStack)
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & _
                                "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & _
                                sNatStack, False)
        End Try

    End Sub

End Class
