''' <summary>
''' Holds the public string constants that name each indicator library and module set, split into a
''' core list and an optional list, and every value ends in the same "110" suffix. The module is
''' marked as not CLS-compliant and holds no logic of its own.
''' </summary>
<CLSCompliant(False)> _
Public Module _modConstants

    'Indicator/Module Sets
    Public Const gsIndicatorLib As String = "VTIndi110"

    ''' <summary>
    ''' Constant names and their values do not always match, so search by the string value when
    ''' renaming or locating a module.
    ''' </summary>
    Public Const gsGMMA As String = "VTGMMA110"
    Public Const gsWELVOVEX As String = "VTWelvovex110"
    Public Const gsTrendBreak As String = "VTTrendBreak110"
    Public Const gsFVE As String = "VTFVE110"
    ''' <summary>
    ''' The value uses the short form "VTDBox110" rather than a spelled-out name.
    ''' </summary>
    Public Const gsDarvas As String = "VTDBox110"
    ''' <summary>
    ''' Unlike its neighbours, this value carries no "VT" prefix.
    ''' </summary>
    Public Const gsTradability As String = "TradabilityIndex110"
    Public Const gsVolumeSys As String = "VTVolumeSystems110"
    Public Const gsARMSupport As String = "VTARMSupport110"
    Public Const gsSelretiaCCI As String = "VTSelretiaCCI110"
    Public Const gsCamPivot As String = "VTCamPivot110"
    Public Const gsTURTLE As String = "VTTurtle110"
    Public Const gsWaveTrader As String = "VTWaveTrader110"
Public Const gsSeasonalityModule As String = "VTSeasonalityModule110"
Public Const gsSeasonalityModuleTwo As String = "VTSeasonalityModuleTwo110"
Public Const gsHurstCycleTrader As String = "VTHurstCycleTrader110"
''' <summary>
''' Name and value differ here: gsMarketProfile holds the MoneyZone string, which sits alongside
''' gsMoneyZoneTwo and gsMoneyZoneThree.
''' </summary>
Public Const gsMarketProfile As String = "VTMoneyZone110"
Public Const gsMoneyZoneTwo As String = "VTMoneyZoneTwo110"
Public Const gsVolumeSystemsTwo As String = "VTVolumeSystemsTwo110"
Public Const gsGuppyTwo As String = "VTGuppyTwo110"
Public Const gsPairTrader As String = "VTPairTrader110"
Public Const gsDynamicTarget As String = "VTDynamicTarget110"
''' <summary>
''' gsVWAP maps to the ProfitBands string, not to one containing VWAP.
''' </summary>
Public Const gsVWAP As String = "VTProfitBands110"
Public Const gsOptionModuleTwo As String = "VTOptionSupportTwo110"
Public Const gsAdvancedCycleTrader As String = "VTAdvancedCycleTrader110"
Public Const gsTopGunTraining As String = "VTTopGunTraining110"
''' <summary>
''' The value is the name's "101" followed by the usual "110" suffix, which gives the digit run
''' "101110".
''' </summary>
Public Const gsOTUPatterns101 As String = "VTOTUPatterns101110"
Public Const gsGapTrader As String = "VTGapTrader110"
Public Const gsIntrinsicTrend As String = "VTIntrinsicTrend110"
Public Const gsIchiCloud As String = "VTIchiCloud110"
Public Const gsSnapAnalyzer As String = "VTSnapAnalyzer110"
Public Const gsAdvancedCycleTraderTwo As String = "VTAdvancedCycleTraderTwo110"
Public Const gsRS1 As String = "VTRS1110"
Public Const gsSecretSauce As String = "VTSecretSauce110"
Public Const gsFibonacciTrader As String = "VTFibonacciTrader110"
Public Const gsMoneyZoneThree As String = "VTMoneyZoneThree110"
Public Const gsTradeScope As String = "VTTradeScope110"

'Optional Modules
Public Const gsMVX15 As String = "VTMVX15110"
''' <summary>
''' This sits apart from the core list, under the optional heading.
''' </summary>
Public Const gsUltimateIndicatorSuite As String = "VTUltimateIndicatorSuite110" 'AA Suiite
End Module
