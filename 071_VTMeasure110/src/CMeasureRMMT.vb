' Computes relative momentum. For each bar it takes the percent change of the instrument's close
' over a set number of bars and subtracts the percent change of a market index's close over the
' same bars. Transform gives one bar's value, plus an optional ghost value from an earlier bar.
' TransformAll fills a whole array, which Plot then draws. Both read the index symbol from the
' Options settings, fetch the index closes through a cache created on first use, and share the
' Periods field set through Parameter.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

<ComClass(CMeasureRMMT.ClassId, CMeasureRMMT.InterfaceId)> Public Class CMeasureRMMT
	Inherits CMeasurementBase

    Public Sub New()
        InitializeDescription("Relative Momentum (M)", "RelMomentumM", "The percent change over the periods less the market index's change over the same bars.")
        InitializeParameters(1, New String() {"Periods"}, New enuParamType() {enuParamType.enuParamTypePeriod}, New Single() {10})
        ' Runs the Parameter setter so both the Periods field and the base class's stored value
        ' hold 10; before this line Periods is 0.
        Parameter(0) = 10
    End Sub
#Region "COM GUIDs"
	' These  GUIDs provide the COM identity for this class 
	' and its COM interfaces. If you change them, existing 
	' clients will no longer be able to access the class.
    Public Const ClassId As String = "7FB6DA68-B9C3-4E3F-9FC7-32336271DB98"
    Public Const InterfaceId As String = "485DE8DA-0D90-461C-9DCA-025D41C9639E"
#End Region

    '***********************************************************************
    'local variable(s) to hold property value(s)
    ''' <summary>
    ''' Bar count for the comparison, set through Parameter(0). Bars with a lower index than this
    ''' get no value.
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
                ' Fixed at zero because a positive value means the instrument's close ratio beat
                ' the index's, and a negative value means it lagged.
                PositiveThreshold = 0
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' Only exceptions the When filter accepts reach this point; any others propagate
                ' to the caller. A caught error is logged with the native details the filter
                ' gathered, and the getter then returns 0.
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

            ' Valid bars run from Periods to NumRec - 1, since an earlier bar has no bar Periods
            ' back to compare against. Out of range, the function returns False without writing
            ' fValue or fGhostValue.
            If lRec < oDP.NumRec AndAlso lRec >= Periods Then

            Else
                Return False
            End If

            fFullScale = Me.GetFullScale(oDP.Period)

            If Me.moDataCache Is Nothing Then Me.moDataCache = New CCustomDataCache()
            ' The built-in symbol is passed as the default, and the next line restores it if the
            ' stored value is empty.
            sMarketSymbol = (modUtilityMain.goGlobals.goIni.LoadData("Options", "MarketSymbol", "SPY"))
            If sMarketSymbol.Length = 0 Then sMarketSymbol = "SPY"
            ' The index closes are read with the same bar numbers as oDP, so this array must line
            ' up bar for bar with oDP's bars.
            MarketClose = moDataCache.GetData(oDP, sMarketSymbol, oDP.Country, "", ZenveLor.enuSymbolType.enuSymbolTypeIndex, CCustomDataCache.enuField.Close)
            ' Both closes at the base bar must be positive so that the divisions never hit zero;
            ' otherwise the value is 0. Example with Periods = 10: close 100 then and 110 now
            ' gives 1.10, index 200 then and 210 now gives 1.05, so fValue = 100 * (1.10 - 1.05) =
            ' 5.
            If MarketClose(lRec - Periods) > 0 And oDP.Close(lRec - Periods) > 0 Then
                fValue = 100 * ((oDP.Close(lRec) / oDP.Close(lRec - Periods)) - (MarketClose(lRec) / MarketClose(lRec - Periods)))
            Else
                fValue = 0
            End If

            If bCalculateMaxValue Then
                ' The ghost value is this measure Bars_Back bars earlier. Passing False stops the
                ' recursion after one level, and the inner call writes 0 into fMaxValue. If that
                ' earlier bar is out of range, the inner call returns False and fGhostValue keeps
                ' its incoming value.
                Call Me.Transform(oDP, oIndicators, lRec - Bars_Back, False, dLastTick, fGhostValue, fMaxValue)
            Else
                fGhostValue = 0
            End If

            Return True
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' After logging, control falls to the end of the function, which then returns False.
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

            ' With fewer bars than Periods the function returns False and leaves afValues as it
            ' was, so Plot draws nothing. When NumRec equals Periods it returns True with an
            ' all-zero array.
            If oDP.NumRec < Periods Then Exit Function

            fFullScale = Me.GetFullScale(oDP.Period)

            If Me.moDataCache Is Nothing Then Me.moDataCache = New CCustomDataCache()
            lClose = oDP.ArrClose
            sMarketSymbol = (modUtilityMain.goGlobals.goIni.LoadData("Options", "MarketSymbol", "SPY"))
            If sMarketSymbol.Length = 0 Then sMarketSymbol = "SPY"
            MarketClose = moDataCache.GetData(oDP, sMarketSymbol, oDP.Country, "", ZenveLor.enuSymbolType.enuSymbolTypeIndex, CCustomDataCache.enuField.Close)

            ' ReDim fills the array with zeros, so bars 0 to Periods - 1 stay 0. Each later entry
            ' uses the same formula and zero guard as Transform.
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

            ' Drawing happens only when TransformAll returns True, so too few bars or a caught
            ' exception leaves the plot empty.
            If TransformAll(oDP, oIndicators, afRMi) Then
                Call oPlot.PlotFullScaleAuto(afRMi, afRMi)
                ' Drawing starts at bar Periods, the first computed value, and ends at the last
                ' bar. It uses the first line's color (converted to a Win32 color), style and
                ' width.
                Call oPlot.PlotFullIndicator(Periods, oDP.NumRec - 1, afRMi, ColorTranslator.ToWin32(Me.LineColor(0)), Me.LineStyle(0), Me.LineWidth(0), afRMi, afRMi)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the period's own periodicity and compression when the period is time based and not
    ''' calculated, and the base ones otherwise. Yearly yields 0.5; every other periodicity yields
    ''' 10.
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
                DisplayName = (modLocalize.TL("Relative Momentum (M)"))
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
                        ' Only index 0 is recognised; any other index leaves the result at its
                        ' default of 0.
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
                    ' CType rounds halves to the even neighbour, so 10.5 becomes 10 and 11.5
                    ' becomes 12. The rounded count is mirrored into the base class's
                    ' ParameterValue(0), and other indices are ignored.
                    Periods = CType(fValue, Integer)
                    MyBase.ParameterValue(0) = Periods
                Case Else

            End Select
        End Set
    End Property

End Class
