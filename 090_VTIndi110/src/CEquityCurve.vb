Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Indicator Equity Curve
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class CEquityCurve
    Inherits CIndicatorBase

    Public Sub New()
        InitializeDescription("Equity Curve", "EQUITY", "The account balance the strategies' trades build from the starting balance.")
        InitializeIndicator(enuIndicatorType.enuIndicatorTypeLevel)
        InitializeParameters(4, New String() {"Starting Balance", "Entry Commission", "Exit Commission", "Slippage"}, _
                             New enuParamType() {enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat, enuParamType.enuParamTypeFloat}, _
                             New Single() {10000, 0, 0, 0})
        InitializeDisplaySettings(1, New String() {"Equity"})
    End Sub

    ''' <summary>
    ''' Both bounds lie inside the Single range of about plus or minus 3.4E+38, so they are finite
    ''' values, not infinities.
    ''' </summary>
    Public Const FLT_FLOOR As Single = -1.0E+38
    Public Const FLT_CEILING As Single = 1.0E+38

    ' ********************************************************
    ' Routine:          GetEntryFilterData()
    ' Action:           Calculate the data used by entry filters
    ' Inputs:           - CNSDPBase object (oDP)
    '                   - CIndicatorLibBase object (oIndicators)
    '                   - ByRef afLongIndicator() as Single
    '                   - ByRef aflShortIndicator() as Single
    '                   - ByRef bSeperateArrays as Boolean
    ' Returns:          aflongIndicator contains the calculated data
    '                   If the indicator is not capable of providing filter data
    '                   then NULL (VB) should be returned in aflLongInicator array.
    '                   True if the function completed successfully
    ' ********************************************************
    Public Overrides Function GetEntryFilterData(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByRef afLongIndicator() As Single, ByRef afShortIndicator() As Single, ByRef bSeperateArrays As Boolean) As Boolean

        ' ********************************************************
        ' Variable declarations
        ' ********************************************************
        Dim sCBStackTrace As String = String.Empty   ' Call back stack trace

        ' ************************************************************
        ' Set Error Handler
        ' ************************************************************
        Try

            ' ********************************************************
            ' No entry filter data for this indicator
            ' ********************************************************
            GetEntryFilterData = False

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCBStackTrace)

            ' *****************************************************
            ' Log the error and bubble up to the caller
            ' *****************************************************
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCBStackTrace, False)

        End Try

    End Function
    ' *****************************************************
    ' Routine:          Plot()
    ' Action:           Plot the Indicator
    ' Inputs:           CNSDPBase object (oDP)
    '                   CSystemPlotExBase object (oPlot)
    ' Returns:          None
    ' *****************************************************
    Public Overrides Sub Plot(ByVal oDP As CNSDPBase, ByVal oIndicators As CIndicatorLibBase, ByVal oPlot As CSystemPlotExBase, ByVal oSignals As CVoteLineBase)

        ' ********************************************************
        ' Variable Delcaration
        ' ********************************************************
        Dim sCBStackTrace As String = String.Empty  ' Call back stack trace
        ' Filled either by indEquityCurve or by the flat-line loop below. Both leave one entry per
        ' bar.
        Dim afIndicator() As Single                 ' Indicator data


        ' ************************************************************
        ' Set Error Handler
        ' ************************************************************
        Try
            Dim aoStrategies() As COrderStrategy
            ' Starts as False, so when oSignals is Nothing the flat line at the opening balance is
            ' drawn.
            Dim bCalculated As Boolean
            ' nStartRec and nEndRec come back by reference from indEquityCurve, or are set by the
            ' flat-line branch.
            Dim nEndRec, nNumOrders, nStartRec, nBar As Integer

            ' ********************************************************
            ' If orders are present then calculate Equity Curve
            ' ********************************************************
            If oSignals IsNot Nothing Then

                ' ********************************************************
                ' Retrieve orders for this indicator
                ' ********************************************************
                nNumOrders = oSignals.GetOrders(oDP.Periodicity, oDP.Compression, aoStrategies)

                ' ********************************************************
                ' Plot Backtested Results
                ' ********************************************************
                bCalculated = indEquityCurve(CType(oDP, COTDPBase), CType(mafParamValue(0), Single), aoStrategies, nNumOrders, afIndicator, nStartRec, nEndRec)

            End If

            ' ********************************************************
            ' Otherwise a straight line horizontal line is plotted at
            ' Y = Opening Balance
            ' ******************************************************** 
            If bCalculated = False Then

                ' ********************************************************
                ' Populate array with the straight line
                ' ********************************************************
                ReDim afIndicator(oDP.NumRec - 1)
                For nBar = 0 To oDP.NumRec - 1
                    ' Parameter 0 is the opening balance. With 10000 and 250 bars, all 250 entries
                    ' hold 10000. With NumRec 0 the array is empty and the loop does not run.
                    afIndicator(nBar) = CType(mafParamValue(0), Single)

                Next nBar

                ' ********************************************************
                ' Populate start and end plotting points
                ' ********************************************************
                nStartRec = 0
                ' With NumRec 0 this is -1, so the plotted range is empty.
                nEndRec = oDP.NumRec - 1

            End If

            ' ********************************************************
            ' Output Indicator Plot
            ' ********************************************************
            oPlot.PlotFullIndicator(nStartRec, nEndRec, afIndicator, manLineColor(0), manLineStyle(0), manLineWidth(0), afIndicator, afIndicator)
            oPlot.PlotFullScaleAuto(afIndicator, afIndicator)

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCBStackTrace)

            ' *****************************************************
            ' Log the error and bubble up to the caller
            ' *****************************************************
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCBStackTrace, False)

        End Try

    End Sub

    ' *****************************************************
    ' Routine:          ValidParameters()
    ' Inputs:           an error description
    ' Action:           Validate the Parameters
    ' Returns:          True if valid.  
    '                   False if invalid, with sErrorDescription set to the error
    ' *****************************************************
    Public Overrides Function ValidParameters(ByRef sErrorDescription As String) As Boolean

        ' ************************************************************
        ' Variable definition
        ' ************************************************************
        Dim sCBStackTrace As String = String.Empty  ' Stack trace info from the call back

        ' ************************************************************
        ' Set Error Handler
        ' ************************************************************
        Try

            ' ********************************************************
            ' Validate Opening Equity
            ' ********************************************************
            If mafParamValue(0) < 1 Then

                sErrorDescription = "Periods cannot be less than one (1)."
                Exit Function

            End If

            ' Passes all validations
            Return True

        Catch exc As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sCBStackTrace)

            ' *****************************************************
            ' Log the error and bubble up to the caller
            ' *****************************************************
            modOTError.LogError(exc, Err.Number, Err.Description, exc.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCBStackTrace, False)

        End Try

    End Function

    ' *****************************************************
    ' Routine:          indEquityCurve()
    ' Action:           Calculate the Indicator
    ' Inputs:           - COTDPBase object (oDP)
    '                   - Opening Balance
    '                   - aoOrders() - order array
    '                   - nNumOrders - number of orders
    ' Returns:          ByRef afIndicator()
    '                   ByRef nStartRec - first rec with data
    '                   ByRef nEndRec - last rec with data
    '                   True if a valid indicator is calculated
    ' *****************************************************
    Private Function indEquityCurve(ByVal oDP As COTDPBase, ByVal fOpeningBalance As Single, ByVal aoOrders() As COrderStrategy, ByVal nNumOrders As Integer, ByRef afIndicator() As Single, ByRef nStartRec As Integer, ByRef nEndRec As Integer) As Boolean

        ' ********************************************************
        ' Variable Declaration
        ' ********************************************************
        Dim fTradeBalance As Single    ' Item used as a temporary storage for the trade balance
        ' Balance offset of the open position: 0 for a long, and twice the balance at entry for a
        ' short.
        Dim fPriorTrade As Single      ' Item used as a temporary storage for prior trade result
        ' Units held, negative for a short. While a trade is open, balance = fPriorTrade +
        ' fMultiplier * price.
        Dim fMultiplier As Single      ' Multiplier used to adjust profit/lost based on market position
        Dim afClose() As Single        ' Arrays used to store the close prices
        ' Orders are taken strictly in array order, one at a time, so aoOrders must be sorted by
        ' entry bar for every trade to be matched.
        Dim nCurrOrder As Integer      ' Current priced trade in the ExitEquity loop
        Dim nCurrBarRec As Integer     ' Current bar record
        Dim bNewTrade As Boolean       ' True if this bar triggers a new trade

        ' ********************************************************
        ' Exit if opening equity is 0
        ' ********************************************************
        If fOpeningBalance = 0 Then Return False

        ' ************************************************************
        ' Initial trade entry 
        ' ***********************************************************
        fMultiplier = 0
        ' Until the first entry fires, the balance stays at the opening value, so bars before any
        ' trade plot flat at it.
        fTradeBalance = fOpeningBalance

        ' ********************************************************
        ' Default the end record setting to be the last bar.
        ' This may be reset to be at the end of the last trade.
        ' ********************************************************
        nEndRec = oDP.NumRec - 1

        ' ********************************************************
        'skip to next avail year if there are not trades in prior
        ' ********************************************************
        nCurrOrder = 0
        nCurrBarRec = 0

        ' ********************************************************
        ' Initialize flag for new trade
        ' ********************************************************
        bNewTrade = False

        ' ********************************************************
        ' Initialize the plotted array.
        ' ********************************************************
        ReDim afIndicator(nEndRec)

        ' ********************************************************
        ' Define loop to skip to the next order entry if there
        ' are no trades in the prior year
        ' ********************************************************
        Do While nCurrOrder + 1 < nNumOrders AndAlso (aoOrders(nCurrOrder).nEntryRec = 0 OrElse aoOrders(nCurrOrder).nSigEntryRec < nCurrBarRec)
            ' With nCurrBarRec still 0, this only passes over orders whose nEntryRec is 0 or whose
            ' nSigEntryRec is negative. It never moves past the last order.
            nCurrOrder += 1
        Loop

        ' ********************************************************
        ' Get the close prices
        ' ********************************************************
        afClose = oDP.ArrClose

        ' ********************************************************
        ' Set the start and current bar record and last order
        ' ********************************************************
        nStartRec = nCurrBarRec
        ' nStartRec is always 0 here. With nNumOrders 0, aoOrders is never indexed and every bar
        ' holds the opening balance.
        For nCurrBarRec = nCurrBarRec To nEndRec

            ' ********************************************************
            ' Update the trade balance while a trade is active
            ' ********************************************************
            If bNewTrade Then
                ' This runs before the entry check, so the entry bar itself still shows the
                ' balance from before the trade. Marking to market starts on the next bar.
                fTradeBalance = fPriorTrade + fMultiplier * afClose(nCurrBarRec)
            End If

            ' ********************************************************
            ' Check for new entry thru the exit
            ' ********************************************************
            If nCurrOrder < nNumOrders Then

                ' ********************************************************
                ' If current bar is an entry bar set flag
                ' ********************************************************
                If aoOrders(nCurrOrder).nEntryRec = nCurrBarRec Then

                    ' ********************************************************
                    ' Calculate Trade Balance
                    ' ********************************************************
                    If aoOrders(nCurrOrder).fEntryValue <> 0 Then

                        ' ********************************************************
                        ' Apply slippage to the entry price
                        ' ********************************************************
                        fMultiplier = fTradeBalance / (aoOrders(nCurrOrder).fEntryValue + CType(mafParamValue(1), Single) + CType(mafParamValue(3), Single))
                        ' Example: a balance of 10000, an entry of 98, and parameters 1 and 3 of 1
                        ' each give 10000 / 100 = 100 units. A long then reads 0 + 100 * 105 =
                        ' 10500 at a close of 105.
                        If aoOrders(nCurrOrder).bLong Then

                            '********************************************************
                            ' Calculations for long position
                            '********************************************************
                            fPriorTrade = 0

                        Else

                            ' ********************************************************
                            ' Calculations for short position
                            ' ********************************************************
                            fPriorTrade = fTradeBalance * 2
                            ' A short holds -100 units against 20000, so a close of 95 gives 20000
                            ' - 100 * 95 = 10500, and a rise in price lowers the balance.
                            fMultiplier = -fMultiplier

                        End If
                        ' Set only when fEntryValue is non-zero. An order with an entry value of 0
                        ' is never opened, yet its exit bar still moves on to the next order.
                        bNewTrade = True

                    End If
                End If

                ' ********************************************************
                ' Process the new exit
                ' ******************************************************** 
                If nCurrOrder < aoOrders.Length Then

                    ' ********************************************************
                    ' Check for exit on the current bar
                    ' ********************************************************
                    If aoOrders(nCurrOrder).nExitRec = nCurrBarRec Then

                        ' ********************************************************
                        ' Update the balance field if trade active
                        ' ********************************************************
                        If bNewTrade Then
                            ' The exit is priced at fExitValue less parameter 2, not at the close.
                            ' For example, 100 long units exiting at 110 with parameter 2 of 1
                            ' give 10900.
                            fTradeBalance = fPriorTrade + fMultiplier * (aoOrders(nCurrOrder).fExitValue - CType(mafParamValue(2), Single))
                        End If

                        ' ********************************************************
                        ' Set flags, increment exit points, and decrement for 
                        ' entry to current bar if exit buts up against a bar
                        ' ********************************************************
                        fMultiplier = 0
                        fPriorTrade = 0
                        ' Clearing the trade keeps the balance flat at the exit value until the
                        ' next entry.
                        bNewTrade = False
                        ' Do...Loop While always advances at least once, then passes over further
                        ' orders whose nEntryRec is 0.
                        Do
                            nCurrOrder += 1
                        Loop While nCurrOrder < nNumOrders AndAlso aoOrders(nCurrOrder).nEntryRec = 0
                        If nCurrOrder < nNumOrders AndAlso aoOrders(nCurrOrder).nEntryRec = nCurrBarRec AndAlso nCurrBarRec > 0 Then
                            ' Stepping back makes the For loop visit this bar again, so an entry
                            ' on the exit bar is taken. The store below first writes the exit
                            ' balance into the previous bar. The guard keeps the index from
                            ' falling below 0.
                            nCurrBarRec -= 1
                        End If
                    End If
                End If
            End If
            If fTradeBalance < 0 Then
                ' A negative balance ends the curve early. This bar and later ones keep the 0 left
                ' by ReDim, yet the result is still True and nEndRec stays at the last bar.
                Return True
            End If
            afIndicator(nCurrBarRec) = fTradeBalance
        Next nCurrBarRec

        ' Returns True even when no order was processed, so the caller plots this curve rather
        ' than its own flat line.
        Return True

    End Function

End Class
