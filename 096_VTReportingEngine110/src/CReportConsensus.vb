' Binds a Crystal Reports ReportClass to the consensus report layout, exposing its first five
' sections and a single parameter field through named read-only properties. Each getter reads one
' item by fixed index inside a Try block whose exception filter hands the native exception
' pointers to FilterNativeException before the stack unwinds. Accepted failures are logged and the
' getter then returns its type's default. Setters on the overridden properties discard their
' values, so the resource names and the generator flag are fixed by this class.
Imports ZenveLor.modOTError
Imports CrystalDecisions.CrystalReports.Engine
Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' Summary description for CReportConsensus.
''' </summary>
Public Class CReportConsensus
    Inherits ReportClass

    ''' <summary>
    ''' Short resource name for the consensus layout; it must name the same .rpt file as
    ''' FullResourceName below.
    ''' </summary>
    Public Overrides Property ResourceName() As String
        Get
            ' Filled by the filter during a failure and then appended to the log entry.
            Dim strFilterDescr As String = String.Empty
            Try
                ' No explicit Return; the value assigned to the property name is what the getter
                ' hands back.
                ResourceName = "CReportConsensus.rpt"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                ' Only reached when the filter accepted the exception; the log text joins the
                ' managed stack trace with whatever the filter placed in strFilterDescr.
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
        Set(value As String)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' The getter yields True; writes through the setter are ignored.
    ''' </summary>
    Public Overrides Property NewGenerator() As Boolean
        Get
            Dim strFilterDescr As String = String.Empty
            Try
                NewGenerator = True
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
        Set(value As Boolean)
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Dim strFilterDescr As String = String.Empty
            Try
                ' The prefix before the file name is the same as the one used for the brokerage
                ' transactions report, so both layouts resolve under one namespace.
                FullResourceName = "OTReportingEngine2016.CReportConsensus.rpt"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
        Set(value As String)
            ' Do nothing
        End Set
    End Property

#Region "Section Properties"
    ''' <summary>
    ''' Kept out of the property grid and out of designer-generated code, like every section and
    ''' parameter accessor in this class.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Section1() As Section
        Get
            Dim strFilterDescr As String = String.Empty
            Try
                ' Sections are read by zero-based position: Section1 is index 0 and Section5 is
                ' index 4.
                Section1 = MyBase.ReportDefinition.Sections(0)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Section2() As Section
        Get
            Dim strFilterDescr As String = String.Empty
            Try
                Section2 = MyBase.ReportDefinition.Sections(1)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Section3() As Section
        Get
            Dim strFilterDescr As String = String.Empty
            Try
                Section3 = MyBase.ReportDefinition.Sections(2)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Section4() As Section
        Get
            Dim strFilterDescr As String = String.Empty
            Try
                Section4 = MyBase.ReportDefinition.Sections(3)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Section5() As Section
        Get
            Dim strFilterDescr As String = String.Empty
            Try
                ' If the consensus layout has fewer than five sections, this index is out of
                ' range; after logging, the property returns Nothing, so callers must allow for a
                ' null Section.
                Section5 = MyBase.ReportDefinition.Sections(4)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
    End Property

#End Region


#Region "Parameter Fields Properties"


    ''' <summary>
    ''' This report exposes only one parameter field, so REPORT_TITLE must remain first in the
    ''' definition; adding a parameter ahead of it would change which field this property returns.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Parameter_REPORT_TITLE() As CrystalDecisions.Shared.IParameterField
        Get
            Dim strFilterDescr As String = String.Empty
            Try
                Parameter_REPORT_TITLE = MyBase.DataDefinition.ParameterFields(0)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                ' On failure the parameter is logged as missing and the property returns Nothing,
                ' so code that sets the title must check for a null field.
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
    End Property

#End Region


End Class
