' Declares the abstract signal collections that strategies fill and the trade search that reads
' them back. CSignalsBase binds its abstract members to IOTSignals and routes both GetNextTrade
' overloads into the single abstract GetNextTradeEx, which a subclass supplies. CSignalsExBase
' adds the count and array views of IOTSignalsEx. It satisfies that interface's repeated methods
' with private stubs that call the same overridable members, so one subclass implementation serves
' both interfaces.
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices

Public MustInherit Class CSignalsBase
    Implements IOTSignals

    ''' <summary>
    ''' The Guid and the explicit values 0 to 2 give COM clients a stable enum identity and
    ''' numbering, so reordering or renumbering the members changes what callers receive.
    ''' </summary>
    <Guid("265F1AED-8F44-45C7-BC66-AFBA5F3049F2")> _
    Public Enum enumAcceptableSignals
        enuLongs = 0
        enuShorts = 1
        enuBoth = 2
    End Enum

    ''' <summary>
    ''' The form without positions that most stops call; by default it is GetNextTradeEx.
    ''' </summary>
    Overridable Function GetNextTrade(ByVal nStartRec As Integer, ByRef nEntryRec As Integer, ByRef nExitRec As Integer, ByRef nNextEntryRec As Integer, ByRef nLastExitRec As Integer, ByRef fEntryValue As Single, ByRef bLong As Boolean) As Boolean
        ' The ByRef outputs are passed straight through, so whatever GetNextTradeEx writes reaches
        ' the caller unchanged.
        Return GetNextTradeEx(nStartRec, nEntryRec, nExitRec, nNextEntryRec, nLastExitRec, fEntryValue, bLong)
    End Function

    ' OT developers may want to overload this method, which is the one you'll call if they don't decide to implement it.
    ' Call GetNextTradeEx instead (see body below).

    Overridable Function GetNextTrade(ByVal nStartRec As Integer, _
                ByRef nEntryRec As Integer, ByRef nExitRec As Integer, _
                ByRef nNextEntryRec As Integer, ByRef nLastExitRec As Integer, _
                ByRef fEntryValue As Single, ByRef bLong As Boolean, ByRef aoPositions() As CPositionInfo) As Boolean
        Dim strDump As String = String.Empty

        ' The filter runs before the stack unwinds, while Marshal.GetExceptionPointers can still
        ' describe the fault. An accepted exception is logged and the function ends without a
        ' Return, which yields False; a rejected one propagates.
        Try
            Return GetNextTradeEx(nStartRec, nEntryRec, nExitRec, nNextEntryRec, nLastExitRec, fEntryValue, bLong)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), strDump)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace + vbCrLf + vbCrLf + "NATIVE EXCEPTION INFO/STACK:" + vbCrLf + strDump, False)
        End Try
    End Function

    ''' <summary>
    ''' Each GetNextTrade overload and the IOTSignalsEx stub land here, and it is the only
    ''' trade-search member bound to IOTSignals, so subclasses must return every result through
    ''' these ByRef arguments.
    ''' </summary>
    MustOverride Function GetNextTradeEx(ByVal nStartRec As Integer, _
ByRef nEntryRec As Integer, ByRef nExitRec As Integer, _
ByRef nNextEntryRec As Integer, ByRef nLastExitRec As Integer, _
ByRef fEntryValue As Single, ByRef bLong As Boolean) As Boolean _
        Implements IOTSignals.GetNextTradeEx


    ''' <summary>
    ''' Only this two-argument overload is bound to IOTSignals.AddSignal; the overloads taking a
    ''' value or positions are reachable only through the class type.
    ''' </summary>
    MustOverride Overloads Sub AddSignal(ByVal nSignal As enuSignals, ByVal nRec As Integer) _
        Implements IOTSignals.AddSignal

    MustOverride Overloads Sub AddSignal(ByVal nSignal As enuSignals, ByVal nRec As Integer, _
         ByVal aoPositions() As CPositionInfo)


    MustOverride Overloads Sub AddSignal(ByVal nSignal As enuSignals, ByVal fValue As Single, ByVal nRec As Integer)

    MustOverride Overloads Sub AddSignal(ByVal nSignal As enuSignals, ByVal fValue As Single, ByVal nRec As Integer, _
    ByVal aoPositions() As CPositionInfo)

    MustOverride Sub AddSignalToPlot(ByVal nSignal As enuSignals, ByVal nRec As Integer, ByVal fPlotAtValue As Single, ByVal nZone As enuPCDChartZone) _
        Implements IOTSignals.AddSignalToPlot

    MustOverride Sub Reset() _
        Implements IOTSignals.Reset
    ''' <summary>
    ''' Not bound to IOTSignals, so it is reachable only through the class type.
    ''' </summary>
    MustOverride Property AcceptableSignals() As enumAcceptableSignals
End Class

Public MustInherit Class CSignalsExBase
    Inherits CSignalsBase
    Implements IOTSignalsEx

    MustOverride ReadOnly Property NumberOfSignals() As Integer _
        Implements IOTSignalsEx.NumberOfSignals

    MustOverride ReadOnly Property ArrPlotAtValues() As Single() _
        Implements IOTSignalsEx.ArrPlotAtValues

    MustOverride ReadOnly Property ArrRecordNumbers() As Integer() _
        Implements IOTSignalsEx.ArrRecordNumbers

    MustOverride ReadOnly Property ArrSignals() As enuSignals() _
        Implements IOTSignalsEx.ArrSignals

    MustOverride ReadOnly Property ArrZone() As enuPCDChartZone() _
        Implements IOTSignalsEx.ArrZone

    ''' <summary>
    ''' Members of CSignalsBase are already bound to IOTSignals, so each matching IOTSignalsEx
    ''' method needs its own private mapping. Calling through Me keeps dispatch virtual, so a
    ''' subclass override answers both interfaces.
    ''' </summary>
    Private Sub IOTSignalsEx_AddSignal(ByVal nSignal As enuSignals, ByVal nRec As Integer) Implements IOTSignalsEx.AddSignal
        Call Me.AddSignal(nSignal, nRec)
    End Sub

    Private Sub IOTSignalsEx_AddSignalToPlot(ByVal nSignal As enuSignals, ByVal nRec As Integer, ByVal fPlotAtValue As Single, ByVal nZone As enuPCDChartZone) Implements IOTSignalsEx.AddSignalToPlot
        Me.AddSignalToPlot(nSignal, nRec, fPlotAtValue, nZone)
    End Sub

    Private Function IOTSignalsEx_GetNextTradeEx(ByVal nStartRec As Integer, ByRef nEntryRec As Integer, ByRef nExitRec As Integer, ByRef nNextEntryRec As Integer, ByRef nLastExitRec As Integer, ByRef fEntryValue As Single, ByRef bLong As Boolean) As Boolean Implements IOTSignalsEx.GetNextTradeEx
        Return Me.GetNextTradeEx(nStartRec, nEntryRec, nExitRec, nNextEntryRec, nLastExitRec, fEntryValue, bLong)
    End Function

    MustOverride ReadOnly Property LastSignal() As enuSignals Implements IOTSignalsEx.LastSignal

    Private Sub IOTSignalsEx_Reset() Implements IOTSignalsEx.Reset
        Call Me.Reset()
    End Sub
End Class
