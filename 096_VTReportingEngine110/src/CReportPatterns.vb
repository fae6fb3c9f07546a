' Wraps a second Crystal Reports definition as a strongly typed ReportClass. ResourceName and
' FullResourceName name the embedded .rpt, NewGenerator is fixed at True, and five section
' accessors plus one parameter accessor index straight into the loaded report. Each getter wraps
' its single statement in a Try whose filtered Catch captures native exception information for
' LogError, and returns the type's default when the exception is caught. No fields are held, so
' every section or parameter read reflects the report currently loaded in the base class.
Option Strict Off
Option Explicit On

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.ComponentModel
Imports System
Imports ZenveLor.modOTError

''' <summary>
''' Only one parameter accessor is exposed. Any further parameters in the .rpt are reachable only
''' through DataDefinition.ParameterFields directly.
''' </summary>
Public Class CReportPatterns
    Inherits ReportClass

    ''' <summary>
    ''' File name of the embedded report. Assignments go to an empty setter and have no effect.
    ''' </summary>
    Public Overrides Property ResourceName() As String
        Get
            Dim ERR_DESP As String = String.Empty

            ' FilterNativeException is evaluated as an exception filter, before unwinding, which
            ' is why GetExceptionPointers is read inside the When clause rather than in the Catch
            ' body.
            Try
                ResourceName = "CReportPatterns.rpt"
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(),
                        ERR_DESP)
                ' Reached only when the filter returns True. The getter then returns Nothing
                ' because ResourceName was never assigned.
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
    ''' Fixed at True with an ignored setter. A caught exception here would make the getter return
    ''' False.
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
    ''' Must match the embedded resource's qualified name, "OTReportingEngine2016." +
    ''' "CReportPatterns.rpt". It is written out in full, so it has to be kept in step with
    ''' ResourceName by hand.
    ''' </summary>
    Public Overrides Property FullResourceName() As String
        Get
            Dim ERR_DESP As String = String.Empty

            Try
                FullResourceName = "OTReportingEngine2016.CReportPatterns.rpt"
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
    ''' Hidden from the property grid and from designer serialization, since the section comes from
    ''' the loaded definition.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> Public ReadOnly Property Section1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ERR_DESP As String = String.Empty

            Try
                ' Positional lookup: Section1 maps to Sections(0). Changing the section order in
                ' the .rpt changes which section this returns.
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

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> Public ReadOnly Property Section2() As CrystalDecisions.CrystalReports.Engine.Section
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

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> Public ReadOnly Property Section3() As CrystalDecisions.CrystalReports.Engine.Section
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

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> Public ReadOnly Property Section4() As CrystalDecisions.CrystalReports.Engine.Section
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

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> Public ReadOnly Property Section5() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ERR_DESP As String = String.Empty

            Try
                ' Index 4 requires at least five sections. With fewer, the lookup throws, and if
                ' the filter accepts it, Section5 yields Nothing.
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
    ''' Read-only shortcut to the first parameter field. Callers set its value through the returned
    ''' IParameterField.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(False)> Public ReadOnly Property Parameter_REPORT_TITLE() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ERR_DESP As String = String.Empty

            Try
                ' Index 0 is positional, not a name match. If the report's parameters are
                ' reordered, this returns whichever parameter is now first.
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


End Class
