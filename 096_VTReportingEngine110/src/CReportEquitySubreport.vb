' Exposes a Crystal Reports report as a strongly typed class. The engine reads the resource-name
' properties to locate the embedded .rpt layout, and the section properties return the report's
' sections by position. Every getter has the same shape. It computes its value inside Try, and
' modOTError.FilterNativeException decides in an exception filter whether a failure is caught. A
' caught failure is logged through modOTError.LogError with managed and native stack text, and the
' getter returns whatever result holds. The only state the members share is the ReportDefinition
' inherited from ReportClass.
Imports System.Runtime.InteropServices
Imports CrystalDecisions.CrystalReports.Engine
Imports ZenveLor

''' <summary>
''' The section properties index ReportDefinition.Sections by fixed position, so inserting or
''' reordering sections in the report layout changes which Section each property returns.
''' </summary>
Public Class CReportEquitySubreport
    Inherits ReportClass

    ''' <summary>
    ''' The body is empty, so all setup is left to the ReportClass constructor, which runs
    ''' implicitly.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Returns the bare file name of the report layout. The setter discards any value, so the
    ''' getter always yields the same string.
    ''' </summary>
    Public Overrides Property ResourceName() As String
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As String = Nothing
            Try
                result = "CReportEquitySubreport.rpt"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            ' When the Catch does run, result keeps its initial Nothing, and that is what callers
            ' receive.
            Return result
        End Get
        Set(ByVal Value As String)
            ' do nothing
        End Set
    End Property

    ''' <summary>
    ''' Reports True to the base class and, like the other overrides, ignores assignments.
    ''' </summary>
    Public Overrides Property NewGenerator() As Boolean
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As Boolean
            Try
                result = True
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            ' On a caught exception this returns False, the default of an unassigned Boolean.
            Return result
        End Get
        Set(ByVal value As Boolean)
            ' do nothing
        End Set
    End Property

    ''' <summary>
    ''' This is the namespace-qualified form of ResourceName: the same file name prefixed with
    ''' OTReportingEngine2016. Both strings name one file, so renaming the .rpt means changing both.
    ''' </summary>
    Public Overrides Property FullResourceName() As String
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As String = Nothing
            Try
                result = "OTReportingEngine2016.CReportEquitySubreport.rpt"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
        Set(ByVal Value As String)
            ' do nothing
        End Set
    End Property

    ''' <summary>
    ''' Hidden serialization and Browsable(False) keep this property out of designer-generated code
    ''' and the property grid. Section1 reads position 0, the first section in the collection.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden), System.ComponentModel.Browsable(False)> Public ReadOnly Property Section1() As Section
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As Section = Nothing
            Try
                ' If the report has fewer sections than this index needs, the lookup throws. When
                ' the filter accepts that exception, the getter returns Nothing instead of a
                ' Section.
                result = Me.ReportDefinition.Sections(0)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
    End Property
    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden), System.ComponentModel.Browsable(False)> Public ReadOnly Property Section2() As Section
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As Section = Nothing
            Try
                result = Me.ReportDefinition.Sections(1)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Positions run in one sequence across differently named properties: Section2 is 1,
    ''' GroupHeaderSection1 is 2, Section3 is 3 and GroupFooterSection1 is 4. The numbers in the
    ''' names therefore do not track the indexes.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden), System.ComponentModel.Browsable(False)> Public ReadOnly Property GroupHeaderSection1() As Section
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As Section = Nothing
            Try
                result = Me.ReportDefinition.Sections(2)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
    End Property
    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden), System.ComponentModel.Browsable(False)> Public ReadOnly Property Section3() As Section
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As Section = Nothing
            Try
                result = Me.ReportDefinition.Sections(3)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
    End Property
    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden), System.ComponentModel.Browsable(False)> Public ReadOnly Property GroupFooterSection1() As Section
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As Section = Nothing
            Try
                result = Me.ReportDefinition.Sections(4)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Section4 reads position 5, not 4, because the group footer occupies position 4.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden), System.ComponentModel.Browsable(False)> Public ReadOnly Property Section4() As Section
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As Section = Nothing
            Try
                result = Me.ReportDefinition.Sections(5)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
    End Property
    ''' <summary>
    ''' Section5 reads position 6, the last of the seven positions these properties cover. A report
    ''' with six or fewer sections makes this getter fail and fall back to Nothing when the filter
    ''' catches the error.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden), System.ComponentModel.Browsable(False)> Public ReadOnly Property Section5() As Section
        Get
            Dim nativeInfo As String = String.Empty
            Dim result As Section = Nothing
            Try
                result = Me.ReportDefinition.Sections(6)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), nativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
            Return result
        End Get
    End Property

End Class
