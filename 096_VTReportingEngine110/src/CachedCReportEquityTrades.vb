Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports ZenveLor

''' <summary>
''' Hands out CReportEquityTrades instances to viewers through ICachedReport. The toolbox icon comes
''' from the report.bmp resource stored with the ExportOptions type. All setters here discard their
''' values, so behaviour is fixed by the getters.
''' </summary>
<ToolboxBitmap(GetType(ExportOptions), "report.bmp")> _
Public Class CachedCReportEquityTrades
    Inherits Component
    Implements ICachedReport

    Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
        Get
            Dim strError As String = String.Empty

            Try
                ' Always offers the report for caching.
                IsCacheable = True
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            ' Do nothing
        End Set
    End Property

    Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
        Get
            Dim strError As String = String.Empty

            Try
                ' False keeps database logon details per cached instance instead of sharing them
                ' across instances.
                ShareDBLogonInfo = False
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            ' Do nothing
        End Set
    End Property

    Public Overridable Property CacheTimeOut() As System.TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
        Get
            Dim strError As String = String.Empty

            Try
                ' Uses the library's default lifetime. A different timeout must be returned here,
                ' because assignments are ignored.
                CacheTimeOut = CachedReportConstants.DEFAULT_TIMEOUT
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
        Set(ByVal value As System.TimeSpan)
            ' Do nothing
        End Set
    End Property

    Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport

        Dim strError As String = String.Empty

        Try
            ' A new report object on every call; reuse is left to the cache layer.
            Dim rpt As New CReportEquityTrades

            ' Places the report in the same site as this component, so it sees the same container
            ' and designer services.
            rpt.Site = Me.Site
            ' If construction fails and is logged, CreateReport returns Nothing, which callers
            ' must be ready for.
            CreateReport = rpt
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
        End Try

    End Function

    Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey

        Dim strError As String = String.Empty

        Try
            ' Nothing is returned on every path, so no customized key is ever supplied.
            Dim key As String = Nothing
            '
            ' The reason that GetCustomizedCacheKey method is provided is that
            ' in most cases, the default cache key generated is good enough to identify
            ' a report instance. But there are some cases, programmers may want to 
            ' customize this key in order to take advantage of the ReportManager cache.
            ' e.g. If the report takes a "Country" parameter and for all the 
            ' values except for "USA". the report is the same, then the programmer can
            ' customize the key so in that case, the same cache would be returned no 
            ' matter which country (other than USA) is passed in.
            ' One important note: since the ReportClientDocument object is not being
            ' constructed when the programmer tries to construct a customized key, most
            ' of the functionalities in the ReportClientDocument is not available for use. The 
            ' programmer can only use the objects from the RequestContext class to 
            ' find out information to construct his key
            GetCustomizedCacheKey = key
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
        End Try

    End Function

End Class
