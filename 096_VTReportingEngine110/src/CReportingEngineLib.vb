' A COM-visible entry point for the reporting library. It creates and refreshes the shared
' goSecurity licence object, forwards error-log setup, status, reset and filter registration to
' ZenveLor.modOTError, and turns GenerateVoteLineReportDB calls into a GenerateVotingLineReportDB
' event for the COM host to handle. Every public member runs its work inside the same filtered Try
' and logs caught exceptions through LogError instead of passing them to the caller. ReInitialize
' has an effect only after Initialize has created the licence object.
Imports VTReportingEngine110.CCrystalUtils
Imports ZenveLor
Imports ZenveLor.modOTError

''' <summary>
''' The third GUID identifies the event interface through which GenerateVotingLineReportDB reaches
''' COM clients.
''' </summary>
<Microsoft.VisualBasic.ComClass("4CD8A888-98B6-4396-AA9F-146369405F6B", "C4EAA2E4-1EDF-4FB4-A4CA-04F9CD5C5766", "643641DB-4CB6-4248-B77E-7C6EA88274B9")> _
Public Class CReportingEngineLib

    ''' <summary>
    ''' Raised only from GenerateVoteLineReportDB. Its name differs from that method's name, and
    ''' handlers must attach to this event.
    ''' </summary>
    Public Event GenerateVotingLineReportDB( _
   ByVal sSymbol As String, _
   ByVal nReportType As ZenveLor.enuReportTypes, _
   ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
   ByVal nCompression As Int16)

    Public Sub Initialize()
        Dim sHandlerMsg As String = String.Empty

        Try

            ' The licence object is made once; every call asks the licences again.
            If goSecurity Is Nothing Then goSecurity = New CSecurity
            goSecurity.Initialize()

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHandlerMsg)
            Call LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHandlerMsg, False)
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing until Initialize has created goSecurity. After that it re-runs the licence
    ''' setup on the existing object without creating a new one.
    ''' </summary>
    Public Sub ReInitialize()
        Dim sHandlerMsg As String = String.Empty

        Try

            If goSecurity IsNot Nothing Then
                goSecurity.Initialize()
            End If

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHandlerMsg)
            Call LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHandlerMsg, False)
        End Try

    End Sub

    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        Dim sHandlerMsg As String = String.Empty

        Try

            ZenveLor.modOTError.InitError(sPath, sLogFileName)

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHandlerMsg)
            Call LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHandlerMsg, False)
        End Try

    End Sub

    ''' <summary>
    ''' When an exception is caught here, the function returns its default value of False.
    ''' </summary>
    Public Function ErrorOccurred() As Boolean
        Dim sHandlerMsg As String = String.Empty

        Try

            ErrorOccurred = ZenveLor.modOTError.ErrorOccurred()

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHandlerMsg)
            Call LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHandlerMsg, False)
        End Try

    End Function

    Public Sub ResetError()
        Dim sHandlerMsg As String = String.Empty

        Try

            ZenveLor.modOTError.ResetError()

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHandlerMsg)
            Call LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHandlerMsg, False)
        End Try

    End Sub

    ''' <summary>
    ''' Raises error -1 when bErrorHasBeenSolved is True and -2 otherwise, so both outcomes can be
    ''' driven through the catch filter and LogError below.
    ''' </summary>
    Public Sub TestErrorHandling(ByVal bErrorHasBeenSolved As Boolean)
        Dim sHandlerMsg As String = String.Empty

        Try

            ' IIf evaluates both branches and returns Object, hence the CInt conversion.
            Err.Raise(CInt(IIf(bErrorHasBeenSolved, -1, -2)), "CReportingEngineLib.TestErrorHandling", "Testing error handling")

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHandlerMsg)
            Call LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHandlerMsg, False)
        End Try

    End Sub

    Public Sub AddFilterException(ByVal sExceptionTypeName As String)
        Dim sHandlerMsg As String = String.Empty

        Try

            ZenveLor.modOTError.AddFilterException(sExceptionTypeName)

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHandlerMsg)
            Call LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHandlerMsg, False)
        End Try

    End Sub

    ''' <summary>
    ''' Overload that passes an error number along with the exception type name.
    ''' </summary>
    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Int32)
        Dim sHandlerMsg As String = String.Empty

        Try

            ZenveLor.modOTError.AddFilterException(sExceptionTypeName, nErrorNr)

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHandlerMsg)
            Call LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHandlerMsg, False)
        End Try

    End Sub

    Public Sub GenerateVoteLineReportDB( _
        ByVal sSymbol As String, _
        ByVal nReportType As ZenveLor.enuReportTypes, _
        ByVal nPeriodicity As ZenveLor.enuPeriodicity, _
        ByVal nCompression As Int16)
        Dim sHandlerMsg As String = String.Empty

        Try

            ' RaiseEvent runs handlers synchronously and does nothing when none are attached; an
            ' exception thrown by a handler lands in the catch below.
            RaiseEvent GenerateVotingLineReportDB(sSymbol, nReportType, nPeriodicity, nCompression)

        Catch oEx As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sHandlerMsg)
            Call LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sHandlerMsg, False)
        End Try

    End Sub

End Class
