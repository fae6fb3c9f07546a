' Holds one price alert on a symbol and decides when it fires. The alert is bound to a live data
' object, either looked up through its CVTAlertManager or assigned directly, and receives tick and
' new-bar notifications through IOTDataNotify. Each of these paths feeds a price and a time into
' CheckAlert, which compares the price with a stored limit that is fixed, follows a trend line, or
' is recalculated from price bands. When the limit is crossed, the alert records the price and
' time, sets its fired flag, and reports itself to the manager when there is one. It also writes,
' compiles and evaluates long and short indicator scripts for signal and indicator alerts.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports VelnoMex
Imports VTVBA110
Imports System.IO
Imports SyvaNo
Imports System.Runtime.InteropServices

''' <summary>
''' Exposes the class to COM under the given class and interface IDs. Inheriting MarshalByRefObject
''' lets other application domains call it by reference.
''' </summary>
<ComClass("2B7CDF19-45DB-4CE5-A217-DD23610B55D3", "1519FDCE-82F2-46C7-BF2E-4460E14F00B7")> _
Public Class CVTAlert
    Inherits MarshalByRefObject
    Implements ZenveLor.IAlert, ZenveLor.IOTDataNotify

#Region " Private Variables "
    ''' <summary>
    ''' Builds the script names AlertLong and AlertShort followed by this ID, and the Name text. Two
    ''' alerts with the same ID therefore share script files.
    ''' </summary>
    Private mnAlertID As Integer
    Private mnAlertType As Integer
    Private mbPattern As Boolean
    Private masAlertPatterns() As String
    Private msStrategy As String  'Trade Plan

    Private msSymbol As String
    Private msCountry As String
    Private msExchange As String
    Private mnSymbolType As ZenveLor.enuSymbolType
    Private mnCompression As Short
    Private mnPeriodicity As ZenveLor.enuPeriodicity

    ''' <summary>
    ''' Live data for the symbol. While it is set, the Symbol, Country, Exchange and SymbolType
    ''' getters read from it and ignore the stored strings. CheckAlert and NotifyTick do nothing
    ''' while it is Nothing.
    ''' </summary>
    Private moRTData As ZenveLor.IOTRTData
    ''' <summary>
    ''' Selects what the alert watches. A value of zero or less, with no trend line, makes
    ''' CheckAlert skip. The signal and indicator values enable Compile, and the pattern value sets
    ''' the Pattern flag.
    ''' </summary>
    Private mnRTField As IAlertManager.enuAlertType

    ''' <summary>
    ''' True means the alert fires when the price reaches or exceeds the limit; False means it fires
    ''' when the price reaches or falls below it. DirectionBelow exposes the inverse.
    ''' </summary>
    Private mbPriceAbove As Boolean
    ''' <summary>
    ''' Above zero, this switches the alert to band mode. The span between the two trend line prices
    ''' is split into this many equal bands, and the limit moves between band edges instead of
    ''' following the line.
    ''' </summary>
    Private mnNumBands As Short
    ''' <summary>
    ''' The trigger price compared in CheckAlert and returned as Limit. CheckAlert recomputes it for
    ''' band and trend line alerts; for other alerts it stays as set.
    ''' </summary>
    Private mfLastLimit As Single
    ''' <summary>
    ''' Once True, CheckAlert and both notification handlers return at once, so the alert fires one
    ''' time. EditTrendlineAlert, the Fired setter or an Active status rearms it.
    ''' </summary>
    Private mbFired As Boolean
    Private mfFiredAt As Single
    Private mdDateFired As Date
    Private mbAcknowledged As Boolean
    Private mdDateAcknowledged As Date
    ''' <summary>
    ''' Reset to the current time by EditTrendlineAlert. NotifyBars starts its scan at the first bar
    ''' after this time.
    ''' </summary>
    Private mdCreationDate As Date
    Private mdDateHit As Date
    Private mfRTValueHit As Single

    Private mbTrendLine As Boolean
    ''' <summary>
    ''' Filled by EditTrendlineAlert from the two dates. CalcTrendlineLimit converts the dates again
    ''' itself and does not read these fields.
    ''' </summary>
    Private mnTBO1 As Long
    Private mnTBO2 As Long
    Private mdDate1 As Date
    Private mdDate2 As Date
    Private mfPrice1 As Single
    Private mfPrice2 As Single
    ''' <summary>
    ''' Slope per TBO step, set by EditTrendlineAlert. CalcTrendlineLimit computes its own local
    ''' slope instead of reading this one.
    ''' </summary>
    Private mfdydx As Single

    ''' <summary>
    ''' CheckAlert acts only when the caller's mode equals this one.
    ''' </summary>
    Private mnMode As ZenveLor.enuMode

    Private mbShowChart As Boolean

    Private mnStatus As IAlertManager.enuAlertStatus

    Private msWAVPath As String
    Private mbGTC As Boolean
    Private mnPlayTimes As Integer
    Private mnTimeout As Integer

    Private mnSignalAlertType As Integer
    Private mbAlwaysActive As Boolean
    Private mnSignalAlertDirection As ZenveLor.enuSignalAlertDirections

    Private msLongIndicator As String
    Private msShortIndicator As String

    Private moLongIndicator As CVBAFuncBool
    Private moShortIndicator As CVBAFuncBool

    ''' <summary>
    ''' Supplies live data objects by symbol and is told through AlertFired when the alert fires or
    ''' its band limit moves. It may be Nothing.
    ''' </summary>
    Private moAlertManager As CVTAlertManager
#End Region

#Region "Object Instance Methods"

    ''' <summary>
    ''' Only stores the manager. The symbol is bound later, through SetAlertSymbolInfo,
    ''' CopyProperties or the RTData property.
    ''' </summary>
    Public Sub New(ByVal oAlertMgr As CVTAlertManager)
        MyBase.New()
        moAlertManager = oAlertMgr

    End Sub

    ''' <summary>
    ''' An alert without a manager (the older CAlertManager and its CAlertData store make them so):
    ''' it has no live data of its own and tells nobody when it fires; its owner reads Fired.
    ''' </summary>
    Public Sub New()
        Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' Returning Nothing gives remoting no lease for this object, so a remote reference to it is
    ''' not dropped when a lease would expire. In every member here, the Catch takes only exceptions
    ''' that FilterNativeException accepts, and other exceptions propagate. A caught exception is
    ''' logged, and the member then returns its type's default value.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Dim sNativeInfo As String = String.Empty
        Try
            Return Nothing
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' With a manager, asks it for the shared live data for the symbol. The identifying strings are
    ''' stored locally only when no live data results, because the getters prefer live data whenever
    ''' it exists. Without a manager, any live data assigned earlier is kept, and the new strings
    ''' are then not stored.
    ''' </summary>
    Public Sub SetAlertSymbolInfo(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nType As ZenveLor.enuSymbolType)
        Dim sNativeInfo As String = String.Empty
        Try
            If moAlertManager IsNot Nothing Then moRTData = CType(moAlertManager.GetRTData(sSymbol, sCountry, sExchange, nType), ZenveLor.IOTRTData)
            If (moRTData Is Nothing) Then
                msSymbol = sSymbol
                msCountry = sCountry
                msExchange = sExchange
                mnSymbolType = nType
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' The getter reads from live data when the alert is bound, so a value written through the
    ''' setter is seen only while moRTData is Nothing. Symbol, SymbolType and Country below follow
    ''' the same rule.
    ''' </summary>
    Public Property Exchange() As String Implements IAlert.Exchange
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If (moRTData IsNot Nothing) Then Return moRTData.Exchange
                Return msExchange
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal sExchange As String)
            msExchange = sExchange
        End Set
    End Property

    Public Property Symbol() As String Implements IAlert.Symbol
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If (moRTData IsNot Nothing) Then Return moRTData.Symbol
                Return msSymbol
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal sSymbol As String)
            msSymbol = sSymbol
        End Set
    End Property

    Public Property SymbolType() As ZenveLor.enuSymbolType Implements IAlert.SymbolType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If (moRTData IsNot Nothing) Then Return moRTData.SymbolType
                Return mnSymbolType
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal nSymbolType As ZenveLor.enuSymbolType)
            mnSymbolType = nSymbolType
        End Set
    End Property

    Public Property Country() As String Implements IAlert.Country
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                If (moRTData IsNot Nothing) Then Return moRTData.Country
                Return msCountry
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal sCountry As String)
            msCountry = sCountry
        End Set
    End Property


    Public Property AlertID() As Integer Implements IAlert.AlertID
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mnAlertID
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal nAlertID As Integer)
            mnAlertID = nAlertID
        End Set
    End Property

    ''' <summary>
    ''' Derived flag. The RTField setter and CopyProperties set it from the pattern alert type.
    ''' </summary>
    Public ReadOnly Property Pattern() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mbPattern

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

    End Property

    Public Property AlertPatterns() As String() Implements IAlert.AlertPatterns
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (masAlertPatterns)

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal asAlertPatterns As String())
            masAlertPatterns = asAlertPatterns
        End Set

    End Property

    Public Property Strategy() As String Implements IAlert.Strategy

        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (msStrategy)

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

        Set(ByVal sStrategy As String)
            msStrategy = sStrategy
        End Set

    End Property


    ''' <summary>
    ''' Assigning here binds the alert directly, without the manager. This is the object that
    ''' CheckAlert, NotifyTick, NotifyBars' guards and EditTrendlineAlert read.
    ''' </summary>
    Public Property RTData() As ZenveLor.IOTRTData
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return moRTData
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal oRTData As ZenveLor.IOTRTData)
            moRTData = oRTData
        End Set
    End Property

    Public Property Periodicity() As ZenveLor.enuPeriodicity Implements IAlert.Periodicity
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mnPeriodicity
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal nPeriodicity As ZenveLor.enuPeriodicity)
            mnPeriodicity = nPeriodicity
        End Set
    End Property

    Public Property Compression() As Short Implements IAlert.Compression
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mnCompression
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nCompression As Short)
            mnCompression = nCompression
        End Set
    End Property

    Public Property Mode() As ZenveLor.enuMode
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mnMode
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nMode As ZenveLor.enuMode)
            mnMode = nMode
        End Set
    End Property

    Public Property PriceAbove() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mbPriceAbove
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal bPriceAbove As Boolean)
            mbPriceAbove = bPriceAbove
        End Set
    End Property

    Public Property NumBands() As Short
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mnNumBands
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nNumBands As Short)
            mnNumBands = nNumBands
        End Set
    End Property

    Public Property Fired() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mbFired
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bFired As Boolean)
            mbFired = bFired
        End Set
    End Property

    Public Property FiredAt() As Single
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mfFiredAt
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal fFiredAt As Single)
            mfFiredAt = fFiredAt
        End Set
    End Property

    Public Property DateFired() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (mdDateFired)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dDateFired As Date)
            mdDateFired = dDateFired
        End Set
    End Property


    Public Property Acknowledged() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (mbAcknowledged)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal bAcknowledged As Boolean)
            mbAcknowledged = bAcknowledged
        End Set
    End Property


    Public Property DateAcknowledged() As Date
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (mdDateAcknowledged)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal dDateAcknowledged As Date)
            mdDateAcknowledged = dDateAcknowledged
        End Set
    End Property

    ''' <summary>
    ''' With no bands, the getter reaches its end and returns 0, the Short default. Example in band
    ''' mode: limit 14, prices 10 and 18, and 8 bands give band 4.
    ''' </summary>
    Public ReadOnly Property Band() As Short
        Get
            'Return band number based on last price
            If mnNumBands > 0 Then
                Return ConvertPriceToBand(mfLastLimit)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Redefines the line by two dated prices and rearms the alert. It clears the fired and
    ''' acknowledged flags, resets the creation time used by NotifyBars, and sets a new limit and
    ''' direction. It requires moRTData to be bound and the periodicity and compression to be set
    ''' already, because the series and its trade period come from them.
    ''' </summary>
    Public Sub EditTrendlineAlert(ByVal dDate1 As Date, ByVal fPrice1 As Single, ByVal dDate2 As Date, ByVal fPrice2 As Single, ByVal bAutoPriceCalc As Boolean, ByVal bPriceAbove As Boolean, ByVal oDataManager As IDataManager)
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oDP As ZenveLor.IOTDP
            Dim nDPIndex As Integer
            Dim dLastDate As Date
            Dim fLastPrice As Double

            'Set up the Trend Line parameters
            mdDate1 = dDate1
            mdDate2 = dDate2
            mfPrice1 = fPrice1
            mfPrice2 = fPrice2

            ' The series for this alert's period supplies both the date-to-TBO conversion and,
            ' through GetLastBarInfo, the index, date and price of the last bar.
            oDP = moRTData.DP(mnPeriodicity, mnCompression)
            ' Convert dates to TBO's
            mnTBO1 = oDP.TradePeriodPC.ConvertDateToTBO(mdDate1)
            mnTBO2 = oDP.TradePeriodPC.ConvertDateToTBO(mdDate2)

            oDataManager.GetLastBarInfo(oDP, False, nDPIndex, dLastDate, fLastPrice)
            ' Equal TBOs give a flat slope and avoid dividing by zero. Example: TBO 100 at 10.0
            ' and TBO 110 at 12.0 give a slope of 0.2 per step.
            If mnTBO2 - mnTBO1 = 0 Then
                mfdydx = 0
            Else
                mfdydx = (mfPrice2 - mfPrice1) / (mnTBO2 - mnTBO1)
            End If

            If mbFired Then mbFired = False
            mbAcknowledged = False

            mdCreationDate = Now

            ' Band mode. With automatic direction and a known last price, the direction is above
            ' when the last price lies over the midpoint of the two prices. For example, 10 and 18
            ' give a midpoint of 14, so a last price of 13 sets the direction to below. The
            ' starting limit then comes from DetermineEightsLimit.
            If mnNumBands > 0 Then
                If bAutoPriceCalc And fLastPrice > 0 Then
                    mbPriceAbove = (fLastPrice > mfPrice1 + (mfPrice2 - mfPrice1) * 0.5)
                Else
                    mbPriceAbove = bPriceAbove
                End If
                mfLastLimit = DetermineEightsLimit(mbPriceAbove, CSng(fLastPrice))
            Else
                ' Line mode. The limit is the line's value at the last bar's date. With automatic
                ' direction, the alert is set to above when the line lies over the last price; for
                ' example, a line at 13 with a last price of 12 waits for a rise to 13.
                mfLastLimit = CalcTrendlineLimit(dLastDate)
                If bAutoPriceCalc And fLastPrice > 0 Then
                    mbPriceAbove = (mfLastLimit > fLastPrice)
                Else
                    mbPriceAbove = bPriceAbove
                End If
            End If


        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Called for each tick price and for each bar's high, low or close. It returns True only on
    ''' the call that fires the alert; the early Return Nothing statements yield False in this
    ''' Boolean function. Only the line and price-field alerts are evaluated here.
    ''' </summary>
    Public Function CheckAlert(ByVal fLastPrice As Single, ByVal dTradeTime As Date, ByVal nMode As ZenveLor.enuMode) As Boolean
        Dim sNativeInfo As String = String.Empty
        Try

            If mbFired Then Return Nothing
            If moRTData Is Nothing Then Return Nothing
            If mnMode <> nMode Then Return Nothing
            'nb. All other alert checking is done by the alert manager: here trend lines and
            ' the price fields' alerts (a fixed limit), there the signal, pattern and indicator ones.
            If mbTrendLine = False AndAlso mnRTField <= 0 Then Return Nothing
            ' A period missing from the profile, or a trade time outside that period's session,
            ' returns False before the limit is touched.
            If VelnoMex.CProfile.PeriodExists(mnPeriodicity, mnCompression) = False Then Return False
            If moRTData.DP(mnPeriodicity, mnCompression).TradePeriodPC.InSession(dTradeTime) = False Then Return False
            ' Band mode ratchets the limit. For an above alert, the limit nearest the current
            ' price replaces the stored limit when it lies in a lower band; for a below alert,
            ' when it lies in a higher band. The manager is told before the trigger test. Example:
            ' prices 10 and 18, 8 bands, stored limit 16 (band 6), above alert, price 13.2. The
            ' new limit is 15 (band 5), so the limit drops to 15, and 13.2 does not yet fire.
            If mnNumBands > 0 Then
                Dim fPriceLimit As Single
                Dim nBand As Short
                fPriceLimit = DetermineEightsLimit(mbPriceAbove, fLastPrice)
                nBand = ConvertPriceToBand(fPriceLimit)
                If (mbPriceAbove And nBand < Band) Or (mbPriceAbove = False And nBand > Band) Then
                    mfLastLimit = fPriceLimit
                    If moAlertManager IsNot Nothing Then moAlertManager.AlertFired(Me)
                End If
            ElseIf mbTrendLine Then
                ' Line mode recomputes the limit at the trade time, so a sloping line moves the
                ' trigger price from one check to the next.
                mfLastLimit = CalcTrendlineLimit(dTradeTime)
            End If
            'Check for trigger
            If (mbPriceAbove And fLastPrice >= mfLastLimit) Or (mbPriceAbove = False And fLastPrice <= mfLastLimit) Then
                ' The fired state is set before the manager is told, so the manager finds FiredAt
                ' and DateFired filled in. Example: an above alert with limit 13.0 fires on 13.1
                ' and stores 13.1; a below alert with the same limit fires on 12.9.
                mbFired = True
                mfFiredAt = fLastPrice
                mdDateFired = Now
                CheckAlert = True
                If moAlertManager IsNot Nothing Then moAlertManager.AlertFired(Me)
            End If
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ' Returns the index of the band containing fPrice
    Private Function ConvertPriceToBand(ByVal fPrice As Single) As Short
        ' Splits the span from Price1 to Price2 into NumBands equal parts. The quotient is rounded
        ' to nearest when stored in a Short (halves go to even) and clamped to the range 0 to
        ' NumBands. Example: 10 and 18 with 8 bands map 13 to band 3, 9 to band 0 and 20 to band
        ' 8. A flat span returns 0.
        Dim nBand As Short
        If mfPrice2 - mfPrice1 = 0 Then
            Return 0
        Else
            nBand = mnNumBands * (fPrice - mfPrice1) / (mfPrice2 - mfPrice1)
        End If
        Return IIf(nBand < 0, 0, IIf(nBand > mnNumBands, mnNumBands, nBand))
    End Function

    ''' <summary>
    ''' Shifts the price's band position by 1.5 bands in the alert's direction, rounds it to a whole
    ''' band edge (the Integer conversion rounds to nearest, with halves to even), clamps it to the
    ''' range 0 to NumBands, and returns that edge's price. Example: 10 and 18, 8 bands, last price
    ''' 13.2. Above gives 4.7, so edge 5 and limit 15; below gives 1.7, so edge 2 and limit 12. With
    ''' no bands or a flat span it returns Price1.
    ''' </summary>
    Private Function DetermineEightsLimit(ByVal bPriceAbove As Boolean, ByVal fLastPrice As Single) As Single
        Dim nFenUpDown As Integer
        'Based on recent trend of stock, determine the most likely limit price, ie., halfway between the last two bands (+/-1.5 bands) 
        If mnNumBands > 0 Then
            If mfPrice2 - mfPrice1 <> 0 Then
                If bPriceAbove Then
                    nFenUpDown = 1.5 + mnNumBands * (fLastPrice - mfPrice1) / (mfPrice2 - mfPrice1)
                Else
                    nFenUpDown = -1.5 + mnNumBands * (fLastPrice - mfPrice1) / (mfPrice2 - mfPrice1)
                End If
                nFenUpDown = IIf(nFenUpDown < 0, 0, IIf(nFenUpDown > mnNumBands, mnNumBands, nFenUpDown))
                Return (mfPrice1 + (mfPrice2 - mfPrice1) * nFenUpDown / mnNumBands)
            Else
                Return mfPrice1
            End If
        End If
        Return mfPrice1
    End Function

    ''' <summary>
    ''' Projects the line through the two dated prices to dDate by linear interpolation in TBO
    ''' units. Each guard returns the stored limit unchanged: band mode, no data, an invalid period,
    ''' an empty date, no trade period, or equal or non-positive TBOs. A projection that cannot be
    ''' made therefore keeps the previous trigger. Example: TBOs 100 and 110 at 10 and 12, with a
    ''' current TBO of 115, give 0.2 × 15 + 10 = 13.
    ''' </summary>
    Private Function CalcTrendlineLimit(ByVal dDate As Date) As Single
        Dim fdydx As Single
        Dim nTBO1 As Long
        Dim nTBO2 As Long
        Dim nCurrentTBO As Long
        Dim oTPC As ZenveLor.INSTradePeriodPC

        If mnNumBands > 0 Then Return mfLastLimit
        If moRTData Is Nothing Then Return mfLastLimit
        If mnPeriodicity = enuPeriodicity.enuPeriodInvalid Then Return mfLastLimit
        If dDate = Date.MinValue Then Return mfLastLimit

        oTPC = moRTData.TradePeriodPC(mnPeriodicity, mnCompression)
        If oTPC Is Nothing Then Return mfLastLimit
        nTBO1 = oTPC.ConvertDateToTBO(mdDate1)
        nTBO2 = oTPC.ConvertDateToTBO(mdDate2)
        nCurrentTBO = oTPC.ConvertDateToTBO(dDate)

        If nTBO2 - nTBO1 = 0 Or nTBO1 <= 0 Or nTBO2 <= 0 Or nCurrentTBO <= 0 Then Return mfLastLimit
        fdydx = (mfPrice2 - mfPrice1) / (nTBO2 - nTBO1)
        Return fdydx * (nCurrentTBO - nTBO1) + mfPrice1
    End Function

#End Region

#Region " IOTDataNotify Interface "

#Region " Data Notifications "
    ''' <summary>
    ''' Label that identifies this listener to the data object, for example "CVTAlert - ID:7".
    ''' </summary>
    Private ReadOnly Property Name() As String Implements IOTDataNotify.Name
        Get
            Return ("CVTAlert - ID:" & mnAlertID)
        End Get
    End Property

    'This function is called whenever data has changed.
    Private Sub NotifyChange(ByVal oData As IOTRTData, ByVal nMessage As enuDataChangedType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) Implements IOTDataNotify.NotifyChange
        ' Handles only NewBar messages, rescanning the bars through NotifyBars. The bar count
        ' passed is 0, and NotifyBars does not read it.
        If nMessage = enuDataChangedType.NewBar Then
            IOTDataNotify_NotifyBars(oData, nPeriodicity, nCompression, 0)
        End If
    End Sub

    ''' <summary>
    ''' Replays the bars formed since the alert was created. It ignores notifications for another
    ''' symbol (compared without case), period or compression, and any that arrive after firing. It
    ''' also stops when no record is found for the creation time.
    ''' </summary>
    Private Sub IOTDataNotify_NotifyBars(ByVal oData As ZenveLor.IOTRTData, ByVal nPeriodicity As ZenveLor.enuPeriodicity, ByVal nCompression As Short, ByVal nNumBars As Integer) Implements ZenveLor.IOTDataNotify.NotifyBars
        Dim oDP As IOTDP
        Dim nScanIdx As Integer
        Dim nCurrentIdx As Integer
        If StrComp(Me.Symbol, oData.Symbol, CompareMethod.Text) <> 0 Then Return
        If mbFired Then Return
        If nPeriodicity <> mnPeriodicity Then Return
        If nCompression <> mnCompression Then Return
        oDP = oData.DP(mnPeriodicity, mnCompression)
        nCurrentIdx = oDP.FindRecordByDate(mdCreationDate)
        If nCurrentIdx < 0 Then Return

        ' A bar stamped at or before the creation time predates the alert, so the scan starts at
        ' the next bar.
        If oDP.Date(nCurrentIdx) <= mdCreationDate Then
            nCurrentIdx = nCurrentIdx + 1
        End If
        ' For periods other than minutes and ticks, when the start is at or past the last bar,
        ' only the last close is checked, stamped with the current time. For minutes and ticks the
        ' loop below runs instead; a start past the last record makes it run zero times.
        If nCurrentIdx >= oDP.NumRec - 1 Then
            If nPeriodicity <> ZenveLor.enuPeriodicity.enuPeriodMinutes AndAlso nPeriodicity <> ZenveLor.enuPeriodicity.enuPeriodTicks Then
                nCurrentIdx = oDP.NumRec - 1
                CheckAlert(oDP.Close(nCurrentIdx), Now, goGlobals.Mode)
                Exit Sub
            End If
        End If
        ' Each bar's high is tested before its low. The scan stops at the first call that fires;
        ' any later call would return at once anyway, because mbFired is then set.
        For nScanIdx = nCurrentIdx To oDP.NumRec - 1
            If CheckAlert(oDP.High(nScanIdx), oDP.Date(nScanIdx), goGlobals.Mode) Then Return
            If CheckAlert(oDP.Low(nScanIdx), oDP.Date(nScanIdx), goGlobals.Mode) Then Return
        Next nScanIdx
    End Sub


    ''' <summary>
    ''' Ticks that are not trades are skipped. The price comes from the notifying object, while the
    ''' trade time is read from the alert's own live data.
    ''' </summary>
    Private Sub IOTDataNotify_NotifyTick(ByVal oRTData As ZenveLor.IOTRTData, ByVal bTrade As Boolean, ByVal bLastTick As Boolean) Implements ZenveLor.IOTDataNotify.NotifyTick
        Dim fPrice As Single
        Dim dDate As Date
        If mbFired Then Return
        If bTrade = False Then Return
        If moRTData Is Nothing Then Return
        ' The value checked is the last trade (a trend line's) or the alert's field; a value of
        ' zero skips the tick.
        fPrice = oRTData.GetRTFieldDouble(If(mbTrendLine, enuField.enuFieldLast, CAlertUtil.TranslateAlertToRTField(mnRTField)))
        If fPrice = 0 Then Return
        dDate = moRTData.GetRTFieldDate(ZenveLor.enuField.enuFieldTradeTime)
        ' A trade time before 1990 is treated as unset. It is replaced by the last bar's date, or
        ' by the current time when the series is empty.
        If dDate < #1/1/1990# Then
            With moRTData.DP(mnPeriodicity, mnCompression)
                If .NumRec > 0 Then
                    dDate = .Date(.NumRec - 1)
                Else
                    dDate = Now
                End If
            End With
        End If
        CheckAlert(fPrice, dDate, goGlobals.Mode)
    End Sub
    ''' <summary>
    ''' Tells the data layer that this listener is not a chart.
    ''' </summary>
    Private ReadOnly Property IsChart() As Boolean Implements IOTDataNotify.IsChart
        Get
            Return False
        End Get
    End Property

#End Region

    Public Property AlertType() As Integer Implements IAlert.AlertType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (mnAlertType)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal Value As Integer)
            mnAlertType = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs the long or short script function over the whole series, from record 0 to the last, and
    ''' returns its value for the last bar. The script name is AlertLong or AlertShort followed by
    ''' the ID. Each step that yields nothing returns False: no function object, no series, an empty
    ''' series, an evaluation that fails, or no points.
    ''' </summary>
    Public Function IndicatorTriggered(ByVal bLong As Boolean, ByVal oDP As ZenveLor.IOTDP, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase) As Boolean Implements IAlert.IndicatorTriggered
        Dim sNativeInfo As String = String.Empty
        Try
            Dim sScriptName As String
            Dim sPath As String
            Dim nNewIndicator As Boolean
            Dim oFunction As CVBAFuncBool
            Dim nRetPoints() As Boolean
            If bLong Then
                sScriptName = ("AlertLong" & mnAlertID.ToString)
                nNewIndicator = (moLongIndicator Is Nothing)
            Else
                sScriptName = ("AlertShort" & mnAlertID.ToString)
                nNewIndicator = (moShortIndicator Is Nothing)
            End If

            If nNewIndicator Then

                ' The path is the application folder, then "\VBA", then the directory CIDE reports
                ' for the script, then the function file named by GetFunctionName. For example,
                ' for ID 7 the long side uses the name built from "_AlertLong7".
                sPath = (VelnoMex.modAppUtils.AppPath + "\VBA") & CIDE.GetScriptDirectory(enumVBAScriptType.enuAlertFunc, sScriptName)
                oFunction = New VTVBA110.CVBAFuncBool(sPath + "\" + GetFunctionName(sScriptName))

            End If
            If oFunction Is Nothing Then Return Nothing
            If oDP Is Nothing Then Return Nothing
            If oDP.NumRec <= 0 Then Return Nothing
            If Not (oFunction.GetBooleanData(oDP, 0, oDP.NumRec - 1, oIndicatorLib, Nothing, Nothing, nRetPoints)) Then Return Nothing
            If nRetPoints Is Nothing Then Return Nothing
            If nRetPoints.Length <= 0 Then Return Nothing
            Return nRetPoints(nRetPoints.Length - 1)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Only signal and indicator alerts have scripts; any other alert returns at once. The scripts
    ''' are saved first so the compiler sees their current text. Then each side allowed by the
    ''' direction is compiled. The first failure shows the compiler output in a message box and
    ''' stops, so a failed long script leaves the short one uncompiled.
    ''' </summary>
    Public Sub Compile() Implements IAlert.Compile
        Dim sNativeInfo As String = String.Empty
        Try

            Dim sResults As String
            If mnRTField <> IAlertManager.enuAlertType.ALERT_NewSignal AndAlso mnRTField <> IAlertManager.enuAlertType.ALERT_NewSignal AndAlso mnRTField <> IAlertManager.enuAlertType.ALERT_Indicator Then Exit Sub
            SaveScripts()
            If mnSignalAlertDirection <> enuSignalAlertDirections.SigShort Then
                If CIDE.GetInstance.Compile(enuVBACompileProject.enuCompileAlerts, ("AlertLong" & mnAlertID.ToString), False, False, False, False, Date.MinValue, sResults) = False Then
                    MsgBox(("Compile error: " + vbCrLf + sResults), MsgBoxStyle.Exclamation, ("AlertLong" & mnAlertID.ToString & ": Alert Compile Errors"))
                    Exit Sub
                End If
            End If
            If mnSignalAlertDirection <> enuSignalAlertDirections.SigLong Then
                If CIDE.GetInstance.Compile(enuVBACompileProject.enuCompileAlerts, ("AlertShort" & mnAlertID.ToString), False, False, False, False, Date.MinValue, sResults) = False Then
                    MsgBox(("Compile error: " + vbCrLf + sResults), MsgBoxStyle.Exclamation, ("AlertShort" & mnAlertID.ToString & ": Alert Compile Errors"))
                    Exit Sub
                End If
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Prefixes an underscore and passes the result through CIDE.ScriptNameFix. SaveScripts and
    ''' IndicatorTriggered both call it, so the saved function and the loaded one share a name.
    ''' </summary>
    Public Shared Function GetFunctionName(ByVal sName As String) As String
        Dim sNativeInfo As String = String.Empty
        Try
            Return (CIDE.ScriptNameFix("_" + sName))

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Deletes both sides' scripts before saving, so a change of direction leaves no old script for
    ''' a side no longer used. SigShort saves only the short script, SigLong only the long one, and
    ''' any other direction saves both.
    ''' </summary>
    Public Sub SaveScripts()
        Dim sNativeInfo As String = String.Empty
        Try

            Dim sAlertLongScriptName As String
            Dim sAlertShortScriptName As String
            sAlertLongScriptName = ("AlertLong" & mnAlertID.ToString)
            sAlertShortScriptName = ("AlertShort" & mnAlertID.ToString)
            CIDE.DeleteProjectScripts(enuVBACompileProject.enuCompileAlerts, sAlertLongScriptName)
            CIDE.DeleteProjectScripts(enuVBACompileProject.enuCompileAlerts, sAlertShortScriptName)
            If mnSignalAlertDirection <> enuSignalAlertDirections.SigShort Then SaveScript(GetFunctionName(sAlertLongScriptName), msLongIndicator, sAlertLongScriptName)
            If mnSignalAlertDirection <> enuSignalAlertDirections.SigLong Then SaveScript(GetFunctionName(sAlertShortScriptName), msShortIndicator, sAlertShortScriptName)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Turns the indicator text into a one-line expression body. Line breaks become spaces, the
    ''' ends are trimmed, and "Return " is prefixed unless the text already begins with Return in
    ''' any letter case. Example: "Close &gt;", a line break, then "Open" becomes "Return Close &gt;
    ''' Open". The Alerts folder under the application's VBA folder is created if it is missing,
    ''' before CIDE writes the script.
    ''' </summary>
    Public Sub SaveScript(ByVal sFunction As String, ByVal sScript As String, ByVal sName As String)
        Dim sNativeInfo As String = String.Empty
        Try

            Dim sScriptPath As String
            sScriptPath = (VelnoMex.modAppUtils.AppPath + "\VBA\Alerts")
            sScript = sScript.Replace(vbCrLf, " ").Trim
            If InStr(sScript, "Return", CompareMethod.Text) <> 1 Then sScript = ("Return " + sScript)
            If Not Directory.Exists(sScriptPath) Then
                Directory.CreateDirectory(sScriptPath)
            End If
            CIDE.SaveScript(enumVBAScriptType.enuAlertFunc, sName, sFunction, sScript, True)

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new alert on the same manager and copies settings through properties. Order
    ''' matters: DateHit and RTValueHit write DateFired and FiredAt, so the later DateFired and
    ''' FiredAt assignments decide the copy's values. Status, PlayTimes, Timeout, ShowChart,
    ''' Strategy, AlertPatterns and the indicator texts are not copied and keep their defaults.
    ''' </summary>
    Public Function Clone() As ZenveLor.IAlert Implements IAlert.Clone
        Dim sNativeInfo As String = String.Empty
        Try
            Dim oAlert As New CVTAlert(moAlertManager)

            ' Symbol details go through SetAlertSymbolInfo, so the copy shares the manager's live
            ' data when it is available and otherwise keeps the strings.
            oAlert.SetAlertSymbolInfo(Symbol, Country, Exchange, SymbolType)
            oAlert.AlertID = mnAlertID
            oAlert.AlertType = mnAlertType
            oAlert.RTField = mnRTField
            oAlert.Compression = mnCompression
            oAlert.DateCreated = mdCreationDate
            oAlert.DateHit = mdDateHit
            oAlert.DirectionBelow = (mbPriceAbove = False)
            oAlert.GTC = mbGTC
            oAlert.Limit = mfLastLimit
            oAlert.Periodicity = mnPeriodicity
            oAlert.RTValueHit = mfRTValueHit
            oAlert.Trendline = mbTrendLine
            oAlert.TrendlineDate1 = mdDate1
            oAlert.TrendlineDate2 = mdDate2
            oAlert.TrendlinePrice1 = mfPrice1
            oAlert.TrendlinePrice2 = mfPrice2
            oAlert.WAVPath = msWAVPath
            oAlert.Mode = mnMode
            oAlert.Acknowledged = mbAcknowledged
            oAlert.Fired = mbFired
            oAlert.DateAcknowledged = mdDateAcknowledged
            oAlert.DateFired = mdDateFired
            oAlert.FiredAt = FiredAt
            oAlert.NumBands = mnNumBands
            oAlert.PriceAbove = mbPriceAbove
            oAlert.AlertSignalType = mnSignalAlertType
            oAlert.AlertAlwaysActive = mbAlwaysActive
            oAlert.AlertSignalDirection = mnSignalAlertDirection
            Return oAlert
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Fills this alert from any IAlert. Live data is fetched only when a manager exists, and the
    ''' symbol strings are not stored here. Without a manager, the alert therefore keeps whatever
    ''' live data and strings it had. The fired and acknowledged state, mode, bands and indicator
    ''' texts are not taken from the source.
    ''' </summary>
    Private Sub CopyProperties(ByVal oAlertSource As ZenveLor.IAlert) Implements IAlert.CopyProperties


        If moAlertManager IsNot Nothing Then moRTData = moAlertManager.GetRTData(oAlertSource.Symbol, oAlertSource.Country, oAlertSource.Exchange, oAlertSource.SymbolType)
        mnAlertID = oAlertSource.AlertID
        mnAlertType = oAlertSource.AlertType
        mnRTField = oAlertSource.RTField
        mnCompression = oAlertSource.Compression
        mdCreationDate = oAlertSource.DateCreated
        mdDateHit = oAlertSource.DateHit
        mbPriceAbove = (oAlertSource.DirectionBelow = False)
        mbGTC = oAlertSource.GTC
        mfLastLimit = oAlertSource.Limit
        mnPeriodicity = oAlertSource.Periodicity
        mfRTValueHit = oAlertSource.RTValueHit
        mbTrendLine = oAlertSource.Trendline
        mdDate1 = oAlertSource.TrendlineDate1
        mdDate2 = oAlertSource.TrendlineDate2
        mfPrice1 = oAlertSource.TrendlinePrice1
        mfPrice2 = oAlertSource.TrendlinePrice2
        msWAVPath = oAlertSource.WAVPath
        mnSignalAlertType = oAlertSource.AlertSignalType
        mnSignalAlertDirection = oAlertSource.AlertSignalDirection
        mbAlwaysActive = oAlertSource.AlertAlwaysActive
        ' Recomputes the pattern flag the same way the RTField setter does, because the field is
        ' written directly here.
        mbPattern = (mnRTField = IAlertManager.enuAlertType.ALERT_NewPattern Or mnRTField = IAlertManager.enuAlertType.ALERT_NewPattern)

    End Sub

#Region " Properties "

    Public Property DateCreated() As Date Implements IAlert.DateCreated
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (mdCreationDate)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dCreationDate As Date)
            mdCreationDate = dCreationDate
        End Set
    End Property

    ''' <summary>
    ''' Alias of DateFired, so reading or writing either one changes the same value. RTValueHit
    ''' below is likewise an alias of FiredAt.
    ''' </summary>
    Public Property DateHit() As Date Implements IAlert.DateHit
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (DateFired)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Date)
            DateFired = Value
        End Set
    End Property


    ''' <summary>
    ''' Inverse view of PriceAbove. It is private to the class but reachable through IAlert.
    ''' </summary>
    Private Property DirectionBelow() As Boolean Implements IAlert.DirectionBelow
        Get
            Return (PriceAbove = False)
        End Get
        Set(ByVal Value As Boolean)
            PriceAbove = (Value = False)
        End Set
    End Property


    Public Property GTC() As Boolean Implements IAlert.GTC
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (mbGTC)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbGTC = Value
        End Set
    End Property


    ''' <summary>
    ''' Writing here sets the trigger directly. For band and line alerts, CheckAlert may replace it
    ''' on the next check.
    ''' </summary>
    Public Property Limit() As Single Implements IAlert.Limit
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (mfLastLimit)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal fLastLimit As Single)
            mfLastLimit = fLastLimit
        End Set
    End Property


    Public Property PlayTimes() As Integer Implements IAlert.PlayTimes
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (mnPlayTimes)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nPlayTimes As Integer)
            mnPlayTimes = nPlayTimes
        End Set
    End Property

    Public Property Timeout() As Integer Implements IAlert.Timeout
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (mnTimeout)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal nTimeout As Integer)
            mnTimeout = nTimeout
        End Set
    End Property

    Public Property ShowChart() As Boolean Implements IAlert.ShowChart
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (mbShowChart)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal bShowChart As Boolean)
            mbShowChart = bShowChart
        End Set
    End Property

    ''' <summary>
    ''' Setting the field also refreshes the Pattern flag, which is true only for the pattern alert
    ''' type.
    ''' </summary>
    Public Property RTField() As IAlertManager.enuAlertType Implements IAlert.RTField
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (mnRTField)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As IAlertManager.enuAlertType)
            mnRTField = Value
            If mnRTField = IAlertManager.enuAlertType.ALERT_NewPattern Or mnRTField = IAlertManager.enuAlertType.ALERT_NewPattern Then
                mbPattern = True
            Else
                mbPattern = False
            End If
        End Set
    End Property


    Public Property RTValueHit() As Single Implements IAlert.RTValueHit
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return FiredAt
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            FiredAt = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting Triggered marks the alert fired, and Active rearms it. Any other status leaves the
    ''' fired flag as it was.
    ''' </summary>
    Public Property Status() As IAlertManager.enuAlertStatus Implements IAlert.Status
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (mnStatus)

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal Value As IAlertManager.enuAlertStatus)

            mnStatus = Value
            If mnStatus = IAlertManager.enuAlertStatus.Alert_Triggered Then
                Fired = True
            ElseIf mnStatus = IAlertManager.enuAlertStatus.Alert_Active Then
                Fired = False
            End If

        End Set
    End Property


    ''' <summary>
    ''' When True, CheckAlert uses the line logic and NotifyTick reads the last trade price instead
    ''' of the alert's field.
    ''' </summary>
    Public Property Trendline() As Boolean Implements IAlert.Trendline
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (mbTrendLine)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal value As Boolean)

            mbTrendLine = value

        End Set
    End Property


    ''' <summary>
    ''' Setting the dates or prices here does not recompute the limit or the TBO fields;
    ''' EditTrendlineAlert does that. CalcTrendlineLimit reads the dates again on each check.
    ''' </summary>
    Public Property TrendlineDate1() As Date Implements IAlert.TrendlineDate1
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (mdDate1)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal dDate1 As Date)

            mdDate1 = dDate1

        End Set
    End Property


    Public Property TrendlineDate2() As Date Implements IAlert.TrendlineDate2
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (mdDate2)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal dDate2 As Date)

            mdDate2 = dDate2

        End Set
    End Property


    Public Property TrendlinePrice1() As Single Implements IAlert.TrendlinePrice1
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (mfPrice1)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal fPrice1 As Single)

            mfPrice1 = fPrice1

        End Set
    End Property


    Public Property TrendlinePrice2() As Single Implements IAlert.TrendlinePrice2
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (mfPrice2)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal fPrice2 As Single)

            mfPrice2 = fPrice2

        End Set
    End Property


    Public Property WAVPath() As String Implements IAlert.WAVPath
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return (msWAVPath)

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal value As String)

            msWAVPath = value

        End Set
    End Property

    Public Property AlertAlwaysActive() As Boolean Implements ZenveLor.IAlert.AlertAlwaysActive
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mbAlwaysActive
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            mbAlwaysActive = Value

        End Set
    End Property

    ''' <summary>
    ''' Chooses which scripts SaveScripts and Compile handle. SigLong handles only the long script,
    ''' SigShort only the short one, and any other value both.
    ''' </summary>
    Public Property AlertSignalDirection() As ZenveLor.enuSignalAlertDirections Implements ZenveLor.IAlert.AlertSignalDirection
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mnSignalAlertDirection
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As ZenveLor.enuSignalAlertDirections)
            mnSignalAlertDirection = Value
        End Set
    End Property

    Public Property AlertSignalType() As Integer Implements ZenveLor.IAlert.AlertSignalType
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return mnSignalAlertType
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            mnSignalAlertType = Value
        End Set
    End Property

    ''' <summary>
    ''' Expression text that SaveScripts writes as the AlertLong script. ShortIndicator below plays
    ''' the same role for the AlertShort script.
    ''' </summary>
    Public Property LongIndicator() As String Implements ZenveLor.IAlert.LongIndicator
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return msLongIndicator

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal sLongIndicator As String)

            msLongIndicator = sLongIndicator

        End Set
    End Property


    Public Property ShortIndicator() As String Implements ZenveLor.IAlert.ShortIndicator
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return msShortIndicator

            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal sShortIndicator As String)

            msShortIndicator = sShortIndicator

        End Set
    End Property


#End Region

#End Region

End Class
