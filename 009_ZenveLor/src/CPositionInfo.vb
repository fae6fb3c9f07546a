' Holds one position's state (symbol identity, entry and live quotes, quantity, implied
' volatility, margin and option settings) in CPositionInfo, whose OptionLast, IV and Interest
' methods look up the matching option contract by msSymbol through the data provider, choosing the
' historical or live contract list by mbHistorical. CSymbolX is a public-field record of symbol
' details that writes itself to and reads itself from a binary stream in one fixed field order,
' and copies itself through Initialize. Nearly every member wraps its body in a Try whose filtered
' Catch logs the failure and lets the member return its type's default value.
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Runtime.InteropServices
Imports VT3Base
Imports ZenveLor.modOTError

Partial Public Class CPositionInfo
    ''' <summary>
    ''' Data provider that OptionLast(Integer), IV and Interest use to reach OptionData, and that
    ''' they pass on to the contract's history methods; Clone hands the same instance to the copy.
    ''' </summary>
    Private moDP As CNSDPBase
    ''' <summary>
    ''' Chooses the contract source: True uses GetHistOptionContract, False uses GetOptionContract
    ''' and lets IV return IVActual for the newest record instead of reading history.
    ''' </summary>
    Private mbHistorical As Boolean
    Private mbOpen As Boolean
    ''' <summary>
    ''' Key handed to OptionData to find the contract; when nothing matches it, the option methods
    ''' fall through and return 0.
    ''' </summary>
    Private msSymbol As String
    Private msCountry As String
    Private msExchange As String
    Private mnSymbolType As enuSymbolType
    Private mnLegID As Integer
    Private mfEntryPrice As Single
    Private mfStockPriceAtEntry As Single
    Private mfQuantity As Single
    Private mfBid As Single
    Private mfAsk As Single
    Private mfLast As Single
    Private mfVolume As Single

    ''' <summary>
    ''' Backing store for IVActual; IV returns it directly for the newest record of a live position.
    ''' </summary>
    Private mfIV As Single
    Private mdMargin As Double

    ''' <summary>
    ''' Held by reference, so a clone points at the same contract object as its source.
    ''' </summary>
    Private moContract As IOption
    Private mnOrderClass As IOrder.enuOrderClass
    Private mbOptionITM As Boolean
    Private mnOptionExpiration As Integer
    Private mfOptionOffsetAmount As Single
    Private mnOptionRoll As Integer
    Private mfPairPrice1 As Single
    Private mfPairPrice2 As Single
    Private mfPairWt1 As Single
    Private mfPairWt2 As Single


    ''' <summary>
    ''' Builds a new position through the constructor, then copies each field through its public
    ''' setter. If the filtered catch fires partway, the function returns Nothing rather than a
    ''' partly filled copy, so callers need to allow for a Nothing result.
    ''' </summary>
    Public Function Clone() As CPositionInfo
        Dim sError As String = String.Empty
        Try
            ' The constructor receives the provider and the historical flag, so the clone looks up
            ' contracts from the same source and list as the original.
            Dim oPos As New CPositionInfo(moDP, mbHistorical)
            oPos.Open = mbOpen
            oPos.Symbol = msSymbol
            oPos.Country = msCountry
            oPos.Exchange = msExchange
            oPos.SymbolType = mnSymbolType
            oPos.LegID = mnLegID
            oPos.EntryPrice = mfEntryPrice
            oPos.StockPriceAtEntry = mfStockPriceAtEntry
            oPos.Quantity = mfQuantity
            oPos.Ask = mfAsk
            oPos.Bid = mfBid
            oPos.Last = mfLast
            oPos.Volume = mfVolume
            ' IVActual writes mfIV, so the clone's IV(n) gives the same value as the source for
            ' the newest live record.
            oPos.IVActual = mfIV
            oPos.Margin = mdMargin
            ' Only the reference is copied; changes made through either position's Contract are
            ' seen by both.
            oPos.Contract = moContract
            oPos.OrderClass = mnOrderClass
            oPos.OptionITM = mbOptionITM
            oPos.OptionExpiration = mnOptionExpiration
            oPos.OptionOffsetAmount = mfOptionOffsetAmount
            oPos.OptionRoll = mnOptionRoll

            Clone = oPos
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            ' Only exceptions the filter accepts reach this handler; the rest propagate to the
            ' caller. The filter runs before the stack unwinds, which is when
            ' Marshal.GetExceptionPointers still describes the fault; sError, handed to the
            ' filter, is appended after the managed stack trace in the logged text.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
        End Try
    End Function

    ''' <summary>
    ''' The getter returns Nothing if its filtered catch fires; the setter stores any value,
    ''' including Nothing, with no checks or logging.
    ''' </summary>
    Public Property Symbol() As String
        Get
            Dim sError As String = String.Empty
            Try
                Symbol = msSymbol
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As String)
            msSymbol = value
        End Set
    End Property

    Public Property Country() As String
        Get
            Dim sError As String = String.Empty
            Try
                Country = msCountry
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As String)
            msCountry = value
        End Set
    End Property

    Public Property Exchange() As String
        Get
            Dim sError As String = String.Empty
            Try
                Exchange = msExchange
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As String)
            msExchange = value
        End Set
    End Property

    Public Property SymbolType() As enuSymbolType
        Get
            Dim sError As String = String.Empty
            Try
                SymbolType = mnSymbolType
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As enuSymbolType)
            mnSymbolType = value
        End Set
    End Property

    Public Property LegID() As Integer
        Get
            Dim sError As String = String.Empty
            Try
                LegID = mnLegID
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As Integer)
            mnLegID = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given; nothing in this class changes it on its own, and Clone copies it across.
    ''' </summary>
    Public Property Open() As Boolean
        Get
            Dim sError As String = String.Empty
            Try
                Open = mbOpen
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As Boolean)
            mbOpen = value
        End Set
    End Property

    Public Property EntryPrice() As Single
        Get
            Dim sError As String = String.Empty
            Try
                EntryPrice = mfEntryPrice
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As Single)
            mfEntryPrice = value
        End Set
    End Property

    Public Property StockPriceAtEntry() As Single
        Get
            Dim sError As String = String.Empty
            Try
                StockPriceAtEntry = mfStockPriceAtEntry
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As Single)
            mfStockPriceAtEntry = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as Single, so fractional quantities survive and Clone copies them bit for bit.
    ''' </summary>
    Public Property Quantity() As Single
        Get
            Dim sError As String = String.Empty
            Try
                Quantity = mfQuantity
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As Single)
            mfQuantity = value
        End Set
    End Property

    Public Property Bid() As Single
        Get
            Dim sError As String = String.Empty
            Try
                Bid = mfBid
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As Single)
            mfBid = value
        End Set
    End Property

    Public Property Ask() As Single
        Get
            Dim sError As String = String.Empty
            Try
                Ask = mfAsk
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As Single)
            mfAsk = value
        End Set
    End Property

    Public Property Last() As Single
        Get
            Dim sError As String = String.Empty
            Try
                Last = mfLast
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As Single)
            mfLast = value
        End Set
    End Property

    Public Property Volume() As Single
        Get
            Dim sError As String = String.Empty
            Try
                Volume = mfVolume
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As Single)
            mfVolume = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes mfIV under a different name; since IV(n) falls back to this value for the newest
    ''' live record, whoever sets it decides that result.
    ''' </summary>
    Public Property IVActual() As Single
        Get
            Dim sError As String = String.Empty
            Try
                IVActual = mfIV
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As Single)
            mfIV = value
        End Set

    End Property

    ''' <summary>
    ''' Double, unlike the Single price fields, so assigning a Single to it widens without loss.
    ''' </summary>
    Public Property Margin() As Double
        Get
            Dim sError As String = String.Empty
            Try
                Margin = mdMargin
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As Double)
            mdMargin = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the contract's close at record nDailyRec, using this position's own provider both to
    ''' find the contract and as the argument to HistClose. When no contract matches msSymbol the
    ''' function ends without assigning and returns 0, so a zero result can also mean the lookup
    ''' failed.
    ''' </summary>
    Public Function OptionLast(ByVal nDailyRec As Integer) As Single
        Dim sError As String = String.Empty
        Try

            Dim oSymbol As IOptionContract

            If mbHistorical Then
                oSymbol = moDP.OptionData.GetHistOptionContract(msSymbol)
            Else
                oSymbol = moDP.OptionData.GetOptionContract(msSymbol)
            End If
            If Not oSymbol Is Nothing Then
                OptionLast = oSymbol.HistClose(moDP, nDailyRec)
                Exit Function
            End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
        End Try
    End Function
    ''' <summary>
    ''' Same lookup as the other overload, but against the caller's provider oDP, which is also
    ''' passed to HistClose; moDP is not touched, so a position can be priced against another data
    ''' set while mbHistorical still selects the list.
    ''' </summary>
    Public Function OptionLast(ByVal oDP As CNSDPBase, ByVal nRec As Integer) As Single
        Dim sError As String = String.Empty
        Try
            Dim oSymbol As IOptionContract

            If mbHistorical Then
                oSymbol = oDP.OptionData.GetHistOptionContract(msSymbol)
            Else
                oSymbol = oDP.OptionData.GetOptionContract(msSymbol)
            End If
            If Not oSymbol Is Nothing Then
                OptionLast = oSymbol.HistClose(oDP, nRec)
                Exit Function
            End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
        End Try
    End Function
    ''' <summary>
    ''' For a live position asked for the newest record, returns the stored IVActual without any
    ''' lookup; for example, with NumRec 250, nDailyRec 249 returns IVActual while 248 reads HistIV
    ''' from the live contract. Historical positions always go to contract history, even for the
    ''' newest record. Returns 0 when no contract is found.
    ''' </summary>
    Public Function IV(ByVal nDailyRec As Integer) As Single

        Dim sError As String = String.Empty
        Try

            Dim oSymbol As IOptionContract

            If mbHistorical Then
                oSymbol = moDP.OptionData.GetHistOptionContract(msSymbol)
            Else
                ' Only an exact match with NumRec - 1 takes the shortcut; any other index,
                ' including one past it, goes to contract history.
                If moDP.NumRec - 1 = nDailyRec Then
                    IV = IVActual
                    Exit Function
                Else
                    oSymbol = moDP.OptionData.GetOptionContract(msSymbol)
                End If
            End If
            If Not oSymbol Is Nothing Then
                IV = oSymbol.HistIV(moDP, nDailyRec)
                Exit Function
            End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
        End Try
    End Function
    ''' <summary>
    ''' Reads the contract's interest for record nDailyRec from the historical or live contract;
    ''' unlike IV it has no shortcut for the newest record, and it returns 0 when no contract is
    ''' found.
    ''' </summary>
    Public Function Interest(ByVal nDailyRec As Integer) As Single

        Dim sError As String = String.Empty
        Try
            Dim oSymbol As IOptionContract

            If mbHistorical Then
                oSymbol = moDP.OptionData.GetHistOptionContract(msSymbol)
            Else
                oSymbol = moDP.OptionData.GetOptionContract(msSymbol)
            End If
            If Not oSymbol Is Nothing Then
                Interest = oSymbol.HistInterest(moDP, nDailyRec)
                Exit Function
            End If

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
        End Try

    End Function

    ''' <summary>
    ''' Stored and returned unchanged; Clone copies it with the other settings.
    ''' </summary>
    Public Property OrderClass() As IOrder.enuOrderClass
        Get
            Dim sError As String = String.Empty
            Try
                OrderClass = mnOrderClass
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As IOrder.enuOrderClass)
            mnOrderClass = value
        End Set
    End Property

    ''' <summary>
    ''' OptionExpiration, OptionITM, OptionOffsetAmount and OptionRoll are plain stored settings
    ''' with no validation; apart from their getters, only Clone reads them here.
    ''' </summary>
    Public Property OptionExpiration() As Integer
        Get
            Dim sError As String = String.Empty
            Try
                OptionExpiration = mnOptionExpiration
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As Integer)
            mnOptionExpiration = value
        End Set
    End Property

    Public Property OptionITM() As Boolean
        Get
            Dim sError As String = String.Empty
            Try
                OptionITM = mbOptionITM
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As Boolean)
            mbOptionITM = value
        End Set
    End Property

    Public Property OptionOffsetAmount() As Single
        Get
            Dim sError As String = String.Empty
            Try
                OptionOffsetAmount = mfOptionOffsetAmount
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As Single)
            mfOptionOffsetAmount = value
        End Set
    End Property

    Public Property OptionRoll() As Integer
        Get
            Dim sError As String = String.Empty
            Try
                OptionRoll = mnOptionRoll
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As Integer)
            mnOptionRoll = value
        End Set
    End Property

    ''' <summary>
    ''' An IOption reference, separate from the IOptionContract the option methods find by symbol;
    ''' setting it leaves msSymbol and those lookups unchanged.
    ''' </summary>
    Public Property Contract() As IOption
        Get
            Dim sError As String = String.Empty
            Try
                Contract = moContract
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
            End Try
        End Get
        Set(value As IOption)
            moContract = value
        End Set
    End Property
End Class

''' <summary>
''' Plain record of a symbol's trading details, filled directly, through Initialize, or from a
''' stream by FromBinary.
''' </summary>
Public Class CSymbolX
    Public sSymbol As String
    Public sCountry As String
    Public sExchange As String
    Public nSymbolType As enuSymbolType
    Public sUnderlyer As String
    Public dblPriceFactor As Double
    Public dblMargin As Double
    Public fExchangeRate As Single
    ''' <summary>
    ''' Stored as Int32 in the stream, so enum members must keep their numeric values for earlier
    ''' streams to read back correctly.
    ''' </summary>
    Public nCurrencyIndicator As enuGlobalCurrencyIndicator

    ''' <summary>
    ''' Writes the nine fields in a fixed order that FromBinary reads back exactly; strings are
    ''' length-prefixed by BinaryWriter and enums go out as Int32. BinaryWriter.Write throws
    ''' ArgumentNullException for a Nothing string, so every string field must be set first; that
    ''' exception then meets the same filtered catch, and fields already written stay in the stream.
    ''' </summary>
    Public Sub ToBinary(ByVal oBin As BinaryWriter)
        Dim sError As String = String.Empty
        Try
            oBin.Write(sSymbol)
            oBin.Write(sCountry)
            oBin.Write(sExchange)
            ' CInt turns the enum into a 4-byte Int32, matching ReadInt32 on the read side.
            oBin.Write(CInt(nSymbolType))
            oBin.Write(sUnderlyer)
            oBin.Write(dblPriceFactor)
            oBin.Write(dblMargin)
            ' Written as a 4-byte Single and read back with ReadSingle; changing its type here
            ' needs the same change in FromBinary.
            oBin.Write(fExchangeRate)
            oBin.Write(CInt(nCurrencyIndicator))
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Reads in exactly the order ToBinary writes; reordering or retyping a field on one side
    ''' misaligns every field after it. A truncated stream raises EndOfStreamException partway, so
    ''' if the filter catches it the earlier fields hold new values and the later ones keep their
    ''' old ones.
    ''' </summary>
    Public Sub FromBinary(ByVal oBin As BinaryReader)
        Dim sError As String = String.Empty
        Try
            sSymbol = oBin.ReadString
            sCountry = oBin.ReadString
            sExchange = oBin.ReadString
            ' CType accepts any Int32 without checking that it names a defined enuSymbolType
            ' member.
            nSymbolType = CType(oBin.ReadInt32, enuSymbolType)
            sUnderlyer = oBin.ReadString
            dblPriceFactor = oBin.ReadDouble
            dblMargin = oBin.ReadDouble
            fExchangeRate = oBin.ReadSingle
            nCurrencyIndicator = CType(oBin.ReadInt32, enuGlobalCurrencyIndicator)
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Parameter order puts sUnderlyer second, unlike the field and stream order, so positional
    ''' callers such as Clone must follow this signature rather than the field list.
    ''' </summary>
    Public Sub Initialize( _
                ByVal sSymbol As String, _
                ByVal sUnderlyer As String, _
                ByVal sCountry As String, _
                ByVal sExchange As String, _
                ByVal nSymbolType As enuSymbolType, _
                ByVal dblPriceFactor As Double, _
                ByVal dblMargin As Double, _
                ByVal fExchangeRate As Single, _
                ByVal nCurrencyIndicator As enuGlobalCurrencyIndicator)

        Dim sError As String = String.Empty
        Try
            ' Me. is required because each parameter shadows the field of the same name; without
            ' it the assignments would only rewrite the parameters.
            Me.sSymbol = sSymbol
            Me.sCountry = sCountry
            Me.sExchange = sExchange
            Me.nSymbolType = nSymbolType
            Me.sUnderlyer = sUnderlyer
            Me.dblPriceFactor = dblPriceFactor
            Me.dblMargin = dblMargin
            Me.fExchangeRate = fExchangeRate
            Me.nCurrencyIndicator = nCurrencyIndicator

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
        End Try
    End Sub

    ''' <summary>
    ''' Copies by value through Initialize; .NET strings are immutable, so sharing them still gives
    ''' an independent copy. Returns Nothing if the filtered catch fires.
    ''' </summary>
    Public Function Clone() As CSymbolX
        Dim sError As String = String.Empty
        Try
            Dim oSymbol As New CSymbolX
            ' Arguments follow Initialize's order, with sUnderlyer second and sCountry third.
            oSymbol.Initialize(sSymbol, sUnderlyer, sCountry, sExchange, nSymbolType, dblPriceFactor, dblMargin, fExchangeRate, nCurrencyIndicator)

            Clone = oSymbol

        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sError)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + sError, False)
        End Try
    End Function
End Class
