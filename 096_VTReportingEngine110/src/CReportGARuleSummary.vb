' Exposes one Crystal Reports report definition as a strongly typed ReportClass. Fixed resource
' names identify the embedded .rpt, and read-only accessors return its sections and parameter
' fields by position. Every getter wraps its single statement in a Try whose Catch is guarded by
' FilterNativeException, so native exception details can be gathered while the exception is still
' being raised and then passed to LogError. When the filter accepts an exception, the getter
' returns its type's default instead of throwing. The section and parameter accessors keep no
' state and read live from the base class's ReportDefinition and DataDefinition.
Option Strict Off
Option Explicit On

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.ComponentModel
Imports System
Imports ZenveLor.modOTError

''' <summary>
''' Inherits ReportClass, so loading, parameters and export come from the Crystal engine. This class
''' only supplies resource names and positional shortcuts into the loaded definition.
''' </summary>
Public Class CReportGARuleSummary
    Inherits ReportClass

    ''' <summary>
    ''' Short file name of the report. The Set block is empty, so any assigned value is discarded
    ''' and the getter keeps returning the literal.
    ''' </summary>
    Public Overrides Property ResourceName() As String
        Get
            Dim ERR_DESP As String = String.Empty

            ' The When clause runs FilterNativeException during exception filtering, before the
            ' stack unwinds, while Marshal.GetExceptionPointers can still describe the exception
            ' being raised. If the filter returns False, the Catch is skipped and the exception
            ' passes to the caller.
            Try
                ResourceName = "CReportGARuleSummary.rpt"
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                        ERR_DESP)
                ' Logs the managed stack trace followed by whatever native details are in
                ' ERR_DESP. The getter then exits without assigning ResourceName, so the caller
                ' receives Nothing.
                LogError(ex,
                            Err.Number,
                            Err.Description,
                            ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & ERR_DESP,
                            False)
            End Try

        End Get
        Set
            'Not implemented.
        End Set
    End Property

    ''' <summary>
    ''' Returns True, and the empty setter means outside code cannot change it. If the Catch runs
    ''' instead, the getter yields False, the Boolean default.
    ''' </summary>
    Public Overrides Property NewGenerator() As Boolean
        Get
            Dim ERR_DESP As String = String.Empty

            Try
                NewGenerator = True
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
            'Not implemented.
        End Set
    End Property

    ''' <summary>
    ''' Namespace-qualified resource name: "OTReportingEngine2016" + "." +
    ''' "CReportGARuleSummary.rpt". Nothing derives this value from ResourceName, so a rename of the
    ''' .rpt or the namespace needs both literals changed together.
    ''' </summary>
    Public Overrides Property FullResourceName() As String
        Get
            Dim ERR_DESP As String = String.Empty

            Try
                FullResourceName = "OTReportingEngine2016.CReportGARuleSummary.rpt"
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
            'Not implemented.
        End Set
    End Property

    ''' <summary>
    ''' Browsable(False) hides this from the property grid, and
    ''' DesignerSerializationVisibility.Hidden keeps the designer from writing it into generated
    ''' code. Its value comes from the loaded report, not from settings.
    ''' </summary>
    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Section1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ERR_DESP As String = String.Empty

            Try
                ' Sections are taken by zero-based position, so Section1 is index 0 and Section5
                ' is index 4. Adding, removing or reordering sections in the .rpt silently changes
                ' what each accessor returns.
                Section1 = Me.ReportDefinition.Sections(0)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                        ERR_DESP)
                LogError(ex,
                            Err.Number,
                            Err.Description,
                            ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & ERR_DESP,
                            False)
            End Try

        End Get
    End Property

    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Section2() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ERR_DESP As String = String.Empty

            Try
                Section2 = Me.ReportDefinition.Sections(1)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                        ERR_DESP)
                LogError(ex,
                            Err.Number,
                            Err.Description,
                            ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & ERR_DESP,
                            False)
            End Try

        End Get
    End Property

    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Section3() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ERR_DESP As String = String.Empty

            Try
                Section3 = Me.ReportDefinition.Sections(2)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                        ERR_DESP)
                LogError(ex,
                            Err.Number,
                            Err.Description,
                            ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & ERR_DESP,
                            False)
            End Try

        End Get
    End Property

    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Section4() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ERR_DESP As String = String.Empty

            Try
                Section4 = Me.ReportDefinition.Sections(3)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                        ERR_DESP)
                LogError(ex,
                            Err.Number,
                            Err.Description,
                            ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & ERR_DESP,
                            False)
            End Try

        End Get
    End Property

    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Section5() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ERR_DESP As String = String.Empty

            Try
                ' If the report has fewer than five sections, this index is out of range. Should
                ' the filter accept that exception, it is logged and Section5 returns Nothing, so
                ' callers should check for Nothing.
                Section5 = Me.ReportDefinition.Sections(4)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                        ERR_DESP)
                LogError(ex,
                            Err.Number,
                            Err.Description,
                            ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & ERR_DESP,
                            False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Parameters are looked up by position in DataDefinition.ParameterFields, not by name.
    ''' </summary>
    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Parameter_REPORT_TITLE() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ERR_DESP As String = String.Empty

            Try
                ' Index 0 is whichever parameter comes first in the .rpt's parameter order.
                ' Reordering parameters in the report makes this return a different field.
                Parameter_REPORT_TITLE = Me.DataDefinition.ParameterFields(0)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                        ERR_DESP)
                LogError(ex,
                            Err.Number,
                            Err.Description,
                            ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & ERR_DESP,
                            False)
            End Try

        End Get
    End Property

    <Browsable(False)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Parameter_RULE_NUMBER() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ERR_DESP As String = String.Empty

            Try
                ' Index 1 is the second parameter. If the report defines only one, the lookup
                ' fails and, when the filter accepts the exception, this returns Nothing.
                Parameter_RULE_NUMBER = Me.DataDefinition.ParameterFields(1)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                        ERR_DESP)
                LogError(ex,
                            Err.Number,
                            Err.Description,
                            ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & ERR_DESP,
                            False)
            End Try

        End Get
    End Property


End Class
