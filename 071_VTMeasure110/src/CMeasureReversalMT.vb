' Scores the same MACD-histogram reversal as CMeasureReversalLT, but with fast 12, slow 26 and
' signal 9, and with its own full-scale table. Transform, TransformAll and Plot each work out the
' scale from the bar period and pass it, with these constants, to the shared routines of
' CMeasureReversalLT. Any change to the scoring rule made there therefore applies here too.
#If TARGET_DB = "ACCESS" Then
Imports VTDatabaseAccess11
#ElseIf TARGET_DB = "SQLSERVER" Then
Imports VTDatabaseSQLServer11
#End If

Imports VelnoMex
Imports ZenveLor
Imports System.Drawing
Imports System.Runtime.InteropServices

''' <summary>
''' The COM identifiers differ from those of CMeasureReversalLT so both measures can be registered
''' side by side; existing clients depend on them.
''' </summary>
<ComClass("6B520FB9-3D6B-4C10-9AB1-590E2F98FB68", "B18FBCC5-0478-4097-B546-C48E13FA364E")> _
Public Class CMeasureReversalMT
    Inherits CMeasurementBase

    Public Sub New()
        ' The numbers in the description, (12, 26, 9), must be kept in step with FAST, SLOW and
        ' DELAY below.
        InitializeDescription("Reversal (M)", "ReversalM", "The MACD histogram (12, 26, 9) per 1000 of the close on a bar where it crossed zero within the last two bars.")
    End Sub

    ''' <summary>
    ''' Only these periods and the scale table differ from CMeasureReversalLT.
    ''' </summary>
    Private Const SLOW As Integer = 26
    Private Const FAST As Integer = 12
    Private Const DELAY As Integer = 9
    Private Const BARS As Integer = 2


    Public Overrides ReadOnly Property DisplayName() As String
        Get
            ' Filled by FilterNativeException in the Catch filter before the stack unwinds, then
            ' appended to the logged trace; the other Try blocks here do the same.
            Dim stNativeInfo As String = String.Empty
            Try
                DisplayName = TL("Reversal (M)") 'localized reversal mt name
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stNativeInfo, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' The periods are fixed constants, so the getter yields 0 for any index and the setter
    ''' discards the value.
    ''' </summary>
    Public Overrides Property Parameter(nParameter As Short) As Single
        Get
            Dim stNativeInfo As String = String.Empty
            Try
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stNativeInfo, False)
            End Try
        End Get

        Set(Value As Single)
        End Set
    End Property


    ''' <summary>
    ''' Both thresholds are 0, the score of a bar without a qualifying crossing.
    ''' </summary>
    Public Overrides ReadOnly Property PositiveThreshold() As Single
        Get
            Dim stNativeInfo As String = String.Empty
            Try
                PositiveThreshold = 0
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property NegativeThreshold() As Single
        Get
            Dim stNativeInfo As String = String.Empty
            Try
                NegativeThreshold = 0
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stNativeInfo, False)
            End Try
        End Get
    End Property


    'transformation for real time measurements
    Public Overrides Function Transform(oDP As ZenveLor.CNSDPBase, oIndicators As ZenveLor.CIndicatorLibBase, lRec As Integer, bCalculateMaxValue As Boolean, dLastTick As Date, ByRef fValue As Single, ByRef fGhostValue As Single) As Boolean
        Dim stNativeInfo As String = String.Empty
        Dim fFullScale As Single
        Try

            ' The scale comes from this class's own GetFullScale, not from CMeasureReversalLT's,
            ' so the same normalized histogram is divided differently under the two measures.
            fFullScale = GetFullScale(oDP.Period)
            ' Returns False only when the histogram cannot be computed; otherwise fValue is the
            ' score, or 0.
            Transform = CMeasureReversalLT.CalculateReversal(SLOW, FAST, DELAY, BARS, fFullScale, oDP, oIndicators, lRec, bCalculateMaxValue, dLastTick, fValue, fGhostValue)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stNativeInfo, False)
        End Try
    End Function


    'transformation for all indicator values needed in testing and optimizing
    Public Overrides Function TransformAll(oDP As ZenveLor.CNSDPBase, oIndicators As ZenveLor.CIndicatorLibBase, ByRef afValues() As Single) As Boolean
        Dim stNativeInfo As String = String.Empty
        Dim fFullScale As Single
        Try

            fFullScale = GetFullScale(oDP.Period)
            ' Bars 0 to 2, and bars without a qualifying crossing, come back as 0.
            TransformAll = CMeasureReversalLT.CalculateTransformAll(SLOW, FAST, DELAY, BARS, fFullScale, oDP, oIndicators, afValues)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stNativeInfo, False)
        End Try
    End Function


    Public Overrides Sub Plot(oDP As ZenveLor.CNSDPBase, oIndicators As ZenveLor.CIndicatorLibBase, oPlot As ZenveLor.CSystemPlotExBase)
        Dim stNativeInfo As String = String.Empty
        Dim fFullScale As Single
        Try

            fFullScale = GetFullScale(oDP.Period)
            ' LineColor(0) is converted to a Win32 integer because the shared overload takes the
            ' colour as an Integer.
            CMeasureReversalLT.Plot(SLOW, FAST, DELAY, BARS, fFullScale, ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), LineWidth(0), oDP, oIndicators, oPlot)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), stNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & stNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same period selection as CMeasureReversalLT.GetFullScale, but with larger divisors
    ''' for daily and longer bars and for 15-, 30- and 60-minute bars. Example: a daily histogram of
    ''' 1.2 on a close of 60 gives 1000 * 1.2 / 60 = 20, then 20 / 10 = 2, where
    ''' CMeasureReversalLT's table would divide by 1. Unlisted minute compressions use 4, and
    ''' unlisted periodicities use 10.
    ''' </summary>
    Private Function GetFullScale(oPeriod As IPeriod) As Single
        Dim nTimeBased As Integer
        If (oPeriod.TimeBased AndAlso Not oPeriod.Calculated) Then
            nTimeBased = 1
        Else
            nTimeBased = 0
        End If

        Dim Periodicity As enuPeriodicity
        Dim Compression As Short
        If (nTimeBased > 0) Then
            Periodicity = oPeriod.Periodicity
            Compression = oPeriod.Compression
        Else
            Periodicity = oPeriod.BasePeriodicity
            Compression = oPeriod.BaseCompression
        End If

        Select Case Periodicity
            Case enuPeriodicity.enuPeriodDaily, enuPeriodicity.enuPeriodWeekly, enuPeriodicity.enuPeriodMonthly, enuPeriodicity.enuPeriodQuarterly, enuPeriodicity.enuPeriodYearly
                Return (10)
            Case enuPeriodicity.enuPeriodTicks
                Return (0.5F)
            Case enuPeriodicity.enuPeriodMinutes 'time-based compression
                Select Case Compression
                    Case 1
                        Return (0.5F)
                    Case 5
                        Return (0.75F)
                    Case 15
                        Return (2)
                    Case 30
                        Return (4)
                    Case 60
                        Return (6)
                    Case Else
                        Return (4)
                End Select
            Case Else
                Return (10)
        End Select
    End Function

End Class
