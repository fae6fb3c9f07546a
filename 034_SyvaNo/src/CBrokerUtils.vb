' Shared helpers that build and reconcile position managers, each grouping sub-positions under one
' account and underlying symbol, country, exchange and type. At start-up, InitOpenPositions merges
' stored open positions with what the broker reports, and InitHistPositions trims stored history
' to today's exits. The creation overloads fill identity fields from an order, a sub-position, a
' symbol or explicit values; the remaining helpers copy managers into history, test for activity
' and record fills. In every method, an exception that FilterNativeException accepts is logged,
' and functions then return Nothing or False.
Option Explicit On
Option Strict On
Imports ZenveLor.modOTError
Imports System.Runtime.InteropServices

Public Class CBrokerUtils

	''' <summary>
	''' For each stored manager, finds the broker's manager with the same account, symbol, country,
	''' exchange and type. On a match, broker figures are copied onto the stored sub-positions and
	''' the stored manager replaces the broker's one; otherwise the stored record is deleted. Broker
	''' managers with no stored counterpart are left untouched.
	''' </summary>
	Public Shared Sub InitOpenPositions(ByVal oPositionData As CPositionDatabase, ByVal colBrokerPositions As ZenveLor.IPositionCollection)
		Dim sNativeStack As String = String.Empty
        Dim colDBPositions As ZenveLor.IPositionCollection
        Dim oDBPosition As ZenveLor.IPositionManager
        Dim oDBAbstractPosition As ZenveLor.IPosition
        Dim oTOBPositionMgr As ZenveLor.IPositionManager
        Dim oTOBPosition As ZenveLor.IPosition

		Try
            ' Stored positions load into a separate collection, so the broker collection changes
            ' only for matched keys.
            colDBPositions = New CPositionCollection
            oPositionData.LoadOpenPositions(colDBPositions)

            For Each oDBPosition In colDBPositions.Positions
                oTOBPositionMgr = colBrokerPositions.Position(oDBPosition.AccountName, oDBPosition.Symbol, oDBPosition.Country, oDBPosition.Exchange, oDBPosition.SymbolType)

                If Not oTOBPositionMgr Is Nothing Then
                    For Each oDBAbstractPosition In oTOBPositionMgr.Positions
                        ' Names run across sources: oDBAbstractPosition walks the broker manager's
                        ' sub-positions, and oTOBPosition is the stored manager's sub-position
                        ' with the same symbol and type. Values therefore flow from broker to
                        ' stored.
                        oTOBPosition = oDBPosition.Position(oDBAbstractPosition.Symbol, oDBAbstractPosition.SymbolType)

                        If Not oTOBPosition Is Nothing Then
                            oTOBPosition.LastPrice = oDBAbstractPosition.LastPrice

                            'Code attempts to use CVEA recalculated open price (Entry Price) from 
                            'TOB even if open price becomes 0 mid session due to CVEA issues.
                            If oDBAbstractPosition.EntryPrice <> 0 Then
                                oTOBPosition.EntryPrice = oDBAbstractPosition.EntryPrice
                            End If
                            ' Unlike the entry price, P/L and quantities are copied even when
                            ' zero, so a flat broker sub-position flattens the stored one.
                            oTOBPosition.CurrentPL = oDBAbstractPosition.CurrentPL
                            oTOBPosition.RealizedPL = oDBAbstractPosition.RealizedPL
                            oTOBPosition.AggregateQuantity = oDBAbstractPosition.AggregateQuantity
                            oTOBPosition.CloseableQuantity = oDBAbstractPosition.CloseableQuantity
                        End If
                    Next

                    ' The stored manager takes the broker one's place. Broker sub-positions with
                    ' no stored match are not carried over into it.
                    colBrokerPositions.RemovePosition(oTOBPositionMgr)
                    colBrokerPositions.AddPosition(oDBPosition)
                    ' The False flag is used for open records here; history records use True.
                    oPositionData.Update(oDBPosition, False)
                Else
                    ' A stored position the broker no longer reports is deleted from storage and
                    ' never enters the broker collection.
                    oPositionData.Remove(oDBPosition, False)
                End If
            Next
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Sub

	''' <summary>
	''' Loads history, then keeps only sub-positions whose exit falls on today's calendar date. A
	''' manager left with no sub-positions is dropped from the collection and deleted from storage
	''' with the history flag True.
	''' </summary>
	Public Shared Sub InitHistPositions(ByVal oPositionData As CPositionDatabase, ByVal colHistPositions As ZenveLor.IPositionHistCollection)
		Dim sNativeStack As String = String.Empty
        Dim dtToday As DateTime
        Dim oDBPosition As ZenveLor.IPositionManager
        Dim oDBAbstractPosition As ZenveLor.IPosition

		Try
            ' Now is read once, so every comparison uses the same day even if the loop runs past
            ' midnight.
            dtToday = Now

            'Load historical position collection from the database
            oPositionData.LoadHistPositions(colHistPositions)

            With colHistPositions
                For Each oDBPosition In .Positions
                    With oDBPosition
                        For Each oDBAbstractPosition In .Positions
                            ' Only dates are compared: exits yesterday at 09:00 or at 23:59 are
                            ' both removed, and any exit today is kept. An unset ExitDate has the
                            ' date 0001-01-01 and is removed too.
                            If oDBAbstractPosition.ExitDate.Date <> dtToday.Date Then
                                .RemovePosition(oDBAbstractPosition)
                            End If
                        Next

                        ' This also catches a manager that was loaded with no sub-positions.
                        If .NumPositions <= 0 Then
                            colHistPositions.RemovePosition(oDBPosition)
                            oPositionData.Remove(oDBPosition, True)
                        End If
                    End With
                Next
            End With
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Sub

	''' <summary>
	''' Gives the new manager a fresh GUID and takes its identity from the order's underlyer fields,
	''' not the order's own symbol. Orders on different instruments that share an underlyer
	''' therefore describe the same key. The manager starts with no sub-positions.
	''' </summary>
	Public Shared Function CreatePosition(ByVal oOpenOrder As ZenveLor.IOrder) As ZenveLor.IPositionManager
		Dim sNativeStack As String = String.Empty

		Try
			Dim oPositionMgr As ZenveLor.IPositionManager = New CPositionManager

			oPositionMgr.ID = Guid.NewGuid.ToString()
			oPositionMgr.AccountName = oOpenOrder.AccountName
			oPositionMgr.Symbol = oOpenOrder.UnderlyerSymbol
			oPositionMgr.Country = oOpenOrder.UnderlyerCountry
			oPositionMgr.Exchange = oOpenOrder.UnderlyerExchange
			oPositionMgr.SymbolType = oOpenOrder.UnderlyerSymbolType

			Return oPositionMgr
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Function

	''' <summary>
	''' Same as the order overload, using the sub-position's underlyer fields. Each call generates a
	''' different ID.
	''' </summary>
	Public Shared Function CreatePosition(ByVal oPosition As ZenveLor.IPosition) As ZenveLor.IPositionManager
		Dim sNativeStack As String = String.Empty

		Try
			Dim oPositionMgr As ZenveLor.IPositionManager = New CPositionManager

			oPositionMgr.ID = Guid.NewGuid.ToString()
			oPositionMgr.AccountName = oPosition.AccountName
			oPositionMgr.Symbol = oPosition.UnderlyerSymbol
			oPositionMgr.Country = oPosition.UnderlyerCountry
			oPositionMgr.Exchange = oPosition.UnderlyerExchange
			oPositionMgr.SymbolType = oPosition.UnderlyerSymbolType

			Return oPositionMgr
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Function

    ''' <summary>
    ''' Uses the caller's sID instead of a new GUID; the ID is not checked for Nothing or for
    ''' duplicates.
    ''' </summary>
    Public Shared Function CreatePosition(ByVal oPosition As ZenveLor.IPosition, ByVal sID As String) As ZenveLor.IPositionManager
        Dim sNativeStack As String = String.Empty

        Try
            Dim oPositionMgr As ZenveLor.IPositionManager = New CPositionManager

            oPositionMgr.ID = sID
            oPositionMgr.AccountName = oPosition.AccountName
            oPositionMgr.Symbol = oPosition.UnderlyerSymbol
            oPositionMgr.Country = oPosition.UnderlyerCountry
            oPositionMgr.Exchange = oPosition.UnderlyerExchange
            oPositionMgr.SymbolType = oPosition.UnderlyerSymbolType

            Return oPositionMgr
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Here the symbol itself, not an underlyer, supplies the manager's identity.
    ''' </summary>
    Public Shared Function CreatePosition(ByVal sAccountName As String, ByVal oSymbol As ZenveLor.INSSymbol) As ZenveLor.IPositionManager
        Dim sNativeStack As String = String.Empty

        Try
            Dim oPositionMgr As ZenveLor.IPositionManager = New CPositionManager

            oPositionMgr.ID = Guid.NewGuid.ToString()
            oPositionMgr.AccountName = sAccountName
            oPositionMgr.Symbol = oSymbol.Symbol
            oPositionMgr.Country = oSymbol.Country
            oPositionMgr.Exchange = oSymbol.Exchange
            oPositionMgr.SymbolType = oSymbol.SymbolType

            Return oPositionMgr
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Copies both instrument and underlyer fields from the order, plus the option contract, price
    ''' factor and margin. EntryDate is the time of this call, not the execution date. Periodicity
    ''' is daily with compression 1, and quantities and prices keep CPosition's defaults.
    ''' </summary>
    Public Shared Function CreateSubPosition(ByVal oOpenOrder As ZenveLor.IOrder) As ZenveLor.IPosition
        Dim sNativeStack As String = String.Empty

        Try
            Dim oSubPosition As ZenveLor.IPosition = New CPosition

            oSubPosition.AccountName = oOpenOrder.AccountName

            oSubPosition.Symbol = oOpenOrder.Symbol
            oSubPosition.Country = oOpenOrder.Country
            oSubPosition.Exchange = oOpenOrder.Exchange
            oSubPosition.SymbolType = oOpenOrder.SymbolType

            oSubPosition.UnderlyerSymbol = oOpenOrder.UnderlyerSymbol
            oSubPosition.UnderlyerCountry = oOpenOrder.UnderlyerCountry
            oSubPosition.UnderlyerExchange = oOpenOrder.UnderlyerExchange
            oSubPosition.UnderlyerSymbolType = oOpenOrder.UnderlyerSymbolType

            oSubPosition.OptionContract = oOpenOrder.OptionContract
            oSubPosition.PriceFactor = oOpenOrder.PriceFactor
            oSubPosition.Margin = oOpenOrder.Margin

            oSubPosition.EntryDate = Now
            oSubPosition.Periodicity = ZenveLor.enuPeriodicity.enuPeriodDaily
            oSubPosition.Compression = 1

            Return oSubPosition
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Instrument fields and pricing come from oSymbol and underlyer fields from the manager.
    ''' OptionContract is not set, unlike in the order overload.
    ''' </summary>
    Public Shared Function CreateSubPosition(ByVal oPositionMgr As ZenveLor.IPositionManager, ByVal oSymbol As ZenveLor.INSSymbol) As ZenveLor.IPosition
        Dim sNativeStack As String = String.Empty

        Try
            Dim oSubPosition As ZenveLor.IPosition = New CPosition

            oSubPosition.AccountName = oPositionMgr.AccountName

            oSubPosition.Symbol = oSymbol.Symbol
            oSubPosition.Country = oSymbol.Country
            oSubPosition.Exchange = oSymbol.Exchange
            oSubPosition.SymbolType = oSymbol.SymbolType

            oSubPosition.UnderlyerSymbol = oPositionMgr.Symbol
            oSubPosition.UnderlyerCountry = oPositionMgr.Country
            oSubPosition.UnderlyerExchange = oPositionMgr.Exchange
            oSubPosition.UnderlyerSymbolType = oPositionMgr.SymbolType

            oSubPosition.PriceFactor = oSymbol.PriceFactor
            oSubPosition.Margin = oSymbol.Margin

            oSubPosition.EntryDate = Now
            oSubPosition.Periodicity = ZenveLor.enuPeriodicity.enuPeriodDaily
            oSubPosition.Compression = 1

            Return oSubPosition
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' The option contract is set explicitly, while PriceFactor and Margin are not set and keep
    ''' CPosition's defaults.
    ''' </summary>
    Public Shared Function CreateSubPosition(ByVal oPositionMgr As ZenveLor.IPositionManager, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As ZenveLor.enuSymbolType, ByVal oOption As ZenveLor.IOption) As ZenveLor.IPosition
        Dim sNativeStack As String = String.Empty

        Try
            Dim oSubPosition As ZenveLor.IPosition = New CPosition

            oSubPosition.AccountName = oPositionMgr.AccountName

            oSubPosition.Symbol = sSymbol
            oSubPosition.Country = sCountry
            oSubPosition.Exchange = sExchange
            oSubPosition.SymbolType = nSymbolType
            oSubPosition.OptionContract = oOption

            oSubPosition.UnderlyerSymbol = oPositionMgr.Symbol
            oSubPosition.UnderlyerCountry = oPositionMgr.Country
            oSubPosition.UnderlyerExchange = oPositionMgr.Exchange
            oSubPosition.UnderlyerSymbolType = oPositionMgr.SymbolType

            oSubPosition.EntryDate = Now
            oSubPosition.Periodicity = ZenveLor.enuPeriodicity.enuPeriodDaily
            oSubPosition.Compression = 1

            Return oSubPosition
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' Managers with no sub-positions are skipped. History receives the object returned by Clone,
    ''' not oPositionMgr itself. If oPositionData is Nothing, the copy stays in memory only;
    ''' otherwise it is inserted with the history flag True.
    ''' </summary>
    Public Shared Sub AddHistPosition(ByVal oPositionMgr As ZenveLor.IPositionManager, ByVal colHistPositions As ZenveLor.IPositionHistCollection, ByVal oPositionData As CPositionDatabase)
        Dim sNativeStack As String = String.Empty

        Try
            If oPositionMgr.NumPositions > 0 Then
                Dim oHistPositionMgr As ZenveLor.IPositionManager = oPositionMgr.Clone
                colHistPositions.AddPosition(oHistPositionMgr)
                If Not oPositionData Is Nothing Then _
                   oPositionData.Insert(oHistPositionMgr, True)
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub

	''' <summary>
	''' Active if any sub-position is active or pending. For example, NumActive 0 and NumPending 2
	''' give True, while both at 0 give False; negative counts count as none.
	''' </summary>
	Public Shared Function IsPositionActive(ByVal oPosition As ZenveLor.IPositionManager) As Boolean
		Dim sNativeStack As String = String.Empty

		Try
			If oPosition.NumActive <= 0 AndAlso oPosition.NumPending <= 0 Then
				Return False
			End If

			Return True
		Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
		End Try
	End Function

    ''' <summary>
    ''' Inactive only when all four quantities are exactly 0. For example, aggregate 0, closeable 0
    ''' and pending buy 100 give True; any nonzero value, negative included, counts as active.
    ''' </summary>
    Public Shared Function IsSubPositionActive(ByVal oSubPosition As ZenveLor.IPosition) As Boolean
        Dim sNativeStack As String = String.Empty

        Try
            If oSubPosition.AggregateQuantity = 0 AndAlso _
               oSubPosition.CloseableQuantity = 0 AndAlso _
               oSubPosition.PendingBuyQuantity = 0 AndAlso _
               oSubPosition.PendingSellQuantity = 0 Then
                Return False
            End If

            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Function

    'Convert from IOrder to IPosition.Transaction
    Public Shared Sub AddPositionTransaction(ByVal oPosition As ZenveLor.IPosition, ByVal oOpenOrder As ZenveLor.IOrder)
        Dim sNativeStack As String = String.Empty

        Try
            Dim dQV As Double
            Dim fQuantity As Single

            'if order is either a Sell or SellToClose, then the quantity is negative
            If oOpenOrder.OrderAction = ZenveLor.IOrder.enuOrderAction.enuSell OrElse oOpenOrder.OrderAction = ZenveLor.IOrder.enuOrderAction.enuSellShort Then
                ' The sign is forced rather than flipped, so a sell of 100 and a sell of -100 both
                ' record -100.
                If oOpenOrder.Quantity > 0 Then
                    fQuantity = -1 * oOpenOrder.Quantity
                Else
                    fQuantity = oOpenOrder.Quantity
                End If
            Else
                ' Every other action keeps the quantity as given; for example, a buy of 100
                ' records +100.
                fQuantity = oOpenOrder.Quantity
            End If

            ' The value routines get the negated signed quantity, so a buy of 100 is valued with
            ' -100. Options, futures and CFDs use the margin-based routine, which also receives
            ' the position; every other type, stocks included, uses the stock routine.
            If oPosition.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeOption OrElse oPosition.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeFuture OrElse oPosition.SymbolType = ZenveLor.enuSymbolType.enuSymbolTypeCFD Then
                dQV = modCalculations.CalcMarginBasedOpenPL(oPosition, oOpenOrder.ExecutionPrice, -fQuantity)
            Else ' Stock, any other incase we do not catch in Calculations.
                dQV = modCalculations.CalcStocksOpenPL(-fQuantity, oOpenOrder.ExecutionPrice)
            End If

            ' The signed quantity, not the order's raw Quantity, is stored together with the value
            ' computed above.
            oPosition.AddTransaction(oOpenOrder.OrderNumber, oOpenOrder.ExecutionDate, oOpenOrder.OrderAction, oOpenOrder.OrderType, oOpenOrder.MultiLeg, fQuantity, oOpenOrder.ExecutionPrice, 0, 0, dQV)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStack, False)
        End Try
    End Sub
End Class
