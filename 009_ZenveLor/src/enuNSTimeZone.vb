' Time zone identifiers numbered without gaps from 0 to 74 between the enuTZFirst and enuTZLast
' aliases, with -1 outside that range to signal an error.
Imports System.Runtime.InteropServices

<Guid("7F8A62CC-86B6-4E36-B530-3A25F2E93EFD")>
Public Enum enuNSTimeZone
    ''' <summary>
    ''' This value lies below enuTZFirst, so a range check from First to Last rejects it.
    ''' </summary>
    enuTZInvalid = -1               'error conditions
    ''' <summary>
    ''' First and System share 0, so a loop from enuTZFirst to enuTZLast visits the system zone plus
    ''' the 74 named zones, 75 values in all.
    ''' </summary>
    enuTZFirst = 0
    enuTZSystem = 0                 'system time zone, not specific to MSDN Win32API
    enuTZDateline = 1
    enuTZSamoa = 2
    enuTZHawaiian = 3
    enuTZAlaskan = 4
    enuTZPacific = 5
    enuTZMountain = 6
    enuTZUSArizona = 7
    enuTZCanadaCentral = 8
    enuTZCentral = 9
    enuTZMexico = 10
    enuTZCentralAmerica = 11
    enuTZEastern = 12
    enuTZSAPacific = 13
    enuTZUSIndiana = 14
    enuTZAtlantic = 15
    enuTZSAWestern = 16
    enuTZPacificSA = 17
    enuTZNewfoundland = 18
    enuTZESouthAmerica = 19
    enuTZSAEastern = 20
    enuTZGreenland = 21
    enuTZMidAtlantic = 22
    enuTZAzores = 23
    enuTZCapeVerde = 24
    enuTZGMT = 25
    ''' <summary>
    ''' GMT (25) and Greenwich (26) are separate members, not aliases, so comparing one with the
    ''' other gives False.
    ''' </summary>
    enuTZGreenwich = 26
    enuTZCentralEurope = 27
    enuTZRomance = 28
    enuTZCentralEuropean = 29
    enuTZWEurope = 30
    enuTZWCentralAfrica = 31
    enuTZSouthAfrica = 32
    enuTZEEurope = 33
    enuTZGTB = 34
    enuTZIsrael = 35
    enuTZEgypt = 36
    enuTZFLE = 37
    enuTZEAfrica = 38
    enuTZRussian = 39
    enuTZIran = 40
    enuTZCaucasus = 41
    enuTZArab = 42
    enuTZArabian = 43
    enuTZArabic = 44
    enuTZAfghanistan = 45
    enuTZWestAsia = 46
    enuTZEkaterinburg = 47
    enuTZIndia = 48
    enuTZNepal = 49
    enuTZSriLanka = 50
    enuTZCentralAsia = 51
    enuTZNCentralAsia = 52
    enuTZMyanmar = 53
    enuTZSEAsia = 54
    enuTZNorthAsia = 55
    enuTZNorthAsiaEast = 56
    enuTZTaipei = 57
    enuTZWAustralia = 58
    enuTZChina = 59
    enuTZSingapore = 60
    enuTZTokyo = 61
    enuTZYakutsk = 62
    enuTZKorea = 63
    enuTZCenAustralia = 64
    enuTZAUSCentral = 65
    enuTZAUSEastern = 66
    enuTZWestPacific = 67
    enuTZVladivostok = 68
    enuTZTasmania = 69
    enuTZEAustralia = 70
    enuTZCentralPacific = 71
    enuTZFiji = 72
    enuTZNewZealand = 73
    enuTZTonga = 74
    ''' <summary>
    ''' Aliases Tonga (74). A zone appended after Tonga must move this alias, or loops up to
    ''' enuTZLast will miss it.
    ''' </summary>
    enuTZLast = 74
End Enum
