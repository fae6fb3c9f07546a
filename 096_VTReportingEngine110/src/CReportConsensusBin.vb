' Wraps the Crystal report file CReportConsensusBin.rpt as a strongly typed ReportClass. The three
' resource and generator properties return fixed values, and their setters throw away anything
' assigned, so callers cannot point the class at another file or turn NewGenerator off. The
' Section and Parameter_ accessors pick members of the loaded report purely by position. They
' match their names only while the .rpt keeps its sections and parameter fields in that same
' order. Every getter uses the same guard: an exception is caught only when
' modOTError.FilterNativeException accepts it, and it is then passed to LogError along with
' whatever native detail nativeError holds.
Imports System.ComponentModel
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CrystalDecisions.ReportSource
Imports ZenveLor

''' --------------------------------------------------------------------------------
''' <summary>
''' This is a customized version of the Crystal Report ReportClass
''' the properties have been overidden to renmove HTML form components that where
''' being generated
''' </summary>
''' --------------------------------------------------------------------------------
Public Class CReportConsensusBin
    Inherits ReportClass

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' This is the path to the actual RPT file
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Overrides Property ResourceName() As String
        Get
            ' nativeError starts empty so the log message has text to append even when the filter
            ' supplies no native detail.
            Dim nativeError As String = String.Empty
            ' The Try wraps only a constant return, but it keeps the same guard shape as every
            ' other getter here, so the error path is uniform across the class.
            Try
                ' This is the bare file name. FullResourceName returns the same name with a
                ' namespace prefix, so renaming or moving the .rpt means changing both strings
                ' together.
                Return "CReportConsensusBin.rpt"
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' The message joins the managed stack trace, a blank line, the marker line and the
                ' native detail. For a trace "at X" and native text "N", that gives "at X", two
                ' line breaks, the marker, one line break, then "N". The number and description
                ' come from the VB Err object, which is filled in when the exception is caught.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
        Set(ByVal Value As String)
            ' Do nothing
        End Set
    End Property

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' This updates the base class to always use the new Report Engine.  If OFF
    ''' seems to crash
    ''' HTML exported as a single page.  If ON, this breaks it up into pages
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Overrides Property NewGenerator() As Boolean
        Get
            ' Same guard pattern as ResourceName, kept even though nothing inside the Try computes
            ' anything.
            Dim nativeError As String = String.Empty
            Try
                ' Returning a constant True, together with the empty setter below, means no caller
                ' can switch the report back to the old generator.
                Return True
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' Logged the same way as the other getters. Only exceptions that the native filter
                ' accepts reach this line.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Do nothing
        End Set
    End Property

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' This returns the full resource name of the RPT file
    ''' </summary>
    ''' --------------------------------------------------------------------------------
    Public Overrides Property FullResourceName() As String
        Get
            ' Same empty starting value for the native detail as in the other getters.
            Dim nativeError As String = String.Empty
            Try
                ' The namespace-qualified form of the name returned by ResourceName. The prefix
                ' must match the namespace under which the .rpt is embedded, or the report will
                ' not be found under this name.
                Return "OTReportingEngine2016.CReportConsensusBin.rpt"
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' Same logging format as the other getters: stack trace, marker line, native
                ' detail.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
        Set(ByVal Value As String)
            ' Do nothing
        End Set
    End Property

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Declare strongly-typed accessor class for the report sections
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            ' Each section accessor below has its own copy of this guard. Changing the logging
            ' format means editing every getter in the class.
            Dim nativeError As String = String.Empty
            Try
                ' Sections(0) is the first section in the report definition. If the report has
                ' fewer sections than an accessor asks for, the index fails inside the Try and is
                ' handled by the filtered Catch.
                Return Me.ReportDefinition.Sections(0)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' Logged with the same message layout as the resource getters.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Browsable(False) hides the property from the designer property grid, and
    ''' DesignerSerializationVisibility.Hidden stops designers from writing it into generated code.
    ''' This holds for each section and parameter accessor carrying these attributes.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section2() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            ' Same starting value for the native detail as in Section1.
            Dim nativeError As String = String.Empty
            Try
                ' Position 1, the second section. The accessor names simply count from 1 while the
                ' collection counts from 0.
                Return Me.ReportDefinition.Sections(1)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' Same logging path as Section1.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same designer attributes as Section2.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section3() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            ' Same guard setup as the other section accessors.
            Dim nativeError As String = String.Empty
            Try
                ' Position 2, the third section of the report definition.
                Return Me.ReportDefinition.Sections(2)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' Same logging path as the other section accessors.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Hidden from the designer in the same way as the other sections.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section4() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            ' Same guard setup as the other section accessors.
            Dim nativeError As String = String.Empty
            Try
                ' Position 3, the fourth section. Inserting a section in the .rpt above this one
                ' shifts which section is returned.
                Return Me.ReportDefinition.Sections(3)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' Same logging path as the other section accessors.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Last of the section accessors, hidden the same way.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section5() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            ' Same guard setup as the other section accessors.
            Dim nativeError As String = String.Empty
            Try
                ' Position 4, the fifth section. No accessor reaches beyond it, so any further
                ' sections are reachable only through ReportDefinition.Sections directly.
                Return Me.ReportDefinition.Sections(4)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' Same logging path as the other section accessors.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
    End Property

    ' Declare strongly-type accessor classes for any report parameters.

    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_REPORT_TITLE() As CrystalDecisions.Shared.IParameterField
        Get
            ' Parameter accessors use the same guard as the section accessors.
            Dim nativeError As String = String.Empty
            Try
                ' ParameterFields(0) is the first parameter field of the data definition. The
                ' REPORT_TITLE name holds only while the .rpt lists that parameter first.
                Return Me.DataDefinition.ParameterFields(0)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' Same logging path as every other getter.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Same designer attributes as the section accessors.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_BIN() As CrystalDecisions.Shared.IParameterField
        Get
            ' Same guard setup as Parameter_REPORT_TITLE.
            Dim nativeError As String = String.Empty
            Try
                ' Position 1. If the parameter order in the .rpt changes, this returns a different
                ' field without any error, so the names and indexes must be kept in step by hand.
                Return Me.DataDefinition.ParameterFields(1)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' Same logging path as every other getter.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Hidden from the designer like the others.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_VARIABLE() As CrystalDecisions.Shared.IParameterField
        Get
            ' Same guard setup as the other parameter accessors.
            Dim nativeError As String = String.Empty
            Try
                ' Position 2 in the parameter field collection.
                Return Me.DataDefinition.ParameterFields(2)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' Same logging path as every other getter.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Hidden from the designer like the others.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_CONDITION() As CrystalDecisions.Shared.IParameterField
        Get
            ' Same guard setup as the other parameter accessors.
            Dim nativeError As String = String.Empty
            Try
                ' Position 3 in the parameter field collection.
                Return Me.DataDefinition.ParameterFields(3)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' Same logging path as every other getter.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Hidden from the designer like the others.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_SAMPLES() As CrystalDecisions.Shared.IParameterField
        Get
            ' Same guard setup as the other parameter accessors.
            Dim nativeError As String = String.Empty
            Try
                ' Position 4 in the parameter field collection.
                Return Me.DataDefinition.ParameterFields(4)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' Same logging path as every other getter.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Hidden from the designer like the others.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_AVG_TARGET() As CrystalDecisions.Shared.IParameterField
        Get
            ' Same guard setup as the other parameter accessors.
            Dim nativeError As String = String.Empty
            Try
                ' Position 5. The three TARGET accessors occupy consecutive positions 5, 6 and 7.
                Return Me.DataDefinition.ParameterFields(5)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' Same logging path as every other getter.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Hidden from the designer like the others.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_MAX_TARGET() As CrystalDecisions.Shared.IParameterField
        Get
            ' Same guard setup as the other parameter accessors.
            Dim nativeError As String = String.Empty
            Try
                ' Position 6 in the parameter field collection.
                Return Me.DataDefinition.ParameterFields(6)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' Same logging path as every other getter.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Hidden from the designer like the others.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_MIN_TARGET() As CrystalDecisions.Shared.IParameterField
        Get
            ' Same guard setup as the other parameter accessors.
            Dim nativeError As String = String.Empty
            Try
                ' Position 7 in the parameter field collection.
                Return Me.DataDefinition.ParameterFields(7)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' Same logging path as every other getter.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Hidden from the designer like the others.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_UPPER_QUARTILE() As CrystalDecisions.Shared.IParameterField
        Get
            ' Same guard setup as the other parameter accessors.
            Dim nativeError As String = String.Empty
            Try
                ' Position 8. The two QUARTILE accessors take positions 8 and 9.
                Return Me.DataDefinition.ParameterFields(8)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' Same logging path as every other getter.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Hidden from the designer like the others.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_LOWER_QUARTILE() As CrystalDecisions.Shared.IParameterField
        Get
            ' Same guard setup as the other parameter accessors.
            Dim nativeError As String = String.Empty
            Try
                ' Position 9 in the parameter field collection.
                Return Me.DataDefinition.ParameterFields(9)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' Same logging path as every other getter.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Last of the parameter accessors, hidden the same way.
    ''' </summary>
    <Browsable(False), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_ST_DEVIATION() As CrystalDecisions.Shared.IParameterField
        Get
            ' Same guard setup as the other parameter accessors.
            Dim nativeError As String = String.Empty
            Try
                ' Position 10, so positions 0 through 10 give eleven parameter accessors in all.
                ' Any parameter added after this position in the .rpt has no typed accessor here.
                Return Me.DataDefinition.ParameterFields(10)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeError)
                ' Same logging path as every other getter.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeError, False)
            End Try
        End Get
    End Property
End Class
