' Holds the indicator list shared by the language library, a COM-visible placeholder class and a
' parameter attribute. InitSDK stores the caller's SortedList in a Shared Friend field, so after
' that call any code in this assembly reads the same list. CCOMDummy is compiled only when
' SILVERLIGHT is not defined. Each method guards its body with a filtered catch that logs through
' LogError.
Imports System.Collections
Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CLanguageLib


#Region "Variables"
    '==========================================================================
    Friend Shared mcolIndicators As SortedList

#End Region


#Region "Class Handling"
    '==========================================================================
    Public Sub InitSDK(ByVal colIndicators As SortedList)
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' This stores the reference, so later edits to the caller's list show up here. A
            ' second call replaces the list for every instance.
            mcolIndicators = colIndicators
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try

    End Sub

#End Region


End Class

#If SILVERLIGHT Then
#Else
<ComClass()> _
Public Class CCOMDummy

#Region "Constructor"
    '==========================================================================

    Public Function DummyProcSoThisClassCanBeRegisteredAsCOM() As Boolean
        Dim sNativeExceptionInfo As String = String.Empty
        Try
            ' The body only sets True, which gives the COM class one public member.
            DummyProcSoThisClassCanBeRegisteredAsCOM = True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeExceptionInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeExceptionInfo, False)
        End Try
    End Function

#End Region

End Class
#End If

''' <summary>
''' The attribute can be applied only to parameters and defines no members.
''' </summary>
<AttributeUsage(AttributeTargets.Parameter)> _
Public Class COTLangIgnore
    Inherits System.Attribute

#Region "Constructor"
    '==========================================================================

#End Region

End Class
