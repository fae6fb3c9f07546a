' Wraps CReportPatterns as a designer component that Crystal's report caching can use through
' ICachedReport. CreateReport builds a fresh report for each call. The remaining members return
' fixed caching settings: no custom cache key, the default timeout, cacheable, and no shared
' database logon. Their setters discard input, and each member logs caught exceptions the same way
' the report classes do.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared

Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

''' <summary>
''' The attribute makes the toolbox icon the report.bmp resource in the assembly containing
''' ExportOptions.
''' </summary>
<ToolboxBitmap(GetType(ExportOptions), "report.bmp")> _
Public Class CachedCReportPatterns
	Inherits Component
	Implements ICachedReport

	''' <summary>
	''' Each call builds a new CReportPatterns instance, so nothing is shared between callers. If an
	''' exception is caught and logged, the function returns Nothing instead of a report.
	''' </summary>
	Public Overridable Function CreateReport() As ReportDocument Implements CrystalDecisions.ReportSource.ICachedReport.CreateReport
		Dim ExceptionInfo As String = String.Empty
		Try
			Dim rpt As New CReportPatterns()
			' Passing on this component's Site places the new report in the same designer
			' container as its creator.
			rpt.Site = Site
			Return rpt
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ExceptionInfo, False)
		End Try
	End Function

	Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String Implements CrystalDecisions.ReportSource.ICachedReport.GetCustomizedCacheKey
		Dim ExceptionInfo As String = String.Empty
		Try
			'
			' The context of your request can be retrieved through
			' the RequestContext object to create a customized key.
			'
			' If you decide that you do not want this report to be cached,
			' return null or String.Empty from GetCustomizedCacheKey()
			' Every path, including a logged error, returns Nothing.
			Return Nothing
		Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
			ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ExceptionInfo, False)
		End Try
	End Function

	''' <summary>
	''' If an exception is caught, the getter returns TimeSpan's default, a zero duration, instead
	''' of DEFAULT_TIMEOUT. The setter ignores assigned values.
	''' </summary>
	Public Overridable Property CacheTimeOut() As TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
		Get
			Dim ExceptionInfo As String = String.Empty
			Try
				'
				' The default timeout could be overriden here
				' by returning a TimeSpan.
				'
				Return CachedReportConstants.DEFAULT_TIMEOUT
			Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
				ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ExceptionInfo, False)
			End Try
		End Get
		Set(ByVal Value As TimeSpan)
		End Set
	End Property

	''' <summary>
	''' Always True unless a caught exception makes the getter return False. Assignments are
	''' discarded.
	''' </summary>
	Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
		Get
			Dim ExceptionInfo As String = String.Empty
			Try
				Return True
			Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
				ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ExceptionInfo, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
		End Set
	End Property

	''' <summary>
	''' Always False, so cached report instances do not share database logon information. Assigning
	''' a value has no effect.
	''' </summary>
	Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
		Get
			Dim ExceptionInfo As String = String.Empty
			Try
				Return False
			Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
				ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + ExceptionInfo, False)
			End Try
		End Get
		Set(ByVal Value As Boolean)
		End Set
	End Property
End Class
