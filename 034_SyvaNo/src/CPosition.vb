' Holds one trading position, its fills kept in date order and, for option symbols, its option
' contract, and exposes them through IPosition, mostly by private members that are reachable only
' through an IPosition reference. Fills enter through AddTransaction, which grows the array by one
' and re-sorts it by date; EditTransaction and DeleteTransaction work by index into that sorted
' array, so indexes can shift after any change. Clone, CopyProperties and FromBinary rebuild the
' fill list by replaying AddTransaction. ToBinary and FromBinary must write and read the fields in
' the same sequence, with the option contract last and present only for option symbols. CompareTo
' orders positions field by field until one differs.
Imports System.Collections.Generic
Imports ZenveLor

Public Class CPosition
    Inherits MarshalByRefObject
    Implements IPosition

#Region " Private Member Variables "

    Private msManagerID As String
    Private msAccountName As String
    Private msSymbol As String
    Private msCountry As String
    Private msExchange As String
    ''' <summary>
    ''' The symbol type decides whether Clone, CopyProperties, ToBinary and FromBinary handle the
    ''' option contract at all; only the option type makes them touch moOption.
    ''' </summary>
    Private mnSymbolType As enuSymbolType
    Private msUnderlyerSymbol As String
    Private msUnderlyerCountry As String
    Private msUnderlyerExchange As String
    Private mnUnderlyerSymbolType As enuSymbolType
    Private mdPriceFactor As Double
    Private mdMargin As Double
    Private mnPeriodicity As enuPeriodicity
    Private mnCompression As Short
    ''' <summary>
    ''' Used by those four methods only when mnSymbolType is the option type, but CompareTo consults
    ''' it whatever the symbol type is.
    ''' </summary>
    Private moOption As IOption
    Private msMemo As String
    Private mnAdvisor As Integer
    Private mdEntryDate As Date
    Private mdExitDate As Date
    Private mdBarEntryDate As Date
    Private mdBarExitDate As Date
    ''' <summary>
    ''' Not written to the binary stream; FromBinary rebuilds it from the closeable and pending
    ''' quantities, while the property setter, Clone and CopyProperties store whatever value they
    ''' are given.
    ''' </summary>
    Private mfAggregateQuantity As Single
    Private mfCloseableQuantity As Single
    Private mdEntryPrice As Double
    Private mdExitPrice As Double
    Private mdStrikePrice As Double
    Private mdLastPrice As Double
    Private mfPendingBuyQuantity As Single
    Private mfPendingSellQuantity As Single
    Private mdCurrentPL As Double
    Private mdRealizedPL As Double
    Private mdCurrentCommission As Double
    Private mnBarsInTrade As Integer

    ' This is a 2013 plugin enhancement
    ' below a new attribute in position. Currently in Security Center we query the database at every single transaction which is very 
    ' expensive in terms of bandwidth and UI updates. 
    ' The flag will determine when to update the option chain and which option chain we should be working upon (position or config). 
    ' Thus instead of every transaction the bandwidth is now reduced to once per trade placed which is per minute basis
    Private mdOptionChainLastUpdated As Date

    ''' <summary>
    ''' Kept sorted by ascending transaction date after every add and edit, so an index into it
    ''' means a position in date order, not in order of arrival.
    ''' </summary>
    Private matTransactions() As IPosition.TypePositionTransaction

#End Region 'Private Member Variables

    ''' <summary>
    ''' Strings start empty, as CompareTo expects, and the fills as an empty array.
    ''' </summary>
    Public Sub New()
        msManagerID = "" : msAccountName = "" : msSymbol = "" : msCountry = "" : msExchange = ""
        msUnderlyerSymbol = "" : msUnderlyerCountry = "" : msUnderlyerExchange = "" : msMemo = ""
        ' NumTransactions and AddTransaction both read Length, so the array has to exist from the
        ' start; an empty array gives a count of 0 and lets the first ReDim Preserve grow it to
        ' one slot.
        matTransactions = New IPosition.TypePositionTransaction() {}
    End Sub


#Region " Public Interfaces "

    Public Overrides Function InitializeLifetimeService() As Object
        Dim sNativeInfo As String = String.Empty
        Try
            ' Returning Nothing from this MarshalByRefObject override gives the object a remoting
            ' lease that never expires, so a proxy held by another application domain stays usable
            ' however long it sits idle.
            InitializeLifetimeService = Nothing
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ' The log line joins the managed stack trace with whatever native detail
            ' FilterNativeException placed in sNativeInfo; exceptions that the filter does not
            ' accept pass straight to the caller.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Each comparison is the passed position's value against this one's, so the sign follows the
    ''' other object: if its ManagerID is "B" and this one is "A", "B".CompareTo("A") gives 1 and
    ''' that is returned. When every field matches, the function keeps its default result of 0.
    ''' </summary>
    Public Function CompareTo(ByVal oObject As Object) As Integer Implements System.IComparable.CompareTo

        Dim nResult As Integer
        Dim oCompare As IPosition
        Dim sNativeInfo As String = String.Empty

        Try
            ' Nothing, or an object that is not an IPosition, gives -1 instead of raising an
            ' error.
            If oObject Is Nothing Then Return -1
            If Not TypeOf oObject Is IPosition Then Return -1

            'Verifies the same underlyer object was passed in.
            oCompare = DirectCast(oObject, IPosition)

            nResult = oCompare.ManagerID.CompareTo(msManagerID)
            ' An Integer used in an If is True whenever it is non-zero, so the first field that
            ' differs decides the result and the later fields are never compared.
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.AccountName.CompareTo(msAccountName)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.AggregateQuantity.CompareTo(mfAggregateQuantity)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.BarEntryDate.CompareTo(mdBarEntryDate)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.BarExitDate.CompareTo(mdBarExitDate)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.BarsInTrade.CompareTo(mnBarsInTrade)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.CloseableQuantity.CompareTo(mfCloseableQuantity)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.Compression.CompareTo(mnCompression)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.Country.CompareTo(msCountry)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.CurrentCommission.CompareTo(mdCurrentCommission)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.CurrentPL.CompareTo(mdCurrentPL)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.EntryDate.CompareTo(mdEntryDate)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.EntryPrice.CompareTo(mdEntryPrice)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.Exchange.CompareTo(msExchange)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.ExitDate.CompareTo(mdExitDate)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.ExitPrice.CompareTo(mdExitPrice)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.LastPrice.CompareTo(mdLastPrice)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.Margin.CompareTo(mdMargin)
            If nResult Then CompareTo = nResult : Exit Function

            ' The Memo setter turns Nothing into "", which keeps this call from running on a null
            ' string when the other position is a CPosition whose memo was set through that
            ' setter.
            nResult = oCompare.Memo.CompareTo(msMemo)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.Advisor.CompareTo(mnAdvisor)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.PendingBuyQuantity.CompareTo(mfPendingBuyQuantity)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.PendingSellQuantity.CompareTo(mfPendingSellQuantity)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.Periodicity.CompareTo(mnPeriodicity)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.PriceFactor.CompareTo(mdPriceFactor)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.RealizedPL.CompareTo(mdRealizedPL)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.Symbol.CompareTo(msSymbol)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.SymbolType.CompareTo(mnSymbolType)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.UnderlyerCountry.CompareTo(msUnderlyerCountry)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.UnderlyerExchange.CompareTo(msUnderlyerExchange)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.UnderlyerSymbol.CompareTo(msUnderlyerSymbol)
            If nResult Then CompareTo = nResult : Exit Function

            nResult = oCompare.UnderlyerSymbolType.CompareTo(mnUnderlyerSymbolType)
            If nResult Then CompareTo = nResult : Exit Function

            ' The contracts themselves are compared only when both sides have one; their order
            ' comes from the option's own CompareTo.
            If Not oCompare.OptionContract Is Nothing AndAlso Not moOption Is Nothing Then
                nResult = oCompare.OptionContract.CompareTo(moOption)
                If nResult Then CompareTo = nResult : Exit Function
            End If

            ' When exactly one side has a contract, the result is -1 if only the passed position
            ' has one and 1 if only this one does; when neither has one, the function falls
            ' through to 0.
            If Not oCompare.OptionContract Is Nothing AndAlso moOption Is Nothing Then
                CompareTo = -1 : Exit Function
            ElseIf Not moOption Is Nothing AndAlso oCompare.OptionContract Is Nothing Then
                CompareTo = 1 : Exit Function
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            ' CompareTo is assigned only just before Exit Function, so after a logged exception
            ' the function returns 0, the same value it gives for equal positions.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function


    ''' <summary>
    ''' Builds a new CPosition, copies the scalar fields through its properties, replays each fill
    ''' through AddTransaction and, for option symbols, attaches a clone of the contract.
    ''' OptionChainLastUpdated is not copied.
    ''' </summary>
    Private Function Clone() As IPosition Implements IPosition.Clone
        Dim oTransaction As IPosition.TypePositionTransaction
        Dim oCopy As New CPosition

        oCopy.ManagerID = msManagerID
        oCopy.AccountName = msAccountName
        oCopy.Symbol = msSymbol
        oCopy.Country = msCountry
        oCopy.Exchange = msExchange
        oCopy.SymbolType = mnSymbolType
        oCopy.UnderlyerSymbol = msUnderlyerSymbol
        oCopy.UnderlyerCountry = msUnderlyerCountry
        oCopy.UnderlyerExchange = msUnderlyerExchange
        oCopy.UnderlyerSymbolType = mnUnderlyerSymbolType
        oCopy.PriceFactor = mdPriceFactor
        oCopy.Margin = mdMargin
        oCopy.Memo = msMemo
        oCopy.Advisor = mnAdvisor
        oCopy.Periodicity = mnPeriodicity
        oCopy.Compression = mnCompression
        oCopy.BarsInTrade = mnBarsInTrade
        oCopy.AggregateQuantity = mfAggregateQuantity
        oCopy.CloseableQuantity = mfCloseableQuantity
        oCopy.CurrentPL = mdCurrentPL
        ' These go through the copy's setters, which pass the dates through CleanDate again.
        oCopy.BarEntryDate = mdBarEntryDate
        oCopy.BarExitDate = mdBarExitDate
        oCopy.EntryDate = mdEntryDate
        oCopy.EntryPrice = mdEntryPrice
        oCopy.ExitDate = mdExitDate
        oCopy.ExitPrice = mdExitPrice
        oCopy.LastPrice = mdLastPrice
        oCopy.PendingBuyQuantity = mfPendingBuyQuantity
        oCopy.PendingSellQuantity = mfPendingSellQuantity
        oCopy.RealizedPL = mdRealizedPL
        oCopy.CurrentCommission = mdCurrentCommission

        ' Each replayed AddTransaction re-sorts the copy's array; because the source is already in
        ' date order the copy ends up in the same order, apart from fills that share a date, which
        ' Array.Sort may place differently.
        If Not matTransactions Is Nothing AndAlso matTransactions.Length > 0 Then
            For Each oTransaction In matTransactions
                oCopy.AddTransaction(oTransaction.sOrderNumber, oTransaction.dTransDate, oTransaction.nOrderAction, oTransaction.nOrderType, oTransaction.bMultiLeg, oTransaction.fQuantity, oTransaction.dPrice, oTransaction.dCommission, oTransaction.dFees, oTransaction.dAmount)
            Next
        End If

        ' Only the option symbol type carries a contract across, and it is cloned rather than
        ' shared; for every other symbol type the copy keeps the Nothing it was created with.
        If mnSymbolType = enuSymbolType.enuSymbolTypeOption Then oCopy.OptionContract = moOption.Clone

        Clone = oCopy
    End Function

    ''' <summary>
    ''' Overwrites this position with the source's values and replaces its fills with the source's.
    ''' Unlike Clone, it writes the fields directly, so these date fields do not pass through
    ''' CleanDate.
    ''' </summary>
    Private Sub CopyProperties(ByVal oPositionSource As IPosition) Implements IPosition.CopyProperties
        Dim oTransaction As IPosition.TypePositionTransaction

        msManagerID = oPositionSource.ManagerID
        msAccountName = oPositionSource.AccountName
        msSymbol = oPositionSource.Symbol
        msCountry = oPositionSource.Country
        msExchange = oPositionSource.Exchange
        mnSymbolType = oPositionSource.SymbolType
        msUnderlyerSymbol = oPositionSource.UnderlyerSymbol
        msUnderlyerCountry = oPositionSource.UnderlyerCountry
        msUnderlyerExchange = oPositionSource.UnderlyerExchange
        mnUnderlyerSymbolType = oPositionSource.UnderlyerSymbolType
        mdPriceFactor = oPositionSource.PriceFactor
        mdMargin = oPositionSource.Margin
        msMemo = oPositionSource.Memo
        mnAdvisor = oPositionSource.Advisor
        mnPeriodicity = oPositionSource.Periodicity
        mnCompression = oPositionSource.Compression
        mfAggregateQuantity = oPositionSource.AggregateQuantity
        mfCloseableQuantity = oPositionSource.CloseableQuantity
        mfPendingBuyQuantity = oPositionSource.PendingBuyQuantity
        mfPendingSellQuantity = oPositionSource.PendingSellQuantity
        mdBarEntryDate = oPositionSource.BarEntryDate
        mdBarExitDate = oPositionSource.BarExitDate
        mdEntryDate = oPositionSource.EntryDate
        mdEntryPrice = oPositionSource.EntryPrice
        mdExitDate = oPositionSource.ExitDate
        mdExitPrice = oPositionSource.ExitPrice
        mdLastPrice = oPositionSource.LastPrice
        mnBarsInTrade = oPositionSource.BarsInTrade
        mdRealizedPL = oPositionSource.RealizedPL
        mdCurrentPL = oPositionSource.CurrentPL
        mdCurrentCommission = oPositionSource.CurrentCommission


        ' ReDim to an upper bound of -1 leaves a zero-length array, so the source's fills replace
        ' the existing ones instead of being appended to them.
        ReDim matTransactions(-1)

        If oPositionSource.NumTransactions > 0 Then
            For Each oTransaction In oPositionSource.Transactions
                ' Each fill goes back through AddTransaction, so its date passes through CleanDate
                ' and the array is re-sorted after every addition.
                Me.AddTransaction(oTransaction.sOrderNumber, oTransaction.dTransDate, oTransaction.nOrderAction, oTransaction.nOrderType, oTransaction.bMultiLeg, oTransaction.fQuantity, oTransaction.dPrice, oTransaction.dCommission, oTransaction.dFees, oTransaction.dAmount)
            Next
        End If

        If mnSymbolType = enuSymbolType.enuSymbolTypeOption Then
            ' An existing contract object is reused and refilled, so other references to it see
            ' the new values. When the symbol type is not option, whatever contract this position
            ' already held is left untouched.
            If moOption Is Nothing Then moOption = New COption
            moOption.CopyProperties(oPositionSource.OptionContract)
        End If

    End Sub

    ''' <summary>
    ''' Writes the fields in the order FromBinary reads them back.
    ''' </summary>
    Private Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter) Implements IPosition.ToBinary
        ' The sequence here is the stream format: each field FromBinary reads has to come at the
        ' same place, and any field added, dropped or moved has to change both methods in the same
        ' way.
        CBinaryUtils.StringToBinary(msManagerID, oWriter)
        CBinaryUtils.StringToBinary(msAccountName, oWriter)
        CBinaryUtils.StringToBinary(msSymbol, oWriter)
        CBinaryUtils.StringToBinary(msCountry, oWriter)
        CBinaryUtils.StringToBinary(msExchange, oWriter)
        ' Enums go out as 16-bit values and FromBinary reads them back with ReadInt16, so their
        ' values must fit in a Short.
        oWriter.Write(CShort(mnSymbolType))
        CBinaryUtils.StringToBinary(msUnderlyerSymbol, oWriter)
        CBinaryUtils.StringToBinary(msUnderlyerCountry, oWriter)
        CBinaryUtils.StringToBinary(msUnderlyerExchange, oWriter)
        oWriter.Write(CShort(mnUnderlyerSymbolType))
        oWriter.Write(CShort(mnPeriodicity))
        oWriter.Write(mnCompression)
        ' Dates go out as OLE Automation doubles, and FromBinary turns them back with
        ' Date.FromOADate.
        oWriter.Write(mdBarEntryDate.ToOADate)
        oWriter.Write(mdBarExitDate.ToOADate)
        oWriter.Write(mdEntryDate.ToOADate)
        oWriter.Write(mdExitDate.ToOADate)
        ' AggregateQuantity, BarsInTrade and OptionChainLastUpdated are not part of the stream;
        ' FromBinary recomputes the first and leaves the other two as they are.
        oWriter.Write(mfCloseableQuantity)
        oWriter.Write(mfPendingBuyQuantity)
        oWriter.Write(mfPendingSellQuantity)
        oWriter.Write(mdPriceFactor)
        oWriter.Write(mdMargin)
        oWriter.Write(mdEntryPrice)
        oWriter.Write(mdExitPrice)
        oWriter.Write(mdCurrentPL)
        oWriter.Write(mdRealizedPL)
        oWriter.Write(mdCurrentCommission)
        oWriter.Write(mdLastPrice)
        oWriter.Write(mnAdvisor)
        CBinaryUtils.StringToBinary(msMemo, oWriter)

        ' The count goes out as a 32-bit value ahead of the fills so that FromBinary knows how
        ' many records to read.
        oWriter.Write(NumTransactions)
        For Each oTransaction As IPosition.TypePositionTransaction In Transactions
            CBinaryUtils.StringToBinary(oTransaction.sOrderNumber, oWriter)
            oWriter.Write(oTransaction.dTransDate.ToOADate)
            oWriter.Write(CShort(oTransaction.nOrderAction))
            oWriter.Write(CShort(oTransaction.nOrderType))
            oWriter.Write(oTransaction.fQuantity)
            oWriter.Write(oTransaction.dPrice)
            oWriter.Write(oTransaction.dCommission)
            ' The fee is not part of each fill record; only order number, date, action, type,
            ' quantity, price, commission, amount and the multi-leg flag are written.
            oWriter.Write(oTransaction.dAmount)
            oWriter.Write(oTransaction.bMultiLeg)
        Next

        If mnSymbolType = enuSymbolType.enuSymbolTypeOption Then
            ' The contract is appended only for option symbols, which matches FromBinary reading a
            ' contract only when the symbol type it just read is the option type.
            moOption.ToBinary(oWriter)
        End If
    End Sub

    ''' <summary>
    ''' Reads fields back in the sequence ToBinary wrote them; a mismatch in one field shifts every
    ''' later read. Fills read here are appended to whatever the array already holds, and on a new
    ''' instance that array starts empty.
    ''' </summary>
    Private Sub FromBinary(ByVal oReader As System.IO.BinaryReader) Implements IPosition.FromBinary
        Dim nIndex As Integer, nUBound As Integer
        Dim oTransaction As IPosition.TypePositionTransaction

        msManagerID = CBinaryUtils.StringFromBinary(oReader)
        msAccountName = CBinaryUtils.StringFromBinary(oReader)
        msSymbol = CBinaryUtils.StringFromBinary(oReader)
        msCountry = CBinaryUtils.StringFromBinary(oReader)
        msExchange = CBinaryUtils.StringFromBinary(oReader)
        mnSymbolType = CType(oReader.ReadInt16, enuSymbolType)
        msUnderlyerSymbol = CBinaryUtils.StringFromBinary(oReader)
        msUnderlyerCountry = CBinaryUtils.StringFromBinary(oReader)
        msUnderlyerExchange = CBinaryUtils.StringFromBinary(oReader)
        mnUnderlyerSymbolType = oReader.ReadInt16()
        mnPeriodicity = oReader.ReadInt16()
        mnCompression = oReader.ReadInt16
        mdBarEntryDate = Date.FromOADate(oReader.ReadDouble)
        mdBarExitDate = Date.FromOADate(oReader.ReadDouble)
        mdEntryDate = Date.FromOADate(oReader.ReadDouble)
        mdExitDate = Date.FromOADate(oReader.ReadDouble)
        mfCloseableQuantity = oReader.ReadSingle
        mfPendingBuyQuantity = oReader.ReadSingle
        mfPendingSellQuantity = oReader.ReadSingle
        ' Derived rather than read, for example closeable 100, pending buy 20 and pending sell 50
        ' give an aggregate of 100 + 20 - 50 = 70.
        mfAggregateQuantity = mfCloseableQuantity + mfPendingBuyQuantity - mfPendingSellQuantity
        mdPriceFactor = oReader.ReadDouble
        mdMargin = oReader.ReadDouble
        mdEntryPrice = oReader.ReadDouble
        mdExitPrice = oReader.ReadDouble
        mdCurrentPL = oReader.ReadDouble
        mdRealizedPL = oReader.ReadDouble
        mdCurrentCommission = oReader.ReadDouble
        mdLastPrice = oReader.ReadDouble
        mnAdvisor = oReader.ReadInt32
        msMemo = CBinaryUtils.StringFromBinary(oReader)

        ' Despite its name this is the fill count, so a count of 3 reads indexes 0 to 2 and a
        ' count of 0 reads no fill records.
        nUBound = oReader.ReadInt32()
        For nIndex = 0 To nUBound - 1
            'Add Transaction implies the byref variable will be cloned to the array.  
            oTransaction.sOrderNumber = CBinaryUtils.StringFromBinary(oReader)
            oTransaction.dTransDate = Date.FromOADate(oReader.ReadDouble())
            oTransaction.nOrderAction = CType(oReader.ReadInt16, IOrder.enuOrderAction)
            oTransaction.nOrderType = CType(oReader.ReadInt16, IOrder.enuOrderType)
            oTransaction.fQuantity = oReader.ReadSingle()
            oTransaction.dPrice = oReader.ReadDouble()
            oTransaction.dCommission = oReader.ReadDouble()
            oTransaction.dAmount = oReader.ReadDouble()
            oTransaction.bMultiLeg = oReader.ReadBoolean()
            ' dFees is not in the stream and is never assigned in this loop, so every loaded fill
            ' is added with a fee of 0. Going through AddTransaction re-sorts the array after each
            ' fill.
            Me.AddTransaction(oTransaction.sOrderNumber, oTransaction.dTransDate, oTransaction.nOrderAction, oTransaction.nOrderType, oTransaction.bMultiLeg, oTransaction.fQuantity, oTransaction.dPrice, oTransaction.dCommission, oTransaction.dFees, oTransaction.dAmount)
        Next

        If mnSymbolType = enuSymbolType.enuSymbolTypeOption Then
            ' A new COption replaces any earlier contract before its fields are read from the same
            ' stream.
            moOption = New COption
            moOption.FromBinary(oReader)
        End If

    End Sub

    Private Sub AddTransaction(ByVal sOrderNumber As String, ByVal dTransDate As Date, ByVal nOrderAction As IOrder.enuOrderAction, ByVal nOrderType As IOrder.enuOrderType, _
                        ByVal bMultiLeg As Boolean, ByVal fQuantity As Single, ByVal dPrice As Double, ByVal dCommission As Double, ByVal dFees As Double, ByVal dAmount As Double) Implements IPosition.AddTransaction
        'Adds a hypothetical transaction, for testing purposes. 
        'Calling the modTrades tradebook functions to update position information will interfere with the order flow 
        'logic in the real-time publisher.
        Dim oTransaction As IPosition.TypePositionTransaction

        ' A Nothing order number is stored as "", so later string comparisons and writes of
        ' sOrderNumber get a string.
        oTransaction = New IPosition.TypePositionTransaction
        If sOrderNumber Is Nothing Then
            oTransaction.sOrderNumber = ""
        Else
            oTransaction.sOrderNumber = sOrderNumber
        End If
        ' The date is passed through CleanDate before it is stored, and that cleaned date is the
        ' one the sort uses.
        oTransaction.dTransDate = VelnoMex.CDBUtils.CleanDate(dTransDate)
        oTransaction.nOrderAction = nOrderAction
        oTransaction.nOrderType = nOrderType
        oTransaction.bMultiLeg = bMultiLeg
        oTransaction.fQuantity = fQuantity
        oTransaction.dPrice = dPrice
        oTransaction.dCommission = dCommission
        oTransaction.dFees = dFees
        oTransaction.dAmount = dAmount

        ' With ReDim the bound is the upper index, so reusing the old Length adds exactly one
        ' slot: an array of 2 fills gets upper bound 2, three slots, and the new fill goes into
        ' index 2.
        ReDim Preserve matTransactions(matTransactions.Length)
        'The defined transaction structure is being cloned to the array
        matTransactions(matTransactions.Length - 1) = oTransaction

        'Sort the transaction
        System.Array.Sort(matTransactions, AddressOf SortByDateAsc)

    End Sub

    ''' <summary>
    ''' nTransNumber is an index into the current date order; an index outside the array raises an
    ''' error before anything is changed.
    ''' </summary>
    Private Sub EditTransaction(ByVal nTransNumber As Integer, ByVal sOrderNumber As String, ByVal dTransDate As Date, ByVal nOrderAction As IOrder.enuOrderAction, ByVal nOrderType As IOrder.enuOrderType, ByVal fQuantity As Single, ByVal dPrice As Double, ByVal dCommission As Double, ByVal dAmount As Double) Implements IPosition.EditTransaction
        'Edit existing transaction

        Dim oTransaction As IPosition.TypePositionTransaction

        ' The edited fill starts from the old entry; fields not passed in here are kept.
        oTransaction = matTransactions(nTransNumber)
        If sOrderNumber Is Nothing Then
            oTransaction.sOrderNumber = ""
        Else
            oTransaction.sOrderNumber = sOrderNumber
        End If
        ' The new date is cleaned the same way AddTransaction cleans it, so edited and added fills
        ' sort alike.
        oTransaction.dTransDate = VelnoMex.CDBUtils.CleanDate(dTransDate)
        oTransaction.nOrderAction = nOrderAction
        oTransaction.nOrderType = nOrderType
        oTransaction.fQuantity = fQuantity
        oTransaction.dPrice = dPrice
        oTransaction.dCommission = dCommission
        oTransaction.dAmount = dAmount

        'The transaction structure is being cloned to the array
        matTransactions(nTransNumber) = oTransaction

        'Sort the transaction if being changed
        System.Array.Sort(matTransactions, AddressOf SortByDateAsc)

    End Sub

    ''' <summary>
    ''' Removes the fill at nTransNumber by shifting each later fill down one slot, which keeps the
    ''' remaining fills in date order without re-sorting.
    ''' </summary>
    Private Sub DeleteTransaction(ByVal nTransNumber As Integer) Implements IPosition.DeleteTransaction
        Dim nIndex As Integer
        '----------------------------------------------------------------------------------
        'Delete transaction.
        'Maintain transaction collection
        For nIndex = nTransNumber To matTransactions.Length - 2
            ' With 3 fills and index 0, this copies index 1 to 0 and 2 to 1; for the last index
            ' the loop does not run at all.
            matTransactions(nIndex) = matTransactions(nIndex + 1)
        Next
        ' The new upper bound is Length - 2, one slot fewer, so deleting the only fill leaves
        ' ReDim with an upper bound of -1, which is an empty array.
        ReDim Preserve matTransactions(matTransactions.Length - 2)
    End Sub

#End Region 'Public Interfaces

#Region " Public Properties "
    '----------------
    ' PROPERTIES
    '----------------
    'Position Table
    Private Property ManagerID() As String Implements IPosition.ManagerID
        Get
            ManagerID = msManagerID
        End Get
        Set(ByVal Value As String)
            msManagerID = Value
        End Set
    End Property

    Private Property AccountName() As String Implements IPosition.AccountName
        Get
            AccountName = msAccountName
        End Get
        Set(ByVal Value As String)
            msAccountName = Value
        End Set
    End Property

    Private Property Symbol() As String Implements IPosition.Symbol
        Get
            Symbol = msSymbol
        End Get
        Set(ByVal Value As String)
            msSymbol = Value
        End Set
    End Property

    Private Property Country() As String Implements IPosition.Country
        Get
            Country = msCountry
        End Get
        Set(ByVal Value As String)
            msCountry = Value
        End Set
    End Property

    Private Property Exchange() As String Implements IPosition.Exchange
        Get
            Exchange = msExchange
        End Get
        Set(ByVal Value As String)
            msExchange = Value
        End Set
    End Property

    Private Property SymbolType() As enuSymbolType Implements IPosition.SymbolType
        Get
            SymbolType = mnSymbolType
        End Get
        Set(ByVal Value As enuSymbolType)
            mnSymbolType = Value
        End Set
    End Property

    Private Property UnderlyerSymbol() As String Implements IPosition.UnderlyerSymbol
        Get
            UnderlyerSymbol = msUnderlyerSymbol
        End Get
        Set(ByVal Value As String)
            msUnderlyerSymbol = Value
        End Set
    End Property

    Private Property UnderlyerCountry() As String Implements IPosition.UnderlyerCountry
        Get
            UnderlyerCountry = msUnderlyerCountry
        End Get
        Set(ByVal Value As String)
            msUnderlyerCountry = Value
        End Set
    End Property

    Private Property UnderlyerExchange() As String Implements IPosition.UnderlyerExchange
        Get
            UnderlyerExchange = msUnderlyerExchange
        End Get
        Set(ByVal Value As String)
            msUnderlyerExchange = Value
        End Set
    End Property

    Private Property UnderlyerSymbolType() As enuSymbolType Implements IPosition.UnderlyerSymbolType
        Get
            UnderlyerSymbolType = mnUnderlyerSymbolType
        End Get
        Set(ByVal Value As enuSymbolType)
            mnUnderlyerSymbolType = Value
        End Set
    End Property

    'Positions Table
    Private Property PriceFactor() As Double Implements IPosition.PriceFactor
        Get
            PriceFactor = mdPriceFactor
        End Get
        Set(ByVal Value As Double)
            mdPriceFactor = Value
        End Set
    End Property

    Private Property Margin() As Double Implements IPosition.Margin
        Get
            Margin = mdMargin
        End Get
        Set(ByVal value As Double)
            mdMargin = value
        End Set
    End Property

    Private Property Periodicity() As enuPeriodicity Implements IPosition.Periodicity
        Get
            Periodicity = mnPeriodicity
        End Get
        Set(ByVal Value As enuPeriodicity)
            mnPeriodicity = Value
        End Set
    End Property

    Private Property Compression() As Short Implements IPosition.Compression
        Get
            Compression = mnCompression
        End Get
        Set(ByVal Value As Short)
            mnCompression = Value
        End Set
    End Property

    Private Property OptionContract() As IOption Implements IPosition.OptionContract
        Get
            OptionContract = moOption
        End Get
        Set(ByVal Value As IOption)
            moOption = Value
        End Set
    End Property

    Private Property Memo() As String Implements IPosition.Memo
        Get
            Memo = msMemo
        End Get
        Set(ByVal Value As String)
            ' Storing "" for Nothing keeps the memo usable by CompareTo, which calls CompareTo on
            ' the other position's Memo.
            If Value Is Nothing Then
                msMemo = ""
            Else
                msMemo = Value
            End If
        End Set
    End Property

    Private Property Advisor() As Integer Implements IPosition.Advisor
        Get
            Advisor = mnAdvisor
        End Get
        Set(ByVal Value As Integer)
            mnAdvisor = Value
        End Set
    End Property

    'Position Values
    Private Property EntryDate() As Date Implements IPosition.EntryDate
        Get
            EntryDate = mdEntryDate
        End Get
        Set(ByVal Value As Date)
            mdEntryDate = Value
        End Set
    End Property

    Private Property ExitDate() As Date Implements IPosition.ExitDate
        Get
            ExitDate = mdExitDate
        End Get
        Set(ByVal Value As Date)
            mdExitDate = Value
        End Set
    End Property

    Private Property BarEntryDate() As Date Implements IPosition.BarEntryDate
        Get
            BarEntryDate = mdBarEntryDate
        End Get
        Set(ByVal Value As Date)
            ' Only the bar entry and bar exit dates are passed through CleanDate in their setters;
            ' EntryDate and ExitDate are stored exactly as given.
            mdBarEntryDate = VelnoMex.CDBUtils.CleanDate(Value)
        End Set
    End Property

    Private Property BarExitDate() As Date Implements IPosition.BarExitDate
        Get
            BarExitDate = mdBarExitDate
        End Get
        Set(ByVal Value As Date)
            mdBarExitDate = VelnoMex.CDBUtils.CleanDate(Value)
        End Set
    End Property

    Private Property AggregateQuantity() As Single Implements IPosition.AggregateQuantity
        Get
            AggregateQuantity = mfAggregateQuantity
        End Get
        Set(ByVal Value As Single)
            ' Stored as given, with no check against the closeable and pending quantities; only
            ' FromBinary derives this value from them.
            mfAggregateQuantity = Value
        End Set
    End Property

    Private Property CloseableQuantity() As Single Implements IPosition.CloseableQuantity
        Get
            CloseableQuantity = mfCloseableQuantity
        End Get
        Set(ByVal Value As Single)
            mfCloseableQuantity = Value
        End Set
    End Property

    Private Property EntryPrice() As Double Implements IPosition.EntryPrice
        Get
            EntryPrice = mdEntryPrice
        End Get
        Set(ByVal Value As Double)
            mdEntryPrice = Value
        End Set
    End Property

    Private Property ExitPrice() As Double Implements IPosition.ExitPrice
        Get
            ExitPrice = mdExitPrice
        End Get
        Set(ByVal Value As Double)
            mdExitPrice = Value
        End Set
    End Property

    Private Property LastPrice() As Double Implements IPosition.LastPrice
        Get
            LastPrice = mdLastPrice
        End Get
        Set(ByVal Value As Double)
            mdLastPrice = Value
        End Set
    End Property

    Private Property PendingBuyQuantity() As Single Implements IPosition.PendingBuyQuantity
        Get
            PendingBuyQuantity = mfPendingBuyQuantity
        End Get
        Set(ByVal Value As Single)
            mfPendingBuyQuantity = Value
        End Set
    End Property

    Private Property PendingSellQuantity() As Single Implements IPosition.PendingSellQuantity
        Get
            PendingSellQuantity = mfPendingSellQuantity
        End Get
        Set(ByVal Value As Single)
            mfPendingSellQuantity = Value
        End Set
    End Property

    Private Property BarsInTrade() As Integer Implements IPosition.BarsInTrade
        Get
            BarsInTrade = mnBarsInTrade
        End Get
        Set(ByVal Value As Integer)
            mnBarsInTrade = Value
        End Set
    End Property

    Private Property CurrentPL() As Double Implements IPosition.CurrentPL
        Get
            CurrentPL = mdCurrentPL
        End Get
        Set(ByVal Value As Double)
            mdCurrentPL = Value
        End Set
    End Property

    Private Property RealizedPL() As Double Implements IPosition.RealizedPL
        Get
            RealizedPL = mdRealizedPL
        End Get
        Set(ByVal Value As Double)
            mdRealizedPL = Value
        End Set
    End Property

    Private Property CurrentCommission() As Double Implements IPosition.CurrentCommission
        Get
            CurrentCommission = mdCurrentCommission
        End Get
        Set(ByVal Value As Double)
            mdCurrentCommission = Value
        End Set
    End Property

    Private ReadOnly Property NumTransactions() As Integer Implements IPosition.NumTransactions
        Get
            ' Relies on the array always existing, which the constructor ensures and which
            ' AddTransaction, DeleteTransaction and CopyProperties keep true.
            NumTransactions = matTransactions.Length
        End Get
    End Property

    Private ReadOnly Property Transaction(ByVal nIndex As Integer) As IPosition.TypePositionTransaction Implements IPosition.Transaction
        Get
            ' Indexes follow the date-sorted order, and an index outside the array raises an
            ' error.
            Transaction = matTransactions(nIndex)
        End Get
    End Property

    Private ReadOnly Property Transactions() As IPosition.TypePositionTransaction() Implements IPosition.Transactions
        Get
            ' Returns the stored array itself, so changes made through it by a caller skip
            ' CleanDate and the date sort that AddTransaction and EditTransaction apply.
            Transactions = matTransactions
        End Get
    End Property

    Public Property OptionChainLastUpdated() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Public and outside the IPosition members, so it is read directly on CPosition.
                ' CompareTo, Clone, CopyProperties and the binary stream all leave this value out.
                OptionChainLastUpdated = mdOptionChainLastUpdated
            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal value As Date)
            mdOptionChainLastUpdated = value
        End Set
    End Property

#End Region 'Public Properties

    Private Shared Function SortByDateAsc(ByVal oX As IPosition.TypePositionTransaction, ByVal oY As IPosition.TypePositionTransaction) As Integer
        ' Orders fills by ascending transaction date for both sorts; equal dates return 0, and
        ' Array.Sort may then place those fills in either order.
        SortByDateAsc = oX.dTransDate.CompareTo(oY.dTransDate)
    End Function

End Class
