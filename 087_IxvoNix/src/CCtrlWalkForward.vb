' Exposes the IVTWalkForward operations to COM and remoting clients by forwarding each call
' unchanged to the shared goConverted object, with ByRef arguments passed straight through so its
' outputs reach the caller. Each forward sits in a Try whose Catch filter hands the native
' exception pointers to modOTError.FilterNativeException, which may fill in native details. Only
' exceptions that filter accepts are logged through LogError and swallowed here; others propagate
' to the caller.
Option Explicit On
Option Strict On

Imports ZenveLor
Imports System.Runtime.InteropServices

''' <summary>
''' The two GUIDs are the COM class and interface identifiers, so changing them breaks existing
''' registrations and clients bound to them.
''' </summary>
<ComClass("9453FAC4-D5B0-4934-8B0B-B301A0098ADD", "1D796D37-D746-42A4-A72E-BDC5D97FB8C9")>
Public Class CCtrlWalkForward
    Inherits MarshalByRefObject
    Implements IVTWalkForward

    Private Const MODULE_NAME As String = "CCtrlWalkForward"

    Public Sub VTStatus(ByRef bInitialized As Boolean, ByRef bExiting As Boolean) Implements IVTWalkForward.VTStatus
        Const PROCEDURE_NAME As String = "VTStatus"
        Dim sNativeExceptionInfo As String = String.Empty
        Try

            goConverted.VTStatus(bInitialized, bExiting)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            ' The filter runs before the stack unwinds, so Marshal.GetExceptionPointers still
            ' describes the failing frame. When the filter returns False, the exception is not
            ' caught and goes to the caller. Err.Number and Err.Description are filled from ex on
            ' entering the Catch.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & _
                     vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Sub

    Public Sub CloseVT(ByVal nMethod As enumShutdownMethod) _
            Implements IVTWalkForward.CloseVT
        Const PROCEDURE_NAME As String = "CloseVT"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            goConverted.CloseVT(nMethod)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & _
                     vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Sub

    Public Function RunSmokeTest(ByRef sDiagnosticMsg As String, ByRef fTotalRunTime As Single) As Boolean Implements IVTWalkForward.RunSmokeTest
        Const PROCEDURE_NAME As String = "RunSmokeTest"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            ' When an exception is logged and swallowed, RunSmokeTest is never assigned, so the
            ' function returns False.
            RunSmokeTest = goConverted.RunSmokeTest(sDiagnosticMsg, fTotalRunTime)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & _
                     vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Function

    Public Function RunFullTest(ByRef sDiagnosticMsg As String, ByRef fTotalRunTime As Single, ByRef sCulpritsEmails As String) As Boolean Implements IVTWalkForward.RunFullTest
        Const PROCEDURE_NAME As String = "RunFullTest"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            ' As with RunSmokeTest, a swallowed exception leaves the result False.
            RunFullTest = goConverted.RunFullTest(sDiagnosticMsg, fTotalRunTime, sCulpritsEmails)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & _
                     vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Function

    ''' <summary>
    ''' Returning Nothing creates no lease, so remoting never disconnects this object because a
    ''' lease expired.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Const PROCEDURE_NAME As String = "InitializeLifetimeService"
        Dim sNativeExceptionInfo As String = String.Empty

        Try

            'ensure this object lives forever -- so keep its lifetime lease = inifinity
            Return Nothing

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers, sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & _
                     vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeExceptionInfo)
        End Try
    End Function

End Class
