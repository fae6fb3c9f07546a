' Holds commission and slippage settings for several kinds of symbols and turns them into the
' commission for one trade. Callers fill it through the ICommissions properties, by copying
' another ICommissions with SetCommissions, or by reading the commission fields from a binary
' stream. CalculateCommissions then reads the same private fields and picks the stock, fund,
' option, futures or forex rule by symbol type. ToBinary and FromBinary must stay in lockstep,
' because the stream holds only values in a fixed order, with no names or tags. Every property
' getter, SetCommissions and CalculateCommissions share one error pattern: a native-exception
' filter decides whether an exception is logged and swallowed or passed on to the caller.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' Implements ICommissions. The binary methods are Private, so other code reaches them only through
''' an ICommissions reference.
''' </summary>
Public Class CCommissions
    Implements ICommissions

    ''' <summary>
    ''' Base stock commission. Its meaning depends on mnCommissionTypeStocks: a flat amount for Net,
    ''' or a percentage of one unit's price for Percent. For example, 0.1 at price 50 gives 0.05
    ''' before quantity is applied.
    ''' </summary>
    Private mdCommissionStocks As Double
    Private mnCommissionTypeStocks As enuCalculationMethod
    ''' <summary>
    ''' Chooses whether the stock base is multiplied by share count (enuShareContract) or charged
    ''' once per trade (enuTrade).
    ''' </summary>
    Private mnCommissionReferenceStocks As enuCommissionReference

    ''' <summary>
    ''' Cap and floor apply only in the stock branch of CalculateCommissions. The cap is applied to
    ''' the total after quantity scaling, and the floor is applied after the cap.
    ''' </summary>
    Private mbMaxCommissionEnabled As Boolean
    Private mdMaxCommission As Double
    Private mnMaxCommissionType As enuCalculationMethod
    Private mbMinCommissionEnabled As Boolean
    Private mdMinCommission As Double

    ''' <summary>
    ''' Tiered stock pricing. Shares up to mnIncrementalCommissionLimit are charged at the base rate
    ''' and each share beyond it at mdIncrementalCommission. This applies only when the stock
    ''' reference is per share.
    ''' </summary>
    Private mbIncrementalCommissionEnabled As Boolean
    Private mdIncrementalCommission As Double
    Private mnIncrementalCommissionType As enuCalculationMethod
    ''' <summary>
    ''' Kept as a 32-bit Integer and serialized with ReadInt32/Write(Integer), unlike the enums,
    ''' which go to the stream as 16-bit values.
    ''' </summary>
    Private mnIncrementalCommissionLimit As Integer

    ''' <summary>
    ''' Fund commission is charged once per trade; CalculateCommissions never multiplies it by
    ''' quantity.
    ''' </summary>
    Private mdCommissionFunds As Double
    Private mnCommissionTypeFunds As enuCalculationMethod

    ''' <summary>
    ''' Option commission combines two parts: per-contract times the absolute contract count, plus
    ''' one flat per-trade amount.
    ''' </summary>
    Private mdCommissionOptionsPerContract As Double
    Private mdCommissionOptionsPerTrade As Double

    ''' <summary>
    ''' Read by CalculateCommissions only for FutureSpread and Commodity symbols, because plain
    ''' Future symbols match the stock case first.
    ''' </summary>
    Private mdCommissionFutures As Double
    Private mnCommissionTypeFutures As enuCalculationMethod
    Private mnCommissionReferenceFutures As enuCommissionReference

    'Slippage stocks, funds, options and futures
    Private mdSlippageStocks As Double
    ''' <summary>
    ''' Each slippage amount is paired with a calculation method. SetCommissions copies these pairs,
    ''' but the binary stream does not carry them.
    ''' </summary>
    Private mnSlippageTypeStocks As enuCalculationMethod
    Private mdSlippageFunds As Double
    Private mnSlippageTypeFunds As enuCalculationMethod
    Private mdSlippageoptions As Double
    Private mnSlippageTypeOptions As enuCalculationMethod
    Private mdSlippageFutures As Double
    Private mnSlippageTypeFutures As enuCalculationMethod

    Const SECTION = "Profit Calculation"

    Public Property CommissionStocks() As Double Implements ICommissions.CommissionStocks
        Get
            ' EM starts empty and is appended to the logged stack text, so whatever the filter
            ' leaves in it is what gets logged.
            Dim EM = String.Empty
            Try
                Return mdCommissionStocks
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                ' The When filter runs before the stack unwinds. If it returns False, the
                ' exception goes to the caller. Otherwise it is logged with a final False argument
                ' and the getter falls through End Try, so VB returns the type's default, here 0.
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal dCommissionStocks As Double)
            ' Setters do no validation: negative, zero or NaN values are stored as given and flow
            ' straight into CalculateCommissions.
            mdCommissionStocks = dCommissionStocks
        End Set
    End Property
    Public Property CommissionTypeStocks() As enuCalculationMethod Implements ICommissions.CommissionTypeStocks
        Get
            Dim EM = String.Empty
            Try
                ' On a swallowed exception this getter returns enum value 0.
                Return mnCommissionTypeStocks
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal nCommissionTypeStocks As enuCalculationMethod)
            ' Any enuCalculationMethod value is accepted. A value other than Net or Percent leaves
            ' the stock base at 0 in CalculateCommissions.
            mnCommissionTypeStocks = nCommissionTypeStocks
        End Set
    End Property

    Public Property CommissionReferenceStocks() As enuCommissionReference Implements ICommissions.CommissionReferenceStocks
        Get
            Dim EM = String.Empty
            Try
                Return mnCommissionReferenceStocks
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal nCommissionReferenceStocks As enuCommissionReference)
            ' A reference that is neither enuShareContract nor enuTrade leaves the stock base
            ' unscaled, which gives the same result as per-trade.
            mnCommissionReferenceStocks = nCommissionReferenceStocks
        End Set
    End Property

    Public Property MaxCommissionEnabled() As Boolean Implements ICommissions.MaxCommissionEnabled
        Get
            Dim EM = String.Empty
            Try
                Return mbMaxCommissionEnabled
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                ' On a swallowed exception this Boolean getter returns False.
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal bMaxCommissionEnabled As Boolean)
            ' Consulted only for symbol types that fall into the stock branch of
            ' CalculateCommissions.
            mbMaxCommissionEnabled = bMaxCommissionEnabled
        End Set
    End Property
    Public Property MaxCommission() As Double Implements ICommissions.MaxCommission
        Get
            Dim EM = String.Empty
            Try
                Return mdMaxCommission
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal dMaxCommission As Double)
            ' Read through MaxCommissionType: a flat ceiling for Net, or a percentage of price
            ' times absolute quantity for Percent.
            mdMaxCommission = dMaxCommission
        End Set
    End Property
    Public Property MaxCommissionType() As enuCalculationMethod Implements ICommissions.MaxCommissionType
        Get
            Dim EM = String.Empty
            Try
                Return mnMaxCommissionType
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal nMaxCommissionType As enuCalculationMethod)
            ' A type other than Net or Percent applies no cap, even when MaxCommissionEnabled is
            ' True.
            mnMaxCommissionType = nMaxCommissionType
        End Set
    End Property

    Public Property MinCommissionEnabled() As Boolean Implements ICommissions.MinCommissionEnabled
        Get
            Dim EM = String.Empty
            Try
                Return mbMinCommissionEnabled
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal bMinCommissionEnabled As Boolean)
            ' The floor has no calculation type of its own and is always compared as a flat
            ' amount.
            mbMinCommissionEnabled = bMinCommissionEnabled
        End Set
    End Property
    Public Property MinCommission() As Double Implements ICommissions.MinCommission
        Get
            Dim EM = String.Empty
            Try
                Return mdMinCommission
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal dMinCommission As Double)
            ' The floor is also applied to a zero result, so a trade of quantity 0 on a stock
            ' symbol still costs MinCommission when the floor is enabled.
            mdMinCommission = dMinCommission
        End Set
    End Property

    Public Property IncrementalCommissionEnabled() As Boolean Implements ICommissions.IncrementalCommissionEnabled
        Get
            Dim EM = String.Empty
            Try
                Return mbIncrementalCommissionEnabled
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal bIncrementalCommissionEnabled As Boolean)
            ' Takes effect only when CommissionReferenceStocks is enuShareContract and the
            ' absolute quantity is strictly above IncrementalCommissionLimit.
            mbIncrementalCommissionEnabled = bIncrementalCommissionEnabled
        End Set
    End Property
    Public Property IncrementalCommission() As Double Implements ICommissions.IncrementalCommission
        Get
            Dim EM = String.Empty
            Try
                Return mdIncrementalCommission
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal dIncrementalCommission As Double)
            ' Per excess share: a flat amount for Net, or a percentage of price for Percent,
            ' chosen by IncrementalCommissionType.
            mdIncrementalCommission = dIncrementalCommission
        End Set
    End Property
    Public Property IncrementalCommissionType() As enuCalculationMethod Implements ICommissions.IncrementalCommissionType
        Get
            Dim EM = String.Empty
            Try
                Return mnIncrementalCommissionType
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal nIncrementalCommissionType As enuCalculationMethod)
            ' A type other than Net or Percent makes the excess shares cost nothing, while the
            ' first Limit shares are still charged at the base rate.
            mnIncrementalCommissionType = nIncrementalCommissionType
        End Set
    End Property
    Public Property IncrementalCommissionLimit() As Integer Implements ICommissions.IncrementalCommissionLimit
        Get
            Dim EM = String.Empty
            Try
                Return mnIncrementalCommissionLimit
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal nIncrementalCommissionLimit As Integer)
            ' With incremental pricing enabled, a limit of 0 charges every share at the
            ' incremental rate, because the base is then multiplied by 0.
            mnIncrementalCommissionLimit = nIncrementalCommissionLimit
        End Set
    End Property

    Public Property CommissionFunds() As Double Implements ICommissions.CommissionFunds
        Get
            Dim EM = String.Empty
            Try
                Return mdCommissionFunds
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal dCommissionFunds As Double)
            ' Fund values feed only the fund branch, with no tiering, cap or floor.
            mdCommissionFunds = dCommissionFunds
        End Set
    End Property
    Public Property CommissionTypeFunds() As enuCalculationMethod Implements ICommissions.CommissionTypeFunds
        Get
            Dim EM = String.Empty
            Try
                Return mnCommissionTypeFunds
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal nCommissionTypeFunds As enuCalculationMethod)
            ' A type other than Net or Percent makes every fund trade cost 0.
            mnCommissionTypeFunds = nCommissionTypeFunds
        End Set
    End Property

    Public Property CommissionOptionsPerContract() As Double Implements ICommissions.CommissionOptionsPerContract
        Get
            Dim EM = String.Empty
            Try
                Return mdCommissionOptionsPerContract
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal Value As Double)
            ' Applied per absolute contract, so a quantity of -10 costs the same as 10.
            mdCommissionOptionsPerContract = Value
        End Set
    End Property

    Public Property CommissionOptionsPerTrade() As Double Implements ICommissions.CommissionOptionsPerTrade
        Get
            Dim EM = String.Empty
            Try
                Return mdCommissionOptionsPerTrade
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal Value As Double)
            ' Added once per call, even when the quantity is 0.
            mdCommissionOptionsPerTrade = Value
        End Set
    End Property

    Public Property CommissionFutures() As Double Implements ICommissions.CommissionFutures
        Get
            Dim EM = String.Empty
            Try
                Return mdCommissionFutures
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal dCommissionFutures As Double)
            ' Futures base: a flat amount for Net, or a percentage of one unit's price for
            ' Percent.
            mdCommissionFutures = dCommissionFutures
        End Set
    End Property
    Public Property CommissionTypeFutures() As enuCalculationMethod Implements ICommissions.CommissionTypeFutures
        Get
            Dim EM = String.Empty
            Try
                Return mnCommissionTypeFutures
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal nCommissionTypeFutures As enuCalculationMethod)
            ' A type other than Net or Percent leaves the futures commission at 0.
            mnCommissionTypeFutures = nCommissionTypeFutures
        End Set
    End Property
    Public Property CommissionReferenceFutures() As enuCommissionReference Implements ICommissions.CommissionReferenceFutures
        Get
            Dim EM = String.Empty
            Try
                Return mnCommissionReferenceFutures
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal nCommissionReferenceFutures As enuCommissionReference)
            ' Only enuShareContract scales by quantity. enuTrade and any other value leave one
            ' flat charge.
            mnCommissionReferenceFutures = nCommissionReferenceFutures
        End Set
    End Property
    'slippage
    Public Property SlippageStocks() As Double Implements ICommissions.SlippageStocks
        Get
            Dim EM = String.Empty
            Try
                Return mdSlippageStocks
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal dSlippageStocks As Double)
            ' Copied by SetCommissions but not written by ToBinary.
            mdSlippageStocks = dSlippageStocks
        End Set
    End Property

    Public Property SlippageTypeStocks() As enuCalculationMethod Implements ICommissions.SlippageTypeStocks
        Get
            Dim EM = String.Empty
            Try
                Return mnSlippageTypeStocks
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal nSlippageTypeStocks As enuCalculationMethod)
            ' Paired with SlippageStocks in the same way the commission types pair with their
            ' amounts.
            mnSlippageTypeStocks = nSlippageTypeStocks
        End Set
    End Property

    Public Property SlippageFunds() As Double Implements ICommissions.SlippageFunds
        Get
            Dim EM = String.Empty
            Try
                Return mdSlippageFunds
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal dSlippageFunds As Double)
            ' Copied by SetCommissions but not written by ToBinary.
            mdSlippageFunds = dSlippageFunds
        End Set
    End Property

    Public Property SlippageTypeFunds() As enuCalculationMethod Implements ICommissions.SlippageTypeFunds
        Get
            Dim EM = String.Empty
            Try
                Return mnSlippageTypeFunds
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal nSlippageTypeFunds As enuCalculationMethod)
            mnSlippageTypeFunds = nSlippageTypeFunds
        End Set
    End Property

    Public Property SlippageOptions() As Double Implements ICommissions.SlippageOptions
        Get
            Dim EM = String.Empty
            Try
                ' Backing field name differs in case from the property name; both refer to the
                ' same stored value.
                Return mdSlippageoptions
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal dSlippageOptions As Double)
            ' Copied by SetCommissions but not written by ToBinary.
            mdSlippageoptions = dSlippageOptions
        End Set
    End Property

    Public Property SlippageTypeOptions() As enuCalculationMethod Implements ICommissions.SlippageTypeOptions
        Get
            Dim EM = String.Empty
            Try
                Return mnSlippageTypeOptions
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal nSlippageTypeOptions As enuCalculationMethod)
            mnSlippageTypeOptions = nSlippageTypeOptions
        End Set
    End Property

    Public Property SlippageFutures() As Double Implements ICommissions.SlippageFutures
        Get
            Dim EM = String.Empty
            Try
                Return mdSlippageFutures
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal dSlippageFutures As Double)
            ' Copied by SetCommissions but not written by ToBinary.
            mdSlippageFutures = dSlippageFutures
        End Set
    End Property

    Public Property SlippageTypeFutures() As enuCalculationMethod Implements ICommissions.SlippageTypeFutures
        Get
            Dim EM = String.Empty
            Try
                Return mnSlippageTypeFutures
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
                Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
            End Try
        End Get
        Set(ByVal nSlippageTypeFutures As enuCalculationMethod)
            ' Copied by SetCommissions but not written by ToBinary.
            mnSlippageTypeFutures = nSlippageTypeFutures
        End Set
    End Property

    ''' <summary>
    ''' Writes the fields in the order ICommissions_FromBinary reads them back.
    ''' </summary>
    Private Sub ICommissions_ToBinary(ByVal oWriter As System.IO.BinaryWriter) Implements ZenveLor.ICommissions.ToBinary
        ' Each Double takes 8 bytes, each CShort enum 2 bytes, each Boolean 1 byte and the Integer
        ' limit 4 bytes. With eight Doubles, seven enums, three Booleans and one Integer, the
        ' record is 64 + 14 + 3 + 4 = 85 bytes.
        oWriter.Write(mdCommissionStocks)
        ' Enums are written as 16-bit values, and FromBinary reads them back with ReadInt16.
        oWriter.Write(CShort(mnCommissionTypeStocks))
        oWriter.Write(CShort(mnCommissionReferenceStocks))

        ' The incremental block comes before the max/min block here, unlike the field declarations
        ' and SetCommissions. FromBinary must follow this write order, not the declaration order.
        oWriter.Write(mbIncrementalCommissionEnabled)
        oWriter.Write(mdIncrementalCommission)
        oWriter.Write(CShort(mnIncrementalCommissionType))
        ' Written as Int32 to match ReadInt32 in FromBinary.
        oWriter.Write(mnIncrementalCommissionLimit)

        oWriter.Write(mbMaxCommissionEnabled)
        oWriter.Write(mdMaxCommission)
        oWriter.Write(CShort(mnMaxCommissionType))
        oWriter.Write(mbMinCommissionEnabled)
        oWriter.Write(mdMinCommission)

        oWriter.Write(mdCommissionFunds)
        oWriter.Write(CShort(mnCommissionTypeFunds))

        oWriter.Write(mdCommissionFutures)
        oWriter.Write(CShort(mnCommissionTypeFutures))
        oWriter.Write(CShort(mnCommissionReferenceFutures))

        oWriter.Write(mdCommissionOptionsPerContract)
        ' The last value written. The slippage fields are not part of the stream.
        oWriter.Write(mdCommissionOptionsPerTrade)
    End Sub

    Private Sub ICommissions_FromBinary(ByVal oReader As System.IO.BinaryReader) Implements ZenveLor.ICommissions.FromBinary
        ' Reads the exact sequence ToBinary wrote. There is no Try here, so an end-of-stream error
        ' from BinaryReader goes straight to the caller, and the fields read before it have
        ' already been overwritten.
        mdCommissionStocks = oReader.ReadDouble
        ' CType accepts any 16-bit number, including values that no enum member names. Such values
        ' then match no Case in CalculateCommissions and add nothing.
        mnCommissionTypeStocks = CType(oReader.ReadInt16, enuCalculationMethod)
        mnCommissionReferenceStocks = CType(oReader.ReadInt16, enuCommissionReference)

        mbIncrementalCommissionEnabled = oReader.ReadBoolean
        mdIncrementalCommission = oReader.ReadDouble
        mnIncrementalCommissionType = CType(oReader.ReadInt16, enuCalculationMethod)
        ' Four bytes, matching the Integer written by ToBinary.
        mnIncrementalCommissionLimit = oReader.ReadInt32

        mbMaxCommissionEnabled = oReader.ReadBoolean
        mdMaxCommission = oReader.ReadDouble
        mnMaxCommissionType = CType(oReader.ReadInt16, enuCalculationMethod)
        mbMinCommissionEnabled = oReader.ReadBoolean
        mdMinCommission = oReader.ReadDouble

        mdCommissionFunds = oReader.ReadDouble
        mnCommissionTypeFunds = CType(oReader.ReadInt16, enuCalculationMethod)

        mdCommissionFutures = oReader.ReadDouble
        mnCommissionTypeFutures = CType(oReader.ReadInt16, enuCalculationMethod)
        mnCommissionReferenceFutures = CType(oReader.ReadInt16, enuCommissionReference)

        mdCommissionOptionsPerContract = oReader.ReadDouble
        ' After this last read the slippage fields still hold the values the instance had before
        ' the read.
        mdCommissionOptionsPerTrade = oReader.ReadDouble
    End Sub
    Public Sub SetCommissions(ByVal oCommissions As ICommissions) Implements ICommissions.SetCommissions
        ' EM collects native exception details for the log, as in the property getters.
        Dim EM = String.Empty
        Try
            ' A Nothing source fails on the first member access. If the filter swallows that
            ' exception, no field changes. An exception later in the block leaves earlier fields
            ' copied and later ones unchanged.
            With oCommissions
                ' If the source is a CCommissions, any of its getters may swallow an exception and
                ' return a default value, which is then copied as if it were real.
                mdCommissionStocks = .CommissionStocks
                mnCommissionTypeStocks = .CommissionTypeStocks
                mnCommissionReferenceStocks = .CommissionReferenceStocks

                ' The max/min block is copied before the incremental block here; the order makes
                ' no difference, because each assignment is independent.
                mbMaxCommissionEnabled = .MaxCommissionEnabled
                mdMaxCommission = .MaxCommission
                mnMaxCommissionType = .MaxCommissionType
                mbMinCommissionEnabled = .MinCommissionEnabled
                mdMinCommission = .MinCommission

                mbIncrementalCommissionEnabled = .IncrementalCommissionEnabled
                mdIncrementalCommission = .IncrementalCommission
                mnIncrementalCommissionType = .IncrementalCommissionType
                mnIncrementalCommissionLimit = .IncrementalCommissionLimit

                mdCommissionFunds = .CommissionFunds
                mnCommissionTypeFunds = .CommissionTypeFunds

                mdCommissionOptionsPerContract = .CommissionOptionsPerContract
                mdCommissionOptionsPerTrade = .CommissionOptionsPerTrade
                mdCommissionFutures = .CommissionFutures
                mnCommissionTypeFutures = .CommissionTypeFutures
                mnCommissionReferenceFutures = .CommissionReferenceFutures

                ' Slippage is copied here, unlike in ToBinary and FromBinary, so SetCommissions is
                ' the way to transfer it between instances.
                mdSlippageStocks = .SlippageStocks
                mnSlippageTypeStocks = .SlippageTypeStocks
                mdSlippageFunds = .SlippageFunds
                mnSlippageTypeFunds = .SlippageTypeFunds

                mdSlippageoptions = .SlippageOptions
                mnSlippageTypeOptions = .SlippageTypeOptions
                mdSlippageFutures = .SlippageFutures
                mnSlippageTypeFutures = .SlippageTypeFutures

            End With
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
            ' After logging, the Sub returns normally, and the caller gets no sign that the copy
            ' stopped partway.
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
        End Try
    End Sub


    ' Calculating Commissions Utility...
    Public Function CalculateCommissions(ByVal oProfitData As IProfitData, ByVal nSymbolType As enuSymbolType, _
         ByVal dQuantity As Double, ByVal dPrice As Double, ByVal bEntry As Boolean) As Double Implements ICommissions.CalculateCommissions

        ' Every use of dQuantity goes through Math.Abs, so the sign of the quantity never changes
        ' the result.
        Dim EM = String.Empty
        Try

            ' Starts at 0, so any branch whose inner Select Case matches no setting returns 0.
            Dim dCommissionOnQuantity As Double
            ' Stays 0 unless the incremental type is Net or Percent.
            Dim dIncrementalCommission As Double


            ' COMMISSIONS
            ' ***********
            Select Case nSymbolType
                ' Select Case takes the first matching Case, so enuSymbolTypeFuture is priced here
                ' with the stock settings, including tiers, cap and floor, and never reaches the
                ' futures branch below.
                Case enuSymbolType.enuSymbolTypeStock, _
                    enuSymbolType.enuSymbolTypeFuture, _
                    enuSymbolType.enuSymbolTypeIndex, _
                    enuSymbolType.enuSymbolTypeStockSpread, _
                    enuSymbolType.enuSymbolTypeOptionableEquity                            ' Stock, Futures, Index, Rights, Warrants  
                    ' Calculating Commissions Stocks
                    Select Case mnCommissionTypeStocks
                        Case enuCalculationMethod.enuCalculationMethodNet
                            ' Net base is a flat amount per share or per trade, depending on the
                            ' reference that follows.
                            dCommissionOnQuantity = mdCommissionStocks
                        Case enuCalculationMethod.enuCalculationMethodPercent
                            ' Percent base is a percentage of one unit's price: 0.1 at price 50
                            ' gives 0.1 / 100 * 50 = 0.05 per share before quantity scaling.
                            dCommissionOnQuantity = mdCommissionStocks / 100.0 * dPrice
                    End Select
                    ' Calculationg Commissions Stocks...
                    Select Case mnCommissionReferenceStocks
                        Case enuCommissionReference.enuShareContract
                            ' Tiered case. With a Net base of 0.01, limit 500, Net incremental
                            ' 0.005 and quantity -800, the first 500 shares cost 0.01 * 500 = 5
                            ' and the other 300 cost 0.005 * 300 = 1.5, giving 6.5.
                            If mbIncrementalCommissionEnabled And (Math.Abs(dQuantity) > mnIncrementalCommissionLimit) Then
                                ' Multiplying in place turns the per-share base into the cost of
                                ' the first Limit shares.
                                dCommissionOnQuantity *= CDbl(mnIncrementalCommissionLimit)
                                Select Case mnIncrementalCommissionType
                                    Case enuCalculationMethod.enuCalculationMethodNet
                                        ' Net incremental is a flat amount for each share beyond
                                        ' the limit.
                                        dIncrementalCommission = mdIncrementalCommission * _
                                            (Math.Abs(dQuantity) - CDbl(mnIncrementalCommissionLimit))
                                    Case enuCalculationMethod.enuCalculationMethodPercent
                                        ' Percent incremental: 0.1 on 300 excess shares at price
                                        ' 20 gives 0.1 * 300 / 100 * 20 = 6.
                                        dIncrementalCommission = mdIncrementalCommission * _
                                        (Math.Abs(dQuantity) - CDbl(mnIncrementalCommissionLimit)) / 100.0 * dPrice
                                End Select
                                ' Adds the excess-share cost to the cost of the first Limit
                                ' shares.
                                dCommissionOnQuantity += dIncrementalCommission
                            Else
                                ' Untiered per-share charge, also used when the quantity equals
                                ' the limit exactly. Quantity 300 at 0.01 gives 3.0, and quantity
                                ' 0 gives 0.
                                dCommissionOnQuantity *= Math.Abs(dQuantity)
                            End If
                        ' Per-trade reference keeps the base as one flat charge, whatever the
                        ' quantity.
                        Case enuCommissionReference.enuTrade
                    End Select

                    ' Checking Maximum Commissions Stocks
                    If mbMaxCommissionEnabled Then
                        ' The cap is compared with the total after scaling, not with the per-share
                        ' rate.
                        Select Case mnMaxCommissionType
                            Case enuCalculationMethod.enuCalculationMethodNet
                                ' Net cap: with a ceiling of 5, the 6.5 from the tiered example
                                ' becomes 5.
                                dCommissionOnQuantity = Math.Min(dCommissionOnQuantity, mdMaxCommission)
                            Case enuCalculationMethod.enuCalculationMethodPercent
                                ' Percent cap is a percentage of trade value: 1 at price 20 and
                                ' quantity 800 caps at 1 * 20 * 800 / 100 = 160.
                                dCommissionOnQuantity = Math.Min(dCommissionOnQuantity, mdMaxCommission * dPrice * Math.Abs(dQuantity) / 100.0)
                        End Select
                    End If
                    ' The floor runs after the cap, so with a cap of 5 and a floor of 7 the result
                    ' is 7.
                    If mbMinCommissionEnabled Then
                        dCommissionOnQuantity = Math.Max(dCommissionOnQuantity, mdMinCommission)
                    End If
                ' Funds get one charge per trade. Quantity is ignored, and no tiering, cap or
                ' floor applies.
                Case enuSymbolType.enuSymbolTypeFund
                    Select Case mnCommissionTypeFunds
                        Case enuCalculationMethod.enuCalculationMethodNet ' Funds 
                            dCommissionOnQuantity = mdCommissionFunds
                        Case enuCalculationMethod.enuCalculationMethodPercent
                            ' Percent for funds is a percentage of one unit's price, not of trade
                            ' value: 0.5 at price 40 gives 0.2.
                            dCommissionOnQuantity = mdCommissionFunds / 100.0 * dPrice
                    End Select


                Case enuSymbolType.enuSymbolTypeOption
                    ' 0.75 per contract on 10 contracts plus 1 per trade gives 0.75 * 10 + 1 =
                    ' 8.5. A quantity of 0 still costs the per-trade amount.
                    dCommissionOnQuantity = mdCommissionOptionsPerContract * Math.Abs(dQuantity) + _
                                            mdCommissionOptionsPerTrade
                Case enuSymbolType.enuSymbolTypeFutureSpread, _
                    enuSymbolType.enuSymbolTypeCommodity, _
                    enuSymbolType.enuSymbolTypeFuture

                    ' Only FutureSpread and Commodity reach this branch, and it has no tiering,
                    ' cap or floor.
                    Select Case mnCommissionTypeFutures
                        Case enuCalculationMethod.enuCalculationMethodNet
                            dCommissionOnQuantity = mdCommissionFutures
                        Case enuCalculationMethod.enuCalculationMethodPercent
                            dCommissionOnQuantity = mdCommissionFutures / 100.0 * dPrice
                    End Select

                    Select Case mnCommissionReferenceFutures
                        Case enuCommissionReference.enuShareContract
                            ' Per-contract futures: a Net base of 2.5 on quantity -4 gives 10.
                            dCommissionOnQuantity *= Math.Abs(dQuantity)
                        Case enuCommissionReference.enuTrade
                        Case Else
                    End Select
                ' The forex rule is the only one that depends on bEntry.
                Case enuSymbolType.enuSymbolTypeForex
                    ' Forex commission is charged on entry only, so an exit call returns 0.
                    ' oProfitData is read only in this branch, so other symbol types never touch
                    ' it.
                    If bEntry Then
                        ' The per-unit rate comes from modProfit with the price narrowed to
                        ' Single. It is then scaled by the absolute value of the quantity divided
                        ' by PriceFactor.
                        dCommissionOnQuantity = modProfit.CalculateForexCommissions(oProfitData, CSng(dPrice)) * Math.Abs(dQuantity / oProfitData.PriceFactor)
                    End If

                Case Else
                    ' Any symbol type not listed above returns 0 immediately.
                    Return 0.0
            End Select

            ' Returns the raw amount, unrounded.
            Return dCommissionOnQuantity
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), EM)
            ' If the filter accepts the exception, it is logged and execution falls off the end of
            ' the function, so the caller receives 0 as if no commission applied.
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & EM, False)
        End Try
    End Function
End Class
