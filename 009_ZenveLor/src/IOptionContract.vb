' Declares a tradable option contract. Contract holds the IOption identity, and the read-only
' properties give the current quote, Greeks and date. The parameterized properties return
' historical values for a record number, read with the help of a CNSDPBase object.
Option Explicit On
Option Strict On

''' <summary>
''' The Guid attribute fixes this interface's COM identifier.
''' </summary>
<System.Runtime.InteropServices.Guid("1B43766C-B883-47B1-8459-9CC1A13720A7")> _
Public Interface IOptionContract

    Property Contract() As IOption

#Region " Extensions "


    ''' <summary>
    ''' Because TheoreticalLast is the Default property, oContract(oDp) reads the same value as
    ''' oContract.TheoreticalLast(oDp).
    ''' </summary>
    Default ReadOnly Property TheoreticalLast(ByVal oDp As CNSDPBase) As Single
    ''' <summary>
    ''' Each Hist property takes the same pair of arguments, a CNSDPBase and a record number nRec,
    ''' and returns a Single.
    ''' </summary>
    ReadOnly Property HistClose(ByVal oDp As CNSDPBase, nRec As Integer) As Single
    ReadOnly Property HistOpen(ByVal oDp As CNSDPBase, nRec As Integer) As Single
    ReadOnly Property HistHigh(ByVal oDp As CNSDPBase, nRec As Integer) As Single
    ReadOnly Property HistLow(ByVal oDp As CNSDPBase, nRec As Integer) As Single
    ReadOnly Property HistIV(ByVal oDp As CNSDPBase, nRec As Integer) As Single
    ReadOnly Property HistInterest(ByVal oDp As CNSDPBase, nRec As Integer) As Single
    ReadOnly Property HistDelta(ByVal oDp As CNSDPBase, nRec As Integer) As Single
    ReadOnly Property HistGamma(ByVal oDp As CNSDPBase, nRec As Integer) As Single
    ReadOnly Property HistTheta(ByVal oDp As CNSDPBase, nRec As Integer) As Single


#End Region

#Region " Properties "

    ReadOnly Property Bid() As Single
    ReadOnly Property Ask() As Single
    ReadOnly Property Open() As Single
    ReadOnly Property High() As Single
    ReadOnly Property Low() As Single
    ReadOnly Property Last() As Single
    ReadOnly Property PrevClose() As Single
    ReadOnly Property PrevHigh() As Single
    ReadOnly Property PrevLow() As Single
    ReadOnly Property Change() As Single
    ReadOnly Property ChangePct() As Single
    ReadOnly Property Volume() As Single
    ReadOnly Property PrevVolume() As Single
    ReadOnly Property OpenInterest() As Single
    ReadOnly Property IV() As Single
    ReadOnly Property Delta() As Single
    ReadOnly Property Theta() As Single
    ReadOnly Property Vega() As Single
    ReadOnly Property Gamma() As Single
    ''' <summary>
    ''' Date is bracketed because it is a Visual Basic keyword.
    ''' </summary>
    ReadOnly Property [Date]() As Date
#End Region
End Interface
