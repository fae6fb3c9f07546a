''' <summary>
''' Entry point for program commands. ProcessGeneralCommand takes a command ID with an untyped data
''' object. PerformSymbolCommand works on a list, group or single symbol at one periodicity and
''' compression. Its Boolean flags choose which steps run, among them download, analysis,
''' strategies, patterns, group statistics, caching and column calculation, and nTrainingPass
''' carries the neural-network pass.
''' </summary>
<System.Runtime.InteropServices.Guid("8E8ECE8F-BC37-4A2F-BF1B-EEB692CA26C2")> Public Interface ICommandProcessor

	Sub ProcessGeneralCommand(ByVal nCommand As enuCommandId, ByVal oData As Object)

	Sub PerformSymbolCommand(ByVal sList As String, _
			   ByVal sGroup As String, _
			   ByVal sSymbol As String, _
			   ByVal sCountry As String, _
			   ByVal sExchange As String, _
			   ByVal nSymbolType As enuSymbolType, _
			   ByVal nPeriodicity As enuPeriodicity, _
			   ByVal nCompression As Short, _
			   ByVal bCopyFields As Boolean, _
			   ByVal bDataOnDemandOnly As Boolean, _
			   ByVal bDataDownload As Boolean, _
			   ByVal bAnalyze As Boolean, _
			   ByVal bRTAnalyzeAsNeeded As Boolean, _
			   ByVal bRunStrategies As Boolean, _
			   ByVal bRunPatterns As Boolean, _
			   ByVal bForceBT As Boolean, _
			   ByVal bCalcGroupStats As Boolean, _
			   ByVal bCacheData As Boolean, _
			   ByVal bCalcIndicatorColumns As Boolean, _
			   ByVal bCalcEasyColumns As Boolean, _
			   ByVal dDownloadOptionChain As Boolean, _
			   ByVal bDownloadModeledData As Boolean, _
			   ByVal nTrainingPass As enuNeuralNetworkPass)

End Interface
