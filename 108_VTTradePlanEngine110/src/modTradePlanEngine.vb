' Forwards the engine's error-log calls to modOTError and keeps the licence object. Each wrapper
' runs its call in a Try whose Catch is guarded by FilterNativeException. That filter is handed
' Marshal.GetExceptionPointers while the exception is still being dispatched, before the stack
' unwinds, and can fill sHiddenMsg with native detail. When the filter admits the exception,
' LogError records it with that detail appended after the managed stack trace. Any exception the
' filter declines passes on to the caller.
Imports System.Runtime.InteropServices

''' <summary>
''' The engine's error-log wrappers (as the other libraries keep them) and its licence object.
''' </summary>
Public Module modTradePlanEngine

    ''' <summary>
    ''' The library's own name, kept as a constant for code in this project to read.
    ''' </summary>
    Friend Const PROJECT_NAMESPACE As String = "VTTradePlanEngine110"

    ''' <summary>The licence object, made by the first trade plan manager.</summary>
    Friend goSecurity As CSecurity

    ''' <summary>
    ''' InitError should come before the other wrappers, since they all act on the log state it sets
    ''' up.
    ''' </summary>
    Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
        Dim sHiddenMsg As String = String.Empty
        Try
            Call modOTError.InitError(sPath, sLogFileName)
        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sHiddenMsg)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHiddenMsg, False)
        End Try
    End Sub

    Public Function ErrorOccurred() As Boolean
        Dim sHiddenMsg As String = String.Empty
        Try
            ' When an admitted exception is caught here, nothing is assigned, so the function
            ' returns the Boolean default False.
            ErrorOccurred = modOTError.ErrorOccurred()
        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sHiddenMsg)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHiddenMsg, False)
        End Try
    End Function

    Public Sub ResetError()
        Dim sHiddenMsg As String = String.Empty
        Try
            Call modOTError.ResetError()
        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sHiddenMsg)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHiddenMsg, False)
        End Try
    End Sub

    Public Sub AddFilterException(ByVal sExceptionTypeName As String, ByVal nErrorNr As Integer)
        Dim sHiddenMsg As String = String.Empty
        Try
            Call modOTError.AddFilterException(sExceptionTypeName, nErrorNr)
        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sHiddenMsg)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHiddenMsg, False)
        End Try
    End Sub

    ''' <summary>Reads the licence again (after a new licence key was processed).</summary>
    Public Sub ReInitSecurity()
        Dim sHiddenMsg As String = String.Empty
        Try
            ' Before any trade plan manager has made goSecurity this does nothing, so calling it
            ' early is harmless.
            If goSecurity IsNot Nothing Then goSecurity.Initialize()
        Catch oEx As Exception When FilterNativeException(Marshal.GetExceptionPointers, sHiddenMsg)
            LogError(oEx, Err.Number, Err.Description, oEx.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sHiddenMsg, False)
        End Try
    End Sub

End Module
