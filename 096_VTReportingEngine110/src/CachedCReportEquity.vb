' Meets the Crystal Reports ICachedReport contract for CReportEquity: caching is on, logon info is
' not shared, the timeout is the library default and no custom key is supplied. CreateReport
' builds each report instance on request. Every member wraps its work in a Try whose Catch runs
' only when FilterNativeException accepts the exception. LogError then receives the stack trace
' with the NativeError text appended.
Option Explicit On
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.[Shared]
Imports ZenveLor.modOTError
''' <summary>
''' The toolbox bitmap comes from the report.bmp resource beside ExportOptions.
''' </summary>
<System.Drawing.ToolboxBitmap(GetType(ExportOptions), "report.bmp")> _
Public Class CachedCReportEquity
    Inherits System.ComponentModel.Component
    Implements ICachedReport
    ''' <summary>
    ''' Fixed at True; the setter body is empty, so writes are dropped.
    ''' </summary>
    Public Overridable Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
        Get
            Dim NativeError As String = String.Empty

            Try
                IsCacheable = True
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property
    ''' <summary>
    ''' Fixed at False regardless of anything assigned through the setter.
    ''' </summary>
    Public Overridable Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
        Get
            Dim NativeError As String = String.Empty

            Try
                ShareDBLogonInfo = False
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property
    ''' <summary>
    ''' Yields CachedReportConstants.DEFAULT_TIMEOUT. A logged exception would leave the result at
    ''' TimeSpan.Zero, the default of the implicit return variable.
    ''' </summary>
    Public Overridable Property CacheTimeOut() As TimeSpan Implements ICachedReport.CacheTimeOut
        Get
            Dim NativeError As String = String.Empty

            Try
                CacheTimeOut = CrystalDecisions.ReportSource.CachedReportConstants.DEFAULT_TIMEOUT
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
            End Try
        End Get
        Set(ByVal Value As TimeSpan)
        End Set
    End Property


    ''' <summary>
    ''' A separate CReportEquity is made for each call and shares this component's Site. On a
    ''' filtered and logged exception the return value stays Nothing. Exceptions the filter declines
    ''' propagate unchanged.
    ''' </summary>
    Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        Dim NativeError As String = String.Empty

        Try
            Dim cReports As New CReportEquity

            cReports.Site = Me.Site
            CreateReport = cReports
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Supplies no customized key, so the request context plays no part in caching here.
    ''' </summary>
    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.[Shared].RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
        Dim NativeError As String = String.Empty

        Try
            Return Nothing
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
        End Try
    End Function
End Class
