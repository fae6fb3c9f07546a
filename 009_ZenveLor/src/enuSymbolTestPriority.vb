'*******************************************
'*
'*   STATIC ARRAY CORRESPONDING TO THESE ENUMS
'*   IS DEFINED IN COMMON\PRIORITY.VB.
'*   BE SURE TO CHANGE BOTH IF NEED IS.

Imports System.Runtime.InteropServices

<Guid("ADE02657-0A3E-46FC-BA91-B451694BF37E")>
Public Enum enuSymbolTestPriority
   ''' <summary>
   ''' Implicit values run 0 to 9; adding a member changes the size the matching array must have.
   ''' </summary>
   enuPriorityChart
   enuPriorityManualTest
   enuPriorityTrain
   enuPriorityBulkChartPendingSignal
   enuPriorityBulkChartOpenTrade
   enuPriorityBulkPendingSignal
   enuPriorityBulkOpenTrade
   enuPriorityBulkChartNoPendingSignal
   enuPriorityBulkNewSignal
   enuPriorityBulk
End Enum
