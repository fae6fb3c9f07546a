' Wraps a Crystal Reports report that is loaded from an embedded resource, and adds a factory for
' it that can be cached. CReportVoteline tells the engine which embedded .rpt to load and gives
' typed access to its first five sections. CachedCReportVoteline supplies fixed caching settings
' and builds a new CReportVoteline each time a report is requested. Every member body sits in the
' same guard: an exception filter passes the native exception pointers to FilterNativeException,
' and when that returns True the error is logged and the member ends without a Return.
Option Strict On
Option Explicit On
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError
''' <summary>
''' Report document class; the overridden resource properties below decide which embedded report
''' layout the engine loads into it.
''' </summary>
Public Class CReportVoteline
	Inherits ReportClass

	''' <summary>
	''' The getter always returns the short resource file name, and the empty setter discards
	''' assigned values, so callers cannot redirect it to another layout.
	''' </summary>
	Public Overrides Property ResourceName() As String
		Get
			' Filled in through the filter call and appended to the log text under the native
			' stack heading.
			Dim strNativeInfo As String = String.Empty
			' Exception filters run before the stack unwinds, so Marshal.GetExceptionPointers
			' still describes the live exception when it is passed on; if the filter returns False
			' the exception propagates unlogged.
			Try
				Return "CReportVoteline.rpt"
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
				' The last argument is False, and no Return follows, so the getter yields Nothing
				' for this String property after logging.
				LogError(ex, _
						 Err.Number, _
						 Err.Description, _
						 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, _
						 False)
			End Try
		End Get
		Set(ByVal value As String)

		End Set
	End Property

	''' <summary>
	''' Fixed at True with an ignored setter; after a logged exception the Boolean default False
	''' would be returned instead.
	''' </summary>
	Public Overrides Property NewGenerator() As Boolean
		Get
			Dim strNativeInfo As String = String.Empty
			Try
				Return True
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
				LogError(ex, _
						 Err.Number, _
						 Err.Description, _
						 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, _
						 False)
			End Try
		End Get
		Set(ByVal value As Boolean)

		End Set
	End Property

	''' <summary>
	''' Assembly-qualified resource name; its namespace prefix must match the embedded resource's
	''' real name, or the layout cannot be found.
	''' </summary>
	Public Overrides Property FullResourceName() As String
		Get
			Dim strNativeInfo As String = String.Empty
			Try
				Return "OTReportingEngine2016.CReportVoteline.rpt"
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
				LogError(ex, _
						 Err.Number, _
						 Err.Description, _
						 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, _
						 False)
			End Try
		End Get
		Set(ByVal value As String)

		End Set
	End Property

	''' <summary>
	''' Hidden from property grids and from designer code serialization, since each section is read
	''' live from the loaded definition.
	''' </summary>
	<Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
	Public ReadOnly Property Section1() As Section
		Get
			Dim strNativeInfo As String = String.Empty
			Try
				' Sections are zero-based, so Section1 maps to index 0 and Section5 to index 4; a
				' layout with fewer sections throws here, and after logging the property returns
				' Nothing.
				Return Me.ReportDefinition.Sections(0)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
				LogError(ex, _
						 Err.Number, _
						 Err.Description, _
						 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, _
						 False)
			End Try
		End Get
	End Property

	<Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
	Public ReadOnly Property Section2() As Section
		Get
			Dim strNativeInfo As String = String.Empty
			Try
				Return Me.ReportDefinition.Sections(1)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
				LogError(ex, _
						 Err.Number, _
						 Err.Description, _
						 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, _
						 False)
			End Try
		End Get
	End Property

	<Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
	Public ReadOnly Property Section3() As Section
		Get
			Dim strNativeInfo As String = String.Empty
			Try
				Return Me.ReportDefinition.Sections(2)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
				LogError(ex, _
						 Err.Number, _
						 Err.Description, _
						 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, _
						 False)
			End Try
		End Get
	End Property

	<Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
	Public ReadOnly Property Section4() As Section
		Get
			Dim strNativeInfo As String = String.Empty
			Try
				Return Me.ReportDefinition.Sections(3)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
				LogError(ex, _
						 Err.Number, _
						 Err.Description, _
						 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, _
						 False)
			End Try
		End Get
	End Property

	<Browsable(False), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
	Public ReadOnly Property Section5() As Section
		Get
			Dim strNativeInfo As String = String.Empty
			Try
				Return Me.ReportDefinition.Sections(4)
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
				LogError(ex, _
						 Err.Number, _
						 Err.Description, _
						 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, _
						 False)
			End Try
		End Get
	End Property

End Class


''' <summary>
''' Toolbox icon taken from the "report.bmp" resource located relative to the ExportOptions type.
''' </summary>
<ToolboxBitmap(GetType(ExportOptions), "report.bmp")> _
Public Class CachedCReportVoteline
	Inherits Component
	Implements ICachedReport


	''' <summary>
	''' Always reports the report as cacheable; assignments are ignored.
	''' </summary>
	Public Overridable Property IsCacheable() As Boolean _
		Implements ICachedReport.IsCacheable
		Get
			Dim strNativeInfo As String = String.Empty
			Try
				Return True
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
				LogError(ex, _
						 Err.Number, _
						 Err.Description, _
						 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, _
						 False)
			End Try
		End Get

		Set(ByVal value As Boolean)
		End Set
	End Property

	''' <summary>
	''' False keeps database logon information per cached report instead of shared; the setter
	''' ignores values.
	''' </summary>
	Public Overridable Property ShareDBLogonInfo() As Boolean _
	   Implements ICachedReport.ShareDBLogonInfo
		Get
			Dim strNativeInfo As String = String.Empty
			Try
				Return False
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
				LogError(ex, _
						 Err.Number, _
						 Err.Description, _
						 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, _
						 False)
			End Try
		End Get
		Set(ByVal value As Boolean)
		End Set
	End Property

	Public Overridable Property CacheTimeOut() As TimeSpan _
	   Implements ICachedReport.CacheTimeOut
		Get
			Dim strNativeInfo As String = String.Empty
			Try
				' After a logged exception the TimeSpan default, zero, would be returned instead
				' of this constant.
				Return CachedReportConstants.DEFAULT_TIMEOUT
			Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
				LogError(ex, _
						 Err.Number, _
						 Err.Description, _
						 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, _
						 False)
			End Try
		End Get

		Set(ByVal value As TimeSpan)
		End Set
	End Property


	''' <summary>
	''' Called whenever a fresh report is needed; each call builds a separate CReportVoteline rather
	''' than reusing one.
	''' </summary>
	Public Overridable Function CreateReport() As ReportDocument _
	   Implements ICachedReport.CreateReport
		Dim strNativeInfo As String = String.Empty
		Try
			Dim rpt As New CReportVoteline
			' Gives the new report this component's site, placing it in the same designer
			' container.
			rpt.Site = Me.Site
			Return rpt
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
			LogError(ex, _
					 Err.Number, _
					 Err.Description, _
					 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, _
					 False)
		End Try
	End Function

	Public Overridable Function GetCustomizedCacheKey(ByVal request As RequestContext) As String _
		 Implements ICachedReport.GetCustomizedCacheKey
		Dim strNativeInfo As String = String.Empty
		' The request argument is never read, so every request gets the same Nothing key.
		Try
			' The following is the default implementation.
			'You can change the return value based on the request object as parameter

			Return Nothing
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strNativeInfo)
			LogError(ex, _
					 Err.Number, _
					 Err.Description, _
					 ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strNativeInfo, _
					 False)
		End Try
	End Function

End Class
