' Voting strategies numbered 0 (ClassicOT) through 4 (ARM2R4).
Imports System.Runtime.InteropServices

<Guid("137C091A-C748-45BE-A387-E5BBB1A965F2")>
Public Enum enuVotingStrategy
   enuVotingStrategyClassicOT
   enuVotingStrategySystemsOnly
   enuVotingStrategyARM2R2
   enuVotingStrategyARM2R3
   enuVotingStrategyARM2R4
End Enum
