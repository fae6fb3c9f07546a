' Read-side view of one symbol's analysis results, keyed by strategy, periodicity and compression:
' setup and dynamic-trend text, dirty flags, signal details and pattern details. The signal and
' pattern queries return most of their results through ByRef arguments.
Option Explicit On

<System.Runtime.InteropServices.Guid("E48E4233-101C-4D01-ACE8-6A3760F05FA9")> Public Interface IAnalyze

  ReadOnly Property Symbol() As String

  ReadOnly Property Country() As String

  ReadOnly Property Exchange() As String

  ReadOnly Property SymbolType() As enuSymbolType

  ReadOnly Property BacktestOutOfDate() As Boolean

  ''' <summary>
  ''' The dirty flags are settable and use the same keys as SetupData and DynamicTrendData, so one
  ''' bar size can be marked or cleared without touching the others.
  ''' </summary>
  Property DirtySetup(ByVal sStrategy As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean

  Default ReadOnly Property SetupData(ByVal sStrategy As String, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String

  ReadOnly Property DynamicTrendData(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String

  Property DirtyDynamicTrend(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Boolean

  ''' <summary>
  ''' Each ByRef argument receives one part of the result, so the caller declares those variables
  ''' and reads them after the call.
  ''' </summary>
  Sub GetSignalInfo( _
	ByVal nPeriodicity As enuPeriodicity, _
	ByVal nCompression As Short, _
	ByVal bDSS As Boolean, _
	ByVal bHistorical As Boolean, _
	ByVal dHistoricalDate As Date, _
	ByRef lSignalCurrent As Integer, _
	ByRef nCurrentAdv As Short, _
	ByRef lBarsInTrade As Integer, _
	ByRef lSignalPreviousBar As Integer, _
	ByRef nPreviousAdv As Short, _
	ByRef nSignalCurrentUnMasked As Integer, _
	ByRef nSignalPreviousUnMasked As Integer, _
	ByRef sStrategy As String, _
	ByRef nEnumSignalCurrent As enuSignals, _
	ByRef nEnumSignalpreviousBar As enuSignals)

  Function GetPatternInfo(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByRef oPatternInfo() As TypePatternInfo) As Boolean

  ''' <summary>
  ''' This overload takes a pattern strength and an optional date offset (bUseOffset with dOffset)
  ''' and returns a single TypePatternInfo, whereas the other overload fills an array.
  ''' </summary>
  Function GetPatternInfo(ByVal nPeriodicity As enuPeriodicity, _
              ByVal nCompression As Short, _
              ByVal nStrength As enuPatternPower, _
              ByVal bUseOffset As Boolean, _
              ByVal dOffset As Date, _
              ByRef oPatternInfo As TypePatternInfo) As Boolean

  Function CurrentSignal(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Integer

End Interface
