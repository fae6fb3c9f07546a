' Forwards each modOTError entry point (setup, status query, reset and filter registration)
' through public wrappers in this library. Every wrapper uses one pattern: the call runs in a Try
' whose Catch fires only when modOTError.FilterNativeException accepts the exception, given the
' native exception pointers and sNativeStack. The log entry then carries that native stack text
' after the managed one. An exception the filter declines goes up to the caller unlogged.
Option Strict On
Option Explicit On
Option Compare Binary

Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modOTError
Imports VTTradePlanEngine110.modTradePlanning
Imports SyvaNo.modUtility

Imports Microsoft.VisualBasic
Imports Microsoft.Win32

Public Module modMBTrading

#Region "MBT Specific Constants"

' ##Custom MB Trading interface-specific constants
Friend Const HOSTVER_SDK_ID As Integer = 1027

#End Region

#Region "InitError"
''' <summary>
''' Passes the log folder and file name unchanged to modOTError; a fault raised during that setup
''' goes through the same LogError path.
''' </summary>
Public Sub InitError(ByVal sPath As String, ByVal sLogFileName As String)
    ' Starts empty so the logged text is defined even if the filter adds nothing.
    Dim sNativeStack As String = String.Empty
    Try
        modOTError.InitError(sPath, sLogFileName)
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        ' Err.Number and Err.Description come from the VB Err object, which the Catch sets from
        ' ex; the native stack follows a blank line and a fixed heading.
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
End Sub

#End Region

#Region "ErrorOccurred"
Public Function ErrorOccurred() As Boolean
    Dim sNativeStack As String = String.Empty
    Try
        ' If the call throws and the exception is logged, ErrorOccurred is never assigned and so
        ' returns False.
        ErrorOccurred = modOTError.ErrorOccurred()
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
End Function

#End Region

#Region "ResetError"
Public Sub ResetError()
    Dim sNativeStack As String = String.Empty
    Try
        modOTError.ResetError()
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
End Sub

#End Region

#Region "AddFilterException"
Public Sub AddFilterException(sExceptionTypeName As String)
    Dim sNativeStack As String = String.Empty
    Try
        modOTError.AddFilterException(sExceptionTypeName)
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
End Sub
''' <summary>
''' Like the one-argument overload, but also passes an error number with the type name.
''' </summary>
Public Sub AddFilterException(sExceptionTypeName As String, nErrorNr As Integer)
    Dim sNativeStack As String = String.Empty
    Try
        modOTError.AddFilterException(sExceptionTypeName, nErrorNr)
    Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
        modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
    End Try
End Sub

#End Region

End Module
