' Exposes the embedded Crystal Reports definition CReportPerformanceDetail.rpt as a strongly typed
' ReportClass subclass. The three overridden properties return fixed values and ignore assignment,
' so the report always resolves to the same resource names. The remaining read-only properties
' give positional access to the definition's eleven sections and five parameter fields by indexing
' ReportDefinition.Sections and DataDefinition.ParameterFields. Every getter wraps its one
' statement in the same try/catch. That block sends a caught exception to ZenveLor.modOTError for
' logging and then lets the getter finish without a Return, so the caller gets the type's default
' value.
Imports CrystalDecisions
Imports System.ComponentModel
Imports System.Runtime.InteropServices

''' <summary>
''' All members are thin accessors over state held by the ReportClass base. No field is declared
''' here, so an instance carries nothing beyond what the base class loads for the report.
''' </summary>
Public Class CReportPerformanceDetail
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    ''' <summary>
    ''' The getter always yields the bare file name. The empty setter silently discards any assigned
    ''' value, so the resource name cannot be redirected at run time.
    ''' </summary>
    Public Overrides Property ResourceName() As String
        Get
            ' The catch filter fills this string with native exception details, and the log
            ' message appends it. It starts empty so the concatenation still works if the filter
            ' writes nothing.
            Dim ExceptionInfo As String = String.Empty
            Try
                Return "CReportPerformanceDetail.rpt"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ' After logging, control leaves the Try block without returning, so the getter
                ' yields Nothing. The final False argument is passed unchanged on every logging
                ' call in this class.
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
        Set(ByVal Value As String)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' Always reports True and ignores assignment. The base class reads the value as given; nothing
    ''' in this class changes it.
    ''' </summary>
    Public Overrides Property NewGenerator() As Boolean
        Get
            Dim ExceptionInfo As String = String.Empty
            Try
                Return True
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ' If this path is taken, the getter falls off its end and returns False, the
                ' Boolean default, rather than True.
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' This is ResourceName prefixed with a namespace-like qualifier. If the report file is
    ''' renamed, both properties must be edited together so their names stay consistent.
    ''' </summary>
    Public Overrides Property FullResourceName() As String
        Get
            Dim ExceptionInfo As String = String.Empty
            Try
                Return "OTReportingEngine2016.CReportPerformanceDetail.rpt"
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
        Set(ByVal Value As String)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' Browsable(False) hides the property from the designer's property grid, and the Hidden
    ''' serialization setting keeps the designer from writing it into generated code. Every section
    ''' and parameter accessor below carries the same pair of attributes.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ExceptionInfo As String = String.Empty
            Try
                ' Sections are looked up by position, not by name. Reordering or removing sections
                ' in the .rpt changes what this returns, and an index past the end makes the
                ' collection throw.
                Return Me.ReportDefinition.Sections(0)
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section2() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ExceptionInfo As String = String.Empty
            Try
                Return Me.ReportDefinition.Sections(1)
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section3() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ExceptionInfo As String = String.Empty
            Try
                Return Me.ReportDefinition.Sections(2)
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The number in the property name does not match the position: Section7 returns index 3.
    ''' Callers must not derive an index from the name.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section7() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ExceptionInfo As String = String.Empty
            Try
                Return Me.ReportDefinition.Sections(3)
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section9() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ExceptionInfo As String = String.Empty
            Try
                Return Me.ReportDefinition.Sections(4)
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section12() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ExceptionInfo As String = String.Empty
            Try
                Return Me.ReportDefinition.Sections(5)
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section13() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ExceptionInfo As String = String.Empty
            Try
                Return Me.ReportDefinition.Sections(6)
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section14() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ExceptionInfo As String = String.Empty
            Try
                Return Me.ReportDefinition.Sections(7)
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section15() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ExceptionInfo As String = String.Empty
            Try
                Return Me.ReportDefinition.Sections(8)
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Section4 maps to index 9, after Section15 at index 8. The properties follow the definition's
    ''' order, not numeric order by name.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section4() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ExceptionInfo As String = String.Empty
            Try
                Return Me.ReportDefinition.Sections(9)
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Index 10 is the highest one used, so the definition is expected to hold at least eleven
    ''' sections for every accessor to succeed.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section5() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ExceptionInfo As String = String.Empty
            Try
                Return Me.ReportDefinition.Sections(10)
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Parameter fields are also read by position, indices 0 through 4. The suffix after Parameter_
    ''' is only a label: renaming or reordering parameters in the report shifts which field each
    ''' property returns.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_REPORT_TITLE() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ExceptionInfo As String = String.Empty
            Try
                ' The returned IParameterField lets callers set this parameter's values before the
                ' report runs.
                Return Me.DataDefinition.ParameterFields(0)
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_PROFILE_NAME() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ExceptionInfo As String = String.Empty
            Try
                Return Me.DataDefinition.ParameterFields(1)
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_PERIODICITY() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ExceptionInfo As String = String.Empty
            Try
                Return Me.DataDefinition.ParameterFields(2)
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_STRATEGY_NAME() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ExceptionInfo As String = String.Empty
            Try
                Return Me.DataDefinition.ParameterFields(3)
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
    End Property

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_SYMBOL() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ExceptionInfo As String = String.Empty
            Try
                ' Index 4 is the last parameter accessed here, so the definition must declare at
                ' least five parameter fields.
                Return Me.DataDefinition.ParameterFields(4)
            Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ExceptionInfo)
                ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ExceptionInfo, False)
            End Try
        End Get
    End Property

End Class
