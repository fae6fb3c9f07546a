' Report kinds, numbered from 0 in declaration order, so inserting a member shifts the value of
' every member after it.
Imports System.Runtime.InteropServices

<Guid("6F938791-BF1B-4A55-93E2-C7B3F4D06A9F")>
Public Enum enuReportTypes
   enuStrategyPerformanceDetail
   enuSymbolPerformanceDetail
   enuStrategyPerformanceSummary
   enuSymbolPerformanceSummary
   enuStrategyPortfolioSimulation
   enuSymbolPortfolioSimulation
   enuVoteLineSummary
   enuVoteLineReport
   enuSystemsSummary
   enuSystemsPerformance
   enuGARuleSummary
   ''' <summary>
   ''' The portfolio reports run from enuPortfolioAccountSummary (11) through enuPortfolioEquity
   ''' (17).
   ''' </summary>
   enuPortfolioAccountSummary
   enuPortfolioOrdersPending
   enuPortfolioOpenPositions
   enuPortfolioClosedPositions
   enuPortfolioTransactionHistory
   enuPortfolioScheduleD
   enuPortfolioEquity
   enuTradeReport
   enuTradesStatsReport
   enuConsensusReport
   enuPatternReport
End Enum
