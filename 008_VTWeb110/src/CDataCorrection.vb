' Holds one data correction as an unchanging value. The constructor stores the symbol, country,
' symbol type, exchange, periodicity and frequency as passed, and each read-only property returns
' its field with no conversion or check.
Option Strict On
Option Explicit On

Imports ZenveLor

''' <summary>
''' One data correction that the web service posts for OmniData: the symbol whose bars were
''' corrected, and the periodicity and frequency of the corrected bars.
''' </summary>
Public Class CDataCorrection

    ''' <summary>
    ''' All six fields are ReadOnly and assigned only in the constructor, so an instance cannot
    ''' change after it is built and may be shared freely between readers.
    ''' </summary>
    Private ReadOnly msSymbol As String
    Private ReadOnly msCountry As String
    Private ReadOnly mnSymbolType As enuSymbolType
    Private ReadOnly msExchange As String
    Private ReadOnly mnPeriodicity As enuPeriodicity
    Private ReadOnly mnFrequency As Short

    ''' <summary>
    ''' No argument is checked: an empty or Nothing symbol, country or exchange is stored as given,
    ''' and any Short, zero or negative included, is accepted as the frequency.
    ''' </summary>
    Public Sub New(ByVal sSymbol As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, ByVal sExchange As String, ByVal nPeriodicity As enuPeriodicity, ByVal nFrequency As Short)
        msSymbol = sSymbol
        msCountry = sCountry
        mnSymbolType = nSymbolType
        msExchange = sExchange
        mnPeriodicity = nPeriodicity
        mnFrequency = nFrequency
    End Sub

    Public ReadOnly Property Symbol() As String
        Get
            Return msSymbol
        End Get
    End Property

    Public ReadOnly Property Country() As String
        Get
            Return msCountry
        End Get
    End Property

    Public ReadOnly Property SymbolType() As enuSymbolType
        Get
            Return mnSymbolType
        End Get
    End Property

    Public ReadOnly Property Exchange() As String
        Get
            Return msExchange
        End Get
    End Property

    Public ReadOnly Property Periodicity() As enuPeriodicity
        Get
            Return mnPeriodicity
        End Get
    End Property

    Public ReadOnly Property Frequency() As Short
        Get
            Return mnFrequency
        End Get
    End Property

End Class
