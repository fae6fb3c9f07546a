Option Strict Off
Option Explicit On
Imports ZenveLor
Imports System.Collections.Generic
Imports System.Linq
Imports System.Threading

''' <summary>
''' Thread-safe set of position managers keyed by account, symbol, country, exchange and symbol
''' type. Every read and write of the dictionary goes through moPositionsLock. Lookups by ID or
''' account scan all values and ignore case.
''' </summary>
Public Class CPositionCollection
	Inherits MarshalByRefObject
	Implements IPositionCollection

#Region "Class Variables"
	''' <summary>
	''' List of Position Managers
	''' </summary>
	''' <remarks></remarks>
	Private mcolPositions As Dictionary(Of String, IPositionManager)
	''' <summary>
	''' Collection lock
	''' </summary>
	''' <remarks></remarks>
	Private moPositionsLock As ReaderWriterLockSlim

	Public Sub New()
		mcolPositions = New Dictionary(Of String, IPositionManager)
		moPositionsLock = New ReaderWriterLockSlim()
	End Sub
#End Region

	''' <summary>
	''' Add position
	''' </summary>
	''' <param name="oPositionMgr"></param>
	''' <remarks></remarks>
	Private Sub AddPosition(ByVal oPositionMgr As IPositionManager) Implements IPositionCollection.AddPosition
		' The key is built before taking the lock to keep the write lock held briefly.
		Dim sKey As String
		sKey = Key(oPositionMgr.AccountName, _
		oPositionMgr.Symbol, _
		oPositionMgr.Country, _
		oPositionMgr.Exchange, _
		CType(oPositionMgr.SymbolType, enuSymbolType))
		Me.moPositionsLock.EnterWriteLock()
		Try
			' A duplicate key is ignored, so the first manager added for a key is kept.
			If Not Me.mcolPositions.ContainsKey(sKey) Then Me.mcolPositions.Add(sKey, oPositionMgr)
		Finally
			Me.moPositionsLock.ExitWriteLock()
		End Try
	End Sub
	''' <summary>
	''' Clear positions
	''' </summary>
	''' <remarks></remarks>
	Private Sub ClearPositions() Implements IPositionCollection.ClearPositions
		Me.moPositionsLock.EnterWriteLock()
		Try
			Me.mcolPositions.Clear()
		Finally
			Me.moPositionsLock.ExitWriteLock()
		End Try
	End Sub
	''' <summary>
	''' True if the collection contains a position, False otherwise
	''' </summary>
	''' <param name="sAccountName"></param>
	''' <param name="sSymbol"></param>
	''' <param name="sCountry"></param>
	''' <param name="sExchange"></param>
	''' <param name="nSymbolType"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function ContainsPosition(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean Implements IPositionCollection.ContainsPosition
		Dim sKey As String
		Dim result As Boolean
		sKey = Key(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
		Me.moPositionsLock.EnterReadLock()
		Try
			result = Me.mcolPositions.ContainsKey(sKey)
		Finally
			Me.moPositionsLock.ExitReadLock()
		End Try
		Return result
	End Function
	''' <summary>
	''' True if the collection contains a position, False otherwise
	''' </summary>
	''' <param name="sID"></param>
	''' <returns></returns>
	''' <remarks></remarks>
    Private Function ContainsPosition(ByVal sID As String) As Boolean Implements IPositionCollection.ContainsPosition
        Dim oReturn As IEnumerable(Of IPositionManager)

        'acquire read lock
        Me.moPositionsLock.EnterReadLock()

        'hit dictionary
        Try
            ' Matching ignores case (CompareMethod.Text).
            oReturn = (From IPositionManager In Me.mcolPositions.Values Where StrComp(IPositionManager.ID, sID, CompareMethod.Text) = 0 Select IPositionManager).ToList

        Finally
            'release read lock
            Me.moPositionsLock.ExitReadLock()
        End Try

        'check for any records
        If oReturn Is Nothing OrElse oReturn.Count <= 0 Then
            Return False
        End If
        Return True
    End Function
	''' <summary>
	''' Returns the positions matching sAccountName
	''' </summary>
	''' <param name="sAccountName"></param>
	''' <returns></returns>
	''' <remarks></remarks>
    Private Function PositionsByAccount(ByVal sAccountName As String) As List(Of IPositionManager) Implements IPositionCollection.PositionsByAccount
        Dim oReturn As List(Of IPositionManager) = New List(Of IPositionManager)
        Dim oTemp As IEnumerable(Of IPositionManager)

        'acquire read lock
        Me.moPositionsLock.EnterReadLock()

        'hit dictionary
        Try
            ' ToList runs the query while the read lock is held, so the result is a snapshot that
            ' later writers cannot change.
            oTemp = (From IPositionManager In Me.mcolPositions.Values Where StrComp(IPositionManager.AccountName, sAccountName, CompareMethod.Text) = 0 Select IPositionManager).ToList

        Finally
            'release read lock
            Me.moPositionsLock.ExitReadLock()
        End Try

        'check for any records
        If Not oTemp Is Nothing AndAlso oTemp.Count > 0 Then
            oReturn.AddRange(oTemp)
        End If

        Return oReturn
    End Function
	''' <summary>
	''' Removes the passed position object
	''' </summary>
	''' <param name="oPositionMgr"></param>
	''' <remarks></remarks>
	Private Sub RemovePosition(ByVal oPositionMgr As IPositionManager) Implements IPositionCollection.RemovePosition
		Dim sKey As String
		sKey = Key(oPositionMgr.AccountName, _
		oPositionMgr.Symbol, _
		oPositionMgr.Country, _
		oPositionMgr.Exchange, _
		CType(oPositionMgr.SymbolType, enuSymbolType))
		Me.moPositionsLock.EnterWriteLock()
		Try
			' The key comes from the passed object's fields, so any manager stored under the same
			' fields is removed, not only this instance.
			If Me.mcolPositions.ContainsKey(sKey) Then Me.mcolPositions.Remove(sKey)
		Finally
			Me.moPositionsLock.ExitWriteLock()
		End Try
	End Sub
	''' <summary>
	''' Number of active orders for a given account
	''' </summary>
	''' <param name="sAccountName"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function NumActive(ByVal sAccountName As String) As Integer Implements IPositionCollection.NumActive
        Dim nNumActive As Integer
        ' PositionsByAccount returns a copy, so the per-manager counts are read without holding
        ' the collection lock. An unknown account gives 0.
        For Each oPositionMgr As IPositionManager In Me.PositionsByAccount(sAccountName)
            nNumActive += oPositionMgr.NumActive
        Next
        Return nNumActive
	End Function
	''' <summary>
	''' Number of pending orders for a given account
	''' </summary>
	''' <param name="sAccountName"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function NumPending(ByVal sAccountName As String) As Integer Implements IPositionCollection.NumPending
        Dim nNumPending As Integer
        For Each oPositionMgr As IPositionManager In Me.PositionsByAccount(sAccountName)
            nNumPending += oPositionMgr.NumPending
        Next
        Return nNumPending
	End Function
	''' <summary>
	''' Returns the list of symbols for a given account
	''' </summary>
	''' <param name="sAccountName"></param>
	''' <param name="asSymbols"></param>
	''' <param name="asCountries"></param>
	''' <param name="asExchanges"></param>
	''' <param name="anSymbolTypes"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function GetSymbols(ByVal sAccountName As String, ByRef asSymbols As String(), ByRef asCountries As String(), ByRef asExchanges As String(), ByRef anSymbolTypes As enuSymbolType()) As Integer Implements IPositionCollection.GetSymbols
        Dim nNumSymbols As Integer
        For Each oPositionMgr As IPositionManager In Me.PositionsByAccount(sAccountName)
            ' The arrays grow by one per position. If the account has no positions, the caller's
            ' arrays are left unchanged and 0 is returned.
            ReDim Preserve asSymbols(nNumSymbols), asCountries(nNumSymbols), asExchanges(nNumSymbols), anSymbolTypes(nNumSymbols)
            asSymbols(nNumSymbols) = oPositionMgr.Symbol
            asCountries(nNumSymbols) = oPositionMgr.Country
            asExchanges(nNumSymbols) = oPositionMgr.Exchange
            anSymbolTypes(nNumSymbols) = oPositionMgr.SymbolType
            nNumSymbols += 1
        Next
        Return nNumSymbols
    End Function
	''' <summary>
	''' Position accessor
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Property Item(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As IPositionManager Implements IPositionCollection.Position
		Get
			Dim sKey As String
			sKey = Key(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
			Me.moPositionsLock.EnterReadLock()
			Try
				' The check and the fetch happen under one read lock, so no writer can remove the
				' key between them.
				If Me.mcolPositions.ContainsKey(sKey) Then
					Return Me.mcolPositions.Item(sKey)
				End If
				Return Nothing
			Finally
				Me.moPositionsLock.ExitReadLock()
			End Try
		End Get
		Set(ByVal Value As IPositionManager)
			Dim sKey As String
			sKey = Key(sAccountName, sSymbol, sCountry, sExchange, nSymbolType)
			Me.moPositionsLock.EnterWriteLock()
			Try
				If Me.mcolPositions.ContainsKey(sKey) Then
					' Only an existing key is replaced. An unknown key is silently ignored and
					' nothing is added.
					Me.mcolPositions.Item(sKey) = Value
				End If
			Finally
				Me.moPositionsLock.ExitWriteLock()
			End Try
		End Set
	End Property

    Private Property Item(ByVal sID As String) As IPositionManager Implements IPositionCollection.Position
        Get
            Dim oReturnList As IEnumerable(Of IPositionManager)

            'acquire read lock
            Me.moPositionsLock.EnterReadLock()

            'hit dictionary
            Try
                oReturnList = (From IPositionManager In Me.mcolPositions.Values Where StrComp(IPositionManager.ID, sID, CompareMethod.Text) = 0 Select IPositionManager).ToList
            Finally
                'release read lock
                Me.moPositionsLock.ExitReadLock()
            End Try

            'check for any records
            If Not oReturnList Is Nothing AndAlso oReturnList.Count > 0 Then
                ' If several managers share an ID, this returns whichever comes first in
                ' dictionary enumeration, and that order is not defined.
                Return oReturnList(0)
            End If
            Return Nothing

        End Get
        Set(ByVal Value As IPositionManager)
            Dim oTemp As IPositionManager = Nothing
            Dim oReturnList As IEnumerable(Of IPositionManager)

            'acquire read lock
            Me.moPositionsLock.EnterReadLock()

            'hit dictionary
            Try
                oReturnList = (From IPositionManager In Me.mcolPositions.Values Where StrComp(IPositionManager.ID, sID, CompareMethod.Text) = 0 Select IPositionManager).ToList

            Finally
                'release read lock
                Me.moPositionsLock.ExitReadLock()
            End Try

            'check for any records
            If Not oReturnList Is Nothing AndAlso oReturnList.Count > 0 Then
                oTemp = oReturnList(0)
            End If
            If Not oTemp Is Nothing Then
                With oTemp
                    ' This runs after the read lock is released because the keyed setter takes the
                    ' write lock, and ReaderWriterLockSlim throws if a thread holding a read lock
                    ' tries to enter the write lock. Value is stored under the matched position's
                    ' key, even if Value's own fields differ.
                    Me.Item(.AccountName, .Symbol, .Country, .Exchange, CType(.SymbolType, enuSymbolType)) = Value
                End With
            End If
        End Set
    End Property

	''' <summary>
	''' Positions
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Private ReadOnly Property Positions() As List(Of IPositionManager) Implements IPositionCollection.Positions
		Get
			Dim oReturn As New List(Of IPositionManager)
			Me.moPositionsLock.EnterReadLock()
			Try
				If Me.mcolPositions.Count > 0 Then
					' Values are copied into a new list, so callers can change the result without
					' touching the dictionary.
					oReturn.AddRange(Me.mcolPositions.Values)
				End If
			Finally
				Me.moPositionsLock.ExitReadLock()
			End Try
			Return oReturn
		End Get
	End Property
	''' <summary>
	''' Returns the entire list of subpositions
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Private ReadOnly Property SubPositions() As List(Of IPosition) Implements IPositionCollection.SubPositions
		Get
			Dim oGroupList As List(Of IPositionManager)
			Dim oReturnList As New List(Of IPosition)
			' Positions is a copy, so sub-positions are gathered outside the lock.
			oGroupList = Me.Positions
			For Each oGroup As IPositionManager In oGroupList
				For Each oPosition As IPosition In oGroup.Positions
					oReturnList.Add(oPosition)
				Next
			Next
			Return oReturnList
		End Get
	End Property
	''' <summary>
	''' Returns the entire list of subpositions
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Private ReadOnly Property SubPositionsVB6() As IPosition() Implements IPositionCollection.SubPositionsVB6
		Get
			' Bound -1 gives a zero-length array, so callers get an empty array rather than
			' Nothing.
			Dim asReturn(-1) As IPosition
			Dim oTemp As List(Of IPosition)
			oTemp = Me.SubPositions
			If oTemp.Count > 0 Then
				ReDim asReturn(0 To oTemp.Count - 1)
				oTemp.CopyTo(asReturn, 0)
			End If
			Return asReturn
		End Get
	End Property
	''' <summary>
	''' Returns the subpositions maching sAccountName
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Private ReadOnly Property SubPositions(ByVal sAccountName As String) As List(Of IPosition) Implements IPositionCollection.SubPositionsByAccount
		Get
			Dim oGroupList As List(Of IPositionManager)
			Dim oReturnList As New List(Of IPosition)
			oGroupList = Me.Positions
			For Each oGroup As IPositionManager In oGroupList

                ' Account matching ignores case, the same as PositionsByAccount.
                If StrComp(oGroup.AccountName, sAccountName, CompareMethod.Text) = 0 Then

                    For Each oPosition As IPosition In oGroup.Positions
                        oReturnList.Add(oPosition)
                    Next

                End If

            Next
			Return oReturnList
		End Get
	End Property
	''' <summary>
	''' Returns the subpositions maching sAccountName
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Private ReadOnly Property SubPositionsVB6(ByVal sAccountName As String) As IPosition() Implements IPositionCollection.SubPositionsByAccountVB6
		Get
			' Bound -1 gives a zero-length array when the account has no sub-positions.
			Dim asReturn(-1) As IPosition
			Dim oTemp As List(Of IPosition)
			oTemp = Me.SubPositions(sAccountName)
			If oTemp.Count > 0 Then
				ReDim asReturn(0 To oTemp.Count - 1)
				oTemp.CopyTo(asReturn, 0)
			End If
			Return asReturn
		End Get
	End Property
	''' <summary>
	''' Number of positions in the group
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Private ReadOnly Property NumPositions() As Integer Implements IPositionCollection.NumPositions
		Get
			Me.moPositionsLock.EnterReadLock()
			Try
				' The Finally block still releases the lock after the Return.
				Return Me.mcolPositions.Count
			Finally
				Me.moPositionsLock.ExitReadLock()
			End Try
		End Get
	End Property
	''' <summary>
	''' Number of positions in the collection maching the given account name
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Private ReadOnly Property NumPositions(ByVal sAccountName As String) As Integer Implements IPositionCollection.NumPositionsByAccount
		Get
			Dim oPositionColl As List(Of IPositionManager)
			oPositionColl = Me.PositionsByAccount(sAccountName)
			Return oPositionColl.Count
		End Get
	End Property
	''' <summary>
	''' Generates a key from fields
	''' </summary>
	''' <param name="sAccountName"></param>
	''' <param name="sSymbol"></param>
	''' <param name="sCountry"></param>
	''' <param name="sExchange"></param>
	''' <param name="nSymbolType"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function Key(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
		' Example: ("ACC1", "MSFT", "US", "NASDAQ", symbol type with value 2) gives
		' "ACC1-MSFT-US-NASDAQ-2". The symbol type is stored as its integer value, not its name.
		Return sAccountName & "-" & sSymbol & "-" & sCountry & "-" & sExchange & "-" & CInt(nSymbolType)
	End Function

End Class
