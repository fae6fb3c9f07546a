Option Strict Off
Option Explicit On

Partial Public Class CStrategyManager

    ''' <summary>
    ''' The strategies' and timeframes' lists start empty; LoadStrategies and AddPeriod fill them
    ''' (nothing made them, so the profile's timeframes and strategies could not be added).
    ''' The manager's ID starts empty; its voting and ranking blocks are made with it.
    ''' </summary>
    Public Sub New()
        mcolStrategies = New SortedList
        mcolServerStrategies = New SortedList
        mcolPeriods = New SortedList
        ' The manager's own settings and results go by an empty ID, as VB6's empty string was
        ' (LoadStrategies' InitStrategy(Me, "") leaves it unset).
        msUniqueID = String.Empty
        ' The manager's own voting and system-ranking blocks (its settings load and save them). Its
        ' voting block keeps the strategies each voted signal comes from, which the vote of the
        ' strategies (VoteStrategiesClassic) reads to apply the strategy's stops and orders.
        moVote = New CBlockVoting With {.SignalsSources = True}
        moRanking = New CBlockSystemRanking
    End Sub
End Class
