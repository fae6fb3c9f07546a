' Puts report creation behind the Crystal Reports ICachedReport contract, which asks whether to
' cache, for how long and under what key, and then builds a new CReportConsensusBin on demand.
' Every member returns a fixed result inside a Try whose Catch runs only when
' FilterNativeException accepts the exception. That Catch then passes LogError the managed stack
' followed by the text gathered in NativeError.
Option Explicit On
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.[Shared]
Imports ZenveLor.modOTError
''' <summary>
''' The toolbox icon is the resource named report.bmp in the assembly that defines ExportOptions.
''' </summary>
<System.Drawing.ToolboxBitmap(GetType(ExportOptions), "report.bmp")> _
Public Class CachedCReportConsensusBin
    Inherits System.ComponentModel.Component
    Implements ICachedReport
    ''' <summary>
    ''' Always reads True, and the empty setter discards any value assigned to it.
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
    ''' Always reads False; assigning a value has no effect.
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
    ''' Returns the library's DEFAULT_TIMEOUT and ignores assignments. If the Catch ever ran, the
    ''' getter would return TimeSpan's default of zero.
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
    ''' Creates a new report on every call and gives it this component's Site, so both share one
    ''' container. If the filter accepts an exception, it is logged and Nothing is returned; if the
    ''' filter rejects it, the exception reaches the caller.
    ''' </summary>
    Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        Dim NativeError As String = String.Empty

        Try
            Dim cReports As New CReportConsensusBin
            cReports.Site = Me.Site
            CreateReport = cReports
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing, so no custom key is built and the request argument is never read.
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
