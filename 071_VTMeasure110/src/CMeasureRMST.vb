' Computes a shorter-default relative momentum: the instrument's close ratio over Periods bars
' minus the market index's ratio over the same bars, times 100. Transform works on one bar and can
' also give a ghost value from Bars_Back bars earlier. TransformAll fills every bar for Plot. The
' index closes come from a per-instance cache filled on first use, keyed by the configured market
' symbol and the instrument's country, and every path depends on the Periods field set through
' Parameter.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

<ComClass(CMeasureRMST.ClassId, CMeasureRMST.InterfaceId)> Public Class CMeasureRMST
	Inherits CMeasurementBase

    Public Sub New()
        InitializeDescription("Relative Momentum (S)", "RelMomentumS", "The percent change over the periods less the market index's change over the same bars.")
        InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {5})
        ' Assigning through the setter is what puts 5 into Periods; the field is 0 until then.
        Parameter(0) = 5
    End Sub
#Region "COM GUIDs"
	' These  GUIDs provide the COM identity for this class 
	' and its COM interfaces. If you change them, existing 
	' clients will no longer be able to access the class.
    Public Const ClassId As String = "D02BB5B0-92E7-48A1-8199-1B4FF904DC2B"
    Public Const InterfaceId As String = "41D4AD50-FE35-4681-B1EF-30A47D079830"
#End Region

    '***********************************************************************
    'local variable(s) to hold property value(s)
    ''' <summary>
    ''' Bar count for the comparison, set through Parameter(0). No value exists for bars with a
    ''' lower index than this.
    ''' </summary>
    Private Periods As Integer
    '***********************************************************************

    Private moDataCache As CCustomDataCache

    '******************************************************
    '** PROPERTIES
    '******************************************************
    Overrides ReadOnly Property PositiveThreshold() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' A zero threshold splits bars where the instrument outpaced the index (positive)
                ' from those where it fell behind (negative).
                PositiveThreshold = 0
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' Reached only if FilterNativeException approves the exception; otherwise it
                ' leaves this getter unhandled. After logging, the getter yields 0.
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    Overrides ReadOnly Property NegativeThreshold() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                NegativeThreshold = 0
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    '******************************************************
    '** METHODS
    '******************************************************
    Public Overrides Function Transform(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal lRec As Integer, ByVal bCalculateMaxValue As Boolean, ByVal dLastTick As Date, ByRef fValue As Single, ByRef fGhostValue As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim MarketClose() As Single = Nothing
            Dim fFullScale As Single
            Dim sMarketSymbol As String
            Dim fMaxValue As Single

            ' Bar lRec needs bar lRec - Periods to exist, so indices below Periods, and at or past
            ' NumRec, return False with both outputs untouched.
            If lRec < oDP.NumRec AndAlso lRec >= Periods Then

            Else
                Return False
            End If

            fFullScale = Me.GetFullScale(oDP.Period)

            If Me.moDataCache Is Nothing Then Me.moDataCache = New CCustomDataCache()
            ' The MarketSymbol entry of the Options section names the index; an empty stored value
            ' falls back to the built-in symbol on the next line.
            sMarketSymbol = (modUtilityMain.goGlobals.goIni.LoadData("Options", "MarketSymbol", "SPY"))
            If sMarketSymbol.Length = 0 Then sMarketSymbol = "SPY"
            ' MarketClose is indexed with oDP's bar numbers, so the cache must return closes
            ' aligned with oDP's bars.
            MarketClose = moDataCache.GetData(oDP, sMarketSymbol, oDP.Country, "", ZenveLor.enuSymbolType.enuSymbolTypeIndex, CCustomDataCache.enuField.Close)
            ' The guard keeps the divisors positive and yields 0 otherwise. Example with Periods =
            ' 5: close 50 five bars ago and 55 now gives 1.10, index 400 then and 420 now gives
            ' 1.05, so fValue = 100 * (1.10 - 1.05) = 5.
            If MarketClose(lRec - Periods) > 0 And oDP.Close(lRec - Periods) > 0 Then
                fValue = 100 * ((oDP.Close(lRec) / oDP.Close(lRec - Periods)) - (MarketClose(lRec) / MarketClose(lRec - Periods)))
            Else
                fValue = 0
            End If

            If bCalculateMaxValue Then
                ' Recomputes the measure at lRec - Bars_Back with bCalculateMaxValue False, so the
                ' recursion stops there and the result goes into fGhostValue. If that bar fails
                ' the range check, the inner call returns False and fGhostValue keeps what the
                ' caller passed.
                Call Me.Transform(oDP, oIndicators, lRec - Bars_Back, False, dLastTick, fGhostValue, fMaxValue)
            Else
                fGhostValue = 0
            End If

            Return True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Once the error is logged the function ends without reaching Return True, so it
            ' reports False.
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    Public Overrides Function TransformAll(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afValues() As Single) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            Dim i As Integer
            Dim lClose() As Single
            Dim MarketClose() As Single = Nothing
            Dim fFullScale As Single
            Dim sMarketSymbol As String

            ' Fewer bars than Periods ends the call, returning False with afValues unchanged.
            ' Exactly Periods bars gives True with every entry zero.
            If oDP.NumRec < Periods Then Exit Function

            fFullScale = Me.GetFullScale(oDP.Period)

            If Me.moDataCache Is Nothing Then Me.moDataCache = New CCustomDataCache()
            lClose = oDP.ArrClose
            sMarketSymbol = (modUtilityMain.goGlobals.goIni.LoadData("Options", "MarketSymbol", "SPY"))
            If sMarketSymbol.Length = 0 Then sMarketSymbol = "SPY"
            MarketClose = moDataCache.GetData(oDP, sMarketSymbol, oDP.Country, "", ZenveLor.enuSymbolType.enuSymbolTypeIndex, CCustomDataCache.enuField.Close)

            ' A fresh ReDim zeroes every entry, so bars before Periods read 0. From Periods on,
            ' each entry matches what Transform returns for that bar.
            ReDim afValues(oDP.NumRec - 1)
            For i = Periods To oDP.NumRec - 1
                If MarketClose(i - Periods) > 0 And lClose(i - Periods) > 0 Then
                    afValues(i) = 100 * ((lClose(i) / lClose(i - Periods)) - (MarketClose(i) / MarketClose(i - Periods)))
                Else
                    afValues(i) = 0
                End If
            Next i

            Return True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    Overrides Sub Plot(ByVal oDP As ZenveLor.CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim afRMi() As Single = Nothing

            ' On False from TransformAll (too few bars or a caught error) nothing is drawn.
            If TransformAll(oDP, oIndicators, afRMi) Then
                Call oPlot.PlotFullScaleAuto(afRMi, afRMi)
                Call oPlot.PlotFullIndicator(Periods, oDP.NumRec - 1, afRMi, ColorTranslator.ToWin32(Me.LineColor(0)), Me.LineStyle(0), Me.LineWidth(0), afRMi, afRMi)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses periodicity and compression from the period itself when it is time based and not
    ''' calculated, else from its base. Yearly maps to 0.5, and all other periodicities map to 10.
    ''' </summary>
    Private Function GetFullScale(ByVal oPeriod As ZenveLor.IPeriod) As Single
        Dim ePeriodicity As ZenveLor.enuPeriodicity
        Dim nCompression As Short

        If oPeriod.TimeBased AndAlso Not oPeriod.Calculated Then
            ePeriodicity = oPeriod.Periodicity
            nCompression = oPeriod.Compression
        Else
            ePeriodicity = oPeriod.BasePeriodicity
            nCompression = oPeriod.BaseCompression
        End If

        Select Case ePeriodicity
            Case ZenveLor.enuPeriodicity.enuPeriodDaily
                Return 10
            Case ZenveLor.enuPeriodicity.enuPeriodHours
                Return 10
            Case ZenveLor.enuPeriodicity.enuPeriodMinutes
                Return 10
            Case ZenveLor.enuPeriodicity.enuPeriodMonthly
                Return 10
            Case ZenveLor.enuPeriodicity.enuPeriodWeekly
                Return 10
            Case ZenveLor.enuPeriodicity.enuPeriodYearly
                Return 0.5
            Case ZenveLor.enuPeriodicity.enuPeriodMinutes
                If nCompression < 5 Then Return 0.5 Else Return 2
            Case Else
                Return 10
        End Select
    End Function

    '******************************************************
    '** ABSTRACT PROPERTIES
    '******************************************************
    Overrides ReadOnly Property DisplayName() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                DisplayName = (modLocalize.TL("Relative Momentum (S)"))
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Overrides Property Parameter(ByVal nParameter As Short) As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Select Case nParameter
                    Case 0
                        ' Any index but 0 makes the getter return the default 0.
                        Parameter = Periods
                        Exit Property
                End Select
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal fValue As Single)
            Select Case nParameter
                Case 0
                    ' CType rounds to the nearest integer with halves to even (4.5 becomes 4, 5.5
                    ' becomes 6). The result is copied into MyBase.ParameterValue(0), and indices
                    ' other than 0 change nothing.
                    Periods = CType(fValue, Integer)
                    MyBase.ParameterValue(0) = Periods
                Case Else

            End Select
        End Set
    End Property
End Class
