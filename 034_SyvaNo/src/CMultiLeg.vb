' Holds one leg of a multi-leg order: symbol, symbol type, order action, last price, quantity, and
' an option contract when the symbol type is option. It derives from MarshalByRefObject and keeps
' its lease from expiring. Its IMultiLeg members are Private, so callers reach them only through
' the interface. Clone, CopyProperties, ToBinary and FromBinary each handle the option contract
' only when the symbol type is option. ToBinary and FromBinary must keep the same field order.
Option Explicit On
Option Strict On
Imports ZenveLor
Imports ZenveLor.modOTError

Public Class CMultiLeg
    Inherits MarshalByRefObject
    Implements IMultiLeg, IComparable

    Private msSymbol As String
    Private mnSymbolType As ZenveLor.enuSymbolType
    Private moOption As IOption
    Private mnOrderAction As IOrder.enuOrderAction
    Private mdLastPrice As Double
    Private mfQuantity As Single

    Public Sub New()
        msSymbol = ""
    End Sub

    'Override the Initialize Lifetime service to prevent the CMultiLeg from being destroyed
    Public Overrides Function InitializeLifetimeService() As Object
        Dim ossRepObj As Object
        Dim sNativeStack As String = String.Empty
        Try

            ' Returning Nothing means no lease is created, so the remoted object has no expiry
            ' time.
            ossRepObj = Nothing

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
        Return ossRepObj
    End Function

    ''' <summary>
    ''' Non-IMultiLeg or Nothing input returns -1. Each field is compared as other.CompareTo(this),
    ''' so a sort with it runs in descending order: with this symbol "MSFT" and the other "AAPL",
    ''' the result is negative, so this leg is placed first.
    ''' </summary>
    Public Function CompareTo(ByVal oObject As Object) As Integer Implements System.IComparable.CompareTo
        Dim sNativeStack As String = String.Empty
        Try

            If oObject Is Nothing Then Return (-1)
            If Not TypeOf oObject Is IMultiLeg Then Return (-1)

            Dim oLeg As IMultiLeg
            Dim nCompare As Integer

            oLeg = CType(oObject, IMultiLeg)

            nCompare = oLeg.Symbol.CompareTo(msSymbol)
            If nCompare <> 0 Then Return (nCompare)

            nCompare = oLeg.SymbolType.CompareTo(mnSymbolType)
            If nCompare <> 0 Then Return (nCompare)

            nCompare = oLeg.OrderAction.CompareTo(mnOrderAction)
            If nCompare <> 0 Then Return (nCompare)

            nCompare = oLeg.LastPrice.CompareTo(mdLastPrice)
            If nCompare <> 0 Then Return (nCompare)

            nCompare = oLeg.Quantity.CompareTo(mfQuantity)
            If nCompare <> 0 Then Return (nCompare)

            If oLeg.OptionContract IsNot Nothing AndAlso moOption IsNot Nothing Then  ' the comparison must discriminate for options too...only if leg type is option, and option contract is not nothing
                nCompare = oLeg.OptionContract.CompareTo(moOption)
                If nCompare <> 0 Then Return (nCompare)
            ElseIf oLeg.OptionContract IsNot Nothing AndAlso moOption Is Nothing Then
                Return (1)
            ElseIf oLeg.OptionContract Is Nothing AndAlso moOption IsNot Nothing Then
                Return (-1)
            End If

            ' Reaching here means every compared field was equal, so nCompare is 0.
            Return (nCompare)

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sNativeStack)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeStack, False)
        End Try
    End Function

    ''' <summary>
    ''' The option contract is cloned only for option legs; for other symbol types the clone has no
    ''' contract even when this leg holds one.
    ''' </summary>
    Private Function Clone() As IMultiLeg Implements IMultiLeg.Clone
        Dim oLeg As New CMultiLeg

        oLeg.Symbol = msSymbol
        oLeg.SymbolType = mnSymbolType
        oLeg.OrderAction = mnOrderAction
        oLeg.LastPrice = mdLastPrice
        oLeg.Quantity = mfQuantity

        If mnSymbolType = enuSymbolType.enuSymbolTypeOption Then
            oLeg.OptionContract = Me.moOption.Clone
        End If

        Return (oLeg)

    End Function

    Private Sub CopyProperties(ByVal oMultiLegSource As IMultiLeg) Implements IMultiLeg.CopyProperties
        msSymbol = oMultiLegSource.Symbol
        mnSymbolType = oMultiLegSource.SymbolType
        ' For non-option legs the source's contract reference is kept and shared; option legs
        ' replace it below with a new COption copied from the source.
        moOption = oMultiLegSource.OptionContract
        mdLastPrice = oMultiLegSource.LastPrice
        mnOrderAction = oMultiLegSource.OrderAction
        mfQuantity = oMultiLegSource.Quantity

        If mnSymbolType = enuSymbolType.enuSymbolTypeOption Then
            moOption = New COption
            moOption.CopyProperties(oMultiLegSource.OptionContract)
        End If
    End Sub

    ''' <summary>
    ''' Writes the leg in the layout FromBinary reads.
    ''' </summary>
    Private Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter) Implements IMultiLeg.ToBinary
        ' Layout: symbol string, symbol type as Int16, order action as Int16, price as Double,
        ' quantity as Single, then the option block only for option legs.
        CBinaryUtils.StringToBinary(msSymbol, oWriter)
        oWriter.Write(CShort(mnSymbolType))
        oWriter.Write(CShort(mnOrderAction))
        oWriter.Write(mdLastPrice)
        oWriter.Write(mfQuantity)
        If mnSymbolType = enuSymbolType.enuSymbolTypeOption Then
            moOption.ToBinary(oWriter)
        End If
    End Sub

    Private Sub FromBinary(ByVal oReader As System.IO.BinaryReader) Implements IMultiLeg.FromBinary
        msSymbol = CBinaryUtils.StringFromBinary(oReader)
        mnSymbolType = CType(oReader.ReadInt16, ZenveLor.enuSymbolType)
        mnOrderAction = CType(oReader.ReadInt16, IOrder.enuOrderAction)
        mdLastPrice = oReader.ReadDouble
        mfQuantity = oReader.ReadSingle
        ' The option block exists only for option legs, so the symbol type read just above decides
        ' whether any more bytes belong to this leg.
        If mnSymbolType = enuSymbolType.enuSymbolTypeOption Then
            moOption = New COption
            moOption.FromBinary(oReader)
        End If
    End Sub

    ''' <summary>
    ''' These properties are Private, so they are reached only through IMultiLeg, as CompareTo does
    ''' when it reads the other leg.
    ''' </summary>
    Private Property Symbol() As String Implements IMultiLeg.Symbol
        Get
            Symbol = msSymbol
        End Get
        Set(ByVal value As String)
            msSymbol = value
        End Set
    End Property
    Private Property SymbolType() As ZenveLor.enuSymbolType Implements IMultiLeg.SymbolType
        Get
            SymbolType = mnSymbolType
        End Get
        Set(ByVal value As ZenveLor.enuSymbolType)
            mnSymbolType = value
        End Set
    End Property

    Private Property OptionContract() As IOption Implements IMultiLeg.OptionContract
        Get
            OptionContract = moOption
        End Get
        Set(ByVal value As IOption)
            moOption = value
        End Set
    End Property

    Private Property OrderAction() As IOrder.enuOrderAction Implements IMultiLeg.OrderAction
        Get
            OrderAction = mnOrderAction
        End Get
        Set(ByVal value As IOrder.enuOrderAction)
            mnOrderAction = value
        End Set
    End Property

    Private Property LastPrice() As Double Implements IMultiLeg.LastPrice
        Get
            LastPrice = mdLastPrice
        End Get
        Set(ByVal value As Double)
            mdLastPrice = value
        End Set
    End Property

    Private Property Quantity() As Single Implements IMultiLeg.Quantity
        Get
            Quantity = mfQuantity
        End Get
        Set(ByVal value As Single)
            mfQuantity = value
        End Set
    End Property
End Class
