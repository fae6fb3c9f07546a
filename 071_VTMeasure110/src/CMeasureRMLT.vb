' Computes relative momentum per bar: the percent change of the symbol's close over Periods bars
' minus the percent change of a market index's close over the same bars. Transform handles one
' bar, TransformAll fills a whole array with the same formula, and Plot draws the TransformAll
' result. Both calculation paths read the index symbol from the Options/MarketSymbol setting and
' fetch its closes through a cache object created on first use and kept for the life of the
' instance. Periods is the only parameter and sets the first bar that gets a value.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

<ComClass("7CDB8B60-13A9-466E-B568-F5DC09C4F96D", "B37774F5-1334-4E50-B3B2-B45578C5ED23")> _
Public Class CMeasureRMLT
    Inherits CMeasurementBase

    Public Sub New()
        InitializeDescription("Relative Momentum (L)", "RelMomentumL", "The percent change over the periods less the market index's change over the same bars.")
        InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {20})
        ' The array given to InitializeParameters lists 20 for Periods, but this explicit
        ' assignment is what stores it in the Periods field, which would otherwise start at zero.
        Parameter(0) = 20
    End Sub
    
    ''' <summary>
    ''' Lookback in bars, written through Parameter(0); under Option Strict Off the Single is
    ''' converted with rounding, so 20.4 becomes 20.
    ''' </summary>
    Private Periods As Integer
    
    ''' <summary>
    ''' Created on first use by Transform or TransformAll and then reused by both on later calls.
    ''' </summary>
    Private moDataCache As CCustomDataCache
    
    Public Overrides ReadOnly Property PositiveThreshold() As Single
        Get
            
            Dim sTmp As String
            
            sTmp = ""
            
            ' Only exceptions for which FilterNativeException returns True are caught and logged,
            ' with sTmp carrying the native details it collects; any other exception propagates.
            ' Every member here uses this pattern, and a caught exception leaves the default
            ' return value, such as 0 or False.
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
        Dim sTicker As String
        Dim afMarket() As Single
        Dim GhostValue As Single
        
        sTmp = ""
        
        Try
            
            ' Returns False without touching fValue when lRec is past the last record or fewer
            ' than Periods bars precede it; with Periods 20, bar 19 is rejected and bar 20 is
            ' compared with bar 0.
            If lRec >= oDP.NumRec OrElse lRec < Periods Then
                Transform = False
                Exit Function
            End If
            
            fFullScale = GetFullScale(oDP.Period)
            
            If moDataCache Is Nothing Then moDataCache = New CCustomDataCache
            
            sTicker = goGlobals.goIni.LoadData("Options", "MarketSymbol", "SPY")
            ' An empty stored value is replaced with SPY, the same default passed to LoadData.
            If sTicker.Length = 0 Then sTicker = "SPY"
            ' The index closes are indexed with the same bar numbers as oDP, so afMarket(lRec) is
            ' used as the index close on the symbol's bar lRec.
            afMarket = moDataCache.GetData(oDP, sTicker, oDP.Country, "", enuSymbolType.enuSymbolTypeIndex, CCustomDataCache.enuField.Close)
            
            ' A non-positive base close on either series yields 0 instead of dividing by it.
            ' Example: close 100 to 110 and index 100 to 105 gives 100 * (1.10 - 1.05) = 5.
            If afMarket(lRec - Periods) > 0 And oDP.Close(lRec - Periods) > 0 Then
                fValue = 100 * ((oDP.Close(lRec) / oDP.Close(lRec - Periods)) - (afMarket(lRec) / afMarket(lRec - Periods)))
            Else
                fValue = 0
            End If
            
            ' The ghost value is this same measure at lRec - Bars_Back, computed by a nested call
            ' with bCalculateMaxValue False so it recurses only one level; the nested call's own
            ' ghost output lands in the discarded local. If that earlier bar fails the range
            ' check, fGhostValue keeps whatever the caller passed in.
            If bCalculateMaxValue Then
                GhostValue = 0
                Transform(oDP, oIndicators, lRec - Bars_Back, False, dLastTick, fGhostValue, GhostValue)
            Else
                fGhostValue = 0
            End If
            
            Transform = True
            
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
        End Try
        
    End Function
    
    Public Overrides Function TransformAll(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afValues() As Single) As Boolean
        
        Dim sTmp As String
        Dim afClose() As Single
        Dim fFullScale As Single
        Dim lRec As Integer
        Dim sTicker As String
        Dim afMarket() As Single
        
        sTmp = ""
        
        Try
            
            ' Only fewer records than Periods fails; with exactly Periods records the loop below
            ' never runs and the result is True with every entry 0.
            If oDP.NumRec < Periods Then
                TransformAll = False
                Exit Function
            End If
            
            fFullScale = GetFullScale(oDP.Period)
            If moDataCache Is Nothing Then moDataCache = New CCustomDataCache
            afClose = oDP.ArrClose()
            
            sTicker = goGlobals.goIni.LoadData("Options", "MarketSymbol", "SPY")
            If sTicker.Length = 0 Then sTicker = "SPY"
            afMarket = moDataCache.GetData(oDP, sTicker, oDP.Country, "", enuSymbolType.enuSymbolTypeIndex, CCustomDataCache.enuField.Close)
            
            ' ReDim zero-fills, so bars 0 through Periods - 1 stay 0 in the output.
            ReDim afValues(oDP.NumRec - 1)
            
            For lRec = Periods To oDP.NumRec - 1 Step 1
                If afMarket(lRec - Periods) > 0 And afClose(lRec - Periods) > 0 Then
                    afValues(lRec) = 100 * ((afClose(lRec) / afClose(lRec - Periods)) - (afMarket(lRec) / afMarket(lRec - Periods)))
                Else
                    afValues(lRec) = 0
                End If
            Next lRec
            
            TransformAll = True
            
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
        End Try
        
    End Function
    
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase)
        
        Dim sTmp As String
        
        sTmp = ""
        
        Try
            
            Dim afValues() As Single = Nothing
            
            ' afValues serves as both scaling arrays, and drawing is given the range from bar
            ' Periods to the last record, skipping the leading zero entries.
            If TransformAll(oDP, oIndicators, afValues) Then
                oPlot.PlotFullScaleAuto(afValues, afValues)
                oPlot.PlotFullIndicator(Periods, oDP.NumRec - 1, afValues, System.Drawing.ColorTranslator.ToWin32(LineColor(0)), LineStyle(0), LineWidth(0), afValues, afValues)
                
            End If
            
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
        End Try
        
    End Sub
    
    ''' <summary>
    ''' A time-based period that is not calculated is judged by its own periodicity and compression;
    ''' any other by its base ones. Daily gives 0.5, minutes under 5 give 0.5 and 5 or more give 2
    ''' (a 15-minute chart gives 2), and every other periodicity gives 10.
    ''' </summary>
    Private Function GetFullScale(ByVal oPeriod As IPeriod) As Single
        
        Dim nCompression As Short
        Dim ePeriodicity As enuPeriodicity
        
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
                If nCompression < 5 Then
                    GetFullScale = 1 / 2
                Else
                    GetFullScale = 2
                End If
            
            Case Else
                GetFullScale = 10
            
        End Select
        
    End Function
    
    Public Overrides ReadOnly Property DisplayName() As String
        
        Get
            
            Dim sTmp As String
            
            sTmp = ""
            
            Try
                
                DisplayName = TL("Relative Momentum (L)")
                
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
            
        End Get
    End Property
    
    Public Overrides Property Parameter(ByVal nParameter As Short) As Single
        
        Get
            
            Dim sTmp As String
            
            sTmp = ""
            
            Try
                
                ' Any index other than 0 falls through and returns 0.
                If nParameter = 0 Then
                    Parameter = Periods
                    Exit Property
                End If
                
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTmp)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTmp, False)
            End Try
            
        End Get
        
        Set(ByVal fValue As Single)
            
            ' Writes to any other index are ignored.
            If nParameter = 0 Then
                
                Periods = fValue
                
            Else
                
            End If
            
        End Set
    End Property
    
End Class
