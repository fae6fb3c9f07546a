Option Strict Off
Option Explicit On

Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.Shared
Imports System.ComponentModel

'''<summary>
'''Summary description for CReportBrokerageScheduleD.
'''</summary>
Public Class CReportBrokerageScheduleD
    Inherits ReportClass
    
    Public Overrides Property ResourceName() As String
        Get
            Dim nativeInfo As String = String.Empty
            Try 
                
                Return "CReportBrokerageScheduleD.rpt"
                
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
        Set
            'Do nothing
        End Set
    End Property
    
    Public Overrides Property NewGenerator() As Boolean
        Get
            Dim nativeInfo As String = String.Empty
            Try 
                
                Return true
                
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
        Set
            'Do nothing
        End Set
    End Property
    
    Public Overrides Property FullResourceName() As String
        Get
            Dim nativeInfo As String = String.Empty
            Try 
                
                Return "OTReportingEngine2016.CReportBrokerageScheduleD.rpt"
                
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
        Set
            'Do nothing
        End Set
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim nativeInfo As String = String.Empty
            Try 
                
                Return Me.ReportDefinition.Sections(0)
                
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section2() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim nativeInfo As String = String.Empty
            Try 
                
                Return Me.ReportDefinition.Sections(1)
                
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section3() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim nativeInfo As String = String.Empty
            Try 
                
                Return Me.ReportDefinition.Sections(2)
                
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section4() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim nativeInfo As String = String.Empty
            Try 
                
                Return Me.ReportDefinition.Sections(3)
                
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Section5() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim nativeInfo As String = String.Empty
            Try 
                
                Return Me.ReportDefinition.Sections(4)
                
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Parameter_REPORT_TITLE() As CrystalDecisions.Shared.IParameterField
        Get
            Dim nativeInfo As String = String.Empty
            Try 
                
                Return Me.DataDefinition.ParameterFields(0)
                
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Parameter_Broker() As CrystalDecisions.Shared.IParameterField
        Get
            Dim nativeInfo As String = String.Empty
            Try 
                
                Return Me.DataDefinition.ParameterFields(1)
                
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Parameter_Account_Name() As CrystalDecisions.Shared.IParameterField
        Get
            Dim nativeInfo As String = String.Empty
            Try 
                
                Return Me.DataDefinition.ParameterFields(2)
                
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Parameter_ScheduleD_Type() As CrystalDecisions.Shared.IParameterField
        Get
            Dim nativeInfo As String = String.Empty
            Try 
                
                Return Me.DataDefinition.ParameterFields(3)
                
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Parameter_Begin_Date() As CrystalDecisions.Shared.IParameterField
        Get
            Dim nativeInfo As String = String.Empty
            Try 
                
                Return Me.DataDefinition.ParameterFields(4)
                
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
    End Property
    
    <Browsable(false),  _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)>  _
    Public ReadOnly Property Parameter_End_Date() As CrystalDecisions.Shared.IParameterField
        Get
            Dim nativeInfo As String = String.Empty
            Try 
                
                Return Me.DataDefinition.ParameterFields(5)
                
            Catch ex As System.Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), nativeInfo)
                Call ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & nativeInfo, False)
            End Try
        End Get
    End Property
    
End Class
