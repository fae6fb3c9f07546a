' Holds the description of one plot: its chart zone, plot type, plottable object, program
' identifier and a numeric sub-identifier. The constructors that take arguments hand off to
' Initialize. The property setters change single fields, and Reset clears everything except the
' type. Clone builds a new template with the same zone, type, plottable and identifier but a
' sub-identifier one higher. Initialize, Reset, Clone and the getters catch only exceptions that
' FilterNativeException accepts, log them, and return; any other exception reaches the caller.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ZenveLor
Imports RTTypes110

Partial Public Class CPlotTemplate
    Implements ICloneable

    Private mnType As enuPlotType
    Private msProgID As String
    ''' <summary>
    ''' Only the reference is stored, and Clone passes it on unchanged, so a template and its clones
    ''' all point at the same plottable object.
    ''' </summary>
    Private moPlottable As IZalviRo
    Private mnPlotArea As enuPCDChartZone
    ''' <summary>
    ''' Cached short name; while it is Nothing, the ProgName getter derives it from msProgID on the
    ''' next read.
    ''' </summary>
    Private msProgName As String
    ''' <summary>
    ''' Set to 0 by the four-argument Initialize, and raised by one for each Clone.
    ''' </summary>
    Private mnSubProgId As Integer

    ''' <summary>
    ''' Leaves every field at its default: zero values for the enums and the integer, and Nothing
    ''' for the strings and the plottable.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal nType As enuPlotType)
        mnType = nType
    End Sub

    Public Sub New(ByVal nPlotArea As enuPCDChartZone, ByVal nType As enuPlotType, ByVal oPlottable As IZalviRo, ByVal sProgID As String)
        Initialize(nPlotArea, nType, oPlottable, sProgID)
    End Sub

    Public Sub New(ByVal nPlotArea As enuPCDChartZone, ByVal nType As enuPlotType, ByVal oPlottable As IZalviRo, ByVal sProgID As String, ByVal nSubProgId As Integer)
        Initialize(nPlotArea, nType, oPlottable, sProgID, nSubProgId)
    End Sub

    ''' <summary>
    ''' Passes 0 as the sub-identifier. This outer catch only sees exceptions that the inner
    ''' Initialize did not already log.
    ''' </summary>
    Public Sub Initialize(ByVal nPlotArea As enuPCDChartZone, ByVal nType As enuPlotType, ByVal oPlottable As IZalviRo, ByVal sProgID As String)

        Dim sNativeError As String = String.Empty ' Stacktrace on native exception

        ' The filter runs before the stack unwinds, so Marshal.GetExceptionPointers still
        ' describes the exception in flight; sNativeError is handed to the filter and then
        ' appended to the logged managed stack trace.
        Try
            Initialize(nPlotArea, nType, oPlottable, sProgID, 0)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub

    Public Sub Initialize(ByVal nPlotArea As enuPCDChartZone, ByVal nType As enuPlotType, ByVal oPlottable As IZalviRo, ByVal sProgID As String, ByVal nSubProgId As Integer)

        Dim sNativeError As String = String.Empty ' Stacktrace on native exception

        Try
            mnType = nType
            msProgID = sProgID
            moPlottable = oPlottable
            mnPlotArea = nPlotArea
            mnSubProgId = nSubProgId
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub


    Public Property [Type]() As enuPlotType
        Get
            Dim sNativeError As String = String.Empty ' Stacktrace on native exception
            Try
                ' If an exception is caught, the getter returns whatever was last assigned to the
                ' property name, which is the type's default if the assignment never ran.
                [Type] = mnType
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
        Set(ByVal Value As enuPlotType)
            mnType = Value
        End Set
    End Property

    Public Property ProgID() As String
        Get
            Dim sNativeError As String = String.Empty ' Stacktrace on native exception
            Try
                ProgID = msProgID
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
        Set(ByVal Value As String)

            msProgID = Value
        End Set
    End Property

    Public Property ProgName() As String
        Get
            Dim sNativeError As String = String.Empty ' Stacktrace on native exception
            Try

                ' The name is derived only when none is cached and ProgID contains a dot, for
                ' example "Abc.Def.Ghi": the first dot is at index 3, so the name becomes
                ' "Def.Ghi". With no dot, the getter returns Nothing.
                If msProgName Is Nothing AndAlso msProgID IsNot Nothing AndAlso msProgID.IndexOf(".") <> -1 Then
                    ' Once cached, this value no longer follows later ProgID changes until the
                    ' setter or Reset sets it again.
                    msProgName = msProgID.Substring(msProgID.IndexOf(".") + 1)
                End If

                ProgName = msProgName

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
        Set(ByVal Value As String)

            msProgName = Value
        End Set
    End Property


    Public Property Plottable() As IZalviRo
        Get
            Dim sNativeError As String = String.Empty ' Stacktrace on native exception
            Try

                Plottable = moPlottable

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
        Set(ByVal Value As IZalviRo)
            moPlottable = Value
        End Set
    End Property


    Public Property PlotArea() As enuPCDChartZone
        Get
            Dim sNativeError As String = String.Empty ' Stacktrace on native exception
            Try

                PlotArea = mnPlotArea

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
        Set(ByVal Value As enuPCDChartZone)
            mnPlotArea = Value
        End Set
    End Property

    Public Property SubProgId() As Integer
        Get
            Dim sNativeError As String = String.Empty ' Stacktrace on native exception
            Try
                SubProgId = mnSubProgId
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
            End Try
        End Get
        Set(ByVal Value As Integer)

            mnSubProgId = Value
        End Set
    End Property

    ''' <summary>
    ''' Clears the cached ProgName so it is derived again after a new ProgID is set. Assigning -1 to
    ''' the zone enum compiles only because Option Strict is Off.
    ''' </summary>
    Public Sub Reset(ByVal nType As enuPlotType)

        Dim sNativeError As String = String.Empty ' Stacktrace on native exception

        Try
            mnType = nType
            msProgID = ""
            msProgName = Nothing
            moPlottable = Nothing
            mnPlotArea = -1
            mnSubProgId = 0
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Sub
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim sNativeError As String = String.Empty ' Stacktrace on native exception
        Try
            ' ProgName is not passed, so the clone derives it again from ProgID. The
            ' sub-identifier grows by one per copy: cloning a template with 2 gives 3, and cloning
            ' that copy gives 4. If an exception is caught, Clone returns Nothing.
            Clone = New CPlotTemplate(mnPlotArea, mnType, moPlottable, msProgID, mnSubProgId + 1)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeError, False)
        End Try
    End Function

End Class
