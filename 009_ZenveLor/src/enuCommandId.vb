' Declares the command identifiers as an Integer-backed enumeration whose type carries a fixed
' GUID for COM interop.
Imports System.Runtime.InteropServices

''' <summary>
''' GuidAttribute sets the GUID COM sees for this type, so keeping it unchanged keeps the enum's COM
''' identity stable.
''' </summary>
<Guid("262EA9C8-619C-4D80-91B7-CA5F83F9AB8B")> _
 Public Enum enuCommandId
    ''' <summary>
    ''' enuNone is 0 and values follow declaration order, so enuDataPeriods_Update is 10 and
    ''' enuRunDynamicScansAnalysis is 59. Inserting a member shifts every later number, so new
    ''' commands go at the end.
    ''' </summary>
    enuNone
    ''' <summary>
    ''' enuExit is 1, so a freshly declared enuCommandId variable, which defaults to 0, holds
    ''' enuNone rather than any real command.
    ''' </summary>
    enuExit
    enuModeChange
    enuModeChangeProgramatically
    enuCloseProfile
    enuOpenProfile
    enuSelectProfile
    enuCopyProfile
    enuNewProfile
    enuImportProfile

    ''' <summary>
    ''' The blank line only groups members visually; numbering continues from enuImportProfile at 9.
    ''' </summary>
    enuDataPeriods_Update
    enuProfile_EditStrategy
    enuViewTODOList
    enuViewPatternSettings
    enuContinueTODOList
    enuFL_EditSymbols
    enuFL_RemoveSymbols
    enuFL_DeleteData
    enuMDI_ViewDataSettings
    enuMDI_ViewBrokerageSettings
    enuMenuReloadData
    enuReloadAllData
    enuSymbolReloadData
    enuViewOptionChain
    enuUpdateAllSessions
    enuSymbolUpdateAllSessions
    enuFL_ConfigureFL
    enuUpdatePortfolio
    enuTrainNeuralNetwork
    enuFLResort
    enuRunPortfolioSimulation
    enuCallFreeKeepGetReferences
    enuFL_SetQuickChart
    enuMDI_PrintReports
    enuCalculateGroupStatistics
    enuSaveMapAs
    enuTimeframesToVote
    enuOpenMap
    enuNewMap
    enuImportSymbols
    enuConnectToDatafeed
    enuDisconnectFromDatafeed
    enuOpenHandle
    enuCloseHandle
    enuRequestData
    enuInitializeRealTime
    enuRolloverContracts
    enuRunDSSAnalysis
    enuSetQuickTradeSymbol
    enuAddSymbol
    enuRemoveSymbol
    enuGetRTObjectsForSymbols
    enuUpdateServerSignals
    enuStartGameModeAsInstructor
    enuStartGameModeAsStudent
    enuDownloadDataForSymbol
    enuRemoveGroup
    enuImportSymbolsFromOmniScan
    enuEditEliteTraderSettings
    ''' <summary>
    ''' As the last member this closes the range 0 to 59, so an appended command would become 60.
    ''' </summary>
    enuRunDynamicScansAnalysis
End Enum
