Option Strict On
Option Explicit On

Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Holds one symbol's order records, its backtest statistics and the per-symbol settings used to
''' price them.
''' </summary>
Public Class COrderData
    Friend sSymbol As String
    Friend sCountry As String
    Friend sExchange As String
    Friend nSymbolType As enuSymbolType
    Friend nCurrencyIndicator As enuGlobalCurrencyIndicator
    Friend dPriceFactor As Double
    Friend nBTLength As Integer         'for futures contracts, the length of this contract only
    Friend nFTLength As Integer
    Friend nNumBarsPerYear As Integer   'used for calculating APR
    Friend aoOrders() As COrderRecord
    Friend tBTStats As TSTATS
    
    ''' <summary>
    ''' Reads a fixed order: backtest stats, the symbol header, then a count followed by that many
    ''' order records. This order must match the writer's.
    ''' </summary>
    Friend Sub FromBinary(ByVal oBin As IO.BinaryReader, ByVal oConditionMgr As CConditionManager)
        
        'THIS READER IS COMPATIBLE WITH *.ODR FILES CREATED WITH VTS VERSION 4.0.0.584 OR GREATER
        Call tBTStats.FromBinaryBTOnly(oBin)
        sSymbol = oBin.ReadString
        sCountry = oBin.ReadString
        sExchange = oBin.ReadString
        nSymbolType = CType(oBin.ReadInt16, enuSymbolType)
        nCurrencyIndicator = CType(oBin.ReadInt16, enuGlobalCurrencyIndicator)
        dPriceFactor = oBin.ReadDouble
        nBTLength = oBin.ReadInt32
        nFTLength = oBin.ReadInt32
        nNumBarsPerYear = oBin.ReadInt32
        
        'according to the file format read array of order records
        Dim nNumOrders As Integer = oBin.ReadInt32
        Dim i As Integer
        ' A count of zero or less leaves aoOrders as it was, which is Nothing on a new instance,
        ' so readers must check for Nothing.
        If nNumOrders > 0 Then
            ReDim aoOrders(nNumOrders - 1)
            For i = 0 To nNumOrders - 1
                aoOrders(i) = New COrderRecord
                Call aoOrders(i).FromBinary(oBin, oConditionMgr)
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Writes what FromBinary reads, in the same order.
    ''' </summary>
    Friend Sub ToBinary(ByVal oBin As IO.BinaryWriter, ByVal oConditionMgr As CConditionManager)
        Call tBTStats.ToBinaryBTOnly(oBin)
        oBin.Write(sSymbol)
        oBin.Write(sCountry)
        oBin.Write(sExchange)
        oBin.Write(CShort(nSymbolType))
        oBin.Write(CShort(nCurrencyIndicator))
        oBin.Write(dPriceFactor)
        oBin.Write(nBTLength)
        oBin.Write(nFTLength)
        oBin.Write(nNumBarsPerYear)
        If aoOrders Is Nothing Then
            oBin.Write(0)
        Else
            oBin.Write(aoOrders.Length)
            For Each oOrder As COrderRecord In aoOrders
                Call oOrder.ToBinary(oBin, oConditionMgr)
            Next oOrder
        End If
    End Sub
  
    ''' <summary>
    ''' Copies every order record through COrderRecord.Clone. An empty aoOrders becomes Nothing in
    ''' the copy.
    ''' </summary>
    Friend Function Clone() As COrderData
        
        Dim i As Integer
        Dim oClone As New COrderData
        oClone.sSymbol = sSymbol
        oClone.sCountry = sCountry
        oClone.sExchange = sExchange
        oClone.nSymbolType = nSymbolType
        oClone.nCurrencyIndicator = nCurrencyIndicator
        oClone.dPriceFactor = dPriceFactor
        oClone.nBTLength = nBTLength
        oClone.nFTLength = nFTLength
        oClone.nNumBarsPerYear = nNumBarsPerYear
        oClone.tBTStats = tBTStats
        If Not aoOrders Is Nothing Then
            If aoOrders.Length > 0 Then
                ReDim oClone.aoOrders(aoOrders.Length - 1)
                For i = 0 To aoOrders.Length - 1
                    oClone.aoOrders(i) = aoOrders(i).Clone
                Next i
            End If
        End If
        Return oClone
    End Function
    
    ''' <summary>
    ''' Sums each record's BarsInTrade and gives 0 when there are no records. Every record with
    ''' trade plan entries counts at least 1.
    ''' </summary>
    Friend Function BarsInTrade() As Integer
        
        If aoOrders Is Nothing OrElse aoOrders.Length = 0 Then Return 0
        
        Dim i As Integer
        Dim nBarsInTrade As Integer
        For i = 0 To aoOrders.Length - 1
            nBarsInTrade += aoOrders(i).BarsInTrade
        Next i
        Return nBarsInTrade
    End Function
    
    Public Sub SetBTStats(ByVal tStats As TSTATS)
        
        Dim sError As String = String.Empty
        
        Try
            tBTStats = tStats
            
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            
            'unhandled native exception has occured, log extended information
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
            
        End Try
    End Sub
End Class

''' <summary>
''' One position with its ladder of trade plan entries, plus the profit, return and exposure figures
''' derived from them.
''' </summary>
Friend Class COrderRecord
    Friend dEntryDate As Date
    Friend dExitDate As Date
    Friend dMargin As Double
    Friend bLong As Boolean
    Friend fEntryValue As Single    'total cost/credit of this position
    Friend fExitValue As Single     'total cost incurred to reverse position
    Friend nNumOrderTradePlan As Integer
    Friend aoOrderTradePlan() As COrderTradePlan
    Friend fHighestHigh As Single
    Friend fLowestLow As Single
    Friend nADV As Integer
    Friend bBackTest As Boolean

    ''' <summary>
    ''' Field order must mirror FromBinary. nNumOrderTradePlan is written, but the loop follows the
    ''' array length, so the two must agree or the reader goes out of step. Dates are stored as OLE
    ''' Automation doubles.
    ''' </summary>
    Friend Sub ToBinary(ByVal oBin As IO.BinaryWriter, ByVal oConditionMgr As CConditionManager)
        
        'THIS BINARY WRITES *.ODR FILES COMPATIBLE WITH VTS VERSION 4.0.0.584 OR GREATER
        oBin.Write(dEntryDate.ToOADate)
        oBin.Write(dExitDate.ToOADate)
        oBin.Write(dMargin)
        oBin.Write(bLong)
        oBin.Write(nNumOrderTradePlan)
        If Not aoOrderTradePlan Is Nothing Then
            Dim i As Integer
            For i = 0 To aoOrderTradePlan.Length - 1
                Call aoOrderTradePlan(i).ToBinary(oBin, oConditionMgr)
            Next i
        End If
        oBin.Write(fHighestHigh)
        oBin.Write(fLowestLow)
        oBin.Write(nADV)
        oBin.Write(bBackTest)
        oBin.Write(fEntryValue)
        oBin.Write(fExitValue)
    End Sub
    
    Friend Sub FromBinary(ByVal oBin As IO.BinaryReader, ByVal oConditionMgr As CConditionManager)
        
        'THIS READS *.ODR FILES COMPATIBLE WITH VTS VERSION 4.0.0.584 OR GREATER
        dEntryDate = Date.FromOADate(oBin.ReadDouble)
        dExitDate = Date.FromOADate(oBin.ReadDouble)
        dMargin = oBin.ReadDouble
        bLong = oBin.ReadBoolean
        nNumOrderTradePlan = oBin.ReadInt32
        ' A count of 0 gives an empty array rather than Nothing.
        ReDim aoOrderTradePlan(nNumOrderTradePlan - 1)
        Dim i As Integer
        For i = 0 To nNumOrderTradePlan - 1
            aoOrderTradePlan(i) = New COrderTradePlan
            Call aoOrderTradePlan(i).FromBinary(oBin, oConditionMgr)
        Next i
        fHighestHigh = oBin.ReadSingle
        fLowestLow = oBin.ReadSingle
        nADV = oBin.ReadInt32
        bBackTest = oBin.ReadBoolean
        fEntryValue = oBin.ReadSingle
        fExitValue = oBin.ReadSingle
    End Sub
    
    ''' <summary>
    ''' Copies nNumOrderTradePlan entries, so the array must hold at least that many.
    ''' </summary>
    Public Function Clone() As COrderRecord
        Dim i As Integer
        Dim oClone As New COrderRecord
        oClone.bBackTest = bBackTest
        oClone.dEntryDate = dEntryDate
        oClone.dExitDate = dExitDate
        oClone.dMargin = dMargin
        oClone.bLong = bLong
        oClone.nNumOrderTradePlan = nNumOrderTradePlan
        oClone.fEntryValue = fEntryValue
        oClone.fExitValue = fExitValue
        oClone.fHighestHigh = fHighestHigh
        oClone.fLowestLow = fLowestLow
        oClone.nADV = nADV
        If oClone.nNumOrderTradePlan > 0 Then
            ReDim oClone.aoOrderTradePlan(oClone.nNumOrderTradePlan - 1)
            For i = 0 To oClone.nNumOrderTradePlan - 1
                oClone.aoOrderTradePlan(i) = aoOrderTradePlan(i).Clone
            Next i
        End If
        Return oClone
    End Function

    Public ReadOnly Property IsLong() As Boolean
        Get
            Return bLong
        End Get
    End Property
    
    ''' <summary>
    ''' Returns 0 whenever there are no trade plan entries, even if fEntryValue is set.
    ''' </summary>
    Friend ReadOnly Property EntryValue() As Single
        Get
            If aoOrderTradePlan Is Nothing OrElse aoOrderTradePlan.Length <= 0 Then Return 0
            Return fEntryValue
        End Get
    End Property
    
    Friend ReadOnly Property ExitValue() As Single
        Get

            If aoOrderTradePlan Is Nothing OrElse aoOrderTradePlan.Length <= 0 Then Return 0
            Return fExitValue
        End Get
    End Property
    
    Public Function GrossProfit(ByVal nSymbolType As enuSymbolType, ByVal dPriceFactor As Double) As Single
        
        'Gross Profit is the sum of the profits on each roundturn; this is all the Ps of all the Ls,
        '(this particular sum does not take commissions into account)
        Return COrders.CalculateProfit(aoOrderTradePlan, nSymbolType, dPriceFactor, False, True)
    End Function
    
    Public Function NetProfit(ByVal nSymbolType As enuSymbolType, ByVal dPriceFactor As Double) As Single
        
        'Net Profit is the sum of the profits on each roundturn; this is all the Ps of all the Ls,
        '(this particular sum does take commissions into account)
        Return COrders.CalculateProfit(aoOrderTradePlan, nSymbolType, dPriceFactor, True, True)
    End Function
    
    Public Function PctGrossProfit(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dPriceFactor As Double) As Single
        Return _
            COrders.CalculateProfitPercent(aoOrderTradePlan, sSymbol, sCountry, sExchange, nSymbolType, dPriceFactor, dMargin, False) * 100.0F
    End Function
    
    Public Function PctNetProfit(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dPriceFactor As Double) As Single
        Return _
            COrders.CalculateProfitPercent(aoOrderTradePlan, sSymbol, sCountry, sExchange, nSymbolType, dPriceFactor, dMargin, True) * 100.0F
    End Function
    
    ''' <summary>
    ''' Needs at least one trade plan entry, because the exchange rate is taken from the first
    ''' entry. The direction is passed as neutral-to-long or neutral-to-short from bLong.
    ''' </summary>
    Friend Function PctNetProfitSimple(ByVal oOrderData As COrderData, ByVal nNumBarsPerYear As Integer) As Single   'annualized percent return
        Dim nSigSign As modSignals.enuSigSign
        'Use profit module to calculate percent net profit
        Dim oProfitData As CProfitData = New CProfitData
        If IsLong Then
            nSigSign = modSignals.enuSigSign.enuLong
        Else
            nSigSign = modSignals.enuSigSign.enuShort
        End If
        
        oProfitData.SymbolType = oOrderData.nSymbolType
        oProfitData.CurrencyIndicator = oOrderData.nCurrencyIndicator
        oProfitData.PriceFactor = oOrderData.dPriceFactor
        
        'used to be aoOrderTradePlan(n-1).fRate which is WRONG
        Call oProfitData.SetCalculatedFields(dMargin, CDbl(aoOrderTradePlan(0).fExchangeRate))
        
        Dim tProfit As TypeProfit
        'for simulation engine, profit = score so doesn't need to be calculated separately
        Call tProfit.Calculate(BarsInTrade, nNumBarsPerYear, oProfitData, CDbl(Commissions), nSigSign, -1, EntryValue, -1, ExitValue)
        Return tProfit.fPctNet
    End Function
       

    ''' <summary>
    ''' The result is the largest bar span of any single leg. Each leg's span is measured from that
    ''' leg's first entry in array order, and negative spans are ignored. Example: leg 1 at nTBO 5,
    ''' 8 and 12 and leg 2 at nTBO 6 and 9 give spans of 7 and 3, so the result is 7.
    ''' </summary>
    Public Function BarsInTrade() As Integer
        'the number of bars is the sum of the difference
        'between the MAX and MIN bar of each leg
        If aoOrderTradePlan Is Nothing OrElse aoOrderTradePlan.Length = 0 Then Return 0
        
        Dim oSL_LadderMinMax As New System.Collections.SortedList
        Dim i, nLargestBarSpanned As Integer
        For i = 0 To aoOrderTradePlan.Length - 1
            If oSL_LadderMinMax.ContainsKey(aoOrderTradePlan(i).nLegID) Then
                If nLargestBarSpanned < (aoOrderTradePlan(i).nTBO - aoOrderTradePlan(CInt(oSL_LadderMinMax(aoOrderTradePlan(i).nLegID))).nTBO) Then nLargestBarSpanned = aoOrderTradePlan(i).nTBO - aoOrderTradePlan(CInt(oSL_LadderMinMax(aoOrderTradePlan(i).nLegID))).nTBO
            Else
                Call oSL_LadderMinMax.Add(aoOrderTradePlan(i).nLegID, i)
            End If
        Next i
        
        ' The floor of 1 covers legs with one entry each or with zero spans, and it keeps the
        ' divisor in APR nonzero.
        If nLargestBarSpanned = 0 Then nLargestBarSpanned = 1
        
        Return nLargestBarSpanned
    End Function

    ''' <summary>
    ''' Converts percent net profit per bar to a yearly figure. Example: 5% over 10 bars with 252
    ''' bars per year gives 126. Returns 0 when there are no trade plan entries.
    ''' </summary>
    Public Function APR(ByVal nNumBarsPerYear As Integer, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dPriceFactor As Double) As Single   'annualized percent return
        
        If aoOrderTradePlan Is Nothing OrElse aoOrderTradePlan.Length = 0 Then Exit Function
        
        Return (PctNetProfit(sSymbol, sCountry, sExchange, nSymbolType, dPriceFactor) / BarsInTrade) * nNumBarsPerYear
    End Function
        

    ''' <summary>
    ''' At each change of nStep, adds the cumulative fraction of LargestInvestment held so far,
    ''' times the bars since the previous entry (at least 1). Quantities accumulate across all steps
    ''' and are never reset. Example: quantities 1, 1 and 1 at steps 1, 2 and 3 on nTBO 1, 3 and 5,
    ''' with a largest investment of 3, give 1/3 x 2 + 2/3 x 2 = 2.0.
    ''' </summary>
    Public Function Exposure() As Single
        
        'Only used with signal orders for now,
        'For an overly simple example of exposure versus time exposure,
        'suppose the following ladder (aoOrderTradePlan) of transactions to enter a long position (positive number) of 3 contracts is used ...
        'First contract fEntryValue may be on day 1, second fEntryValue on bar (bar = day for signal-based order engine) 3,
        'and final fEntryValue on bar 5, all from which signal fExitValue occurs on bar 11.
        'cumulative exposure (for working the position) is 3 + 3 + 3 = 9 (atomic unit x days)
        'time exposure differs in that it is only measured regulated as one time period per leg,
        'so aside from leg/ladder concerns, the time exposure in this particular example is simply 11 - 1 = 10 days
        If aoOrderTradePlan Is Nothing OrElse aoOrderTradePlan.Length = 0 Then Exit Function
        
        Dim fExposure As Single
        Dim fUnitsInvested As Single
        Dim fPctExp As Single
        
        Dim fLargestInvestment As Single = LargestInvestment
        
        Dim i, nBarSpanned, nPriorStep As Integer
        
        'for ladder which does not have consecutive steps
        nPriorStep = aoOrderTradePlan(0).nStep
        For i = 0 To aoOrderTradePlan.Length - 1
            If aoOrderTradePlan(i).nStep = nPriorStep Then
                fUnitsInvested += aoOrderTradePlan(i).fQuantity
                fPctExp = (fUnitsInvested / fLargestInvestment)   'pct exposure
            Else
                'this percent * num bars spanned stacked for time exposure * 100
                nBarSpanned = aoOrderTradePlan(i).nTBO - aoOrderTradePlan(i - 1).nTBO
                'could work the day it exits in which the two TBO's would yield 0 difference
                If nBarSpanned = 0 Then nBarSpanned = 1
                nPriorStep = aoOrderTradePlan(i).nStep
                fExposure += (Math.Abs(fPctExp) * nBarSpanned)
                
                ' nPriorStep has already moved to the new step, so the revisit takes the
                ' accumulate branch. Without that update the loop would never advance.
                i -= 1                              'decremented here so that current index is used again as nPriorStep is incremented
            End If
        Next i
        
        Return fExposure
    End Function
    
    ''' <summary>
    ''' Sums the per-entry commissions and gives 0 when there are no entries.
    ''' </summary>
    Public Function Commissions() As Single
        
        If aoOrderTradePlan Is Nothing OrElse aoOrderTradePlan.Length = 0 Then Exit Function
        
        Dim i As Integer
        Dim fCommissions As Single
        For i = 0 To aoOrderTradePlan.Length - 1
            fCommissions += aoOrderTradePlan(i).fCommissions
        Next i
        
        Return fCommissions
    End Function
   
    Public Function LargestInvestment() As Single
        Return COrders.LargestInvestment(aoOrderTradePlan, True)
    End Function
    
    Public Function WDD() As Single
        Return COrders.WDD(Me, fHighestHigh, fLowestLow)
    End Function
    
    Public Function Efficiency() As Single
        Return COrders.Efficiency(Me, fHighestHigh, fLowestLow)
    End Function

    Public Function UnrealizedGain() As Single
        Return COrders.UnrealizedGain(Me, fHighestHigh, fLowestLow)
    End Function

End Class
