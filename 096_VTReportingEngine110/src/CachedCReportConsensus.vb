Imports System.ComponentModel
Imports System.Drawing
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports ZenveLor

''' <summary>
''' Summary description for CachedCReportConsensus.
''' This class implements the cachedreport Interfaces
''' </summary>
<ToolboxBitmap(GetType(ExportOptions), "report.bmp")> _
Public Class CachedCReportConsensus
    Inherits Component
    Implements ICachedReport

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' if not cached (don't want to reuse the report), return true
    ''' This class implements the cachedreport interface for
    ''' the Consensus report
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Overridable Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
        Get
            ' Declared before the Try so the exception filter can fill it with native
            ' exception details for the log.
            Dim nativeError As String = String.Empty
            ' The getter always returns True, and assignments through the setter are
            ' discarded, so a single instance cannot switch caching off.
            Try
                ' { Disable error handling to allow native code debugging
                Return True
                ' } Disable error handling to allow native code debugging
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' If the Catch runs, the getter falls through and returns False.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Do nothing
        End Set
    End Property

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' if cached (reuse the report), return true
    ''' This class implements the cachedreport interface for
    ''' the Consensus report
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Overridable Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
        Get
            Dim nativeError As String = String.Empty
            ' The getter always returns False, so report instances do not share database logon
            ' information. The setter ignores any attempt to change this.
            Try
                ' { Disable error handling to allow native code debugging
                Return False
                ' } Disable error handling to allow native code debugging
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Do nothing
        End Set
    End Property

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' This is a cache life expectancy property.  If this value is set to 20 minutes 
    ''' then the Crystal runtime environment will keep the report data in the cache
    ''' for a maximum of 20 minutes.  Once it reaches this limit, then the Crystal runtime
    ''' cache provider will hand the object to the garage collector.  Even then the GC can
    ''' keep the object around for a while before it disposes of it.
    ''' As there is no real exact cache lifetime mechanism, use a time
    ''' that's longer than the session timeout
    ''' Returns the Crystal default timeout
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Overridable Property CacheTimeOut() As TimeSpan Implements ICachedReport.CacheTimeOut
        Get
            Dim nativeError As String = String.Empty
            ' Always the library's default timeout. Because the setter ignores new values, a
            ' longer lifetime cannot be set per instance. If the Catch runs, the getter
            ' returns a zero TimeSpan.
            Try
                ' { Disable error handling to allow native code debugging
                Return CachedReportConstants.DEFAULT_TIMEOUT
                ' } Disable error handling to allow native code debugging
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
        Set(ByVal Value As TimeSpan)
            ' Do nothing
        End Set
    End Property

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' This function creates CReportConsensus report
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        Dim nativeError As String = String.Empty
        ' Each call builds a separate CReportConsensus, so no report document is shared
        ' between callers of this provider.
        Try
            ' { Disable error handling to allow native code debugging
            ' Always make a new instance of the report
            Dim cachedReport As ReportDocument = New CReportConsensus
            ' Set the site property to the site
            cachedReport.Site = Me.Site
            Return cachedReport
            ' } Disable error handling to allow native code debugging
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
            ' After logging, the function returns Nothing, and the caller receives no report.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
        End Try
    End Function


    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' This function is why this class had to be created.  This function
    ''' uniqueifies the cache and is used to force the cache to be based on the
    ''' requestcontext
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
        Dim nativeError As String = String.Empty
        ' The key is Nothing for every request, and no part of request goes into it.
        Try
            ' { Disable error handling to allow native code debugging
            ' This function is called when ReportSource is set to EnableCustomCacheKey
            ' This function will especially help you in setting cache per user when RAS is
            ' set to cache per user. You can use any of the conetxt information in RequestContext
            ' object passed in to come up with this key
            Return Nothing
            ' } Disable error handling to allow native code debugging
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
            ' A failure here also yields Nothing, the same value as the normal path.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
        End Try
    End Function


End Class
