' Orders equity order records for a portfolio simulation and converts sort-field enum values to
' and from display labels. Compare is the IComparer entry point: it orders by date, then by the
' new-position and exit flags in a direction set by the intraday-money option, then by the
' configured sort fields through CompareOrders and CompareOrdersByType, and finally by tradeplan
' order index. The sort-field list and the option are fixed at construction and shared by every
' comparison. StringToPortSimCompareField finds a value by matching text against the labels that
' PortSimCompareFieldToString produces.
Option Strict On
Option Explicit On

Imports ZenveLor

Public Class CEquityComparer
    Implements System.Collections.IComparer
    
    ''' <summary>
    ''' When True, orders without a new position sort ahead of those with one on equal dates; when
    ''' False, that order is reversed.
    ''' </summary>
    Dim mbReUseIntradayMoney As Boolean
    ''' <summary>
    ''' Ordered list of tie-break fields, each with its own direction; earlier entries take priority
    ''' over later ones.
    ''' </summary>
    Dim matSort() As typePortSimCompareField

    ''' <summary>
    ''' atSort may be Nothing: then only the date and intraday-money rules order the orders.
    ''' </summary>
    Public Sub New(ByVal atSort() As typePortSimCompareField, ByVal bReUseIntradayMoney As Boolean)
        MyBase.New()
        ' Replacing Nothing with an empty array lets CompareOrders loop without a null check, and
        ' then it simply returns 0.
        matSort = If(atSort, New typePortSimCompareField() {})
        mbReUseIntradayMoney = bReUseIntradayMoney
    End Sub

    ''' <summary>
    ''' If either argument is not a CEquityOrder, no Return is reached and the function yields the
    ''' Integer default 0, so such items count as equal. The same 0 comes back when the exception
    ''' filter catches an error.
    ''' </summary>
    Public Function Compare(ByVal oX As Object, ByVal oY As Object) As Integer Implements System.Collections.IComparer.Compare
        
        Dim sError As String = String.Empty
        Try
            
            'Comparing order records?
            If TypeOf oX Is CEquityOrder AndAlso TypeOf oY Is CEquityOrder Then
                Dim nComp As Integer
                Dim oOrderX As CEquityOrder = CType(oX, CEquityOrder)
                Dim oOrderY As CEquityOrder = CType(oY, CEquityOrder)
                
                'First compare starting times...
                nComp = Date.Compare(oOrderX.dDate, oOrderY.dDate)
                ' Earlier dates always come first, whatever the option or the sort fields say.
                If nComp <> 0 Then Return nComp
                    
                    
                'If re-use intraday money identical dates,
                '...option on, comparing ending time
                '...option off, comparing starting time
                
                If mbReUseIntradayMoney Then
                    'First, make sure the ending time sorts before
                    nComp = oOrderX.bNewPosition.CompareTo(oOrderY.bNewPosition)
                    ' Boolean.CompareTo ranks False below True, so with the option on an order
                    ' whose bNewPosition is False comes before one where it is True.
                    If nComp <> 0 Then Return nComp
                        
                        
                    ' An exit difference is checked only after bNewPosition ties, and False sorts
                    ' before True in both branches.
                    nComp = oOrderX.bExit.CompareTo(oOrderY.bExit)
                    If nComp = 0 Then
                        
                        'fall through
                    Else
                        Return nComp
                    End If
                    
                Else
                    
                    'default case: redo intraday money is off
                    'First, make sure the starting time sorts before
                    
                    'Unless the transactions are regular orders, they normall exit
                    nComp = (-1 * oOrderX.bNewPosition.CompareTo(oOrderY.bNewPosition))
                    ' The sign is negated, so bNewPosition True comes first: False.CompareTo(True)
                    ' is -1, and -1 * -1 gives 1, placing X after Y.
                    If nComp <> 0 Then Return nComp
                        
                    ' As in the other branch, non-exit orders still precede exit orders at this
                    ' point.
                    nComp = oOrderX.bExit.CompareTo(oOrderY.bExit)
                    If nComp = 0 Then
                        
                        'fall through
                    Else
                        Return nComp
                    End If
                End If
                
                'Same roundturn now on to comparing order details
                nComp = CompareOrders(oOrderX, oOrderY)
                ' Reached only when date and both flags tie; a zero here means every configured
                ' sort field also tied.
                If nComp <> 0 Then Return nComp
                
                'same ordset likely [if the comparison got this far] ...compare tradeplan order index
                nComp = (-1 * oOrderX.nTradeplanOrderIndex.CompareTo(oOrderY.nTradeplanOrderIndex))
                ' The negation puts higher tradeplan indexes first: indexes 3 and 1 give -1 * 1 =
                ' -1, so the order with index 3 sorts ahead.
                Return nComp
            End If
            
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            
            'unhandled native exception has occured, log extended information
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
            
        End Try
    End Function
    
    ''' <summary>
    ''' Walks matSort in order and returns the first non-zero field result, so the list acts as
    ''' primary, secondary and further keys; returns 0 when the list is empty or every field ties.
    ''' </summary>
    Public Function CompareOrders(ByVal oOrderX As CEquityOrder, ByVal oOrderY As CEquityOrder) As Integer
        
        Dim sError As String = String.Empty
        Try
            
            Dim i As Integer
            Dim nComp As Integer
            
            'Sorting only when date & time / roundturn index & transaction order are the same
            'Index of transactions designates action performed...
            
            'so sorting ensues by trying to reverse the playing field and tries to avoid sort mismatches
            'when the date & time are the same and the roundturn index is 1
            For i = 0 To matSort.Length - 1
                
                ' Each field's direction is applied inside CompareOrdersByType, so the sign that
                ' comes back here is already final.
                nComp = CompareOrdersByType(oOrderX, oOrderY, matSort(i).nField, matSort(i).bAscending)
                If nComp <> 0 Then Return nComp
            Next i
            
            ' A tie on all fields hands the decision to the tradeplan index step in Compare.
            Return 0
            
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            
            'unhandled native exception has occured, log extended information
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
            
        End Try
    End Function
    
    ''' <summary>
    ''' Compares one field of two orders and flips the sign for descending order. For example, btapr
    ''' values 12 and 8 give 1 when ascending and -1 when descending.
    ''' </summary>
    Public Function CompareOrdersByType(ByVal oOrderX As CEquityOrder, ByVal oOrderY As CEquityOrder, ByVal nCompareType As enuPortSimCompareField, ByVal bAscending As Boolean) As Integer
        
        Dim sError As String = String.Empty
        Dim nComp As Integer
        Try
            
            ' A field value that no Case matches leaves nComp at its default 0, so that field
            ' never separates two orders.
            Select Case nCompareType
                Case enuPortSimCompareField.enuNone
                    ' enuNone always ties, so a list entry with this field has no effect.
                    nComp = 0                    'these are sub sorted as trades are qued
                Case enuPortSimCompareField.enuSymbol
                    nComp = oOrderX.sSymbol.CompareTo(oOrderY.sSymbol)
                Case enuPortSimCompareField.enuExchange
                    nComp = oOrderX.sExchange.CompareTo(oOrderY.sExchange)
                Case enuPortSimCompareField.enuStrategy
                    nComp = oOrderX.sStrategy.CompareTo(oOrderY.sStrategy)
                Case enuPortSimCompareField.enuLongShort
                    'The following sort in this order (-1=short, 0=neutral, 1=long) thus reverse
                    nComp = (-1 * oOrderX.bLong.CompareTo(oOrderY.bLong))
                Case enuPortSimCompareField.enuBTAPR
                    nComp = oOrderX.tBTStats.btapr.CompareTo(oOrderY.tBTStats.btapr)
                Case enuPortSimCompareField.enuBTHR
                    nComp = oOrderX.tBTStats.bthr.CompareTo(oOrderY.tBTStats.bthr)
                Case enuPortSimCompareField.enuAdvisor
                    nComp = oOrderX.nADV.CompareTo(oOrderY.nADV)
                Case enuPortSimCompareField.enuBTNetProfit
                    nComp = oOrderX.tBTStats.btnp.CompareTo(oOrderY.tBTStats.btnp)
                Case enuPortSimCompareField.enuBTAvgProfitPerTrade
                    nComp = oOrderX.tBTStats.fBTAvgPerTrade.CompareTo(oOrderY.tBTStats.fBTAvgPerTrade)
                Case enuPortSimCompareField.enuBTNumLongs
                    nComp = oOrderX.tBTStats.btnl.CompareTo(oOrderY.tBTStats.btnl)
                Case enuPortSimCompareField.enuBTNumShorts
                    nComp = oOrderX.tBTStats.btns.CompareTo(oOrderY.tBTStats.btns)
                Case enuPortSimCompareField.enuBTNumTrades
                    nComp = oOrderX.tBTStats.btnt.CompareTo(oOrderY.tBTStats.btnt)
                Case enuPortSimCompareField.enuBTNumProfitableLongs
                    nComp = oOrderX.tBTStats.btpl.CompareTo(oOrderY.tBTStats.btpl)
                Case enuPortSimCompareField.enuBTNumProfitableShorts
                    nComp = oOrderX.tBTStats.btps.CompareTo(oOrderY.tBTStats.btps)
                Case enuPortSimCompareField.enuBTNumProfitableTrades
                    nComp = oOrderX.tBTStats.btpt.CompareTo(oOrderY.tBTStats.btpt)
                Case enuPortSimCompareField.enuBTNumDaysInTrade
                    nComp = oOrderX.tBTStats.bttdays.CompareTo(oOrderY.tBTStats.bttdays)
            End Select
            
            ' Applied after the Select so every field, including the already reversed long/short
            ' field, obeys the same direction flag; a descending long/short sort therefore puts
            ' shorts first.
            If Not bAscending Then nComp = (-1 * nComp)
            
            Return nComp
            
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            
            'unhandled native exception has occured, log extended information
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
            
        End Try
    End Function
    
    ''' <summary>
    ''' Gives the label for a sort field, with each field's text passed through TL. Values with no
    ''' Case here yield "?", and enuNone gives an empty label.
    ''' </summary>
    Public Shared Function PortSimCompareFieldToString(ByVal nField As enuPortSimCompareField) As String
        
        Dim sError As String = String.Empty
        Try
            
            Select Case nField
                Case enuPortSimCompareField.enuNone
                    PortSimCompareFieldToString = ""
                Case enuPortSimCompareField.enuAdvisor
                    PortSimCompareFieldToString = TL("Advisor")
                Case enuPortSimCompareField.enuBTAPR
                    PortSimCompareFieldToString = TL("BT APR")
                Case enuPortSimCompareField.enuBTAvgProfitPerTrade
                    PortSimCompareFieldToString = TL("BT Avg Profit/Trade")
                Case enuPortSimCompareField.enuBTHR
                    PortSimCompareFieldToString = TL("BT Hitrate")
                Case enuPortSimCompareField.enuBTNetProfit
                    PortSimCompareFieldToString = TL("BT Net Profit")
                Case enuPortSimCompareField.enuBTNumLongs
                    PortSimCompareFieldToString = TL("BT Num Longs")
                Case enuPortSimCompareField.enuBTNumProfitableLongs
                    PortSimCompareFieldToString = TL("BT Num Profitable Longs")
                Case enuPortSimCompareField.enuBTNumProfitableShorts
                    PortSimCompareFieldToString = TL("BT Num Profitable Shorts")
                Case enuPortSimCompareField.enuBTNumProfitableTrades
                    PortSimCompareFieldToString = TL("BT Num Profitable Trades")
                Case enuPortSimCompareField.enuBTNumShorts
                    PortSimCompareFieldToString = TL("BT Num Shorts")
                Case enuPortSimCompareField.enuBTNumTrades
                    PortSimCompareFieldToString = TL("BT Num Trades")
                Case enuPortSimCompareField.enuBTNumDaysInTrade
                    PortSimCompareFieldToString = TL("BT Total Days in Trade")
                Case enuPortSimCompareField.enuExchange
                    PortSimCompareFieldToString = TL("Exchange")
                Case enuPortSimCompareField.enuLongShort
                    PortSimCompareFieldToString = TL("Signal Direction")
                Case enuPortSimCompareField.enuStrategy
                    PortSimCompareFieldToString = TL("Strategy")
                Case enuPortSimCompareField.enuSymbol
                    PortSimCompareFieldToString = TL("Symbol")
                Case Else
                    ' The "?" label matches no enum value in the reverse lookup unless some
                    ' field's TL text is also "?".
                    PortSimCompareFieldToString = "?"
            End Select
            
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            
            'unhandled native exception has occured, log extended information
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
            
        End Try
    End Function
    
    ''' <summary>
    ''' Reverse of PortSimCompareFieldToString: it rebuilds each candidate label and compares it to
    ''' sField, so it only finds text that matches a label produced the same way.
    ''' </summary>
    Public Shared Function StringToPortSimCompareField(ByVal sField As String) As enuPortSimCompareField
        
        Dim sError As String = String.Empty
        Try
            
            Dim i As enuPortSimCompareField
            ' The loop covers only enum values whose numbers fall between enuNone and enuStrategy,
            ' and it steps through every number in that range.
            For i = enuPortSimCompareField.enuNone To enuPortSimCompareField.enuStrategy
                If _
                    StrComp(sField, PortSimCompareFieldToString(i), CompareMethod.Text) = 0 Then
                    ' Ignoring case through CompareMethod.Text, the first matching value in
                    ' numeric order wins, so if two fields shared a label the lower value would be
                    ' returned.
                    StringToPortSimCompareField = i
                    Exit Function
                End If
            Next i
            'return a safe value
            StringToPortSimCompareField = enuPortSimCompareField.enuNone
            
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers, sError)
            
            'unhandled native exception has occured, log extended information
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sError, False)
            
        End Try
    End Function
    
End Class
