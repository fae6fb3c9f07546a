' Binds a Crystal Reports ReportClass to an embedded report layout and exposes its first five
' sections and five parameter fields through named properties, so calling code can set parameter
' values and reach sections without using raw indexes. Every getter follows the same shape: it
' reads one value inside a Try block whose exception filter passes the native exception pointers
' to FilterNativeException, and when the filter accepts, LogError records the failure. After a
' logged failure the getter ends without assigning its result, so it returns its type's default
' (Nothing or False) rather than rethrowing.
Imports ZenveLor.modOTError
Imports CrystalDecisions.CrystalReports.Engine
Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' Summary description for CReportBrokerageTransactions.
''' </summary>
Public Class CReportBrokerageTransactions
    Inherits ReportClass

    ''' <summary>
    ''' The report engine uses this name to locate the report layout; the setter discards
    ''' assignments, so the value stays fixed at run time.
    ''' </summary>
    Public Overrides Property ResourceName() As String
        Get
            ' Starts empty and is handed to the filter; whatever it holds afterwards is appended
            ' to the log text under the native-info header.
            Dim strFilterDescr As String = String.Empty
            Try
                ' The getter has no explicit Return; the value assigned to the property name is
                ' what it hands back.
                ResourceName = "CReportBrokerageTransactions.rpt"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                ' Reached only when the When filter returned True; a filter runs before the stack
                ' unwinds, so Marshal.GetExceptionPointers still sees the live exception context,
                ' and a False result lets the exception propagate to the caller untouched.
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
        Set(value As String)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' The getter yields True; values written through the setter are ignored.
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

    ''' <summary>
    ''' Namespace-qualified form of ResourceName; both names must refer to the same .rpt file.
    ''' </summary>
    Public Overrides Property FullResourceName() As String
        Get
            Dim strFilterDescr As String = String.Empty
            Try
                FullResourceName = "OTReportingEngine2016.CReportBrokerageTransactions.rpt"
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
    ''' Browsable(False) keeps these accessors out of the designer's property grid, and the Hidden
    ''' serialization setting stops the designer from writing them into generated code.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Section1() As Section
        Get
            Dim strFilterDescr As String = String.Empty
            Try
                ' Sections are read by zero-based position: Section1 is index 0, Section2 is index
                ' 1, and so on up to Section5 at index 4.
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
                ' If the loaded layout has fewer than five sections, this index is out of range;
                ' once that exception is logged the property returns Nothing, so callers must
                ' allow for a null Section.
                Section5 = MyBase.ReportDefinition.Sections(4)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
    End Property

#End Region

#Region "Parameter Fields Properties"

    ''' <summary>
    ''' Parameter accessors depend on the order of parameter fields in the report definition, not on
    ''' their names; inserting or reordering a parameter in the .rpt changes which field each
    ''' property returns.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Parameter_REPORT_TITLE() As CrystalDecisions.Shared.IParameterField
        Get
            Dim strFilterDescr As String = String.Empty
            Try
                ' REPORT_TITLE must stay the first parameter field, at index 0.
                Parameter_REPORT_TITLE = MyBase.DataDefinition.ParameterFields(0)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Parameter_Broker() As CrystalDecisions.Shared.IParameterField
        Get
            Dim strFilterDescr As String = String.Empty
            Try
                ' Broker is expected at index 1 and Account_Name at index 2.
                Parameter_Broker = MyBase.DataDefinition.ParameterFields(1)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Parameter_Account_Name() As CrystalDecisions.Shared.IParameterField
        Get
            Dim strFilterDescr As String = String.Empty
            Try
                Parameter_Account_Name = MyBase.DataDefinition.ParameterFields(2)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Parameter_Begin_Date() As CrystalDecisions.Shared.IParameterField
        Get
            Dim strFilterDescr As String = String.Empty
            Try
                ' Begin_Date at index 3 and End_Date at index 4 are separate fields; nothing in
                ' this class checks that the begin date precedes the end date.
                Parameter_Begin_Date = MyBase.DataDefinition.ParameterFields(3)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> Public ReadOnly Property Parameter_End_Date() As CrystalDecisions.Shared.IParameterField
        Get
            Dim strFilterDescr As String = String.Empty
            Try
                Parameter_End_Date = MyBase.DataDefinition.ParameterFields(4)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strFilterDescr)
                ' A definition with only four parameters fails here and, after logging, yields
                ' Nothing instead of a parameter field.
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & strFilterDescr, False)
            End Try
        End Get
    End Property

#End Region

End Class
