' Builds the program's zone table from the machine's time-zone data and resolves zone ids,
' including the enuTZSystem alias, for lookups, display names and conversions. InitializeADO must
' run first, because it fills mcolZones with one CTimeZone per id from enuTZDateline to enuTZLast,
' and until then TimeZone yields Nothing. Conversions resolve both ids through TimeZone and pass
' the work to the source zone's ConvertDateTo, which moves the date to UTC by the source's biases
' and then off UTC by the target's. The UTC helpers use the enuTZGreenwich entry as the other end.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The program's time zones (goTZManager): the zones of enuNSTimeZone, by the ids the exchange
''' database stores in ExchangeInfo.TimeZoneId, and the conversions between them. The system zone
''' (enuTZSystem) is the zone the database's times are kept in, UTC unless set.
''' </summary>
Public Class CTimeZonesManager
    Implements INSTimeZoneMgr

    ''' <summary>
    ''' Windows zone name and its IANA equivalent (Linux), by enuNSTimeZone value from enuTZDateline.
    ''' </summary>
    Private Shared ReadOnly masZones() As String = { _
        "Dateline Standard Time|Etc/GMT+12", "UTC-11|Pacific/Pago_Pago", _
        "Hawaiian Standard Time|Pacific/Honolulu", "Alaskan Standard Time|America/Anchorage", _
        "Pacific Standard Time|America/Los_Angeles", "Mountain Standard Time|America/Denver", _
        "US Mountain Standard Time|America/Phoenix", "Canada Central Standard Time|America/Regina", _
        "Central Standard Time|America/Chicago", "Central Standard Time (Mexico)|America/Mexico_City", _
        "Central America Standard Time|America/Guatemala", "Eastern Standard Time|America/New_York", _
        "SA Pacific Standard Time|America/Bogota", "US Eastern Standard Time|America/Indiana/Indianapolis", _
        "Atlantic Standard Time|America/Halifax", "SA Western Standard Time|America/La_Paz", _
        "Pacific SA Standard Time|America/Santiago", "Newfoundland Standard Time|America/St_Johns", _
        "E. South America Standard Time|America/Sao_Paulo", "SA Eastern Standard Time|America/Cayenne", _
        "Greenland Standard Time|America/Nuuk", "UTC-02|America/Noronha", _
        "Azores Standard Time|Atlantic/Azores", "Cape Verde Standard Time|Atlantic/Cape_Verde", _
        "GMT Standard Time|Europe/London", "Greenwich Standard Time|Atlantic/Reykjavik", _
        "Central Europe Standard Time|Europe/Budapest", "Romance Standard Time|Europe/Paris", _
        "Central European Standard Time|Europe/Warsaw", "W. Europe Standard Time|Europe/Berlin", _
        "W. Central Africa Standard Time|Africa/Lagos", "South Africa Standard Time|Africa/Johannesburg", _
        "E. Europe Standard Time|Europe/Chisinau", "GTB Standard Time|Europe/Bucharest", _
        "Israel Standard Time|Asia/Jerusalem", "Egypt Standard Time|Africa/Cairo", _
        "FLE Standard Time|Europe/Helsinki", "E. Africa Standard Time|Africa/Nairobi", _
        "Russian Standard Time|Europe/Moscow", "Iran Standard Time|Asia/Tehran", _
        "Caucasus Standard Time|Asia/Yerevan", "Arab Standard Time|Asia/Riyadh", _
        "Arabian Standard Time|Asia/Dubai", "Arabic Standard Time|Asia/Baghdad", _
        "Afghanistan Standard Time|Asia/Kabul", "West Asia Standard Time|Asia/Tashkent", _
        "Ekaterinburg Standard Time|Asia/Yekaterinburg", "India Standard Time|Asia/Kolkata", _
        "Nepal Standard Time|Asia/Kathmandu", "Sri Lanka Standard Time|Asia/Colombo", _
        "Central Asia Standard Time|Asia/Bishkek", "N. Central Asia Standard Time|Asia/Novosibirsk", _
        "Myanmar Standard Time|Asia/Yangon", "SE Asia Standard Time|Asia/Bangkok", _
        "North Asia Standard Time|Asia/Krasnoyarsk", "North Asia East Standard Time|Asia/Irkutsk", _
        "Taipei Standard Time|Asia/Taipei", "W. Australia Standard Time|Australia/Perth", _
        "China Standard Time|Asia/Shanghai", "Singapore Standard Time|Asia/Singapore", _
        "Tokyo Standard Time|Asia/Tokyo", "Yakutsk Standard Time|Asia/Yakutsk", _
        "Korea Standard Time|Asia/Seoul", "Cen. Australia Standard Time|Australia/Adelaide", _
        "AUS Central Standard Time|Australia/Darwin", "AUS Eastern Standard Time|Australia/Sydney", _
        "West Pacific Standard Time|Pacific/Port_Moresby", "Vladivostok Standard Time|Asia/Vladivostok", _
        "Tasmania Standard Time|Australia/Hobart", "E. Australia Standard Time|Australia/Brisbane", _
        "Central Pacific Standard Time|Pacific/Guadalcanal", "Fiji Standard Time|Pacific/Fiji", _
        "New Zealand Standard Time|Pacific/Auckland", "Tonga Standard Time|Pacific/Tongatapu"}

    ''' <summary>
    ''' Only InitializeADO fills this table, and every lookup and FillControl read from it, so it is
    ''' empty before the first call.
    ''' </summary>
    Private mcolZones As New Dictionary(Of enuNSTimeZone, CTimeZone)
    ''' <summary>
    ''' This is the zone that enuTZSystem stands for until SystemTimeZone is set.
    ''' </summary>
    Private mnSystemTimeZone As enuNSTimeZone = enuNSTimeZone.enuTZGreenwich

    ''' <summary>
    ''' Reads the zones of the list from the machine. The exchange database (oDB, sExchangeFile)
    ''' names its exchanges' zones by these ids.
    ''' </summary>
    Public Sub InitializeADO(ByVal oDB As CADOConnection, ByVal sExchangeFile As String)
        Dim nId As enuNSTimeZone, asNames() As String

        ' Clearing first lets a repeated call rebuild the table, because Add would otherwise throw
        ' ArgumentException on the first id already present.
        mcolZones.Clear()
        ' The array index is nId - enuTZDateline, so masZones needs one entry per id in this
        ' range, in enum order. For example, enuTZDateline reads entry 0, "Dateline Standard
        ' Time|Etc/GMT+12".
        For nId = enuNSTimeZone.enuTZDateline To enuNSTimeZone.enuTZLast
            asNames = masZones(nId - enuNSTimeZone.enuTZDateline).Split("|"c)
            ' On Unix platforms the IANA name (part 1) is looked up, and elsewhere the Windows
            ' name (part 0). FindSystemTimeZoneById throws TimeZoneNotFoundException when the
            ' machine lacks the zone, which leaves the table partly built.
            mcolZones.Add(nId, New CTimeZone(nId, TimeZoneInfo.FindSystemTimeZoneById(If(Environment.OSVersion.Platform = PlatformID.Unix, asNames(1), asNames(0)))))
        Next
    End Sub

    Public Property SystemTimeZone() As enuNSTimeZone Implements INSTimeZoneMgr.SystemTimeZone
        Get
            SystemTimeZone = mnSystemTimeZone
        End Get
        Set(ByVal Value As enuNSTimeZone)
            ' The value is not checked here, so an id missing from mcolZones makes
            ' TimeZone(enuTZSystem) return Nothing.
            mnSystemTimeZone = Value
        End Set
    End Property

    ''' <summary>
    ''' enuTZSystem gives the system zone; an id outside the list gives Nothing.
    ''' </summary>
    Default Public ReadOnly Property TimeZone(ByVal nTZId As enuNSTimeZone) As INSTimeZone Implements INSTimeZoneMgr.TimeZone
        Get
            If nTZId = enuNSTimeZone.enuTZSystem Then nTZId = mnSystemTimeZone
            ' A missing key leaves the property at its default, Nothing, instead of throwing.
            If mcolZones.ContainsKey(nTZId) Then TimeZone = mcolZones(nTZId)
        End Get
    End Property

    Public Function ConvertDate(ByVal dDate As Date, ByVal nTZFrom As enuNSTimeZone, ByVal nTZTo As enuNSTimeZone, ByVal bUseDST As Boolean) As Date Implements INSTimeZoneMgr.ConvertDate
        ' Take Eastern on a July date at 12:00 with bUseDST: 12:00 + Bias 300 + DaylightBias -60
        ' gives 16:00 UTC, or 17:00 without bUseDST. The target's Bias is then taken off, and its
        ' DaylightBias too if the result falls in its daylight range. An id that resolves to
        ' Nothing makes this line throw NullReferenceException.
        Return TimeZone(nTZFrom).ConvertDateTo(dDate, TimeZone(nTZTo), bUseDST)
    End Function

    Public Function ConvertDateToUTC(ByVal dTZDate As Date, ByVal nTZFrom As enuNSTimeZone, ByVal bUseDST As Boolean) As Date Implements INSTimeZoneMgr.ConvertDateToUTC
        ' The UTC side is the enuTZGreenwich entry of the table, so with bUseDST that zone's own
        ' daylight rule is applied as well.
        Return ConvertDate(dTZDate, nTZFrom, enuNSTimeZone.enuTZGreenwich, bUseDST)
    End Function

    Public Function ConvertDateFromUTC(ByVal dUTCDate As Date, ByVal nTZTo As enuNSTimeZone, ByVal bUseDST As Boolean) As Date Implements INSTimeZoneMgr.ConvertDateFromUTC
        Return ConvertDate(dUTCDate, enuNSTimeZone.enuTZGreenwich, nTZTo, bUseDST)
    End Function

    Public Function GetTimeZoneDisplayName(ByVal nTimeZoneId As enuNSTimeZone) As String Implements INSTimeZoneMgr.GetTimeZoneDisplayName
        If nTimeZoneId = enuNSTimeZone.enuTZSystem Then nTimeZoneId = mnSystemTimeZone
        ' Unlike TimeZone, this indexes mcolZones directly, so an unknown id throws
        ' KeyNotFoundException. The Windows name (part 0) is shown on every platform, as in
        ' "(GMT-05:00) Eastern Standard Time".
        Return mcolZones(nTimeZoneId).DisplayName(masZones(nTimeZoneId - enuNSTimeZone.enuTZDateline).Split("|"c)(0))
    End Function

    ''' <summary>
    ''' Fills a list control with the zones, as ListItems holding their ids, and selects eTZSelect.
    ''' </summary>
    Public Sub FillControl(ByVal oControl As Object, ByVal eTZSelect As enuNSTimeZone)
        Dim nId As enuNSTimeZone

        ' oControl is late-bound under Option Strict Off: any control with Items.Clear, Items.Add
        ' and SelectedIndex works, and a missing member fails only at run time.
        oControl.Items.Clear()
        For Each nId In mcolZones.Keys
            oControl.Items.Add(New ListItem(nId, GetTimeZoneDisplayName(nId)))
            ' The selection goes to the item just added, and if eTZSelect matches no key, this
            ' loop selects nothing.
            If nId = eTZSelect Then oControl.SelectedIndex = oControl.Items.Count - 1
        Next
    End Sub
End Class
