' Exposes a Crystal Reports report for brokerage open orders as a typed class, plus a cacheable
' factory that builds it. CReportBrokerageOpenOrders fixes the embedded report's resource names
' and maps five report sections and three parameter fields to named properties, each by its
' position in the loaded definition. CachedCReportBrokerageOpenOrders implements ICachedReport and
' builds a fresh report through CreateReport. Every getter wraps its body in a Try whose Catch
' runs only when FilterNativeException accepts the exception. After LogError runs, the getter
' returns its type's default value instead of rethrowing.
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.Shared

Imports ZenveLor.modOTError

''' <summary>
''' The report layout comes from the inherited ReportClass. This class only supplies the resource
''' identity and positional accessors for the layout's sections and parameters.
''' </summary>
Public Class CReportBrokerageOpenOrders
Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    ''' <summary>
    ''' The getter always yields the same constant, and the setter discards its value, so assigning
    ''' this property from outside has no effect.
    ''' </summary>
    Public Overrides Property ResourceName() As String
        Get
            Dim strProcName As String = String.Empty

            Try

ResourceName = "CReportBrokerageOpenOrders.rpt"


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                ' The catch is entered only when the filter returns True. The text from
                ' strProcName is appended below a native-stack header. Nothing is rethrown, so the
                ' getter then returns Nothing.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
        Set(ByVal Value As String)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' Fixed at True with a no-op setter, so callers cannot switch the base class off this setting.
    ''' </summary>
    Public Overrides Property NewGenerator() As Boolean
        Get
            Dim strProcName As String = String.Empty

            Try

NewGenerator = True


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' Namespace-qualified form of ResourceName. It must match the report's embedded resource name
    ''' in the assembly, or the report cannot be located.
    ''' </summary>
    Public Overrides Property FullResourceName() As String
        Get
            Dim strProcName As String = String.Empty

            Try

FullResourceName = "OTReportingEngine2016.CReportBrokerageOpenOrders.rpt"


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
        Set(ByVal Value As String)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' These attributes keep the section accessors out of the property grid and out of
    ''' designer-generated serialization.
    ''' </summary>
    <Browsable(False), _
    DesignerSerializationVisibility( _
         System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim strProcName As String = String.Empty

            Try

' Section1 through Section5 map to Sections(0) through Sections(4) purely by order. Reordering or
' removing sections in the .rpt silently changes what each property returns.
Return Me.ReportDefinition.Sections(0)


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility( _
         System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section2() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim strProcName As String = String.Empty

            Try

' Index 1 is the second section in the definition's order.
Return Me.ReportDefinition.Sections(1)


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility( _
         System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section3() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim strProcName As String = String.Empty

            Try

Return Me.ReportDefinition.Sections(2)


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility( _
         System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section4() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim strProcName As String = String.Empty

            Try

' If a failure here is not accepted by the filter, it propagates to the caller. If it is accepted,
' the caller gets Nothing instead of a Section.
Return Me.ReportDefinition.Sections(3)


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility( _
         System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section5() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim strProcName As String = String.Empty

            Try

Return Me.ReportDefinition.Sections(4)


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Parameter properties follow the same positional scheme as the sections: ParameterFields(0),
    ''' (1) and (2) in the report's parameter order.
    ''' </summary>
    <Browsable(False), _
    DesignerSerializationVisibility( _
         System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_REPORT_TITLE() As CrystalDecisions.Shared.IParameterField
        Get
            Dim strProcName As String = String.Empty

            Try

' Returns whichever parameter is first in the definition. If the report's parameters are
' reordered, this name no longer matches its field.
Return Me.DataDefinition.ParameterFields(0)


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility( _
         System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_Broker() As CrystalDecisions.Shared.IParameterField
        Get
            Dim strProcName As String = String.Empty

            Try

Return Me.DataDefinition.ParameterFields(1)


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
    End Property

    <Browsable(False), _
    DesignerSerializationVisibility( _
         System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_Account_Name() As CrystalDecisions.Shared.IParameterField
        Get
            Dim strProcName As String = String.Empty

            Try

' The third parameter position is the highest one exposed. Any further parameters in the report
' are reachable only through DataDefinition.
Return Me.DataDefinition.ParameterFields(2)


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
    End Property

End Class


''' <summary>
''' The toolbox icon comes from the "report.bmp" resource in the assembly that defines
''' ExportOptions.
''' </summary>
<ToolboxBitmap(GetType(ExportOptions), "report.bmp")> _
Public Class CachedCReportBrokerageOpenOrders
Inherits System.ComponentModel.Component
Implements CrystalDecisions.ReportSource.ICachedReport

    ''' <summary>
    ''' Always reports True, so the report engine is allowed to cache instances made by
    ''' CreateReport. The setter ignores its value.
    ''' </summary>
    Public Overridable Property IsCacheable() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.IsCacheable
        Get
            Dim strProcName As String = String.Empty

            Try

Return True


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Do nothing
        End Set
    End Property

    Public Overridable Property ShareDBLogonInfo() As Boolean Implements CrystalDecisions.ReportSource.ICachedReport.ShareDBLogonInfo
        Get
            Dim strProcName As String = String.Empty

            Try

' False means cached instances do not share database logon information, and the setter cannot
' change this.
Return False


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Do nothing
        End Set
    End Property

    Public Overridable Property CacheTimeOut() As TimeSpan Implements CrystalDecisions.ReportSource.ICachedReport.CacheTimeOut
        Get
            Dim strProcName As String = String.Empty

            Try

' Uses the library's default cache lifetime. An ignored setter means the timeout cannot be tuned
' per instance.
Return CachedReportConstants.DEFAULT_TIMEOUT


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
        Set(ByVal Value As TimeSpan)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' Builds a new, unshared report each time it is called. The cache can then store or discard
    ''' that instance independently of this component.
    ''' </summary>
    Public Overridable Function CreateReport() As CrystalDecisions.CrystalReports.Engine.ReportDocument Implements CrystalDecisions.ReportSource.ISupportsCaching.CreateReport
        Dim strProcName As String = String.Empty

        Try

Dim rpt As New CReportBrokerageOpenOrders
' Copying Site gives the new report the same container and designer services as this component.
' When this component is not sited, Site is Nothing.
rpt.Site = Me.Site
Return rpt


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
    End Function

    Public Overridable Function GetCustomizedCacheKey(ByVal request As CrystalDecisions.Shared.RequestContext) As String Implements CrystalDecisions.ReportSource.ISupportsCaching.GetCustomizedCacheKey
        Dim strProcName As String = String.Empty

        Try

' Returning Nothing supplies no custom key, so requests are keyed without any per-request
' variation added here.
Return Nothing


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                ' When the filter accepts an exception, this function logs it and returns Nothing.
                ' Callers of CreateReport must therefore allow for a missing report.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
    End Function

End Class
