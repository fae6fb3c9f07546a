' Supplies the performance detail report to a report cache through ICachedReport. CreateReport
' builds a new CReportPerformanceDetail on each call and hands it this component's Site. The
' remaining members return fixed caching settings, and their setters keep nothing, so those
' settings cannot be changed at run time. Every member uses the same filtered catch and LogError
' guard, and a logged failure leaves the member returning its type's default.
Option Strict Off
Option Explicit On

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

''' <summary>
''' The toolbox image is looked up as a resource named report.bmp next to the ExportOptions type.
''' </summary>
<ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp")> _
Public Class CachedCReportPerformanceDetail
    Inherits Component
    Implements ICachedReport

    Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        Dim nativeStack As String = String.Empty
        Try
            Dim rpt As New CReportPerformanceDetail
            ' Copying Site places the new report in the same site as this component. On a caught
            ' exception the function returns Nothing instead of a report.
            rpt.Site = Me.Site

            Return rpt
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
        End Try
    End Function

    Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
        Dim nativeStack As String = String.Empty
        Try
            ' Nothing means no request-specific key is produced; the request argument is never
            ' read.
            Return Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
        End Try
    End Function

    Overridable Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
        Get
            Dim nativeStack As String = String.Empty
            Try
                Return True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Overridable Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
        Get
            Dim nativeStack As String = String.Empty
            Try
                ' Returns False, and the empty setter keeps it False whatever a caller assigns.
                Return False
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    Overridable Property CacheTimeOut() As System.TimeSpan Implements ICachedReport.CacheTimeOut
        Get
            Dim nativeStack As String = String.Empty
            Try
                ' A caught exception yields TimeSpan.Zero, the structure's default, instead of the
                ' constant.
                Return CachedReportConstants.DEFAULT_TIMEOUT
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
        Set(ByVal Value As System.TimeSpan)
        End Set
    End Property

End Class
