' Exposes an embedded Crystal report as a strongly typed ReportClass. Three overridden properties
' identify the report resource and its rendering mode. Read-only accessors hand out the report's
' layout sections and parameter fields by fixed position within ReportDefinition and
' DataDefinition. Every member wraps its body in the same guard: an exception filter gathers
' native stack text, and LogError then records it. A caught exception leaves the getter without a
' Return, so it yields the default value of its type.
Option Strict Off
Option Explicit On

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

''' <summary>
''' Callers reach layout sections through the Section accessors and parameter fields through the
''' Parameter_ accessors. Both sets depend on the .rpt keeping its sections and parameters in the
''' order that the hard-coded indexes assume.
''' </summary>
Public Class CReportPerformanceSummary
	Inherits ReportClass

    ''' <summary>
    ''' The returned name is the embedded .rpt resource. The setter discards any assigned value, so
    ''' no caller can change which resource this report names.
    ''' </summary>
    Public Overrides Property ResourceName() As String
        Get
            ' nativeStack starts empty, so the log text built in the Catch has a value even when
            ' the filter adds nothing to it.
            Dim nativeStack As String = String.Empty
            ' The When clause runs FilterNativeException before the stack unwinds, which is why
            ' Marshal.GetExceptionPointers can still see the failing exception. If the filter
            ' returns False, the exception is not caught here and propagates to the caller.
            Try
                ' Return the Package Name (RPT file in Resource) where the Report is located
                Return "CReportPerformanceSummary.rpt"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                ' The log text is the managed stack, a blank line, a header, and then the native
                ' text from the filter. After logging, the getter reaches End Get without a
                ' Return, so the caller receives Nothing instead of the resource name.
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
        Set(ByVal Value As String)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' The getter only ever returns True, and the empty setter means no caller can switch this
    ''' report to another generator setting.
    ''' </summary>
    Public Overrides Property NewGenerator() As Boolean
        Get
            Dim nativeStack As String = String.Empty
            Try
                ' If the new Crystal Report generation techonogy will be used to generate (render) the Report
                Return True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                ' On a logged exception this getter falls through and yields False, the Boolean
                ' default, which is the opposite of its normal result.
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' This must match the manifest resource name under which the .rpt is embedded, namespace
    ''' prefix included. As with ResourceName, the setter keeps nothing.
    ''' </summary>
    Public Overrides Property FullResourceName() As String
        Get
            Dim nativeStack As String = String.Empty
            Try
                ' Return the Namespace for the Report
                Return "OTReportingEngine2016.CReportPerformanceSummary.rpt"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                ' A caught exception here yields Nothing rather than the qualified name.
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
        Set(ByVal Value As String)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' Browsable(False) hides this accessor from the property grid, and Hidden serialization stops
    ''' the designer from writing it out, so it is reached only from code.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim nativeStack As String = String.Empty
            Try
                ' Sections are taken by position, not by name. Section1 reads index 0, but the
                ' property numbers stop following the index order further down.
                Return Me.ReportDefinition.Sections(0)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                ' If the lookup throws and the filter accepts the exception, Nothing is returned,
                ' so code using a section should expect that result.
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section2() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim nativeStack As String = String.Empty
            Try
                ' Index 1 is the second section in the report definition's own ordering.
                Return Me.ReportDefinition.Sections(1)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section3() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim nativeStack As String = String.Empty
            Try
                ' Section3 reads index 2 and is the last accessor whose number is exactly one
                ' above its index.
                Return Me.ReportDefinition.Sections(2)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section16() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim nativeStack As String = String.Empty
            Try
                ' Section16 reads index 3, the fourth section, so its number is not a position.
                ' Reordering the sections in the .rpt changes which section it returns.
                Return Me.ReportDefinition.Sections(3)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section10() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim nativeStack As String = String.Empty
            Try
                ' Section10 reads index 4, the fifth section.
                Return Me.ReportDefinition.Sections(4)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section4() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim nativeStack As String = String.Empty
            Try
                ' Section4 reads index 5, and Section5 below reads index 6. The report definition
                ' therefore needs at least seven sections for every accessor to resolve.
                Return Me.ReportDefinition.Sections(5)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section5() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim nativeStack As String = String.Empty
            Try
                Return Me.ReportDefinition.Sections(6)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_REPORT_TITLE() As CrystalDecisions.Shared.IParameterField
        Get
            Dim nativeStack As String = String.Empty
            ' Parameter fields are also positional. Indexes 0 through 6 map in order to
            ' REPORT_TITLE, PROFILE_NAME, PERIODICITY, REPORT_FOCUS, REPORT_ON, STRATEGY_NAME and
            ' SYMBOL. Inserting or reordering parameters in the .rpt moves every later accessor
            ' onto a different field.
            Try
                ' Return a Report Parameter
                Return Me.DataDefinition.ParameterFields(0)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                ' Because a caught exception returns Nothing, a caller that then sets a value
                ' through this accessor fails at its own call site rather than here.
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_PROFILE_NAME() As CrystalDecisions.Shared.IParameterField
        Get
            Dim nativeStack As String = String.Empty
            ' PROFILE_NAME is index 1, the second parameter field in DataDefinition.
            Try
                ' Return a Report Parameter
                Return Me.DataDefinition.ParameterFields(1)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_PERIODICITY() As CrystalDecisions.Shared.IParameterField
        Get
            Dim nativeStack As String = String.Empty
            ' PERIODICITY is index 2, read from the same DataDefinition.ParameterFields collection
            ' that every other parameter accessor uses.
            Try
                ' Return a Report Parameter
                Return Me.DataDefinition.ParameterFields(2)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
    End Property


    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_REPORT_FOCUS() As CrystalDecisions.Shared.IParameterField
        Get
            Dim nativeStack As String = String.Empty
            ' REPORT_FOCUS is index 3.
            Try
                ' Return a Report Parameter
                Return Me.DataDefinition.ParameterFields(3)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
    End Property


    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_REPORT_ON() As CrystalDecisions.Shared.IParameterField
        Get
            Dim nativeStack As String = String.Empty
            ' REPORT_ON is index 4.
            Try
                ' Return a Report Parameter
                Return Me.DataDefinition.ParameterFields(4)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_STRATEGY_NAME() As CrystalDecisions.Shared.IParameterField
        Get
            Dim nativeStack As String = String.Empty
            ' STRATEGY_NAME is index 5.
            Try
                ' Return a Report Parameter
                Return Me.DataDefinition.ParameterFields(5)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_SYMBOL() As CrystalDecisions.Shared.IParameterField
        Get
            Dim nativeStack As String = String.Empty
            ' SYMBOL is index 6, the highest index read, so the report needs at least seven
            ' parameter fields.
            Try
                ' Return a Report Parameter
                Return Me.DataDefinition.ParameterFields(6)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), nativeStack)
                ' As in every accessor here, a logged failure ends the getter with Nothing.
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeStack, False)
            End Try
        End Get
    End Property

End Class
