' Holds one account's positions in a dictionary keyed by symbol plus symbol type, with header
' fields such as ID, account, symbol, country and exchange, and exposes them through
' IPositionManager. Most additions go through AddPosition, which keeps one position per key and
' stamps each stored position with the current ID; FromBinary, Clone and CopyProperties all fill
' the collection that way. Counts and value totals walk the dictionary values. Futures, future
' options and forex are valued through a margin-based open P&L routine, and every other type
' through a stock one. ToBinary and FromBinary must keep the same field order for a round trip.
Imports System.IO
Imports ZenveLor

Public Class CPositionManager
	Inherits MarshalByRefObject
	Implements IPositionManager

	''' <summary>
	''' Copied into each position's ManagerID when AddPosition stores it; changing it later does not
	''' restamp positions already held.
	''' </summary>
	Private msID As String
	Private msAccountName As String
	Private msSymbol As String
	Private msCountry As String
	Private msExchange As String
	Private mnSymbolType As enuSymbolType
	Private msGrouping As String
	''' <summary>
	''' Keyed by Key(symbol, type), so a symbol can appear once per symbol type. Most accessors hand
	''' out the stored position objects themselves; PositionsShortFirst and Clone return clones.
	''' </summary>
	Private mcolPositions As Dictionary(Of String, IPosition)

	Public Sub New()
		' Every string starts as empty rather than Nothing, so CompareTo can call CompareTo on the
		' fields of a freshly built instance.
		msID = "" : msAccountName = "" : msSymbol = "" : msCountry = "" : msExchange = "" : msGrouping = ""
		mcolPositions = New Dictionary(Of String, IPosition)
	End Sub

#Region "Interface Implementation"
	''' <summary>
	''' Writes the header and the positions in the order FromBinary reads them back.
	''' </summary>
	Private Sub IPositionManager_ToBinary(ByVal oWriter As System.IO.BinaryWriter) Implements IPositionManager.ToBinary
		CBinaryUtils.StringToBinary(msID, oWriter)
		CBinaryUtils.StringToBinary(msAccountName, oWriter)
		CBinaryUtils.StringToBinary(msSymbol, oWriter)
		CBinaryUtils.StringToBinary(msCountry, oWriter)
		CBinaryUtils.StringToBinary(msExchange, oWriter)
		' The symbol type is written as a 16-bit value, and FromBinary reads it back with
		' ReadInt16, so the two widths must match.
		oWriter.Write(CShort(mnSymbolType))

		' The count comes before the records so FromBinary knows how many position records to
		' read; each position writes its own fields.
		oWriter.Write(mcolPositions.Count)
		For Each oPosition As IPosition In mcolPositions.Values
			oPosition.ToBinary(oWriter)
		Next
	End Sub

	Private Sub IPositionManager_FromBinary(ByVal oReader As System.IO.BinaryReader) Implements IPositionManager.FromBinary
		Dim nIndex As Integer
		Dim nCount As Integer
		Dim oPosition As IPosition

		' The header is read first so msID is already set when AddPosition stamps each loaded
		' position's ManagerID with it.
		msID = CBinaryUtils.StringFromBinary(oReader)
		msAccountName = CBinaryUtils.StringFromBinary(oReader)
		msSymbol = CBinaryUtils.StringFromBinary(oReader)
		msCountry = CBinaryUtils.StringFromBinary(oReader)
		msExchange = CBinaryUtils.StringFromBinary(oReader)
		mnSymbolType = CType(oReader.ReadInt16, enuSymbolType)

		nCount = oReader.ReadInt32
		For nIndex = 0 To nCount - 1
			' Each record is read into a new CPosition and appended to whatever the manager
			' already holds. A record whose symbol and type repeat an earlier one is still read,
			' but AddPosition drops it.
			oPosition = New CPosition
			oPosition.FromBinary(oReader)
			AddPosition(oPosition)
		Next nIndex

	End Sub

	''' <summary>
	''' Builds a separate manager with the same header and a clone of each position, so positions in
	''' the copy can change without touching this one's.
	''' </summary>
	Private Function IPositionManager_Clone() As ZenveLor.IPositionManager Implements IPositionManager.Clone
		Dim oPosition As IPosition
		Dim oPosMgr As IPositionManager
		oPosMgr = New CPositionManager

		oPosMgr.ID = msID
		oPosMgr.AccountName = msAccountName
		oPosMgr.Symbol = msSymbol
		oPosMgr.Country = msCountry
		oPosMgr.Exchange = msExchange
		oPosMgr.SymbolType = mnSymbolType
		oPosMgr.Grouping = msGrouping

		For Each oPosition In Positions
			AddPosition(oPosition.Clone)
			oPosMgr.AddPosition(oPosition.Clone)
		Next

		Return oPosMgr
	End Function

	''' <summary>
	''' Orders managers field by field: ID, account name, country, exchange, symbol, symbol type,
	''' then position count, then each position pair. The first nonzero result wins. Negating the
	''' other side's comparison gives this instance's order, e.g. ID "A" here against "B" there
	''' yields -("B".CompareTo("A")) = -1. Nothing or a non-manager argument yields -1, and equal
	''' headers with no positions yield 0.
	''' </summary>
	Public Function CompareTo(ByVal oObject As Object) As Integer Implements IComparable.CompareTo
		Dim nCompare As Integer
		Dim oPositionMgr As IPositionManager
		Dim nIndex As Integer
		Dim sNativeTrace As String = String.Empty

		Try
			If (oObject Is Nothing) Then
				CompareTo = -1
				Exit Function
			End If

			If (TypeOf (oObject) Is IPositionManager) = False Then
				CompareTo = -1
				Exit Function
			End If

			oPositionMgr = DirectCast(oObject, IPositionManager)

			nCompare = -oPositionMgr.ID.CompareTo(msID)
			If (nCompare <> 0) Then
				CompareTo = nCompare
				Exit Function
			End If

			nCompare = -oPositionMgr.AccountName.CompareTo(msAccountName)
			If (nCompare <> 0) Then
				CompareTo = nCompare
				Exit Function
			End If

			nCompare = -oPositionMgr.Country.CompareTo(msCountry)
			If (nCompare <> 0) Then
				CompareTo = nCompare
				Exit Function
			End If

			nCompare = -oPositionMgr.Exchange.CompareTo(msExchange)
			If (nCompare <> 0) Then
				CompareTo = nCompare
				Exit Function
			End If

			nCompare = -oPositionMgr.Symbol.CompareTo(msSymbol)
			If (nCompare <> 0) Then
				CompareTo = nCompare
				Exit Function
			End If

			nCompare = -oPositionMgr.SymbolType.CompareTo(mnSymbolType)
			If (nCompare <> 0) Then
				CompareTo = nCompare
				Exit Function
			End If

			Dim collPositionsThis As List(Of IPosition) = Positions()
			Dim collPositionsThat As List(Of IPosition) = oPositionMgr.Positions

			' A manager with more positions sorts after one with fewer before any position is
			' compared.
			nCompare = collPositionsThis.Count.CompareTo(collPositionsThat.Count)
			If (nCompare <> 0) Then
				CompareTo = nCompare
				Exit Function
			End If

			For nIndex = 0 To collPositionsThis.Count - 1
				' Positions are paired by index, so the result depends on the order each Positions
				' list returns.
				nCompare = collPositionsThis.Item(nIndex).CompareTo(collPositionsThat.Item(nIndex))
				If (nCompare <> 0) Then
					CompareTo = nCompare
					Exit Function
				End If
			Next nIndex

			CompareTo = nCompare

		Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeTrace)
			LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeTrace, False)
		End Try
	End Function

	''' <summary>
	''' The header is set before the positions are added so AddPosition stamps each clone with the
	''' newly copied ID. Cloning means the two managers share no position objects.
	''' </summary>
	Private Sub IPositionManager_CopyProperties(ByVal oSource As ZenveLor.IPositionManager) Implements IPositionManager.CopyProperties
		Dim oPosition As IPosition

		msID = oSource.ID
		msAccountName = oSource.AccountName
		msSymbol = oSource.Symbol
		msCountry = oSource.Country
		msExchange = oSource.Exchange
		mnSymbolType = oSource.SymbolType

		mcolPositions.Clear()
		For Each oPosition In oSource.Positions
			AddPosition(oPosition.Clone)
		Next
	End Sub

	Private Sub IPositionManager_ClearPositions() Implements IPositionManager.ClearPositions
		mcolPositions.Clear()
	End Sub

	Private Sub IPositionManager_RemovePosition(ByVal oPosition As ZenveLor.IPosition) Implements IPositionManager.RemovePosition
		' Only the symbol and type are used, so a held position with the same key is removed even
		' if it is a different object; an absent key does nothing.
		Dim sKey As String = Key(oPosition.Symbol, oPosition.SymbolType)

		If mcolPositions.ContainsKey(sKey) Then
			mcolPositions.Remove(sKey)
		End If
	End Sub

	Private Function IPositionManager_ContainsPosition(ByVal sSymbol As String, ByVal nSymbolType As enuSymbolType) As Boolean Implements IPositionManager.ContainsPosition
		Dim sKey As String = Key(sSymbol, nSymbolType)
		Return mcolPositions.ContainsKey(sKey)
	End Function

	''' <summary>
	''' Returns a new list holding the stored position objects, not copies.
	''' </summary>
	Private Function IPositionManager_PositionsByType(ByVal nSymbolType As enuSymbolType) As List(Of IPosition) Implements IPositionManager.PositionsByType
		Dim colRV As New List(Of IPosition)
		Dim oPosition As IPosition

		For Each oPosition In mcolPositions.Values
			If oPosition.SymbolType = nSymbolType Then
				colRV.Add(oPosition)
			End If
		Next
		Return colRV
	End Function

	''' <summary>
	''' The first position stored under a key wins: a later one with the same symbol and type is
	''' ignored, and its ManagerID is left unchanged. ManagerID is set only here, so msID needs to
	''' be set before positions are added.
	''' </summary>
	Private Sub AddPosition(ByVal oPosition As IPosition) Implements IPositionManager.AddPosition
		Dim sKey As String = Key(oPosition.Symbol, oPosition.SymbolType)

		If mcolPositions.ContainsKey(sKey) = False Then
			oPosition.ManagerID = msID
			mcolPositions.Add(sKey, oPosition)
		End If
	End Sub

	''' <summary>
	''' Counts positions with a nonzero aggregate quantity, long or short alike.
	''' </summary>
	Private Function IPositionManager_NumActive() As Integer Implements IPositionManager.NumActive
		Dim nCount As Integer
		Dim oPosition As IPosition

		For Each oPosition In mcolPositions.Values
			If oPosition.AggregateQuantity <> 0.0# Then
				nCount += 1
			End If
		Next
		Return nCount
	End Function

	''' <summary>
	''' Counts positions with nothing closeable but an order pending on either side, e.g. closeable
	''' 0 with pending buy 100 counts, while closeable 50 with pending buy 100 does not.
	''' </summary>
	Private Function IPositionManager_NumPending() As Integer Implements IPositionManager.NumPending
		Dim nCount As Integer
		Dim oPosition As IPosition

		For Each oPosition In mcolPositions.Values
			If oPosition.CloseableQuantity = 0.0# Then
				If oPosition.PendingBuyQuantity <> 0.0# OrElse oPosition.PendingSellQuantity <> 0.0# Then
					nCount += 1
				End If
			End If
		Next

		Return nCount
	End Function

	''' <summary>
	''' Sums open P&amp;L over open positions that have a positive last price, so a position with no
	''' price yet adds nothing and an empty manager returns 0. Futures, future options and forex use
	''' the margin-based routine with the utility and data manager; other types use the stock
	''' routine.
	''' </summary>
	Private Function IPositionManager_AllPositionsValue(ByVal oOTUtility As ZenveLor.IOTUtility, ByVal oDataManager As IDataManager) As Double Implements IPositionManager.AllPositionsValue
		Dim oPosition As IPosition

		For Each oPosition In mcolPositions.Values
			If oPosition.AggregateQuantity <> 0.0# And oPosition.LastPrice > 0.0# Then
				If oPosition.SymbolType = enuSymbolType.enuSymbolTypeFuture OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeFutureOption OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeForex Then
					IPositionManager_AllPositionsValue += CalcMarginBasedOpenPL(oPosition, oPosition.LastPrice, oPosition.AggregateQuantity, oOTUtility, oDataManager)
				Else
					IPositionManager_AllPositionsValue += CalcStocksOpenPL(oPosition.AggregateQuantity, oPosition.LastPrice)
				End If
			End If
		Next
	End Function

	''' <summary>
	''' Same rule as AllPositionsValue, limited to long positions (aggregate quantity above zero).
	''' </summary>
	Private Function IPositionManager_LongPositionsValue(ByVal oOTUtility As ZenveLor.IOTUtility, ByVal oDataManager As IDataManager) As Double Implements IPositionManager.LongPositionsValue
		Dim oPosition As IPosition

		For Each oPosition In mcolPositions.Values
			If oPosition.AggregateQuantity > 0.0# And oPosition.LastPrice > 0.0# Then
				If oPosition.SymbolType = enuSymbolType.enuSymbolTypeFuture OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeFutureOption OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeForex Then
					IPositionManager_LongPositionsValue += CalcMarginBasedOpenPL(oPosition, oPosition.LastPrice, oPosition.AggregateQuantity, oOTUtility, oDataManager)
				Else
					IPositionManager_LongPositionsValue += CalcStocksOpenPL(oPosition.AggregateQuantity, oPosition.LastPrice)
				End If
			End If
		Next
	End Function

	''' <summary>
	''' Same rule as AllPositionsValue, limited to short positions (aggregate quantity below zero).
	''' </summary>
	Private Function IPositionManager_ShortPositionsValue(ByVal oOTUtility As ZenveLor.IOTUtility, ByVal oDataManager As IDataManager) As Double Implements IPositionManager.ShortPositionsValue
		Dim oPosition As IPosition

		For Each oPosition In mcolPositions.Values
			If oPosition.AggregateQuantity < 0.0# And oPosition.LastPrice > 0.0# Then
				If oPosition.SymbolType = enuSymbolType.enuSymbolTypeFuture OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeFutureOption OrElse oPosition.SymbolType = enuSymbolType.enuSymbolTypeForex Then
					IPositionManager_ShortPositionsValue += CalcMarginBasedOpenPL(oPosition, oPosition.LastPrice, oPosition.AggregateQuantity, oOTUtility, oDataManager)
				Else
					IPositionManager_ShortPositionsValue += CalcStocksOpenPL(oPosition.AggregateQuantity, oPosition.LastPrice)
				End If
			End If
		Next
	End Function

	''' <summary>
	''' Fills both arrays in the same order from the dictionary values, so asSymbols(i) and
	''' anSymbolTypes(i) describe the same position, and returns the count. With no positions the
	''' arrays are left as passed in and the function returns its default value, 0.
	''' </summary>
	Private Function IPositionManager_GetSymbols(ByRef asSymbols() As String, ByRef anSymbolTypes() As enuSymbolType) As Integer Implements IPositionManager.GetSymbols
		Dim nCtr As Integer
		Dim colPositions As List(Of IPosition)
		Dim oPosition As IPosition

		If mcolPositions.Count > 0 Then
			ReDim asSymbols(mcolPositions.Count - 1)
			ReDim anSymbolTypes(mcolPositions.Count - 1)

			colPositions = mcolPositions.Values.ToList

			For nCtr = 0 To colPositions.Count - 1
				oPosition = colPositions.Item(nCtr)

				asSymbols(nCtr) = oPosition.Symbol
				anSymbolTypes(nCtr) = oPosition.SymbolType
			Next nCtr

			Return mcolPositions.Count
		End If

	End Function

	Private Property IPositionManager_ID() As String Implements IPositionManager.ID
		Get
			Return msID
		End Get
		Set(ByVal Value As String)
			msID = Value
		End Set
	End Property

	Private Property IPositionManager_AccountName() As String Implements IPositionManager.AccountName
		Get
			Return msAccountName
		End Get
		Set(ByVal Value As String)
			msAccountName = Value
		End Set
	End Property

	Private Property IPositionManager_Symbol() As String Implements IPositionManager.Symbol
		Get
			Return msSymbol
		End Get
		Set(ByVal Value As String)
			msSymbol = Value
		End Set
	End Property

	Private Property IPositionManager_Country() As String Implements IPositionManager.Country
		Get
			Return msCountry
		End Get
		Set(ByVal Value As String)
			msCountry = Value
		End Set
	End Property

	Private Property IPositionManager_Exchange() As String Implements IPositionManager.Exchange
		Get
			Return msExchange
		End Get
		Set(ByVal Value As String)
			msExchange = Value
		End Set
	End Property

	Private Property IPositionManager_SymbolType() As enuSymbolType Implements IPositionManager.SymbolType
		Get
			Return mnSymbolType
		End Get
		Set(ByVal Value As enuSymbolType)
			mnSymbolType = Value
		End Set
	End Property

	Private Property IPositionManager_Grouping() As String Implements IPositionManager.Grouping
		Get
			Return msGrouping
		End Get
		Set(ByVal Value As String)
			msGrouping = Value
		End Set
	End Property

	''' <summary>
	''' The getter returns Nothing for an unknown key. The setter only replaces a position already
	''' stored under the key built from the arguments, never adds one, and takes the key from the
	''' arguments rather than from Value.
	''' </summary>
	Private Property IPositionManager_Position(ByVal sSymbol As String, ByVal nSymbolType As enuSymbolType) As IPosition Implements IPositionManager.Position
		Get
			Dim sKey As String = Key(sSymbol, nSymbolType)

			If mcolPositions.ContainsKey(sKey) Then
				Return mcolPositions(sKey)
			Else
				Return Nothing
			End If
		End Get
		Set(ByVal Value As IPosition)
			Dim sKey As String = Key(sSymbol, nSymbolType)

			If mcolPositions.ContainsKey(sKey) Then
				mcolPositions(sKey) = Value
			End If
		End Set
	End Property

	''' <summary>
	''' Builds a fresh list on each call, so callers can reorder or trim it without affecting the
	''' dictionary, though its items are the stored objects.
	''' </summary>
	Private ReadOnly Property Positions() As List(Of IPosition) Implements IPositionManager.Positions
		Get
			Dim colRV As New List(Of IPosition)

			If mcolPositions.Count > 0 Then
				colRV.AddRange(mcolPositions.Values)
			End If
			Return colRV
		End Get
	End Property

	''' <summary>
	''' Returns clones, short positions (negative quantity) first and then flat and long ones, each
	''' group in dictionary order; e.g. quantities 10, -5, 0 come back as -5, 10, 0.
	''' </summary>
	Private ReadOnly Property IPositionManager_PositionsShortFirst As List(Of IPosition) Implements IPositionManager.PositionsShortFirst
		Get
			Dim colPositions As New List(Of IPosition)
			Dim oPosition As IPosition

			If Me.mcolPositions.Count > 0 Then
				For Each oPosition In Me.mcolPositions.Values
					If oPosition.AggregateQuantity < 0.0# Then
						colPositions.Add(oPosition.Clone)
					End If

				Next

				For Each oPosition In Me.mcolPositions.Values
					If oPosition.AggregateQuantity >= 0.0# Then
						colPositions.Add(oPosition.Clone)
					End If
				Next
			End If

			Return colPositions
		End Get
	End Property

	Private ReadOnly Property IPositionManager_NumPositions() As Integer Implements IPositionManager.NumPositions
		Get
			Return mcolPositions.Count
		End Get
	End Property

	''' <summary>
	''' Counts held positions of the given type by adding to the property's return variable, which
	''' starts at 0.
	''' </summary>
	Private ReadOnly Property IPositionManager_Positions(ByVal nSymbolType As enuSymbolType) As Integer Implements IPositionManager.NumPositionsByType
		Get
			Dim oPosition As IPosition

			For Each oPosition In mcolPositions.Values
				If oPosition.SymbolType = nSymbolType Then
					IPositionManager_Positions += 1
				End If
			Next
		End Get
	End Property
#End Region

	''' <summary>
	''' Joins the symbol and the enum name, e.g. "ABC" with enuSymbolTypeFuture gives
	''' "ABC;enuSymbolTypeFuture". The dictionary compares keys case-sensitively, so "abc" is a
	''' different key.
	''' </summary>
	Private Function Key(ByVal sSymbol As String, ByVal nSymbolType As enuSymbolType) As String
		Return sSymbol & ";" & nSymbolType.ToString
	End Function
End Class
