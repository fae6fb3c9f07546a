''' <summary>
''' Declares a chart plot under a fixed COM interface ID. It covers identity and flags, and indexed
''' parameters with their ranges, increments and optimized or fixed values. It also covers heatmap
''' settings, lines with default and current style, width and colour, and the symbol being plotted.
''' Parameters and lines are each addressed by an Integer nIndex, and their counts come from
''' NumParameters and NumLines. SetSymbol supplies the four values that the Symbol, Country,
''' Exchange and SymbolType properties read back.
''' </summary>
<System.Runtime.InteropServices.Guid("DAC17D2D-8701-4066-A353-5547129749DC")> _
Public Interface IZalviRo
    ReadOnly Property LibraryID() As Integer
    ReadOnly Property Proprietary() As Boolean
    ReadOnly Property Cloud() As Boolean
    ReadOnly Property Heatmap() As Boolean
    Property Enabled() As Boolean
    ReadOnly Property Name() As String
    ReadOnly Property ShortName() As String
    ReadOnly Property Abbreviation() As String
    ReadOnly Property Description() As String
    ReadOnly Property Summary() As String
    ReadOnly Property SignalsBased() As Boolean
    ''' <summary>
    ''' Unlike NumLines, this count is settable. The indexed parameter properties below take an
    ''' nIndex that is meant to stay within it.
    ''' </summary>
    Property NumParameters() As Integer
    ReadOnly Property ParameterName(ByVal nIndex As Integer) As String
    ReadOnly Property ParameterType(ByVal nIndex As Integer) As enuParamType
    Property ParameterValue(ByVal nIndex As Integer) As Single
    Property ParameterValueString(ByVal nIndex As Integer) As String
    ReadOnly Property ParameterFixedValueString(ByVal nIndex As Integer) As String
    ReadOnly Property ParameterOptimized(ByVal nIndex As Integer) As Boolean
    ReadOnly Property ParameterMinValue(ByVal nIndex As Integer) As Single
    ReadOnly Property ParameterMaxValue(ByVal nIndex As Integer) As Single
    ReadOnly Property ParameterIncrementValue(ByVal nIndex As Integer) As Single
    ReadOnly Property ParameterFixedValue(ByVal nIndex As Integer) As Single
    ReadOnly Property ParameterDisplayMin(ByVal nIndex As Integer) As Single
    ReadOnly Property ParameterDisplayMax(ByVal nIndex As Integer) As Single
    ''' <summary>
    ''' Fills anValues and asNames ByRef for the parameter at nIndex and returns an Integer
    ''' alongside them.
    ''' </summary>
    Function ParameterDisplayEnum(ByVal nIndex As Integer, ByRef anValues() As Integer, ByRef asNames() As String) As Integer
    ''' <summary>
    ''' Picks which parameter the heatmap varies, from HeatmapParameterMinimum to
    ''' HeatmapParameterMaximum in steps of HeatmapParameterIncrement. Low, middle and high colours
    ''' are set separately.
    ''' </summary>
    Property HeatmapParameterIndex() As Integer
    Property HeatmapParameterMinimum() As Single
    Property HeatmapParameterMaximum() As Single
    Property HeatmapParameterIncrement() As Single
    Property HeatmapLowColor() As Color
    Property HeatmapMiddleColor() As Color
    Property HeatmapHighColor() As Color
    Sub MakeHeatmap()
    Sub MakeCloud()
    ReadOnly Property ParameterUsesUnit(ByVal nIndex As Integer) As Boolean
    ''' <summary>
    ''' Takes afMaxParm ByRef and returns the warm-up as an Integer.
    ''' </summary>
    Function WarmupPeriod(ByRef afMaxParm() As Single) As Integer
    ''' <summary>
    ''' Returns a Boolean and passes its message back through sErrorDescription ByRef, so the caller
    ''' must supply a String variable to read it.
    ''' </summary>
    Function ValidParameters(ByRef sErrorDescription As String) As Boolean
    ReadOnly Property NumLines() As Integer
    ReadOnly Property LineName(ByVal nIndex As Integer) As String
    ReadOnly Property LineStyleDefault(ByVal nIndex As Integer) As enuLineStyle
    ReadOnly Property LineWidthDefault(ByVal nIndex As Integer) As Short
    Property LineStyle(ByVal nIndex As Integer) As enuLineStyle
    Property LineWidth(ByVal nIndex As Integer) As Short
    ''' <summary>The colour of a line as a Win32 colour (the chart draws with it).</summary>
    Property LineColor(ByVal nIndex As Integer) As Integer
    ''' <summary>
    ''' An Integer colour like LineColor, read-only, so it gives a value to compare with or restore
    ''' LineColor from.
    ''' </summary>
    ReadOnly Property LineColorDefault(ByVal nIndex As Integer) As Integer
    ReadOnly Property PlotType() As enuPlotType
    ReadOnly Property SupportsHeatmap() As Boolean
    ''' <summary>
    ''' Sets in one call the four values read back by Symbol, Country, Exchange and SymbolType,
    ''' which have no setters of their own.
    ''' </summary>
    Sub SetSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
    ReadOnly Property Symbol() As String
    ReadOnly Property Country() As String
    ReadOnly Property Exchange() As String
    ReadOnly Property SymbolType() As enuSymbolType
    ''' <summary>
    ''' Compares with another IZalviRo and returns an Integer.
    ''' </summary>
    Function CompareTo(ByVal oPlottable As IZalviRo) As Integer
    ReadOnly Property ShortNameParam() As String
    ''' <summary>
    ''' Settable link to the CSystemPlotBase that holds this plot.
    ''' </summary>
    Property Parent() As CSystemPlotBase
    Property CrosshairValue() As Single
    Sub Dispose()
End Interface
