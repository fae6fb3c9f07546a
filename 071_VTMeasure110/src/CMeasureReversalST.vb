' Exposes a reversal measure with fixed settings and no user parameters: it adds no calculation of
' its own and passes the SLOW, FAST, DELAY and BARS constants, plus a full-scale figure chosen
' from the chart period, to shared routines on CMeasureReversalLT. Transform, TransformAll and
' Plot each compute that figure afresh, forward their arguments unchanged and return whatever the
' shared routine returns. Changing a constant therefore changes this measure's single values,
' whole arrays and plots alike.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

<ComClass("1677CE48-CC7D-429F-8F40-1C6FF5C83DE4", "4051D790-D0DF-475B-B1F0-D05591ED0E3D")> Public Class CMeasureReversalST
    Inherits CMeasurementBase

    Public Sub New()
        InitializeDescription("Reversal (S)", "ReversalS", "The MACD histogram (8, 15, 9) per 1000 of the close on a bar where it crossed zero within the last two bars.")
    End Sub
    
    ''' <summary>
    ''' The four constants are passed positionally as slow, fast, delay and bar-count arguments, so
    ''' their order in each call must match the shared routine's parameter order.
    ''' </summary>
    Private Const SLOW As Integer = 15
    Private Const FAST As Integer = 8
    Private Const DELAY As Integer = 9
    Private Const BARS As Integer = 2
    
    Public Overrides ReadOnly Property DisplayName() As String
        Get
            
            Dim sTmp As String
            
            sTmp = ""
            
            ' Only exceptions for which FilterNativeException returns True are caught and logged,
            ' with sTmp holding the native details; others propagate to the caller. Every member
            ' here uses this pattern, so a caught failure returns the type's default, such as
            ' False from Transform.
            Try
                
                DisplayName = TL("Reversal (S)")
                
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
            
        End Get
    End Property
    
    ''' <summary>
    ''' With no parameters, the getter returns 0 for every index and the setter discards the value.
    ''' </summary>
    Public Overrides Property Parameter(ByVal nParameter As Short) As Single
        Get
            
            Dim sTmp As String
            
            sTmp = ""
            
            Try
                
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
            
        End Get
        
        Set(ByVal Value As Single)
            
        End Set
    End Property
    
    Public Overrides ReadOnly Property PositiveThreshold() As Single
        Get
            
            Dim sTmp As String
            
            sTmp = ""
            
            Try
                
                PositiveThreshold = 0
                
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
            
        End Get
    End Property
    
    Public Overrides ReadOnly Property NegativeThreshold() As Single
        Get
            
            Dim sTmp As String
            
            sTmp = ""
            
            Try
                
                NegativeThreshold = 0
                
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
            
        End Get
    End Property
    
    Public Overrides Function Transform(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lRec As Integer, ByVal bCalculateMaxValue As Boolean, ByVal dLastTick As Date, ByRef fValue As Single, ByRef fGhostValue As Single) As Boolean
        
        Dim sTmp As String
        Dim fFullScale As Single
        
        sTmp = ""
        
        Try
            
            fFullScale = GetFullScale(oDP.Period)
            
            ' lRec, bCalculateMaxValue and dLastTick are passed straight through; this method does
            ' no range check of its own.
            Transform = CMeasureReversalLT.CalculateReversal(SLOW, FAST, DELAY, BARS, fFullScale, oDP, oIndicators, lRec, bCalculateMaxValue, dLastTick, fValue, fGhostValue)
            
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
        End Try
        
    End Function
    
    Public Overrides Function TransformAll(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afValues() As Single) As Boolean
        
        Dim sTmp As String
        Dim fFullScale As Single
        
        sTmp = ""
        
        Try
            
            fFullScale = GetFullScale(oDP.Period)
            
            ' afValues is passed on ByRef, so whatever array the shared routine leaves in it
            ' reaches the caller.
            TransformAll = CMeasureReversalLT.CalculateTransformAll(SLOW, FAST, DELAY, BARS, fFullScale, oDP, oIndicators, afValues)
            
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
        End Try
        
    End Function
    
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase)
        
        Dim sTmp As String
        
        Dim fFullScale As Single
        
        sTmp = ""
        
        Try
            
            fFullScale = GetFullScale(oDP.Period)
            ' LineColor(0) is converted to a Win32 color integer before the call, while style and
            ' width are passed as they are.
            CMeasureReversalLT.Plot(SLOW, FAST, DELAY, BARS, fFullScale, System.Drawing.ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), LineWidth(0), oDP, oIndicators, oPlot)
            
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
        End Try
        
    End Sub
    
    ''' <summary>
    ''' A time-based period that is not calculated is judged by its own periodicity and compression;
    ''' any other by its base ones. Tick, volume, range, Renko, point-and-figure and unlisted
    ''' periodicities all give 10, and daily gives 0.5.
    ''' </summary>
    Private Function GetFullScale(ByVal oPeriod As IPeriod) As Single
        
        Dim nCompression As Short
        Dim ePeriodicity As enuPeriodicity
        Dim nComp As Short
        
        If oPeriod.TimeBased AndAlso Not oPeriod.Calculated Then
            ePeriodicity = oPeriod.Periodicity
            nCompression = oPeriod.Compression
        Else
            ePeriodicity = oPeriod.BasePeriodicity
            nCompression = oPeriod.BaseCompression
        End If
        
        Select Case ePeriodicity
            
            Case enuPeriodicity.enuPeriodTicks
                GetFullScale = 10
            
            Case enuPeriodicity.enuPeriodVolume
                GetFullScale = 10
            
            Case enuPeriodicity.enuPeriodRange
                GetFullScale = 10
            
            Case enuPeriodicity.enuPeriodRenko
                GetFullScale = 10
            
            Case enuPeriodicity.enuPeriodPointAndFigure
                GetFullScale = 10
            
            Case enuPeriodicity.enuPeriodDaily
                GetFullScale = 1 / 2
            
            Case enuPeriodicity.enuPeriodMinutes
                
                nComp = nCompression
                
                ' Only the listed minute compressions have their own values; any other, such as 3
                ' or 240 minutes, gets 6, the same as 30. Example: a 15-minute chart gives 4.
                Select Case nComp
                    
                    Case 1
                        GetFullScale = 1
                    Case 5
                        GetFullScale = 2
                    Case 15
                        GetFullScale = 4
                    Case 30
                        GetFullScale = 6
                    Case 60
                        GetFullScale = 8
                    Case Else
                        GetFullScale = 6
                    
                End Select
            
            Case Else
                GetFullScale = 10
            
        End Select
        
    End Function
    
End Class
