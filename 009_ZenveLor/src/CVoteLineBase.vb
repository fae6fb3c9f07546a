' Abstract base for a voting line that fulfils the INSVoteLine interface for derived classes.
' NumOrders, NumVotedSignals and VotedStatistics are bound to the interface directly as abstract
' members. GetOrders and VotedSignals are public abstract methods that the interface reaches
' through private forwarding functions, so a subclass overrides one ordinary public method per
' operation and never names the interface.
Option Strict Off
Option Explicit On

Public MustInherit Class CVoteLineBase
    Implements INSVoteLine

    Public MustOverride Function GetOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef atOrders() As COrderStrategy) As Integer

    Public MustOverride Function NumOrders(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements INSVoteLine.NumOrders

    Public MustOverride Function NumVotedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer Implements INSVoteLine.NumVotedSignals

    ''' <summary>
    ''' Interface calls land here and Me dispatches to the derived override; atOrders is passed
    ''' ByRef, so an array the override replaces reaches the interface caller.
    ''' </summary>
    Private Function GetOrders1(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef atOrders() As COrderStrategy) As Integer Implements INSVoteLine.GetOrders
        GetOrders1 = Me.GetOrders(nPeriodicity, nCompression, atOrders)
    End Function

    Private Function VotedSignals1(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) As Integer Implements INSVoteLine.VotedSignals
        VotedSignals1 = Me.VotedSignals(nPeriodicity, nCompression, anSig, anRec, anLongScore, anShortScore)
    End Function

    Public MustOverride Function VotedSignals(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef anSig() As Integer, ByRef anRec() As Integer, ByRef anLongScore() As Short, ByRef anShortScore() As Short) As Integer

    Public MustOverride Sub VotedStatistics(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef TSTATS As TSTATS) Implements INSVoteLine.VotedStatistics

End Class
