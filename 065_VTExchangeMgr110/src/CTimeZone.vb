Option Strict Off
Option Explicit On

Imports ZenveLor

''' <summary>
''' One zone of the program's list (enuNSTimeZone), read from the machine's time-zone data. Biases
''' are minutes, as Windows counts them: UTC = local time + Bias, + DaylightBias while daylight
''' saving time is on (Eastern: Bias 300, DaylightBias -60).
''' </summary>
Public Class CTimeZone
    Implements INSTimeZone

    Private mnId As enuNSTimeZone
    Private moZone As TimeZoneInfo

    Friend Sub New(ByVal nId As enuNSTimeZone, ByVal oZone As TimeZoneInfo)
        mnId = nId
        moZone = oZone
    End Sub

    Public ReadOnly Property Id() As enuNSTimeZone Implements INSTimeZone.Id
        Get
            Id = mnId
        End Get
    End Property

    ''' <summary>
    ''' dDate is read as a time of this zone.
    ''' </summary>
    Public Function DateInDaylightRange(ByVal dDate As Date) As Boolean Implements INSTimeZone.DateInDaylightRange
        Return moZone.IsDaylightSavingTime(Date.SpecifyKind(dDate, DateTimeKind.Unspecified))
    End Function

    Public ReadOnly Property Bias() As Double Implements INSTimeZone.Bias
        Get
            Bias = -moZone.BaseUtcOffset.TotalMinutes
        End Get
    End Property

    Public ReadOnly Property StandardBias() As Double Implements INSTimeZone.StandardBias
        Get
            StandardBias = 0
        End Get
    End Property

    ''' <summary>
    ''' The largest daylight saving shift of the zone's rules, 0 for a zone without any.
    ''' </summary>
    Public ReadOnly Property DaylightBias() As Double Implements INSTimeZone.DaylightBias
        Get
            Dim oRule As TimeZoneInfo.AdjustmentRule
            DaylightBias = 0
            For Each oRule In moZone.GetAdjustmentRules()
                DaylightBias = Math.Min(DaylightBias, -oRule.DaylightDelta.TotalMinutes)
            Next
        End Get
    End Property

    Public ReadOnly Property DiffGMT() As Double Implements INSTimeZone.DiffGMT
        Get
            DiffGMT = moZone.BaseUtcOffset.TotalHours
        End Get
    End Property

    Public Function ConvertDateFrom(ByVal dDate As Date, ByVal oTimeZoneFrom As INSTimeZone, ByVal bUseDST As Boolean) As Date Implements INSTimeZone.ConvertDateFrom
        Return oTimeZoneFrom.ConvertDateTo(dDate, Me, bUseDST)
    End Function

    ''' <summary>
    ''' Without bUseDST both zones count in standard time all year.
    ''' </summary>
    Public Function ConvertDateTo(ByVal dDate As Date, ByVal oTimeZoneTo As INSTimeZone, ByVal bUseDST As Boolean) As Date Implements INSTimeZone.ConvertDateTo
        Dim dUTC As Date

        dUTC = dDate.AddMinutes(Bias)
        If bUseDST AndAlso DateInDaylightRange(dDate) Then dUTC = dUTC.AddMinutes(DaylightBias)

        ConvertDateTo = dUTC.AddMinutes(-oTimeZoneTo.Bias)
        If bUseDST AndAlso oTimeZoneTo.DateInDaylightRange(ConvertDateTo) Then ConvertDateTo = ConvertDateTo.AddMinutes(-oTimeZoneTo.DaylightBias)
    End Function

    ''' <summary>
    ''' "(GMT-05:00) Eastern Standard Time": the standard offset and the zone's Windows name.
    ''' </summary>
    Friend Function DisplayName(ByVal sName As String) As String
        Return "(GMT" & If(moZone.BaseUtcOffset < TimeSpan.Zero, "-", "+") & moZone.BaseUtcOffset.ToString("hh\:mm") & ") " & sName
    End Function
End Class
