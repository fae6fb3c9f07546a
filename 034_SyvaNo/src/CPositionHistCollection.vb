' Keeps a lock-protected dictionary of position managers keyed by each manager's ID, and answers
' queries over it by account, by underlyer and by entry date. Every member that touches the
' dictionary takes the ReaderWriterLockSlim: writes take it exclusively and reads share it. Read
' queries copy what they need into a new list before releasing the lock. The sub-position queries
' build on the Positions snapshot and then walk each manager's own Positions, and the VB6 variants
' turn those lists into plain arrays. Members are private and reached only through
' IPositionHistCollection, and the class derives from MarshalByRefObject so remoting callers use
' it by reference.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports System.Threading

Public Class CPositionHistCollection
	Inherits MarshalByRefObject
	Implements IPositionHistCollection

#Region "Local Variables"
    ''' <summary>
    ''' Keyed by IPositionManager.ID, with one entry per ID, so a second manager whose ID is already
    ''' present is never stored.
    ''' </summary>
    Private mcolPositions As Generic.Dictionary(Of String, IPositionManager)
    ''' <summary>
    ''' Guards every read and write of mcolPositions. Each use pairs Enter with Exit in a Finally,
    ''' so an exception inside never leaves the lock held.
    ''' </summary>
    Private moPositionsLock As ReaderWriterLockSlim

#End Region

#Region "IPositionHistCollection Implimentation"
    Private Sub AddPosition(ByVal oPositionMgr As IPositionManager) Implements IPositionHistCollection.AddPosition
        moPositionsLock.EnterWriteLock()

        Try
            ' Duplicate IDs are ignored silently, so the first manager added for an ID is kept and
            ' a later one does not replace it. Replacing an entry goes through the Position setter
            ' instead.
            If mcolPositions.ContainsKey(oPositionMgr.ID) = False Then
                'don't force a particular collection type...
                mcolPositions.Add(oPositionMgr.ID, oPositionMgr)
            End If
        Finally
            moPositionsLock.ExitWriteLock()
        End Try
    End Sub

    Private Sub ClearPositions() Implements IPositionHistCollection.ClearPositions
        moPositionsLock.EnterWriteLock()

        Try
            mcolPositions.Clear()
        Finally
            moPositionsLock.ExitWriteLock()
        End Try
    End Sub

    Private Function ContainsPosition(ByVal sID As String) As Boolean Implements IPositionHistCollection.ContainsPosition
        moPositionsLock.EnterReadLock()

        Try
            Return mcolPositions.ContainsKey(sID)
        Finally
            moPositionsLock.ExitReadLock()
        End Try
    End Function

    ''' <summary>
    ''' Matches account names with StrComp in Text mode, so "ACC1" and "acc1" both match. An unknown
    ''' account gives an empty list, never Nothing.
    ''' </summary>
    Private Function PositionsByAccount(ByVal sAccountName As String) As System.Collections.Generic.List(Of IPositionManager) Implements IPositionHistCollection.PositionsByAccount
        Dim PMList As List(Of IPositionManager) = New List(Of IPositionManager)
        '  Protects the keys collection from being corrupted...
        moPositionsLock.EnterReadLock()

        Dim filtered As IEnumerable(Of IPositionManager)
        ' ToList materializes the matches while the read lock is held, so the deferred LINQ query
        ' never enumerates the dictionary after the lock is released.
        Try
            ' for each PositionManager
            filtered = _
              (From pMgr In mcolPositions.Values _
               Where (StrComp(pMgr.AccountName, sAccountName, CompareMethod.Text) = 0) _
               Select pMgr).ToList
        Finally
            'so other threads may read it
            moPositionsLock.ExitReadLock()
        End Try

        If Not filtered Is Nothing AndAlso filtered.Count > 0 Then
            PMList.AddRange(filtered)
        End If

        Return PMList

    End Function

    Private Sub RemovePosition(ByVal oPositionMgr As IPositionManager) Implements IPositionHistCollection.RemovePosition
        moPositionsLock.EnterWriteLock()
        Try
            ' Removal is by ID, so the entry for that ID is removed even when it holds a different
            ' instance than the one passed in. An absent ID is a no-op.
            If mcolPositions.ContainsKey(oPositionMgr.ID) = True Then
                mcolPositions.Remove(oPositionMgr.ID)
            End If
        Finally
            moPositionsLock.ExitWriteLock()
        End Try
    End Sub

    ''' <summary>
    ''' Builds parallel arrays of distinct symbols for an account and returns how many were written.
    ''' Country, exchange and type are taken from the first manager seen for each symbol. The arrays
    ''' grow one slot per new symbol with ReDim Preserve; if nothing matches, they are left as the
    ''' caller passed them and 0 is returned.
    ''' </summary>
    Private Function GetSymbols(ByVal sAccountName As String, ByRef asSymbols() As String, ByRef asCountries() As String, ByRef asExchanges() As String, ByRef anSymbolTypes() As enuSymbolType) As Integer Implements IPositionHistCollection.GetSymbols
        Dim symColl As New System.Collections.Specialized.StringCollection
        Dim posn As Integer

        Dim oPM As IPositionManager

        For Each oPM In PositionsByAccount(sAccountName)
            ' StringCollection.Contains compares case-sensitively, unlike the account match. For
            ' managers with symbols AAA, BBB, AAA the third is skipped, posn ends at 2 and the
            ' arrays hold indexes 0 and 1.
            If Not symColl.Contains(oPM.Symbol) Then
                ReDim Preserve asSymbols(posn)
                ReDim Preserve asCountries(posn)
                ReDim Preserve asExchanges(posn)
                ReDim Preserve anSymbolTypes(posn)
                asSymbols(posn) = oPM.Symbol
                asCountries(posn) = oPM.Country
                asExchanges(posn) = oPM.Exchange
                anSymbolTypes(posn) = oPM.SymbolType
                posn = posn + 1
                symColl.Add(oPM.Symbol)
            End If
        Next

        Return posn

    End Function

    Private Property IPositionHistCollection_Item(ByVal sID As String) As IPositionManager Implements IPositionHistCollection.Position
        Get

            moPositionsLock.EnterReadLock()

            Try
                ' An unknown ID yields Nothing rather than the KeyNotFoundException the dictionary
                ' indexer would throw.
                If mcolPositions.ContainsKey(sID) Then
                    IPositionHistCollection_Item = mcolPositions.Item(sID)
                Else
                    IPositionHistCollection_Item = Nothing
                End If
            Finally
                moPositionsLock.ExitReadLock()
            End Try

        End Get
        Set(ByVal newValue As IPositionManager)

            moPositionsLock.EnterWriteLock()

            Try
                ' The setter only replaces an existing entry. Assigning to an unknown ID does
                ' nothing, so new managers must go through AddPosition.
                If mcolPositions.ContainsKey(sID) Then
                    mcolPositions.Item(sID) = newValue
                End If
            Finally
                moPositionsLock.ExitWriteLock()
            End Try

        End Set
    End Property

    ''' <summary>
    ''' Returns a new list copied under the read lock, so callers can iterate or change it without
    ''' holding the lock or touching the dictionary.
    ''' </summary>
    Private ReadOnly Property Positions() As Generic.List(Of IPositionManager) Implements IPositionHistCollection.Positions
        Get
            Dim PMList As List(Of IPositionManager) = New List(Of IPositionManager)

            moPositionsLock.EnterReadLock()

            Try
                If mcolPositions.Count > 0 Then
                    PMList.AddRange(mcolPositions.Values)
                End If
            Finally
                moPositionsLock.ExitReadLock()
            End Try

            Return PMList
        End Get
    End Property

    Private ReadOnly Property SubPositions() As Generic.List(Of IPosition) Implements IPositionHistCollection.SubPositions
        Get
            Dim allSubPositions As List(Of IPosition) = New List(Of IPosition)

            ' Only the list of managers is taken under the lock; each manager's Positions is then
            ' enumerated without it.
            Dim allPositions As List(Of IPositionManager) = Positions

            Dim subPosition As IPosition
            For Each pMgr In allPositions
                For Each subPosition In pMgr.Positions
                    allSubPositions.Add(subPosition)
                Next
            Next

            Return allSubPositions
        End Get
    End Property

    Private ReadOnly Property SubPositionsVB6() As IPosition() Implements IPositionHistCollection.SubPositionsVB6
        Get
            ' Starts as an empty array so callers get a zero-length array, not Nothing, when there
            ' are no sub-positions. Otherwise ReDim takes Count - 1 as the upper bound, so 3 items
            ' give indexes 0 to 2.
            Dim positions() As IPosition = New IPosition() {}
            Dim subPositions As System.Collections.Generic.List(Of IPosition) = SubPositions

            If subPositions.Count > 0 Then
                ReDim positions(subPositions.Count - 1)
                subPositions.CopyTo(positions, 0)
            End If

            Return positions
        End Get
    End Property

    Private ReadOnly Property posn_Item(ByVal sAccountName As String) As System.Collections.Generic.List(Of IPosition) Implements IPositionHistCollection.SubPositionsByAccount
        Get
            Dim allSubPositions As List(Of IPosition) = New List(Of IPosition)

            Dim allPositions As List(Of IPositionManager) = Positions

            For Each pMgr In allPositions
                ' Uses the same case-insensitive account match as PositionsByAccount, but applies
                ' it to the full snapshot instead of calling that method.
                If StrComp(pMgr.AccountName, sAccountName, CompareMethod.Text) = 0 Then
                    For Each subPosition In pMgr.Positions
                        allSubPositions.Add(subPosition)
                    Next subPosition
                End If
            Next pMgr

            Return allSubPositions

        End Get
    End Property

    Private ReadOnly Property posnVB6_Item(ByVal sAccountName As String) As IPosition() Implements IPositionHistCollection.SubPositionsByAccountVB6
        Get
            ' Follows the same empty-array rule as SubPositionsVB6, over the account-filtered
            ' list.
            Dim positions() As IPosition = {}
            Dim subPositions As List(Of IPosition) = Me.posn_Item(sAccountName)

            If subPositions.Count > 0 Then
                ReDim positions(subPositions.Count - 1)
                subPositions.CopyTo(positions, 0)
            End If

            Return positions
        End Get
    End Property


    Private ReadOnly Property mstch_Item(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As System.Collections.Generic.List(Of IPosition) Implements IPositionHistCollection.SubPositionsByUnderlyer
        Get
            Dim allSubPositions As List(Of IPosition) = New List(Of IPosition)

            Dim allPositions As List(Of IPositionManager) = Positions

            For Each pMgr In allPositions
                ' All five parts of the underlyer must match: the four strings case-insensitively
                ' and the symbol type exactly.
                If StrComp(pMgr.AccountName, sAccountName, CompareMethod.Text) = 0 AndAlso
                    StrComp(pMgr.Symbol, sSymbol, CompareMethod.Text) = 0 AndAlso
                    StrComp(pMgr.Country, sCountry, CompareMethod.Text) = 0 AndAlso
                    StrComp(pMgr.Exchange, sExchange, CompareMethod.Text) = 0 AndAlso
                    pMgr.SymbolType = nSymbolType Then
                    For Each subPosition In pMgr.Positions
                        allSubPositions.Add(subPosition)
                    Next subPosition
                End If
            Next pMgr

            Return allSubPositions

        End Get
    End Property

    ''' <summary>
    ''' Overload of SubPositionsByUnderlyer that also drops sub-positions entered before dStartDate.
    ''' </summary>
    Private ReadOnly Property mstt_Item(ByVal sAccountName As String, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dStartDate As Date) As System.Collections.Generic.List(Of IPosition) Implements IPositionHistCollection.SubPositionsByUnderlyer
        Get
            Dim allSubPositions As List(Of IPosition) = New List(Of IPosition)

            Dim allPositions As List(Of IPositionManager) = Positions

            For Each pMgr In allPositions
                If StrComp(pMgr.AccountName, sAccountName, CompareMethod.Text) = 0 AndAlso
                    StrComp(pMgr.Symbol, sSymbol, CompareMethod.Text) = 0 AndAlso
                    StrComp(pMgr.Country, sCountry, CompareMethod.Text) = 0 AndAlso
                    StrComp(pMgr.Exchange, sExchange, CompareMethod.Text) = 0 AndAlso
                    pMgr.SymbolType = nSymbolType Then
                    For Each subPosition In pMgr.Positions
                        ' The bound is inclusive, so a sub-position whose EntryDate equals
                        ' dStartDate is kept.
                        If subPosition.EntryDate >= dStartDate Then
                            allSubPositions.Add(subPosition)
                        End If
                    Next subPosition
                End If
            Next pMgr

            Return allSubPositions

        End Get
    End Property

    Private ReadOnly Property NumPositions() As Integer Implements IPositionHistCollection.NumPositions
        Get
            moPositionsLock.EnterReadLock()

            Try
                Return mcolPositions.Count
            Finally
                moPositionsLock.ExitReadLock()
            End Try
        End Get
    End Property

    Private ReadOnly Property NumPositionsByAccount(ByVal sAccountName As String) As Integer Implements IPositionHistCollection.NumPositionsByAccount
        Get
            ' Counts managers, not sub-positions, using the same case-insensitive account match.
            Dim positionManagersForAccount As List(Of IPositionManager) = Me.PositionsByAccount(sAccountName)
            Return positionManagersForAccount.Count
        End Get
    End Property
#End Region

#Region "Local Functions"

#End Region

    Public Sub New()
        MyBase.New()
        ' Both the dictionary and its lock are created here, and every other member assumes they
        ' exist.
        mcolPositions = New Generic.Dictionary(Of String, IPositionManager)
        moPositionsLock = New ReaderWriterLockSlim()
    End Sub

End Class
