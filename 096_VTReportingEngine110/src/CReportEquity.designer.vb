Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.[Shared]
Imports ZenveLor.modOTError
Partial Public Class CReportEquity
    Inherits CrystalDecisions.CrystalReports.Engine.ReportClass

    Public Overrides Property ResourceName() As String
        Get
            Dim NativeError As String = String.Empty

            Try
                ResourceName = "CReportEquity.rpt"
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
            End Try
        End Get
        Set(Value As String)
            'Do nothing
        End Set
    End Property
    Public Overrides Property NewGenerator() As Boolean
        Get
            Dim NativeError As String = String.Empty

            Try
                NewGenerator = True
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
            End Try
        End Get
        Set(Value As Boolean)
            'Do nothing
        End Set
    End Property
    Public Overrides Property FullResourceName() As String
        Get
            Dim NativeError As String = String.Empty

            Try
                FullResourceName = "VTReportingEngine110.CReportEquity.rpt"
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
            End Try
        End Get
        Set(Value As String)
            'Do nothing
        End Set
    End Property
    <System.ComponentModel.Browsable(False), _
System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
Public ReadOnly Property Section1() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim NativeError As String = String.Empty

            Try
                Return Me.ReportDefinition.Sections(0)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
            End Try
        End Get
    End Property
    <System.ComponentModel.Browsable(False), _
System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
Public ReadOnly Property Section2() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim NativeError As String = String.Empty

            Try
                Return Me.ReportDefinition.Sections(1)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
            End Try
        End Get
    End Property
    <System.ComponentModel.Browsable(False), _
System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
Public ReadOnly Property Section3() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim NativeError As String = String.Empty

            Try
                Return Me.ReportDefinition.Sections(2)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
            End Try
        End Get
    End Property
    <System.ComponentModel.Browsable(False), _
System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
Public ReadOnly Property Section7() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim NativeError As String = String.Empty

            Try
                Return Me.ReportDefinition.Sections(3)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
            End Try
        End Get
    End Property
    <System.ComponentModel.Browsable(False), _
System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
Public ReadOnly Property Section4() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim NativeError As String = String.Empty

            Try
                Return Me.ReportDefinition.Sections(4)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
            End Try
        End Get
    End Property
    <System.ComponentModel.Browsable(False), _
System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
Public ReadOnly Property Section5() As CrystalDecisions.CrystalReports.Engine.Section
        Get
            Dim NativeError As String = String.Empty

            Try
                Return Me.ReportDefinition.Sections(5)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
            End Try
        End Get
    End Property
    <System.ComponentModel.Browsable(False), _
System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
Public ReadOnly Property Parameter_STRATEGY_NAME() As CrystalDecisions.[Shared].IParameterField
        Get
            Dim NativeError As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(0)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
            End Try
        End Get
    End Property
    <System.ComponentModel.Browsable(False), _
System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
Public ReadOnly Property Parameter_PROFILE_NAME() As CrystalDecisions.[Shared].IParameterField
        Get
            Dim NativeError As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(1)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
            End Try
        End Get
    End Property
    <System.ComponentModel.Browsable(False), _
System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
Public ReadOnly Property Parameter_PERIODICITY() As CrystalDecisions.[Shared].IParameterField
        Get
            Dim NativeError As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(2)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
            End Try
        End Get
    End Property
    <System.ComponentModel.Browsable(False), _
System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
Public ReadOnly Property Parameter_SYMBOL() As CrystalDecisions.[Shared].IParameterField
        Get
            Dim NativeError As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(3)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
            End Try
        End Get
    End Property
    <System.ComponentModel.Browsable(False), _
System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
Public ReadOnly Property Parameter_REPORT_TITLE() As CrystalDecisions.[Shared].IParameterField
        Get
            Dim NativeError As String = String.Empty

            Try
                Return Me.DataDefinition.ParameterFields(4)
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), NativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & NativeError, False)
            End Try
        End Get
    End Property
End Class
