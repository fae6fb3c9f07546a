' Wraps the embedded Crystal Reports layout for the brokerage accounts report as a strongly typed
' ReportClass. The overridden resource properties return fixed names that locate the .rpt, and
' their setters discard any value, so those names cannot be changed. The other read-only
' properties return report sections and parameter fields by fixed position in the loaded
' definition, so they rely on the .rpt keeping that order. Every getter follows the same pattern:
' an exception accepted by FilterNativeException is logged, and the property then returns its
' default value.
Imports ZenveLor.modOTError

Public Class CReportBrokerageAccounts
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    ''' <summary>
    ''' Assigning to the property name inside Get sets the return value, so if the Catch runs
    ''' instead, the getter returns Nothing. The setter is empty, so a caller cannot point the
    ''' report at another resource.
    ''' </summary>
    Public Overrides Property ResourceName() As String
        Get
            Dim sNative_Exception_Info As String = String.Empty

            Try
                ResourceName = "CReportBrokerageAccounts.rpt"
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative_Exception_Info)
                ' This runs only when FilterNativeException accepts the exception. The filter runs
                ' in the When clause before the stack unwinds, so GetExceptionPointers still
                ' describes this exception and sNative_Exception_Info can be filled for the log. A
                ' False result lets the exception pass on to the caller. The last argument here is
                ' False, while the form's handlers pass True.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace &
                    vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Exception_Info, False)
            End Try
        End Get
        Set(ByVal Value As String)
            'do nothing
        End Set
    End Property
    ''' <summary>
    ''' The getter returns True, and the setter ignores assignments, so the value stays fixed
    ''' together with the two resource names.
    ''' </summary>
    Public Overrides Property NewGenerator() As Boolean
        Get
            Dim sNative_Exception_Info As String = String.Empty

            Try
                NewGenerator = True
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative_Exception_Info)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace &
                    vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Exception_Info, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            'do nothing
        End Set
    End Property
    Public Overrides Property FullResourceName() As String
        Get
            Dim sNative_Exception_Info As String = String.Empty

            Try
                ' This namespace-qualified string must match the manifest name of the embedded
                ' .rpt exactly. Renaming the resource or its namespace without changing this
                ' string breaks the lookup.
                FullResourceName = "OTReportingEngine2016.CReportBrokerageAccounts.rpt"
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative_Exception_Info)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace &
                    vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Exception_Info, False)
            End Try
        End Get
        Set(ByVal Value As String)
            'do nothing
        End Set
    End Property

#Region "Helper Functions for Subreports and Crystal Report Editor"

#Region "Report Sections"

    ''' <summary>
    ''' These attributes hide this property, and each helper below, from the property grid and from
    ''' designer-generated code, so the designer never tries to serialize a live Section.
    ''' </summary>
    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim sNative_Exception_Info As String = String.Empty

            Try
                ' Sections are fetched by zero-based position, so Section1 through Section5 map to
                ' indexes 0 through 4. An index beyond the definition's section count throws, and
                ' if the Catch accepts it, the getter returns Nothing.
                Section1 = Me.ReportDefinition.Sections(0)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative_Exception_Info)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace &
                    vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Exception_Info, False)
            End Try

        End Get
    End Property

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section2() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim sNative_Exception_Info As String = String.Empty

            Try
                Section2 = Me.ReportDefinition.Sections(1)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative_Exception_Info)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace &
                    vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Exception_Info, False)
            End Try

        End Get
    End Property

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section3() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim sNative_Exception_Info As String = String.Empty

            Try
                Section3 = Me.ReportDefinition.Sections(2)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative_Exception_Info)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace &
                    vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Exception_Info, False)
            End Try

        End Get
    End Property

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section4() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim sNative_Exception_Info As String = String.Empty

            Try
                Section4 = Me.ReportDefinition.Sections(3)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative_Exception_Info)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace &
                    vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Exception_Info, False)
            End Try

        End Get
    End Property

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section5() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim sNative_Exception_Info As String = String.Empty

            Try
                ' This is the last of the five positional accessors. A report with only four
                ' sections makes this getter fail while the earlier ones still work.
                Section5 = Me.ReportDefinition.Sections(4)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative_Exception_Info)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace &
                    vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Exception_Info, False)
            End Try

        End Get
    End Property

#End Region

#Region "Report Parameter Fields"

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_REPORT_TITLE() As CrystalDecisions.Shared.IParameterField
        Get
            Dim sNative_Exception_Info As String = String.Empty

            Try
                ' Parameter fields are also positional: REPORT_TITLE is index 0 and Broker is
                ' index 1. Nothing here checks the field name, so reordering the parameters in the
                ' .rpt silently swaps what these two properties return.
                Parameter_REPORT_TITLE = Me.DataDefinition.ParameterFields(0)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative_Exception_Info)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace &
                    vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Exception_Info, False)
            End Try
        End Get
    End Property

    <System.ComponentModel.Browsable(False), System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_Broker() As CrystalDecisions.Shared.IParameterField
        Get
            Dim sNative_Exception_Info As String = String.Empty

            Try
                ' This depends on the .rpt defining at least two parameter fields, with this one
                ' second.
                Parameter_Broker = Me.DataDefinition.ParameterFields(1)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNative_Exception_Info)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace &
                    vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNative_Exception_Info, False)
            End Try
        End Get
    End Property

#End Region 'Report Parameter Fields

#End Region 'Helper Functions

End Class
