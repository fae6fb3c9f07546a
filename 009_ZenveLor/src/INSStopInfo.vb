<System.Runtime.InteropServices.Guid("25A88FCF-7E12-4D29-B639-A56ABA9863EC")> _
Public Interface INSStopInfo
    ''' <summary>
    ''' AddStop takes an IZalviRo and returns an Integer. The other members are indexed by an
    ''' Integer nStop.
    ''' </summary>
    Function AddStop(ByVal oStop As IZalviRo) As Integer
    ReadOnly Property NumStops() As Integer
    ReadOnly Property UsesClose(ByVal nStop As Integer) As Boolean
    ''' <summary>
    ''' EntryCalcOption returns an enum nested in INSStops, not one declared at namespace level.
    ''' </summary>
    ReadOnly Property EntryCalcOption(ByVal nStop As Integer) As INSStops.enuEntryCalcOptions
    ReadOnly Property Unit(ByVal nStop As Integer) As enuPriceUnit
    ReadOnly Property NumParams(ByVal nStop As Integer) As Integer
    ReadOnly Property ParamValue(ByVal nStop As Integer, ByVal nParam As Integer) As Single
End Interface
