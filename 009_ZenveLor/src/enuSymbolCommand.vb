' Bit flags that tell a symbol request what to do. Each member is a distinct power of two from 1
' to 16384, so members combine with Or.
Imports System.Runtime.InteropServices

<Guid("6DCC5350-E217-4FC6-BC92-22B1977F417D")>
Public Enum enuSymbolCommand
   enuSymbolOnlyProcessIfExistingAsChart = 1
   enuInterpretSymbolAsCommand = 2
   enuSymbolCopyDataFields = 4
   enuSymbolDownloadDataOnDemand = 8
   enuSymbolDownloadDataForced = 16
   enuSymbolAnalyze = 32
   enuSymbolRunStrategies = 64
   enuSymbolRunPatterns = 128
   enuSymbolAnalyzeForceBT = 256
   enuSymbolAnalyzeAsNeeded = 512
   enuSymbolCacheData = 1024
   enuSymbolCalculateIndicatorColumns = 2048
   enuSymbolCalculateEasyColumns = 4096
   enuSymbolUpdateOptionChain = 8192
   enuSymbolUpdateOptionModeledData = 16384
End Enum
