' Holds one account's balances, buying-power figures and positions keyed by symbol, and converts
' them to and from delimited text. ValidAccountData checks the header segment of incoming account
' text against the field count and number or date formats required for each creation source.
' CreateMsg writes a ';'-separated header, then a ChrW(2), then each position's own message joined
' by ChrW(3). Every member that reads or changes the positions collection takes moLockPositions;
' the totals, the message and the open/closed split first copy the collection under a read lock
' and then work on the copy with the lock released. GetOpenClosedPositions replays each position's
' fills to split it into closed round trips and an open remainder, and
' RealizedProfitLossCalculated sums realized P/L over that split.
Option Strict On
Option Explicit On

Imports System.Threading
Imports System.Globalization
Imports System.Text
Imports System.Runtime.InteropServices

Imports ZenveLor
Imports VelnoMex
Imports SyvaNo

Public Class CGXTAccount
    ''' <summary>
    ''' Only the header segment is checked, meaning the text before the first ChrW(2); the position
    ''' segments after it are ignored. The result is True when the checks for nDataSource pass,
    ''' otherwise False with the reason in sErrorMsg. A source that matches none of the branches
    ''' below gets no checks at all and passes.
    ''' </summary>
    Public Shared Function ValidAccountData(ByVal sAccountData As String, ByVal nDataSource As CFixServer.enuCreationSource, ByRef sErrorMsg As String) As Boolean
        ' Declared outside the Try because the Catch filter fills it ByRef and the handler then
        ' appends it to the logged stack. Variables declared inside the Try would not be in scope
        ' there.
        Dim sNativeInfo As String = String.Empty
        Try
            Dim sDelim() As String
            Dim sFields() As String
            Dim nField As Int32
            Dim dVal As Double
            Dim dtVal As Date
            Dim cFieldSeparator As Char
            ' Cleared first so that a True result never carries a message left over from an
            ' earlier call.
            sErrorMsg = ""
            'IBFTP uses | delimiter while VT Messages use the ; delimiter
            If (nDataSource = CFixServer.enuCreationSource.enuIBFTP) Or (nDataSource = CFixServer.enuCreationSource.enuIBFTP_AccountMargin) Then
                cFieldSeparator = "|"c
            Else
                cFieldSeparator = ";"c
            End If

            'split into delimited array elements
            sDelim = sAccountData.Split(ChrW(2))

            'take the first element delimited with \2
            sFields = sDelim(0).Split(cFieldSeparator)
            'trap for enough elements in sFields array
            If nDataSource = CFixServer.enuCreationSource.enuFixMessage Then
                ' This source has only a lower bound. A header written by CreateMsg splits into 31
                ' fields, because the ';' before ChrW(2) adds an empty last one. In that layout, 8
                ' is the position total, 9 is cash, 10 to 14 and 17 to 19 are copied masFields
                ' text, 15 is overnight buying power and 16 is total equity.
                If sFields.Length < 23 Then
                    sErrorMsg = "Too few fields. Expected at least 23. " & _
                        "Received only: " & sFields.Length & _
                        " fields."
                    Return False
                End If
                'validate existence of numeric fields (Field Indexes: 8 - 19)
                For nField = 8 To 19
                    ' Numbers are read with goUSCulture, the same culture CreateMsg uses to
                    ' write them, so the result does not depend on machine settings.
                    If Double.TryParse(sFields(nField), NumberStyles.Float Or NumberStyles.AllowThousands, goUSCulture, dVal) = False Then
                        ' The first bad field ends the check, so later fields are not examined and
                        ' only one error is reported.
                        sErrorMsg = "Field " & nField & " ('" & sFields(nField) & "') cannot be converted to a double."
                        Return False
                    End If
                Next nField

            ElseIf nDataSource = CFixServer.enuCreationSource.enuSOD Then

                If sFields.Length <> 21 Then
                    sErrorMsg = "Invalid number of fields. Expected 21. " & _
                        "Received: " & sFields.Length & _
                        " fields."
                    Return False
                End If

                'validate existence of numeric fields (Field Indexes: 8 - 19)
                For nField = 8 To 19
                    If Double.TryParse(sFields(nField), NumberStyles.Float Or NumberStyles.AllowThousands, goUSCulture, dVal) = False Then
                        sErrorMsg = "Field " & nField & " ('" & sFields(nField) & "') cannot be converted to a double."
                        Return False
                    End If
                Next nField
            ElseIf nDataSource = CFixServer.enuCreationSource.enuMTS Then
                ' This source needs exactly 32 fields. Numbers are required at 6 to 24 except 22,
                ' and a date is required at 26.
                If sFields.Length <> 32 Then
                    sErrorMsg = "Invalid number of fields. Expected 32. " & _
                        "Received: " & sFields.Length & _
                        " fields."
                    Return False
                End If

                'validate existence of numeric fields (Field Indexes: 6 - 24, except 22)
                For nField = 6 To 24
                    ' Index 22 is the only field in the 6 to 24 range that may hold non-numeric
                    ' text.
                    If nField <> 22 Then
                        If Double.TryParse(sFields(nField), NumberStyles.Float Or NumberStyles.AllowThousands, goUSCulture, dVal) = False Then
                            sErrorMsg = "Field " & nField & " ('" & sFields(nField) & "') cannot be converted to a double."
                            Return False
                        End If
                    End If
                Next nField
                'validate existence of date fields (Field Index: 26)
                If Date.TryParseExact(sFields(26), "MM/dd/yyyy", goUSCulture, DateTimeStyles.AssumeLocal, dtVal) = False Then
                    sErrorMsg = "Field 26 ('" & sFields(26) & "') cannot be converted to a date."
                    Return False
                End If
            ElseIf nDataSource = CFixServer.enuCreationSource.enuIBFTP Then
                ' This source uses '|' as separator and needs exactly 19 fields.
                If sFields.Length <> 19 Then
                    sErrorMsg = "Invalid number of fields. Expected 19. " & _
                        "Received: " & sFields.Length & _
                        " fields."
                    Return False
                End If
                'Validate Account number
                If sFields(1).Length < 4 Then
                    sErrorMsg = "Invalid account number length (" & sFields(1).Length & "): '" & sFields(1) & "'"
                    Return False
                End If
                'validate existence of numeric fields (Field Indexes: 3 - 17)
                For nField = 3 To 17
                    If nField <> 22 Then
                        If Double.TryParse(sFields(nField), NumberStyles.Float Or NumberStyles.AllowThousands, goUSCulture, dVal) = False Then
                            sErrorMsg = "Field " & nField & " ('" & sFields(nField) & "') cannot be converted to a double."
                            Return False
                        End If
                    End If
                Next nField

            ElseIf nDataSource = CFixServer.enuCreationSource.enuIBFTP_AccountMargin Then
                ' The margin variant checks only the field count and the account-number length;
                ' none of its fields are parsed as numbers.
                If sFields.Length <> 21 Then
                    sErrorMsg = "Invalid number of fields. Expected 21. " & _
                        "Received: " & sFields.Length & _
                        " fields."
                    Return False
                End If
                'Validate Account number
                If sFields(1).Length < 4 Then
                    sErrorMsg = "Invalid account number length (" & sFields(1).Length & "): '" & sFields(1) & "'"
                    Return False
                End If
            End If

            'If we make it here, everything checks out!
            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            'means we caught CLR exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    'THREADING: DOESN'T MUST BE DONE IN LOCK BLOCK

    Public Function CreateMsg(ByVal bRT As Boolean, ByVal bDecodeOrderID As Boolean) As String
        Dim sNativeInfo As String = String.Empty
        Try
            'Use the dictionary (to maintain performance while minimizing lock time)
            'Enclosed portion must be minimized for performance!
            Dim colPositions As Dictionary(Of String, CGXTPosition)
            Dim dTotalLongPositionValue As Double
            Dim dTotalShortPositionValue As Double
            Dim oPosition As CGXTPosition
            ' Pre-sizes the builder to 10% above the last positions segment; for example, an
            ' mnCapacity of 2000 gives 2200. A capacity of 0 is allowed, and the builder then
            ' simply grows as it is appended to.
            Dim sbMsg As New StringBuilder(CInt(Me.mnCapacity * 1.1))

            moLockPositions.EnterReadLock()
            Try
                ' The copy is made under the read lock and iterated after the lock is released. A
                ' position added or removed after this line is therefore not in the message. This
                ' copy uses the default comparer, unlike the case-insensitive copies in the other
                ' members.
                colPositions = New Dictionary(Of String, CGXTPosition)(mcolPositions)
            Finally
                moLockPositions.ExitReadLock()
            End Try

            For Each oPosition In colPositions.Values
                ' ChrW(3) goes only between position messages, never before the first or after the
                ' last, giving P1, ChrW(3), P2.
                If sbMsg.Length > 0 Then
                    sbMsg.Append(ChrW(3))
                End If
                ' Each position's CreateMsg is called with no lock held on this account.
                sbMsg.Append(oPosition.CreateMsg(True, True, bRT, bDecodeOrderID))
            Next
            ' Only the length of the positions segment is kept, not the full returned string, and
            ' it becomes the size hint for the next call.
            Me.mnCapacity = sbMsg.Length

            ' Despite the variable's name, this is the bRT True value of long plus short
            ' positions. Zero-quantity positions are left out by both helpers. For example, values
            ' of 5000 and 2000 give 7000, which is written as header field 8.
            dTotalLongPositionValue = Me.TotalLongPositionValue(True) + Me.TotalShortPositionValue(True)
            ' This is the same sum with bRT False, written as header field 29 just before the
            ' ChrW(2).
            dTotalShortPositionValue = Me.TotalLongPositionValue(False) + Me.TotalShortPositionValue(False)

            ' After splitting on ';', field 0 is "ACCOUNT", then come office, rep, correspondent
            ' and account at 1 to 4, two empty fields at 5 and 6, and currency at 7. Fields 10 to
            ' 14 and 17 to 20 are masFields copied at the same index, so masFields needs at least
            ' 21 elements. Fields 21 to 23 are buying power, 24 and 25 the multipliers, 26 and 27
            ' realized P/L and delta equity, and 28 the cost basis. Doubles are written with
            ' goUSCulture so that ValidAccountData can read them back.
            Return "ACCOUNT;" & Me.msOfficeCode & ";" & Me.msRepCode & ";" & Me.msCorrespondentCode & ";" & Me.msAccountNumber & ";;;" & Me.msCurrencyCode & ";" & _
                dTotalLongPositionValue.ToString(goUSCulture) & ";" & Me.mdCurrentCash.ToString(goUSCulture) & ";" & _
                Me.masFields(10) & ";" & Me.masFields(11) & ";" & Me.masFields(12) & ";" & Me.masFields(13) & ";" & Me.masFields(14) & ";" & _
                Me.mdBuyingPowerOvernightBeginning.ToString(goUSCulture) & ";" & Me.mdTotalEquity.ToString(goUSCulture) & ";" & _
                Me.masFields(17) & ";" & Me.masFields(18) & ";" & Me.masFields(19) & ";" & Me.masFields(20) & ";" & _
                Me.mdBuyingPowerDayTradingBeginning.ToString(goUSCulture) & ";" & Me.mdBuyingPowerOvernightCurrent.ToString(goUSCulture) & ";" & Me.mdBuyingPowerDayTradingCurrent.ToString(goUSCulture) & ";" & _
                Me.mnDayTradeMultiplier & ";" & Me.mnOvernightMultiplier & ";" & _
                Me.mdRealizedProfitLoss.ToString(goUSCulture) & ";" & Me.mdRealizedDeltaEquity.ToString(goUSCulture) & ";" & Me.msCostBasis & ";" & _
                dTotalShortPositionValue.ToString(goUSCulture) & ";" & ChrW(2) & sbMsg.ToString
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            'means we caught CLR exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' SortedList.Add throws on a symbol that is already present, so a second position for the same
    ''' symbol is rejected rather than replacing the first. A Nothing oPosition throws when its
    ''' Symbol is read.
    ''' </summary>
    Public Sub AddPosition(ByVal oPosition As CGXTPosition)
        Dim sNativeInfo As String = String.Empty
        Try
            moLockPositions.EnterWriteLock()
            Try
                mcolPositions.Add(oPosition.Symbol, oPosition)
            Finally
                moLockPositions.ExitWriteLock()
            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            'means we caught CLR exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
    Public Sub RemovePosition(ByVal oPosition As CGXTPosition)
        Dim sNativeInfo As String = String.Empty
        Try
            moLockPositions.EnterWriteLock()
            Try
                ' Remove returns False for a missing key instead of throwing, so removing an
                ' absent symbol does nothing. The entry is matched by Symbol alone, so whichever
                ' position holds that key is removed, even if it is not this instance.
                mcolPositions.Remove(oPosition.Symbol)
            Finally
                moLockPositions.ExitWriteLock()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            'means we caught CLR exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Function PositionExists(ByVal sSymbol As String) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try
            moLockPositions.EnterReadLock()
            Try
                ' Returning inside the Try still runs the Finally, which releases the lock after
                ' the result has been read.
                Return mcolPositions.ContainsKey(sSymbol)
            Finally
                moLockPositions.ExitReadLock()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            'means we caught CLR exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing for an unknown symbol instead of throwing. ContainsKey and the indexer run
    ''' under one read lock, so the entry cannot be removed between the two calls.
    ''' </summary>
    Public Function Position(ByVal sSymbol As String) As CGXTPosition
        Dim sNativeInfo As String = String.Empty
        Try
            moLockPositions.EnterReadLock()
            Try
                If mcolPositions.ContainsKey(sSymbol) Then
                    Position = mcolPositions(sSymbol)
                Else
                    Position = Nothing
                End If
            Finally
                moLockPositions.ExitReadLock()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            'means we caught CLR exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    ''' <summary>
    ''' The count reflects only the moment the lock was held; it can change as soon as the lock is
    ''' released.
    ''' </summary>
    Public Function PositionsCount() As Integer
        Dim sNativeInfo As String = String.Empty
        Try
            moLockPositions.EnterReadLock()
            Try
                Return mcolPositions.Count
            Finally
                moLockPositions.ExitReadLock()
            End Try
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            'means we caught CLR exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public ReadOnly Property Positions() As SortedList(Of String, CGXTPosition)
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                'Always returns a sorted list. Can be used for binding.
                moLockPositions.EnterReadLock()
                Try
                    ' A new list is built on every Get, ordered case-insensitively by the current
                    ' culture, so callers can enumerate it or bind to it without the lock. Adding
                    ' or removing entries in it does not change mcolPositions. The constructor
                    ' throws if two symbols compare equal under this comparer, for example symbols
                    ' that differ only in letter case.
                    Return New SortedList(Of String, CGXTPosition)(mcolPositions, StringComparer.CurrentCultureIgnoreCase)
                Finally
                    moLockPositions.ExitReadLock()
                End Try
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                'means we caught CLR exception
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Both ByRef arguments are replaced with new dictionaries, so anything the caller passed in is
    ''' discarded. Closed round trips are keyed by HistoricalID, and open remainders are keyed by
    ''' Symbol.
    ''' </summary>
    Public Sub GetOpenClosedPositions(ByRef colClosed As Dictionary(Of String, CGXTPosition), ByRef colOpen As Dictionary(Of String, CGXTPosition))
        Dim sNativeInfo As String = String.Empty
        Try
            Dim colExecReports As SortedList(Of String, CGXTOrder)
            Dim oExecReport As CGXTOrder
            Dim oPosition As CGXTPosition
            Dim oClosedPosition As CGXTPosition
            Dim nCumQty As Integer = 0
            Dim oOrder As CGXTOrder
            Dim nPosCount As Integer = 0
            'Use the Dictionary (to maintain performance while minimizing lock time)
            'Enclosed portion must be minimized for performance!
            Dim colPositions As Dictionary(Of String, CGXTPosition)

            colExecReports = New SortedList(Of String, CGXTOrder)
            ' Both outputs are created before any position is touched, so a caller sees
            ' non-Nothing dictionaries even when an exception is logged partway through, holding
            ' whatever had been added by then.
            colClosed = New Dictionary(Of String, CGXTPosition)
            colOpen = New Dictionary(Of String, CGXTPosition)

            moLockPositions.EnterReadLock()
            Try
                colPositions = New Dictionary(Of String, CGXTPosition)(mcolPositions, StringComparer.CurrentCultureIgnoreCase)
            Finally
                moLockPositions.ExitReadLock()
            End Try

            For Each oPosition In colPositions.Values
                ' Fills are replayed in the order GetOrders_FilledSorted returns them, and this
                ' order matters because a close is detected from the running sum below.
                colExecReports = oPosition.GetOrders_FilledSorted(True)
                'Create a new (closed) position
                oClosedPosition = New CGXTPosition(oPosition.CreateMsg(True, True, True, False), CFixServer.enuCreationSource.enuFixMessage, oPosition.FuturesInfo)
                oClosedPosition.ResetExecutionReports()
                oClosedPosition.ClearOrders()
                oClosedPosition.Quantity = 0
                ' colClosed.Count grows across all symbols in this call, so each HistoricalID is
                ' unique. For example, after two closed round trips on other symbols, the next one
                ' ends in "-Hist2".
                oClosedPosition.HistoricalID = oClosedPosition.Symbol & "-" & oClosedPosition.Account & "-Hist" & colClosed.Count
                ' The running sum restarts for each position, so fills from different symbols
                ' never cancel each other.
                nCumQty = 0
                For Each oExecReport In colExecReports.Values
                    nCumQty += oExecReport.QuantityFilled
                    oClosedPosition.AddOrder(oExecReport, True)
                    oClosedPosition.AddExecutionReports(oExecReport)
                    ' When the running sum of QuantityFilled returns to 0, the accumulated orders
                    ' become one closed entry and a fresh empty object starts the next round trip.
                    ' For example, fills of 100, -100 and 50 give one closed entry and leave the
                    ' 50 fill in the open remainder.
                    If nCumQty = 0 Then
                        'only add the position if the quantity is closed
                        colClosed.Add(oClosedPosition.HistoricalID, oClosedPosition)
                        oClosedPosition = New CGXTPosition(oPosition.CreateMsg(True, True, True, False), CFixServer.enuCreationSource.enuFixMessage, oPosition.FuturesInfo)
                        oClosedPosition.ResetExecutionReports()
                        oClosedPosition.ClearOrders()
                        oClosedPosition.Quantity = 0
                        oClosedPosition.HistoricalID = oClosedPosition.Symbol & "-" & oClosedPosition.Account & "-Hist" & colClosed.Count
                    End If
                Next

                'loop through all orders, if the order is not closed
                'For now, we only add the open position if the quantity is not zero
                For Each oOrder In oPosition.Orders.Values
                    ' Only live orders with nothing filled are added here, because any order with
                    ' fills was already added during the replay.
                    If oOrder.QuantityFilled = 0 And oOrder.OrderIsLive = True Then
                        'safe to create an open Position object for this order.
                        oClosedPosition.AddOrder(oOrder, True)
                    End If
                Next oOrder
                ' The remainder becomes the open entry when it holds any orders, whether unclosed
                ' fills or live unfilled orders, or when the source quantity is non-zero. Its
                ' Quantity is copied from the source position, not computed from the replayed
                ' fills. Fills of 100 and -100, with no live orders and quantity 0, produce no
                ' open entry.
                If oClosedPosition.Orders.Count > 0 OrElse oPosition.Quantity <> 0 Then
                    'If cancelled orders were found. Then create a new open position with the Cancelled orders.
                    oClosedPosition.Quantity = oPosition.Quantity
                    colOpen.Add(oClosedPosition.Symbol, oClosedPosition)
                End If
            Next
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            'means we caught CLR exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeInfo, False)
        End Try
    End Sub
    'THREADING: DOESN'T MUST BE DONE IN LOCK BLOCK

    Public Function TotalPositionValue(ByVal bRT As Boolean) As Double
        ' Sums TotalValue over every position, including those with zero quantity. It can
        ' therefore differ from TotalLongPositionValue plus TotalShortPositionValue, which both
        ' skip zero-quantity positions.
        Dim sNativeInfo As String = String.Empty
        Try
            Dim dTotal As Double
            Dim oPosition As CGXTPosition
            'Use the Dictionary (to maintain performance while minimizing lock time)
            'Enclosed portion must be minimized for performance!
            Dim colPositions As Dictionary(Of String, CGXTPosition)

            moLockPositions.EnterReadLock()
            Try
                ' This uses the same case-insensitive copy as Positions, so the same rule about
                ' symbols that compare equal applies.
                colPositions = New Dictionary(Of String, CGXTPosition)(mcolPositions, StringComparer.CurrentCultureIgnoreCase)
            Finally
                moLockPositions.ExitReadLock()
            End Try
            For Each oPosition In colPositions.Values
                dTotal += oPosition.TotalValue(bRT)
            Next
            Return dTotal
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            'means we caught CLR exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    'THREADING: DOESN'T MUST BE DONE IN LOCK BLOCK

    Public Function TotalLongPositionValue(ByVal bRT As Boolean) As Double
        ' Only positions with quantity above 0 are counted; zero-quantity positions appear in
        ' neither this total nor the short total.
        Dim sNativeInfo As String = String.Empty
        Try
            Dim dTotal As Double
            Dim oPosition As CGXTPosition
            'Use the Dictionary (to maintain performance while minimizing lock time)
            'Enclosed portion must be minimized for performance!
            Dim colPositions As Dictionary(Of String, CGXTPosition)

            moLockPositions.EnterReadLock()
            Try
                colPositions = New Dictionary(Of String, CGXTPosition)(mcolPositions, StringComparer.CurrentCultureIgnoreCase)
            Finally
                moLockPositions.ExitReadLock()
            End Try

            For Each oPosition In colPositions.Values
                If oPosition.Quantity > 0 Then
                    dTotal += oPosition.TotalValue(bRT)
                End If
            Next
            Return dTotal
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            'means we caught CLR exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    'THREADING: DOESN'T MUST BE DONE IN LOCK BLOCK

    Public Function TotalShortPositionValue(ByVal bRT As Boolean) As Double
        ' Only positions with quantity below 0 are counted, and each TotalValue is added as
        ' returned, without changing its sign.
        Dim sNativeInfo As String = String.Empty
        Try
            Dim dTotal As Double
            Dim oPosition As CGXTPosition
            'Use the Dictionary (to maintain performance while minimizing lock time)
            'Enclosed portion must be minimized for performance!
            Dim colPositions As Dictionary(Of String, CGXTPosition)

            moLockPositions.EnterReadLock()
            Try
                colPositions = New Dictionary(Of String, CGXTPosition)(mcolPositions, StringComparer.CurrentCultureIgnoreCase)
            Finally
                moLockPositions.ExitReadLock()
            End Try

            For Each oPosition In colPositions.Values
                If oPosition.Quantity < 0 Then
                    dTotal += oPosition.TotalValue(bRT)
                End If
            Next
            Return dTotal
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            'means we caught CLR exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' msAccountNumber is ReadOnly, so this property has no setter and the number is fixed once the
    ''' constructor has set it.
    ''' </summary>
    Public ReadOnly Property AccountNumber() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return msAccountNumber
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                'means we caught CLR exception
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property RepCode() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return msRepCode
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                'means we caught CLR exception
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The getters in this class go through the exception filter, but the setters are plain
    ''' assignments with no locking.
    ''' </summary>
    Public Property CorrespondentCode() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return msCorrespondentCode
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                'means we caught CLR exception
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sCorrespondentCode As String)
            msCorrespondentCode = sCorrespondentCode
        End Set
    End Property

    Public Property OfficeCode() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return msOfficeCode
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                'means we caught CLR exception
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sOfficeCode As String)
            msOfficeCode = sOfficeCode
        End Set
    End Property

    Public Property CurrencyCode() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return msCurrencyCode
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                'means we caught CLR exception
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sCurrencyCode As String)
            msCurrencyCode = sCurrencyCode
        End Set
    End Property

    Public Property TotalEquity() As Double
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mdTotalEquity
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                'means we caught CLR exception
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dTotalEquity As Double)
            mdTotalEquity = dTotalEquity
        End Set
    End Property

    ''' <summary>
    ''' This value is not written by CreateMsg, so it does not appear in any outgoing account
    ''' message.
    ''' </summary>
    Public Property TotalEquityDelayed() As Double
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mdTotalEquityDelayed
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                'means we caught CLR exception
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dTotalEquity As Double)
            mdTotalEquityDelayed = dTotalEquity
        End Set
    End Property

    Public Property BuyingPowerDayTradingBeginning() As Double
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mdBuyingPowerDayTradingBeginning
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                'means we caught CLR exception
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dAmt As Double)
            mdBuyingPowerDayTradingBeginning = dAmt
        End Set
    End Property
    Public Property BuyingPowerDayTradingCurrent() As Double
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mdBuyingPowerDayTradingCurrent
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                'means we caught CLR exception
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dAmt As Double)
            mdBuyingPowerDayTradingCurrent = dAmt
        End Set
    End Property
    Public Property BuyingPowerOvernightBeginning() As Double
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mdBuyingPowerOvernightBeginning
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                'means we caught CLR exception
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dAmt As Double)
            mdBuyingPowerOvernightBeginning = dAmt
        End Set
    End Property
    Public Property BuyingPowerOvernightCurrent() As Double
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mdBuyingPowerOvernightCurrent
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                'means we caught CLR exception
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dAmt As Double)
            mdBuyingPowerOvernightCurrent = dAmt
        End Set
    End Property

    Public Property RealizedProfitLoss() As Double
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mdRealizedProfitLoss
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                'means we caught CLR exception
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dAmt As Double)
            mdRealizedProfitLoss = dAmt
        End Set
    End Property
    ''' <summary>
    ''' Recomputes realized P/L from the fill replay in GetOpenClosedPositions. It is separate from
    ''' mdRealizedProfitLoss, which is the value CreateMsg writes as field 26.
    ''' </summary>
    Public Function RealizedProfitLossCalculated() As Double
        Dim sNativeInfo As String = String.Empty
        Try
            Dim dRetVal As Double
            Dim colOpen As Dictionary(Of String, CGXTPosition)
            Dim colClosed As Dictionary(Of String, CGXTPosition)
            Dim oPosition As CGXTPosition
            ' Set to Nothing before being passed ByRef; GetOpenClosedPositions replaces both with
            ' new dictionaries.
            colOpen = Nothing
            colClosed = Nothing
            GetOpenClosedPositions(colClosed, colOpen)
            ' Because those dictionaries are created before any work begins, these loops still run
            ' if that call logged an exception, and then cover only the positions processed before
            ' it.
            For Each oPosition In colClosed.Values
                dRetVal += oPosition.RealizedPL(False)
            Next
            ' The open remainders add the realized P/L of fills whose running sum had not yet
            ' returned to 0.
            For Each oPosition In colOpen.Values
                dRetVal += oPosition.RealizedPL(False)
            Next
            Return dRetVal
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            'means we caught CLR exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Property RealizedDeltaEquity() As Double
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mdRealizedDeltaEquity
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                'means we caught CLR exception
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dAmt As Double)
            mdRealizedDeltaEquity = dAmt
        End Set
    End Property
    'THREADING: DOESN'T MUST BE DONE IN LOCK BLOCK

    Public Function UnrealizedProfitLossCalculated(ByVal bRT As Boolean) As Double
        ' Sums UnrealizedProfitLoss over a snapshot of every position, including those with zero
        ' quantity.
        Dim sNativeInfo As String = String.Empty
        Try
            Dim dTotal As Double
            Dim oPosition As CGXTPosition
            'Use the Dictionary (to maintain performance while minimizing lock time)
            'Enclosed portion must be minimized for performance!
            Dim colPositions As Dictionary(Of String, CGXTPosition)

            moLockPositions.EnterReadLock()
            Try
                colPositions = New Dictionary(Of String, CGXTPosition)(mcolPositions, StringComparer.CurrentCultureIgnoreCase)
            Finally
                moLockPositions.ExitReadLock()
            End Try

            For Each oPosition In colPositions.Values
                dTotal += oPosition.UnrealizedProfitLoss(bRT)
            Next
            Return dTotal
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            'means we caught CLR exception
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Property CurrentCash() As Double
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mdCurrentCash
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                'means we caught CLR exception
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dAmt As Double)
            mdCurrentCash = dAmt
        End Set
    End Property

    Public Property DayTradeMultiplier() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mnDayTradeMultiplier
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                'means we caught CLR exception
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nMult As Integer)
            mnDayTradeMultiplier = nMult
        End Set
    End Property

    Public Property OvernightMultiplier() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mnOvernightMultiplier
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                'means we caught CLR exception
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nMult As Integer)
            mnOvernightMultiplier = nMult
        End Set
    End Property

    Public Property LastRTUpdate() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mdLastRTUpdate
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                'means we caught CLR exception
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dVal As Date)
            mdLastRTUpdate = dVal
        End Set

    End Property

    ''' <summary>
    ''' These Friend properties use neither the exception filter nor any lock.
    ''' </summary>
    Friend Property AllowRTQuotes() As Boolean
        Get
            Return mbAllowRTQuotes
        End Get
        Set(ByVal bVal As Boolean)
            mbAllowRTQuotes = bVal
        End Set
    End Property
    Friend Property DateLoaded() As Date
        Get
            Return mdDateLoaded
        End Get
        Set(ByVal dVal As Date)
            mdDateLoaded = dVal
        End Set
    End Property
    Friend Property Dirty() As Boolean
        Get
            Return mbDirty
        End Get
        Set(ByVal bDirty As Boolean)
            mbDirty = bDirty
        End Set
    End Property

    ''' <summary>
    ''' Header text copied verbatim into CreateMsg at indices 10 to 14 and 17 to 20, so the array
    ''' must hold at least 21 elements when CreateMsg runs.
    ''' </summary>
    Private masFields() As String
    'Initial msg length capacity. This value is set immediately after initialization
    'to the length of the current msg ready for arbitrary transfer. It also gets
    'updated with every call to CreateMsg in order to increase efficiency.
    Private mnCapacity As Integer
    ''' <summary>
    ''' A ReadOnly field can be assigned only in a constructor or in its declaration.
    ''' </summary>
    Private ReadOnly msAccountNumber As String
    Private msRepCode As String
    Private msOfficeCode As String
    Private msCorrespondentCode As String
    Private msCurrencyCode As String
    Private mdTotalEquity As Double  'welritecReceived_1,"ACCOUNT",10,"Account Equity", ACCOUNT-NET BALANCE, A98
    Private mdTotalEquityDelayed As Double  'MTS SOD setting
    Private mdBuyingPowerDayTradingBeginning As Double 'MTS SOD field. (welritecReceived_1,"BP",18,"", ACCOUNT-BALANCE, N88031-DAY TRADING BUY-POWER)
    Private mdBuyingPowerOvernightBeginning As Double      'MTS SOD field. (welritecReceived_1,"BP",17,"", ACCOUNT-BALANCE, N88032-OVERNIGHT BUY-POWER)
    ''' <summary>
    ''' This field is written as CreateMsg header field 23.
    ''' </summary>
    Private mdBuyingPowerDayTradingCurrent As Double 'Doesn't exist in MTS SOD
    ''' <summary>
    ''' This field is written as CreateMsg header field 22.
    ''' </summary>
    Private mdBuyingPowerOvernightCurrent As Double      'Doesn't exist in MTS SOD
    Private mdCurrentCash As Double  'welritecReceived_1,"ACCOUNT",9,"", ACCOUNT_BALANCE, A95
    ''' <summary>
    ''' The day-trade multiplier is written as header field 24 and the overnight multiplier as field
    ''' 25.
    ''' </summary>
    Private mnDayTradeMultiplier As Integer
    Private mnOvernightMultiplier As Integer
    Private mdRealizedProfitLoss As Double  'welritecReceived_1,"BP",12,"Total Account Cash", (welritecReceived_1,"BP",17,"", ACCOUNT-BALANCE, N88032-OVERNIGHT BUY-POWER)
    Private mdRealizedDeltaEquity As Double
    ''' <summary>
    ''' Written as text in header field 28; ValidAccountData never parses it.
    ''' </summary>
    Private msCostBasis As String

    ''' <summary>
    ''' This lock guards only mcolPositions. The scalar fields and masFields are read and written
    ''' without it.
    ''' </summary>
    Private moLockPositions As ReaderWriterLockSlim
    'Thread Safe access. Where ever referenced LOCK IMMMEDIATELY
    'before and UNLOCK IMMEDIATELY after access to prevent deadlock
    'and to prevent the atomic lock window from being too long and kicking
    'off the other threads all the time.
    Private mcolPositions As SortedList(Of String, CGXTPosition)
    Private mdLastRTUpdate As Date
    Private mbAllowRTQuotes As Boolean
    'Refer to modWELRITECHeartBeat.GetIBFtpMsg_AccountPositions method calls
    Private mdDateLoaded As Date
    Private mbDirty As Boolean
    Private mbFuturesAuthorized As Boolean

    Private mdCommissionDiscountCS As Double
    Private mdCommissionDiscountOPT As Double
    Private mdCommissionDiscountFUT As Double
End Class
