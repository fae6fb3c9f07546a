Imports System.Runtime.InteropServices

''' <summary>
''' Defines the interface for the Pair Trader module base.
''' </summary>
<Guid("5937BAA8-1D02-4C97-B7A2-E53A29DC7768")> Public Interface IPairTraderModuleBase

    ''' <summary>
    ''' Initializes the pair trader module. This method should be called immediately after the module is created
    ''' so that the module can properly render if called immediately after creation. Call Dispose when finished
    ''' with the module.
    ''' </summary>
    ''' <param name="nParentHandle">The parent window handle for the module.</param>
    ''' <param name="bLoadSettings">True to load the settings; false otherwise.</param>
    ''' <remarks></remarks>
    Sub Initialize(ByVal nParentHandle As Integer, ByVal bLoadSettings As Boolean)

    ''' <summary>
    ''' Displays the UI of the module.
    ''' </summary>
    ''' <remarks></remarks>
    Sub ShowUI()

    ''' <summary>
    ''' Releases resources from the module. Call this method when finished with the module so that it can be
    ''' properly reused and restarted.
    ''' </summary>
    ''' <remarks></remarks>
    Sub Dispose()

    ''' <summary>
    ''' Analyzes the specified symbol/country/exchange/symbol type.
    ''' </summary>
    ''' <param name="sSymbol">The symbol to analyze.</param>
    ''' <param name="sCountry">The country for the symbol.</param>
    ''' <param name="sExchange">The exchange for the symbol.</param>
    ''' <param name="nSymbolType">The symbol type.</param>
    ''' <param name="bReloadData">True to completely reload the data from scratch; false otherwise.</param>
    ''' <remarks></remarks>
    Sub Analyze(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal bReloadData As Boolean)

    ''' <summary>
    ''' Indicates the number of bars to display. If you plan to make multiple calls and use this setting,
    ''' calling this method once up front should reduce what otherwise would be minor overhead from the
    ''' module repeatedly turning off and on its redraw.
    ''' </summary>
    ''' <param name="nNumBars">The number of bars desired.</param>
    ''' <remarks></remarks>
    Sub SetNumBarsDisplayed(ByVal nNumBars As Integer)

End Interface

''' <summary>
''' Defines the interface for the Seasonality module base.
''' </summary>
<Guid("503A6F2E-EA87-47C7-9A50-45B4B8D4CDC2")> Public Interface ISeasonalityModuleBase
    ''' <summary>
    ''' Initializes the seasonality module.
    ''' </summary>
    ''' <param name="nParentHandle">The parent window handle for the module.</param>
    ''' <remarks></remarks>
    Sub Initialize(ByVal nParentHandle As Integer)

    ''' <summary>
    ''' Loads the settings for the seasonality module.
    ''' </summary>
    ''' <remarks></remarks>
    Sub LoadSettings()

    ''' <summary>
    ''' Shows the seasonality module UI for the specified symbol.
    ''' </summary>
    ''' <param name="sSymbol">The symbol.</param>
    ''' <param name="sCountry">The country.</param>
    ''' <param name="sExchange">The exchange.</param>
    ''' <param name="nSymbolType">The symbol type.</param>
    ''' <remarks></remarks>
    Sub ShowUI(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)

    ''' <summary>
    ''' Disposes the seasonality UI from memory.
    ''' </summary>
    ''' <remarks></remarks>
    Sub Dispose()

    ''' <summary>
    ''' Analyzes the specified symbol.
    ''' </summary>
    ''' <param name="sSymbol">The symbol.</param>
    ''' <param name="sCountry">The country.</param>
    ''' <param name="sExchange">The exchange.</param>
    ''' <param name="nSymbolType">The symbol type.</param>
    ''' <param name="bReloadData">True if data should be reloaded.</param>
    ''' <remarks></remarks>
    Sub Analyze(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal bReloadData As Boolean)

    ''' <summary>
    ''' Indicates whether calculations should be performed using market relative data.
    ''' </summary>
    ''' <value>True performs calculations against market relative data; false otherwise.</value>
    ''' <remarks></remarks>
    Property MarketRelative() As Boolean

    ''' <summary>
    ''' Gets and sets the reference symbol for the market relative model.
    ''' </summary>
    ''' <remarks></remarks>
    Property ReferenceSymbol() As String

End Interface
