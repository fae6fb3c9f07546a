' Typed wrapper for the brokerage open positions Crystal report, built to the same layout as the
' open orders class. It fixes the embedded resource names and exposes five sections and three
' parameter fields by index. Its getters use the same filtered-catch-and-log pattern. Unlike the
' open orders file, it declares no cached factory class.
Option Explicit On

Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.Shared

Imports ZenveLor.modOTError

''' <summary>
''' Section and parameter indexes here are independent of the open orders report. They must track
''' this report's own definition.
''' </summary>
Public Class CReportBrokerageOpenPositions
Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    ''' <summary>
    ''' Constant resource name with a no-op setter. Renaming the .rpt file requires changing this
    ''' string and FullResourceName together.
    ''' </summary>
    Public Overrides Property ResourceName() As String
        Get
            Dim strProcName As String = String.Empty

            Try

ResourceName = "CReportBrokerageOpenPositions.rpt"


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                ' Runs only when the filter accepts the exception. After logging, the getter
                ' returns Nothing rather than raising the error.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
        Set(ByVal Value As String)
            ' Do nothing
        End Set
    End Property

    Public Overrides Property NewGenerator() As Boolean
        Get
            Dim strProcName As String = String.Empty

            Try

' Always True, and the setter discards any assignment.
NewGenerator = True


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            ' Do nothing
        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Dim strProcName As String = String.Empty

            Try

' The namespace prefix and file name must together equal the embedded resource's full name for the
' base class to find the report.
FullResourceName = "OTReportingEngine2016.CReportBrokerageOpenPositions.rpt"


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
        Set(ByVal Value As String)
            ' Do nothing
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the designer and from serialization so these runtime-only lookups are never
    ''' persisted into generated code.
    ''' </summary>
    <Browsable(False), _
    DesignerSerializationVisibility( _
         System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Section1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim strProcName As String = String.Empty

            Try

' Sections are addressed by zero-based position: Section1 is index 0 and Section5 is index 4.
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

' Section3 reads position 2. Adding a section ahead of it in the report would shift this to a
' different section.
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

' Position 4 is the last section exposed. With fewer than five sections, this lookup fails and
' goes through the catch filter.
Return Me.ReportDefinition.Sections(4)


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The parameter accessors depend on the report keeping REPORT_TITLE, Broker and Account_Name
    ''' in positions 0, 1 and 2.
    ''' </summary>
    <Browsable(False), _
    DesignerSerializationVisibility( _
         System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property Parameter_REPORT_TITLE() As CrystalDecisions.Shared.IParameterField
        Get
            Dim strProcName As String = String.Empty

            Try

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

' Second parameter by position. Setting a value through the wrong index would feed it to whichever
' parameter now sits there.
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

Return Me.DataDefinition.ParameterFields(2)


            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), strProcName)
                ' A failure here that the filter accepts yields Nothing, so callers setting
                ' parameter values should check for it.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & strProcName, False)
            End Try
        End Get
    End Property

End Class
