Imports ZenveLor.modOTError
Imports System.Runtime.InteropServices

''' <summary>
''' Wraps CReportBrokerageTransactions so a report viewer can cache it. Every member answers with
''' fixed values and ignores assignments.
''' </summary>
<Global.System.Drawing.ToolboxBitmap(GetType(CrystalDecisions.Shared.ExportOptions), "report.bmp")> _
Public Class CachedCReportBrokerageTransactions
    Inherits Global.System.ComponentModel.Component
    Implements CrystalDecisions.ReportSource.ICachedReport

    ''' <summary>
    ''' Always True, and the setter is a no-op, so caching cannot be switched off per instance.
    ''' </summary>
    Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
        Get
            Dim strFilterDescr As String = String.Empty
            Try
                Return True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' False keeps database logon information from being shared between cached instances of this
    ''' report.
    ''' </summary>
    Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
        Get
            Dim strFilterDescr As String = String.Empty
            Try
                Return False
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' Uses the library's default timeout, and assigning a different span has no effect.
    ''' </summary>
    Public Overridable Property CacheTimeOut() As TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
        Get
            Dim strFilterDescr As String = String.Empty
            Try
                Return CrystalDecisions.ReportSource.CachedReportConstants.DEFAULT_TIMEOUT
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
        Set(ByVal value As TimeSpan)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' A new report instance is built on every call and given this component's Site. If
    ''' construction fails, the error is logged and Nothing is returned.
    ''' </summary>
    Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
        Dim strFilterDescr As String = String.Empty
        Try
            Dim rptClass As New CReportBrokerageTransactions
            rptClass.Site = Me.Site
            Return rptClass
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
        End Try
    End Function

    ''' <summary>
    ''' The request argument is never read, so the key never varies with report parameters.
    ''' </summary>
    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        Dim strFilterDescr As String = String.Empty
        Try
            ' The key is used on the server to identify different instances 
            ' of a cached report. If an appropriate key cannot be created, 
            ' it is ok to return a Nothing reference 
            ' (this will make caching less efficient but will not affect 
            ' the correctness of the cache.) 

            ' The request context carries what is normally in the URL in
            ' a Web application. The RequestContext.ReportSourceClientObject
            ' carries any report-specific information that is part of the 
            ' cache key.

            ' Return Nothing to cache the report but not to serve it
            ' to any other consumers requesting the same information
            Return Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
        End Try
    End Function
End Class
