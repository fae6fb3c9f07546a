' Stores historical positions in an ArrayList it inherits and exposes them through
' IPositionHistoryList, with index-checked access, field-based lookup, and filtering by account or
' by exit date. Adds, clears and removals go straight to the base list. The queries copy matching
' items into new IPosition arrays, so callers never get the list itself. Date filtering compares
' only the date part of each ExitDate.
Option Strict Off
Option Explicit On

Imports ZenveLor
Public Class CPositionHistoryList

    Inherits System.Collections.ArrayList
    Implements IPositionHistoryList

#Region "IPositionHistoryList Implimentation"

    ' IPositionList, derived from, not implimentation


    Private Sub ClearPositions() Implements IPositionHistoryList.ClearPositions
        MyBase.Clear()
    End Sub

    ''' <summary>
    ''' Returns the index the base ArrayList assigned, which is the new item's place at the end of
    ''' the list.
    ''' </summary>
    Private Function IPositionHistoryList_AddPosition(ByVal oHistPosition As IPosition) As Integer Implements IPositionHistoryList.AddPosition

        Return MyBase.Add(oHistPosition)

    End Function

    Private Sub IPositionHistoryList_RemovePosition(ByVal oHistPosition As IPosition) Implements IPositionHistoryList.RemovePosition
        ' ArrayList.Remove uses Equals, so it removes the first matching element and does nothing
        ' if none matches. Unlike IndexOfPosition, it does not compare fields.
        MyBase.Remove(oHistPosition)
    End Sub


    Private Sub IPositionHistoryList_RemovePositionAt(ByVal nIndex As Integer) Implements IPositionHistoryList.RemovePositionAt
        With Me
            ' An out-of-range index is ignored rather than raising an exception.
            If .ValidIndex(nIndex) Then MyBase.RemoveAt(nIndex)
        End With
    End Sub

    Private Function IPositionHistoryList_IndexOfPosition(ByVal oHistPosition As IPosition) As Integer Implements IPositionHistoryList.IndexOfPosition
        With Me
            If .Count > 0 Then
                Dim lLoop As Integer
                Dim oHistPos As IPosition

                For lLoop = 0 To .Count - 1
                    oHistPos = CType(MyBase.Item(lLoop), IPosition)
                    ' Two positions match when account, symbol, country and exchange agree
                    ' ignoring case, and symbol type, entry date and exit date are equal. The
                    ' first match's index is returned, or -1 if none matches.
                    If (StrComp(oHistPos.AccountName, oHistPosition.AccountName, CompareMethod.Text) = 0 And _
                    StrComp(oHistPos.Symbol, oHistPosition.Symbol, CompareMethod.Text) = 0 And _
                    StrComp(oHistPos.Country, oHistPosition.Country, CompareMethod.Text) = 0 And _
                    StrComp(oHistPos.Exchange, oHistPosition.Exchange, CompareMethod.Text) = 0 And _
                    oHistPos.SymbolType = oHistPosition.SymbolType And _
                    oHistPos.EntryDate = oHistPosition.EntryDate And _
                    oHistPos.ExitDate = oHistPosition.ExitDate) Then
                        Return lLoop
                    End If
                Next
            End If
            Return -1
        End With

    End Function

    Private Function IPositionHistoryList_PositionsByAccount(ByVal sAccountName As String) As IPosition() Implements IPositionHistoryList.PositionsByAccount

        ' Passes the noon time literal, which the overload below treats as no closed date, so
        ' every position for the account is returned.
        Return DirectCast(IPositionHistoryList_PositionsByAccount(sAccountName, #12:00:00 PM#), IPosition())

    End Function

    Private Function IPositionHistoryList_PositionsByAccount(ByVal sAccountName As String, ByVal dClosedDate As Date) As IPosition() Implements IPositionHistoryList.PositionsByAccount

        Dim ahistPosition() As IPosition = {}
        Dim lCount As Integer

        Dim bUseClosedDate As Boolean

        bUseClosedDate = If(dClosedDate <> #12:00:00 PM#, True, False)

        With Me
            If bUseClosedDate = True Then
                Dim oHistPosition As IPosition

                For Each oHistPosition In Me
                    ' CompareTo is case-sensitive here, unlike the StrComp matches elsewhere, so
                    ' account names must match in case.
                    If oHistPosition.AccountName.CompareTo(sAccountName) = 0 Then
                        ' ExitDate.Date drops the time of day before comparing with dClosedDate.
                        If oHistPosition.ExitDate.Date = dClosedDate Then
                            ' The array grows one element per match; with no matches, the empty
                            ' array from the declaration is returned.
                            ReDim Preserve ahistPosition(lCount)
                            ahistPosition(lCount) = oHistPosition
                            lCount = lCount + 1
                        End If
                    End If
                Next oHistPosition
            Else
                Dim oHistPosition As IPosition

                For Each oHistPosition In Me
                    If oHistPosition.AccountName.CompareTo(sAccountName) = 0 Then
                        ReDim Preserve ahistPosition(lCount)
                        ahistPosition(lCount) = oHistPosition
                        lCount = lCount + 1
                    End If
                Next oHistPosition
            End If
        End With

        Return ahistPosition
    End Function

    Private Property IPositionHistoryList_Item(ByVal nIndex As Integer) As IPosition Implements IPositionHistoryList.Position
        Get

            If ValidIndex(nIndex) Then
                Return DirectCast(MyBase.Item(nIndex), IPosition)
            Else
                Return Nothing
            End If

        End Get
        Set(ByVal newValue As IPosition)
            ' Unlike the getter, this has no ValidIndex check, so a bad index reaches ArrayList's
            ' own range check and throws.
            MyBase.Item(nIndex) = newValue
        End Set
    End Property


    Private ReadOnly Property Positions() As IPosition() Implements IPositionHistoryList.Positions
        Get

            ' ToArray with the IPosition type builds a new typed array, separate from the list.
            Return DirectCast(MyBase.ToArray(GetType(IPosition)), IPosition())

        End Get
    End Property

    Private ReadOnly Property PositionsByDate(ByVal dClosedDate As Date) As IPosition() Implements IPositionHistoryList.Positions
        Get
            Return GetPositionsByDate(dClosedDate, Me)
        End Get
    End Property


    Private ReadOnly Property NumPositions() As Integer Implements IPositionHistoryList.NumPositions
        Get

            Return MyBase.Count

        End Get
    End Property

#End Region

#Region "Local Functions"
    Private Function GetPositionsByDate(ByVal dClosedDate As Date, ByVal oFullList As ArrayList) As IPosition()

        Dim aPositions() As IPosition = {}

        If oFullList.Count = 0 Then Return aPositions

        ' Filters a copy so the list itself is left unchanged.
        Dim oTempList As New ArrayList(oFullList)
        Dim lLoop As Integer

        ' Walks backward so removing an element never shifts the ones not yet checked. With 3
        ' items where index 1 fails, RemoveAt(1) moves index 2 down, but index 2 has already been
        ' checked.
        For lLoop = oTempList.Count - 1 To 0 Step -1
            If CType(oTempList.Item(lLoop), IPosition).ExitDate.Date <> dClosedDate Then
                oTempList.RemoveAt(lLoop)
            End If
        Next lLoop

        If oTempList.Count = 0 Then Return aPositions

        ReDim aPositions(oTempList.Count - 1)
        aPositions = DirectCast(oTempList.ToArray(GetType(IPosition)), IPosition())

        Return aPositions

    End Function

    Private Function ValidIndex(ByVal nIndex As Integer) As Boolean
        With Me
            ' True only for 0 <= nIndex < Count, so 0 to 2 when Count is 3, and always False on an
            ' empty list.
            ValidIndex = .Count > nIndex And nIndex >= 0
        End With
    End Function

#End Region

End Class
