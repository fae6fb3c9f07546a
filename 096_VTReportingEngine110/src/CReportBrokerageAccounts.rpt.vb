' Exposes the brokerage-accounts report to the Crystal Reports report-source layer through
' ICachedReport, as a component that builds a new CReportBrokerageAccounts on each CreateReport
' call. Every property returns a fixed value and ignores assignments, so caching stays off and
' logon information is not shared, whatever a caller sets. Each member wraps its body in the same
' guard. An exception filter passes the exception pointers and a nativeInfo string to modOTError.
' When the filter accepts, the error is logged and the member falls through to its type's default
' value.
Option Strict Off
Option Explicit On

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor


<ToolboxBitmapAttribute(GetType(ExportOptions), "report.bmp")> _
Public Class CachedCReportBrokerageAccounts
    Inherits Component
    Implements ICachedReport

    ''' <summary>
    ''' Returning False tells the report source not to cache instances of this report. The setter
    ''' discards the value, so caching cannot be switched on from outside.
    ''' </summary>
    Public Overridable Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
        Get
            Dim nativeInfo As String = String.Empty
            Try
                Return False
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                ' The log entry is the stack trace followed by the native info. After logging, the
                ' getter ends without a Return, so a caller would receive False.
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Do nothing
        End Set
    End Property
    Public Overridable Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
        Get
            Dim nativeInfo As String = String.Empty
            Try
                Return False
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Do nothing
        End Set
    End Property
    Public Overridable Property CacheTimeOut() As System.TimeSpan Implements ICachedReport.CacheTimeOut
        Get
            Dim nativeInfo As String = String.Empty
            Try
                ' The closed-positions wrapper returns the same constant, so a change to it moves
                ' both time-outs together.
                Return CachedReportConstants.DEFAULT_TIMEOUT
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As System.TimeSpan)
            ' Do nothing
        End Set
    End Property

    Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
        Dim nativeInfo As String = String.Empty
        Try
            Dim rpt As CReportBrokerageAccounts
            ' A new report object is made per call, so callers never share an instance. Copying
            ' Site places the report in the same container as this component. If construction
            ' throws and the filter accepts, the function returns Nothing, so callers should
            ' expect a null report.
            rpt = New CReportBrokerageAccounts
            rpt.Site = Site
            Return rpt
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
        End Try
    End Function

    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        Dim nativeInfo As String = String.Empty
        Try
            Return Nothing
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
        End Try
    End Function


End Class
