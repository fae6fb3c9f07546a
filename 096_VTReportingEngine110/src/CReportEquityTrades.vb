' Exposes an embedded Crystal Reports layout as a typed ReportClass, so callers can load it by
' resource name and reach its sections and parameter fields through named properties instead of
' raw indexes. Each getter either returns a constant or does one positional lookup, wrapped in a
' Try block. The Catch runs only when FilterNativeException accepts the exception. In that case
' the exception, its Err number and description, the stack trace and the text gathered in strError
' go to LogError. The section and parameter properties read ReportDefinition and DataDefinition by
' fixed index, so they rely on the element order stored in the report file itself.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports ZenveLor

''' <summary>
''' The inherited ReportClass machinery reads ResourceName, FullResourceName and NewGenerator to
''' find and load the embedded layout. The remaining members only index into the definition that
''' this load produces, so they are meaningful only after the report has been loaded.
''' </summary>
Public Class CReportEquityTrades
    Inherits ReportClass

    '------------------------------------------------------------------------------------------------
    '--- API to the report
    '------------------------------------------------------------------------------------------------
    Public Overrides Property ResourceName() As String
        Get
            ' strError starts empty and is handed to FilterNativeException inside the Catch
            ' filter. Whatever text it holds afterwards is appended to the log entry under the
            ' native-exception heading.
            Dim strError As String = String.Empty

            Try
                ' This is the short file name of the layout. The setter below discards any
                ' assigned value, so this getter always yields the same text no matter what a
                ' caller or designer writes to the property.
                ResourceName = "CReportEquityTrades.rpt"
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                ' When the filter accepts the exception, it is logged and swallowed, and the
                ' getter returns Nothing instead of the name. When the filter returns False, the
                ' Catch is skipped and the exception propagates to the caller unchanged.
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
        Set(ByVal value As String)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' The value is pinned to True, and writes are ignored, just as for the resource names.
    ''' </summary>
    Public Overrides Property NewGenerator() As Boolean
        Get
            Dim strError As String = String.Empty

            Try
                NewGenerator = True
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
        Set(ByVal value As Boolean)
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Dim strError As String = String.Empty

            Try
                ' This is the namespace-qualified form of the short name above. If either the
                ' layout file or the root namespace it is embedded under is renamed, both strings
                ' have to change together.
                FullResourceName = "OTReportingEngine2016.CReportEquityTrades.rpt"
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                ' On a filtered exception this returns Nothing, which leaves the engine without a
                ' resource name to load from.
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
        Set(ByVal value As String)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' These attributes hide the property from property grids and from designer code serialization.
    ''' As a result, the runtime Section object is never written into generated designer code.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim strError As String = String.Empty

            Try
                ' Sections are fetched by position. Section1, Section2, GroupHeaderSection1,
                ' Section3, GroupFooterSection1, Section4 and Section5 map to indexes 0 through 6
                ' in that order. Adding, removing or reordering a section in the layout shifts
                ' every later index without any compile-time error.
                Section1 = ReportDefinition.Sections(0)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                ' If the lookup throws and the filter accepts it, the getter returns Nothing. Code
                ' using any Section property therefore has to cope with a Nothing result as well
                ' as a real section.
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section2() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim strError As String = String.Empty

            Try
                Section2 = ReportDefinition.Sections(1)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property GroupHeaderSection1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim strError As String = String.Empty

            Try
                ' Index 2 is the group header. It sits right before Section3 at index 3, and the
                ' matching group footer is at index 4, so the three together frame the grouped
                ' body.
                GroupHeaderSection1 = ReportDefinition.Sections(2)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section3() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim strError As String = String.Empty

            Try
                Section3 = ReportDefinition.Sections(3)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property GroupFooterSection1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim strError As String = String.Empty

            Try
                ' The group footer closes the group opened at index 2. Removing the grouping from
                ' the layout moves Section4 and Section5 down, and then these names point at the
                ' wrong sections.
                GroupFooterSection1 = ReportDefinition.Sections(4)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section4() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim strError As String = String.Empty

            Try
                Section4 = ReportDefinition.Sections(5)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section5() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim strError As String = String.Empty

            Try
                ' Index 6 is the highest section index used here. A layout with fewer than seven
                ' sections makes this lookup fail and go through the filter-and-log path.
                Section5 = ReportDefinition.Sections(6)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Parameter properties follow the same pattern as the sections but read
    ''' DataDefinition.ParameterFields. They carry the same designer-hiding attributes.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_STRATEGY_NAME() As IParameterField
        Get
            Dim strError As String = String.Empty

            Try
                ' Parameters are also fetched by position. STRATEGY_NAME is 0, PROFILE_NAME 1,
                ' PERIODICITY 2, SYMBOL 3, REPORT_TITLE 4, TradeSource 5 and OpenPositions 6. The
                ' property names only label these positions; the name stored in the layout is
                ' never checked.
                Parameter_STRATEGY_NAME = DataDefinition.ParameterFields(0)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                ' A failed lookup that the filter accepts yields Nothing, so the caller gets no
                ' parameter field back rather than an exception.
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_PROFILE_NAME() As IParameterField
        Get
            Dim strError As String = String.Empty

            Try
                Parameter_PROFILE_NAME = DataDefinition.ParameterFields(1)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_PERIODICITY() As IParameterField
        Get
            Dim strError As String = String.Empty

            Try
                Parameter_PERIODICITY = DataDefinition.ParameterFields(2)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_SYMBOL() As IParameterField
        Get
            Dim strError As String = String.Empty

            Try
                ' Index 3 is valid only while the layout declares at least four parameters in the
                ' expected order. A parameter inserted earlier in the report shifts SYMBOL to
                ' another field.
                Parameter_SYMBOL = DataDefinition.ParameterFields(3)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_REPORT_TITLE() As IParameterField
        Get
            Dim strError As String = String.Empty

            Try
                Parameter_REPORT_TITLE = DataDefinition.ParameterFields(4)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_TradeSource() As IParameterField
        Get
            Dim strError As String = String.Empty

            Try
                ' Index 5 relies on the same fixed order. If the layout lists fewer than six
                ' parameters, the lookup fails and is logged.
                Parameter_TradeSource = DataDefinition.ParameterFields(5)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_OpenPositions() As IParameterField
        Get
            Dim strError As String = String.Empty

            Try
                ' Index 6 is the highest parameter index referenced. Adding a parameter at the end
                ' of the layout keeps every mapping valid, while inserting one anywhere earlier
                ' shifts this and the preceding properties.
                Parameter_OpenPositions = DataDefinition.ParameterFields(6)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, strError)
                ' This is the same logging path as the other getters. If a filtered exception
                ' occurs, the property returns Nothing.
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strError, False)
            End Try
        End Get
    End Property


End Class
