''' <summary>
''' Gives the Crystal Reports caching layer a cacheable source for the CReportBrokerageOpenPositions
''' report by implementing ICachedReport as a designer component. The caching layer reads the three
''' properties to decide whether to cache and for how long, asks GetCustomizedCacheKey for a key,
''' and calls CreateReport whenever it needs a fresh document. Every member returns a fixed value,
''' so the setters discard what they are given, and the only state carried into a report is the
''' component's Site. Each member wraps its body in the same filtered handler, which logs native
''' exception details.
''' </summary>
<System.Drawing.ToolboxBitmap(GetType(CrystalDecisions.Shared.ExportOptions), "report.bmp")>  _
Public Class CachedCReportBrokerageOpenPositions : Inherits System.ComponentModel.Component : Implements CrystalDecisions.ReportSource.ICachedReport
    
    Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
        Get
            ' The filter fills this while it runs, before the stack unwinds, so the native
            ' exception pointers can still be read; the text is then appended to the logged stack
            ' trace.
            Dim nativeInfo As String = String.Empty
            Try 
                
                Return true
                
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
                ' After logging, control leaves the Try without reaching a Return, so VB yields
                ' the type's default, False here, which reads as not cacheable; exceptions the
                ' filter rejects propagate unchanged.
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
                
                ' False tells the cache not to share database logon information across the report
                ' instances it holds.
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
                
                ' Uses the library's default timeout; a logged failure would instead return
                ' TimeSpan.Zero, because no Return runs after the Catch.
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
            
            Dim rpt As CReportBrokerageOpenPositions = New CReportBrokerageOpenPositions()
            ' Copying Site gives the new report the same container and services as this component;
            ' Site is Nothing when the component was created in code rather than on a designer.
            rpt.Site = Me.Site
            
            Return rpt
            
        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
            ' On a logged failure the function ends without a Return and yields Nothing, so the
            ' caller receives no report document.
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
        End Try
    End Function
    
    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
        Dim nativeInfo As String = String.Empty
        Try 
            
            ' Nothing means no custom key is supplied, which leaves the cache key to the caching
            ' layer's own default.
            Return Nothing
            
        Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
            Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
        End Try
    End Function
    
End Class
