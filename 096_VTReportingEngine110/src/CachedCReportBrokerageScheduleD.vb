''' <summary>
''' Implements ICachedReport as a designer component so the Crystal Reports caching layer can hold
''' instances of the CReportBrokerageScheduleD report. The cache queries the three properties for
''' policy and GetCustomizedCacheKey for a key, then calls CreateReport to build a document when it
''' has no usable cached copy. All values are constants, so assignments through the setters are
''' ignored, and the component's Site is passed on to each new report. Every member shares one error
''' pattern: a native-aware exception filter, then logging.
''' </summary>
<System.Drawing.ToolboxBitmap(GetType(CrystalDecisions.Shared.ExportOptions), "report.bmp")>  _
Public Class CachedCReportBrokerageScheduleD : Inherits System.ComponentModel.Component : Implements CrystalDecisions.ReportSource.ICachedReport
    
    Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
        Get
            ' Passed to FilterNativeException, which runs during the filter phase while the
            ' exception pointers are still valid; whatever it writes is then added to the logged
            ' details.
            Dim nativeInfo As String = String.Empty
            Try 
                
                Return true
                
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
                ' When this handler runs, the getter ends without a Return and yields False, so a
                ' failure turns caching off for that call; exceptions the filter declines are not
                ' caught here.
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
        Set
            'Do nothing
        End Set
    End Property
    
    Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
        Get
            Dim nativeInfo As String = String.Empty
            Try 
                
                ' Returning False keeps database logon information separate for each cached report
                ' instead of sharing it.
                Return FALSE
                
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
        Set
            'Do nothing
        End Set
    End Property
    
    Public Overridable Property CacheTimeOut() As System.TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
        Get
            Dim nativeInfo As String = String.Empty
            Try 
                
                ' Library default timeout; if the handler below runs instead, the result is
                ' TimeSpan.Zero, the default for the type.
                Return CrystalDecisions.ReportSource.CachedReportConstants.DEFAULT_TIMEOUT
                
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
        Set
            'Do nothing
        End Set
    End Property
    
    Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
        Dim nativeInfo As String = String.Empty
        Try 
            
            Dim rpt As CReportBrokerageScheduleD = New CReportBrokerageScheduleD()
            ' The report inherits this component's Site, and with it any design-time container; a
            ' component created in code passes on Nothing.
            rpt.Site = Me.Site
            
            Return rpt
            
        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
            ' Falling out of the Catch makes CreateReport return Nothing, so the caller gets no
            ' report document after a logged failure.
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
        End Try
    End Function
    
    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        Dim nativeInfo As String = String.Empty
        Try 
            
            ' No custom key, so the caching layer uses its own default key for this report.
            Return Nothing
            
        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
        End Try
    End Function
    
End Class
