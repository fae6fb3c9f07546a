''' <summary>
''' Converts dates between zones identified by enuNSTimeZone. The manager converts directly between
''' two zones or to and from UTC, and its default indexer returns one INSTimeZone per id. That zone
''' object exposes bias values and performs the same conversions against another zone. Every
''' conversion takes bUseDST to choose whether daylight saving is applied.
''' </summary>
<System.Runtime.InteropServices.Guid("F31F1248-0897-41F4-901F-EC1BDA8B8DAD")> _
Public Interface INSTimeZoneMgr
    Property SystemTimeZone() As enuNSTimeZone
    ''' <summary>
    ''' As the default property, it lets callers write oMgr(nId) to get the zone object.
    ''' </summary>
    Default ReadOnly Property TimeZone(ByVal nTZId As enuNSTimeZone) As INSTimeZone

    Function ConvertDate(ByVal dDate As Date, ByVal nTZFrom As enuNSTimeZone, ByVal nTZTo As enuNSTimeZone, ByVal bUseDST As Boolean) As Date
    Function ConvertDateToUTC(ByVal dTZDate As Date, ByVal nTZFrom As enuNSTimeZone, ByVal bUseDST As Boolean) As Date
    Function ConvertDateFromUTC(ByVal dUTCDate As Date, ByVal nTZTo As enuNSTimeZone, ByVal bUseDST As Boolean) As Date
    Function GetTimeZoneDisplayName(ByVal nTimeZoneId As enuNSTimeZone) As String
End Interface

<System.Runtime.InteropServices.Guid("C0048A62-D7F8-458B-B44F-84591904FF54")> _
Public Interface INSTimeZone
    ReadOnly Property Id() As enuNSTimeZone
    Function DateInDaylightRange(ByVal dDate As Date) As Boolean
    ReadOnly Property Bias() As Double
    ReadOnly Property StandardBias() As Double
    ReadOnly Property DaylightBias() As Double
    ReadOnly Property DiffGMT() As Double

    Function ConvertDateFrom(ByVal dDate As Date, ByVal oTimeZoneFrom As INSTimeZone, ByVal bUseDST As Boolean) As Date
    Function ConvertDateTo(ByVal dDate As Date, ByVal oTimeZoneTo As INSTimeZone, ByVal bUseDST As Boolean) As Date
End Interface
