Imports System.Runtime.InteropServices
Imports ZenveLor

Public Class CReportEquityStatistics
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Dim ProcName As String = String.Empty

            Try
                Return "CReportEquityStatistics.rpt"
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    Public Overrides Property NewGenerator() As Boolean
        Get
            Dim ProcName As String = String.Empty

            Try
                Return True
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)

        End Set
    End Property

    Public Overrides Property FullResourceName() As String
        Get
            Dim ProcName As String = String.Empty

            Try
                Return "OTReportingEngine2016.CReportEquityStatistics.rpt"
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    <ComponentModel.Browsable(False),
    ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Section1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.ReportDefinition.Sections(0)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False),
    ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Section2() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.ReportDefinition.Sections(1)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False),
    ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Section3() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.ReportDefinition.Sections(2)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False),
    ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Section4() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.ReportDefinition.Sections(3)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False),
    ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Section5() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.ReportDefinition.Sections(4)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False),
    ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Parameter_STRATEGY_NAME() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(0)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False),
    ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Parameter_PROFILE_NAME() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(1)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Parameter_PERIODICITY() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(2)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Parameter_SYMBOL() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(3)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Parameter_REPORT_TITLE() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(4)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False),
    ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Parameter_Method1() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(5)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False),
    ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Parameter_Method2() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(6)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Parameter_Method3() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(7)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False), ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Parameter_Method4() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(8)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False),
    ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Parameter_Method5() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(9)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False),
    ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Parameter_Method6() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(10)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False),
    ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Parameter_Method7() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(11)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False),
    ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Parameter_TradeSource() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(12)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False),
    ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Parameter_Method8() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(13)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False),
    ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Parameter_Method9() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(14)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False),
    ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Parameter_Method10() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(15)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property

    <ComponentModel.Browsable(False),
    ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public ReadOnly Property Parameter_Method11() As CrystalDecisions.Shared.IParameterField
        Get
            Dim ProcName As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(16)
            Catch exception As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), ProcName)
                modOTError.LogError(exception, Err.Number, Err.Description, exception.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & ProcName, False)
            End Try
        End Get
    End Property
End Class
