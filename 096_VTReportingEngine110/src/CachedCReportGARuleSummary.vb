Option Strict Off
Option Explicit On

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.ComponentModel
Imports System
Imports ZenveLor.modOTError

''' <summary>
''' The toolbox icon is the resource named report.bmp in the assembly that defines ExportOptions.
''' </summary>
<System.Drawing.ToolboxBitmap(GetType(ExportOptions), "report.bmp")>
Public Class CachedCReportGARuleSummary
    Inherits Component
    Implements ICachedReport

    ''' <summary>
    ''' Always True; the empty setter discards assignments, as with the other properties of this
    ''' class.
    ''' </summary>
    Public Overridable Property IsCacheable() As Boolean Implements ICachedReport.IsCacheable
        Get
            Dim ERR_DESP As String = String.Empty

            Try
                IsCacheable = True
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                        ERR_DESP)
                LogError(ex,
                            Err.Number,
                            Err.Description,
                            ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & ERR_DESP,
                            False)
            End Try

        End Get
        Set
            'Do nothing
        End Set
    End Property

    Public Overridable Property ShareDBLogonInfo() As Boolean Implements ICachedReport.ShareDBLogonInfo
        Get
            Dim ERR_DESP As String = String.Empty

            Try
                ShareDBLogonInfo = False
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                        ERR_DESP)
                LogError(ex,
                            Err.Number,
                            Err.Description,
                            ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & ERR_DESP,
                            False)
            End Try

        End Get
        Set

            'Do nothing
        End Set
    End Property

    Public Overridable Property CacheTimeOut() As TimeSpan Implements ICachedReport.CacheTimeOut
        Get
            Dim ERR_DESP As String = String.Empty

            Try
                CacheTimeOut = CachedReportConstants.DEFAULT_TIMEOUT
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                        ERR_DESP)
                LogError(ex,
                            Err.Number,
                            Err.Description,
                            ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & ERR_DESP,
                            False)
            End Try

        End Get
        Set
            'Do nothing
        End Set
    End Property

    ''' <summary>
    ''' Every call builds a new report instance. If construction fails and the filter accepts the
    ''' exception, the caller receives Nothing rather than an exception.
    ''' </summary>
    Public Overridable Function CreateReport() As ReportDocument Implements ICachedReport.CreateReport
        Dim ERR_DESP As String = String.Empty

        Try
            Dim report As CReportGARuleSummary
            report = New CReportGARuleSummary
            ' Copying Site places the new report in the same container as this component.
            report.Site = Me.Site

            CreateReport = report
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                    ERR_DESP)
            LogError(ex,
                        Err.Number,
                        Err.Description,
                        ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & ERR_DESP,
                        False)
        End Try

    End Function

    Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements ICachedReport.GetCustomizedCacheKey
        Dim ERR_DESP As String = String.Empty

        Try
            'The default Caching uses the ReportSource.ToString as the cache key, so 
            'if you want to control what parameter values are part of the cache key
            'then you can construct your own cache key using those parameters and return 
            'the cache key. Two reports with the same Cache key are considered identical
            'and one may be returned from the cache rather than running the report again.
            'You can create your own key using the fields in the request context which 
            'represents the report and its parameter values being requested.

            Dim cacheKey As String = Nothing

            ' Nothing is always returned, so the default key described above applies. A custom key
            ' must include both the REPORT_TITLE and RULE_NUMBER values. Leaving either out would
            ' let requests for different rules or titles share one cached result.
            GetCustomizedCacheKey = cacheKey
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                    ERR_DESP)
            LogError(ex,
                        Err.Number,
                        Err.Description,
                        ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & ERR_DESP,
                        False)
        End Try

    End Function
End Class
