' Defines the shared numeric vocabulary and small value types of the library. Byte enums number
' message kinds and the items inside them. Integer enums cover measures, scan lists, error codes
' and server types. Structures hold symbol clocks, list clocks, geometry and transform settings.
' tGeometry carries the real logic: its instance and shared Pack/Unpack overloads all use one
' four-byte layout, so bytes written by any Pack can be read back by any Unpack. Every method
' wraps its body in a Try whose catch runs only when FilterNativeException accepts the exception,
' then logs it through LogError.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError

#Region "Enums"

''' <summary>
''' Starts at 1, so the default value 0 of an unassigned variable of this type matches no member;
''' the later members follow as 2, 3 and 4.
''' </summary>
Public Enum enuHistUpdateReason
    enuAtRequest = 1
    enuBars
    enuTicks
    enuList
End Enum

''' <summary>
''' Numbered 13 through 23 by position. Because enuScanData also starts at 13, a raw byte alone does
''' not say which set it belongs to. Inserting or reordering a member shifts every later value.
''' </summary>
Public Enum enuStreamData As Byte

    enuRegSymbols = 13
    enuUnregSymbols
    enuRegExchange
    enuUnregExchange
    enuLogon
    enuConnect
    enuDisconnect
    enuStatusMessage
    enuSymbolQuote
    enuSymbolTrade
    enuSymbolInvalid
End Enum

''' <summary>
''' Runs from 13 (enuRegSymbols) to 37 (enuCancelHistory) by position, overlapping enuStreamData's
''' range; members appended after enuCancelHistory leave every existing number unchanged.
''' </summary>
Public Enum enuScanData As Byte
    enuRegSymbols = 13
    enuUnregSymbols
    enuRegSymbol
    enuUnregSymbol
    enuAddPC
    enuRemovePC
    enuSetActivePC
    enuAddList
    enuRemoveList
    enuAddTransform
    enuRemTransform
    enuSetTransform
    enuGetHistory
    enuCalcHistory
    enuSymbolGeometryUpdate
    enuSymbolClockUpdate
    enuSymbolClockLeadingUpdate
    enuSymbolClockTrendUpdate
    enuListUpdate
    enuSymbolHistStarted
    enuSymbolHistCompleted
    enuSymbolHistUpdate
    enuListHistCompleted
    enuSymbolError
    enuCancelHistory
End Enum

Public Enum enuConnectDisconnect As Byte
    enuStatus = 1
    enuDescription
End Enum

Public Enum enuLogon As Byte
    enuStatus = 1
End Enum

''' <summary>
''' Like the other per-message enums here, members count up from 1 in declaration order, so
''' enuStatus is 8 and 0 is unused.
''' </summary>
Public Enum enuRegUnregSymbol As Byte
    enuSymbol = 1
    enuCountry
    enuExchange
    enuSymbolType
    enuListCount
    enuScanLists
    enuLoginCookie
    enuStatus
End Enum

''' <summary>
''' enuStatus is 13 here but 8 in enuRegUnregSymbol and 3 in enuRegUnregExchange, so status members
''' of different enums are not interchangeable by value.
''' </summary>
Public Enum enuRegUnregSymbols As Byte
    enuListSymbol = 1
    enuListCountry
    enuListExchange
    enuListSymbolType
    enuListSymbolId
    enuCount
    enuPeriodicity
    enuCompression
    enuTransformCount
    enuListTransform
    enuScanLists
    enuLoginCookie
    enuStatus
End Enum

Public Enum enuRegUnregExchange As Byte
    enuCountry = 1
    enuExchange
    enuStatus
End Enum

Public Enum enuSymbolInvalid As Byte
    enuSymbolId = 1
End Enum

Public Enum enuSymbolGeometryUpdate As Byte
    enuSymbolId = 1
    enuSymbol
    enuCountry
    enuExchange
    enuSymbolType
    enuListSymbolId
    enuNumSymbols
    enuPeriodicity
    enuCompression
    enuTransform
    enuGeometryData
    enuCount
    enuStatus
End Enum

Public Enum enuSymbolClockUpdate As Byte
    enuSymbolId = 1
    enuListSymbolId
    enuNumSymbols
    enuPeriodicity
    enuCompression
    enuTransform
    enuClockLeading
    enuClockTrend
    enuClockLeadingArray
    enuClockTrendArray
    enuCount
    enuStatus
End Enum

Public Enum enuListClockUpdate As Byte
    enuList = 1
    enuPeriodicity
    enuCompression
    enuTransform
    enuClockLeading
    enuClockLeadingPositive
    enuClockLeadingNegative
    enuClockTrend
    enuCount
    enuStatus
End Enum

Public Enum enuSymbolHistStarted As Byte
    enuPeriodicity = 1
    enuCompression
End Enum

Public Enum enuSymbolHistCompleted As Byte
    enuPeriodicity = 1
    enuCompression
End Enum

Public Enum enuSymbolHistUpdate As Byte
    enuSymbolId = 1
    enuSymbol
    enuCountry
    enuExchange
    enuSymbolType
    enuReason
    enuPeriodicity
    enuCompression
    enuUpdateMask
    enuTransform
    enuCount
    enuDate
    enuClockLeading
    enuClockTrend
    enuArrDate
    enuArrGeometry
    enuArrClockLeading
    enuArrClockTrend
    enuDateCompleted
    enuStatus
End Enum

Public Enum enuListHistUpdate As Byte
    enuListId = 1
    enuPeriodicity
    enuCompression
    enuTransform
    enuCount
    enuArrDate
    enuArrClockLeading
    enuArrClockTrend
    enuStatus
End Enum

Public Enum enuSymbolError As Byte
    enuSymbolId = 1
    enuErrorCode
    enuDescription
End Enum

Public Enum enuCalcHistory As Byte
    enuSymbol = 1
    enuSymbolId
    enuCountry
    enuExchange
    enuSymbolType
    enuPeriodicity
    enuCompression
    enuTransform
    enuBeginDate
    enuEndDate
    enuLoginCookie
    enuStatus
End Enum

Public Enum enuGetHistory As Byte
    enuCookie = 1
    enuPeriodicity
    enuCompression
    enuListSymbolId
    enuCount
    enuBeginDate
    enuEndDate
    enuTrHeight
    enuTrRadius
    enuTrBodyColor
    enuTrRoofColor
    enuTrClockLeading
    enuTrClockTrend
    enuLoginCookie
    enuStatus
End Enum

Public Enum enuAddRemPC As Byte
    enuPeriodicity = 1
    enuCompression
    enuLoginCookie
    enuStatus
End Enum

Public Enum enuAddRemList As Byte
    enuList = 1
    enuLoginCookie
    enuStatus
End Enum

Public Enum enuAddRemTransform As Byte
    enuCount = 1
    enuListTransform
    enuLoginCookie
    enuStatus
End Enum

''' <summary>
''' Members 1 to 6 line up with the field order of tTransformSettings and, shifted down by one, with
''' enuMeasuredItem enuHeight (0) to enuClockTrend (5).
''' </summary>
Public Enum enuSetTransform As Byte
    'sequence for Transform item and update mask, each bit maps to its value
    enuHeight = 1
    enuRadius     'bit number 2
    enuBodyColor  'bit number 3
    enuRoofColor  'bit number 4
    enuClockLeading  'bit number 5
    enuClockTrend    'bit number 6
    enuLoginCookie
    enuStatus
End Enum

'Performance counters and category types
Public Enum enuCounterTypes    As Integer
    ''' <summary>
    ''' Implicitly numbered from 0, so NumberOfItems32 is 0 and CountPerTimeInterval64 is 10.
    ''' </summary>
    NumberOfItems32
    NumberOfItems64
    NumberOfItemsHEX32
    NumberOfItemsHEX64
    AverageTimer32
    AverageCount64
    RateOfCountsPerSecond32
    RateOfCountsPerSecond64
    ElapsedTime
    CountPerTimeInterval32
    CountPerTimeInterval64
End Enum

Public Enum enuEventClass As Integer
    enuNormal = 0
    enuWarning = 1
    enuFatal = 2
End Enum

Public Enum enuEventCategory As Short
    enuSystem = 0
    enuCommunication = 1
    enuSecurity = 2
    enuOther = 3
End Enum

Public Enum enuStatusMessage As Byte
    enuMessage = 1
End Enum

Public Enum enuSymbolQuote As Byte
    enuSymbolId = 1
    enuSymbolExchange
    enuLastTradeTime
    enuOpen
    enuHigh
    enuLow
    enuLast
    enuVolume
    enuOpenInt
    enuPrevClose
    enuNetChange
    enu52High
    enu52Low
    enuAsk
    enuAskSize
    enuAskExchange
    enuBid
    enuBidSize
    enuBidExchange
End Enum

Public Enum enuSymbolTrade As Byte
    enuSymbolId = 1
    enuNumTrades
    enuListTradeTime
    enuListTradePrice
    enuListTradeSize
    enuListDayVolume
End Enum

''' <summary>
''' enuFirst aliases enuAcceleration at 0, and enuCount lands on 16, one past enuVolumeChange.
''' Iterating enuFirst to enuCount - 1 therefore visits all 16 measures, and new measures belong
''' before enuCount to keep that range right.
''' </summary>
Public Enum enuMeasure As Integer
    enuInvalid = -1
    enuFirst = 0
    enuAcceleration = 0
    enuDirectionST
    enuDirectionMT
    enuDirection
    enuNetPercent
    enuNetPercentBar
    enuNetPercentSession
    enuReversalST
    enuReversalMT
    enuReversalLT
    enuTrendST
    enuTrendMT
    enuTrendLT
    enuVelocity
    enuVolatilityBreak
    enuVolumeChange
    enuCount
End Enum

''' <summary>
''' Same first/count pattern: enuFirst equals enuHeight (0), enuCount is 6, one past enuClockTrend,
''' and enuInvalid (-1) lies outside that range.
''' </summary>
Public Enum enuMeasuredItem As Integer
    enuInvalid = -1
    enuFirst = 0
    enuHeight = 0
    enuRadius
    enuBodyColor
    enuRoofColor
    enuClockLeading
    enuClockTrend
    enuCount
End Enum

''' <summary>
''' Only enuNoError has an explicit value; the rest count up from it to
''' enuOmniVestServerNotAvailable at 29, so existing codes stay stable only if new members are
''' appended.
''' </summary>
Public Enum enuNSError As Integer
    enuNoError = 0
    enuNotInitialized
    enuUserAbort
    enuServerNotAvailable
    enuDistrServerNotAvailable
    enuHistServerNotAvailable
    enuServerBusy
    enuInvalidUserPassword
    enuInvalidCookie
    enuAccountViolation
    enuAccessDenied
    enuNotEntitled
    enuInvalidSymbol
    enuTooManySymbols
    enuTimeout
    enuWinSock
    enuOutOfMemory
    enuSystemException
    enuParsingError
    enuInvalidPC
    enuNoDataAvailable
    enuConfigError
    enuNotConnected
    enuBadData
    enuInvalidArgument
    enuServerDisconnect
    enuUnknown
    enuInternetError
    enuMarketScansServerNotAvailable
    enuOmniVestServerNotAvailable
End Enum

''' <summary>
''' enuFirst aliases the first list at 0 and enuCount is 12, one past enuUser, so enuFirst through
''' enuCount - 1 spans the 12 lists.
''' </summary>
Public Enum enuScanList As Integer
    enuInvalid = -1
    enuFirst = 0
    enuGALVEVAN100 = 0
    enuGALVEVAN500
    enuGALVEVAN1000
    enuDOW30
    enuNASD100
    enuSP100
    enuSP500
    enuIndexes
    enuFutures
    enuAllLists
    enuWholeMarket
    enuUser
    enuCount
End Enum

''' <summary>
''' 1 and 2 are separate bits and 255 has all eight low bits set, so it includes both of them.
''' </summary>
Public Enum enuScanService As Integer
    enuGeometry = 1
    enuPatterns = 2
    enuAll = 255
End Enum

''' <summary>
''' No member is 0, so the default value of an unset variable of this type matches neither
''' enuInvalid nor any server kind.
''' </summary>
Public Enum enuServerType As Integer
    enuInvalid = -1
    enuGateway = 1
    enuDistribution
    enuCalculation
    enuHistory
    enuDataStream
End Enum

#End Region


    ''' <summary>
    ''' Dim members of a Structure are Public, so all five fields are as accessible as tGeometry's
    ''' explicitly Public ones.
    ''' </summary>
    Public Structure tSymbolClock
        Dim lSymbolId As Integer
        Dim nPeriodicity As Byte
        Dim nCompression As Byte
        Dim fClockLeading As Single
        Dim fClockTrend As Single
    End Structure

    ''' <summary>
    ''' Only the five geometry values pass through Pack/Unpack; lSymbolId, nPeriodicity and
    ''' nCompression are never written or read by them. The packed form keeps magnitudes 0-255 for
    ''' nHeight and nTrailHeight plus a sign each, 4 bits of byRadius, and 5 bits each of
    ''' byBodyColor and byRoofColor.
    ''' </summary>
    Public Structure tGeometry
        Public lSymbolId As Integer
        Public nPeriodicity As Byte
        Public nCompression As Byte
        Public nHeight As Short
        Public nTrailHeight As Short
        Public byRadius As Byte
        Public byBodyColor As Byte
        Public byRoofColor As Byte
        ''' <summary>
        ''' True only when all five packed geometry values are zero; the identity fields are
        ''' ignored. The non-short-circuit And evaluates every comparison, and if an accepted
        ''' exception is caught the property returns its default, False.
        ''' </summary>
        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Dim sNativeStackTrace As String
                sNativeStackTrace = String.Empty

                Try
                    IsEmpty = nHeight = 0 And nTrailHeight = 0 And byRadius = 0 And byBodyColor = 0 And _
                              byRoofColor = 0
                Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackTrace)
                    ' The When filter runs before the stack unwinds. Exceptions it rejects
                    ' propagate to the caller untouched, while accepted ones are logged here and
                    ' swallowed; the same pattern repeats in every method below.
                    LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
                End Try
            End Get
        End Property
        ''' <summary>
        ''' Writes four bytes, abyData(nStartIndex) to nStartIndex + 3, from this instance's fields;
        ''' the array must have that much room. Example: nHeight -200, nTrailHeight 130, byRadius 5,
        ''' byBodyColor 13 and byRoofColor 7 pack to 200, &amp;H82, &amp;H55, &amp;H67.
        ''' </summary>
        Public Sub Pack(ByRef abyData() As Byte, ByVal nStartIndex As Integer)
            Dim nAbsHeight As Short
            Dim nAbsTrailHeight As Short
            Dim byHeightSign As Byte
            Dim byTrailHeightSign As Byte
            Dim sNativeStackTrace As String
            sNativeStackTrace = String.Empty

            Try
                ' Heights are stored as a magnitude plus a separate &H80 sign bit rather than
                ' two's complement; the nHeight sign goes into byte 1 and the nTrailHeight sign
                ' into byte 2.
                If nHeight < 0 Then
                    nAbsHeight = -nHeight
                    byHeightSign = &H80
                Else
                    nAbsHeight = nHeight
                End If

                If nTrailHeight < 0 Then
                    nAbsTrailHeight = -nTrailHeight
                    byTrailHeightSign = &H80
                Else
                    nAbsTrailHeight = nTrailHeight
                End If


                ' Only the low 8 bits of the height magnitude survive, so a magnitude of 300 would
                ' be stored as 44.
                abyData(nStartIndex) = nAbsHeight And &HFF
                ' And binds tighter than Or, so the height sign takes bit 7 and the low 7 bits of
                ' the trail-height magnitude fill bits 0-6; 130 (&H82) contributes 2 here.
                abyData(nStartIndex + 1) = byHeightSign Or nAbsTrailHeight And &H7F
                ' Packs the trail-height sign into bit 7 and trail-height bit 7 moved down to bit
                ' 6 (&H80 / 2 = &H40). The radius low 4 bits shift into bits 2-5 via *4, and body
                ' color bits 0-1 stay in bits 0-1. With radius 5 and body color 13: 0 Or &H40 Or
                ' 20 Or 1 = &H55.
                abyData(nStartIndex + 2) = byTrailHeightSign Or CByte((nAbsTrailHeight And &H80) / 2) Or _
                    (byRadius And 15) * 4 Or byBodyColor And 3
                ' Body color bits 2-4 (mask 28) move up three places into bits 5-7 via *8, and
                ' roof color fills bits 0-4; body 13 gives 12 * 8 = 96, Or 7 = &H67.
                abyData(nStartIndex + 3) = (byBodyColor And 28) * 8 Or byRoofColor
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            End Try
        End Sub

        ''' <summary>
        ''' Reverses Pack into this instance's fields, so reading &amp;HC8, &amp;H82, &amp;H55,
        ''' &amp;H67 restores -200, 130, 5, 13 and 7. Because tGeometry is a value type, calling
        ''' this on a copy, such as an item read from a collection, updates only that copy.
        ''' </summary>
        Public Sub Unpack(ByRef abyData() As Byte, ByVal nStartIndex As Integer)
            Dim byHeight As Byte
            Dim byHeightSign As Byte
            Dim byTrailHeightSign As Byte
            Dim byTempBodyColor As Byte
            Dim sNativeStackTrace As String
            sNativeStackTrace = String.Empty

            Try
                'first byte - low 8 bits of nHeight
                byHeight = abyData(nStartIndex)
                'second byte: 1 sign bit, 7 low bits of nTrailHeight
                byHeightSign = abyData(nStartIndex + 1)
                'third byte: the sign bit, bit 8 of nTrailHeight, 4 bits radius, last 2 bits body color
                byTrailHeightSign = abyData(nStartIndex + 2)
                'fourth byte: bits1-3 remaining body color, last 5 for roof color
                byTempBodyColor = abyData(nStartIndex + 3)

                ' The magnitude comes straight from byte 0 (0-255); the sign is bit 7 of byte 1,
                ' which Option Strict Off lets the If treat as nonzero-is-True.
                nHeight = byHeight
                If byHeightSign And &H80 Then
                    nHeight = -nHeight
                End If
                ' Bit 6 of byte 2 times 2 restores trail-height bit 7, added to byte 1's low seven
                ' bits: &H40 * 2 + 2 = 130.
                nTrailHeight = (byTrailHeightSign And &H40) * 2 + (byHeightSign And &H7F)
                If byTrailHeightSign And &H80 Then
                    nTrailHeight = -nTrailHeight
                End If

                ' The masked value is a multiple of 4, so the floating division by 4 is exact
                ' before it is stored in the Byte: &H14 / 4 = 5.
                byRadius = (byTrailHeightSign And &H3C) / 4
                ' Byte 3 bits 5-7 divided by 8 give body color bits 2-4, plus byte 2's low two
                ' bits: &H60 / 8 + 1 = 13.
                byBodyColor = (byTempBodyColor And &HE0) / 8 + (byTrailHeightSign And &H3)
                byRoofColor = byTempBodyColor And 31
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            End Try
        End Sub

        ''' <summary>
        ''' Same layout and steps as the instance Pack, reading from tyGeometry; it is passed ByRef
        ''' but the method only reads it.
        ''' </summary>
        Public Shared Sub Pack(ByRef tyGeometry As tGeometry, ByRef abyData() As Byte, ByVal nStartIndex As Integer)
            Dim nAbsHeight As Short
            Dim nAbsTrailHeight As Short
            Dim byHeightSign As Byte
            Dim byTrailHeightSign As Byte
            Dim sNativeStackTrace As String
            sNativeStackTrace = String.Empty

            Try
                If tyGeometry.nHeight < 0 Then
                    nAbsHeight = -tyGeometry.nHeight
                    byHeightSign = &H80
                Else
                    nAbsHeight = tyGeometry.nHeight
                End If

                If tyGeometry.nTrailHeight < 0 Then
                    nAbsTrailHeight = -tyGeometry.nTrailHeight
                    byTrailHeightSign = &H80
                Else
                    nAbsTrailHeight = tyGeometry.nTrailHeight
                End If


                abyData(nStartIndex) = nAbsHeight And &HFF
                abyData(nStartIndex + 1) = byHeightSign Or nAbsTrailHeight And &H7F
                abyData(nStartIndex + 2) = byTrailHeightSign Or CByte((nAbsTrailHeight And &H80) / 2) Or _
                    (tyGeometry.byRadius And 15) * 4 Or tyGeometry.byBodyColor And 3
                abyData(nStartIndex + 3) = (tyGeometry.byBodyColor And 28) * 8 Or tyGeometry.byRoofColor
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            End Try

        End Sub

        ''' <summary>
        ''' Same decoding as the instance Unpack, written into the caller's variable through ByRef;
        ''' its lSymbolId, nPeriodicity and nCompression keep their previous values.
        ''' </summary>
        Public Shared Sub Unpack(ByRef abyData() As Byte, ByVal nStartIndex As Integer, _
                    ByRef tyGeometry As tGeometry)
            Dim byHeight As Byte
            Dim byHeightSign As Byte
            Dim byTrailHeightSign As Byte
            Dim byBodyColor As Byte
            Dim sNativeStackTrace As String
            sNativeStackTrace = String.Empty

            Try
                'first byte - low 8 bits of nHeight
                byHeight = abyData(nStartIndex)
                'second byte: 1 sign bit, 7 low bits of nTrailHeight
                byHeightSign = abyData(nStartIndex + 1)
                'third byte: the sign bit, bit 8 of nTrailHeight, 4 bits radius, last 2 bits byBodyColor
                byTrailHeightSign = abyData(nStartIndex + 2)
                'fourth byte: bits1-3 remaining body color, last 5 for roof color
                byBodyColor = abyData(nStartIndex + 3)

                tyGeometry.nHeight = byHeight
                If byHeightSign And &H80 Then
                    tyGeometry.nHeight = -tyGeometry.nHeight
                End If
                tyGeometry.nTrailHeight = (byTrailHeightSign And &H40) * 2 + (byHeightSign And &H7F)
                If byTrailHeightSign And &H80 Then
                    tyGeometry.nTrailHeight = -tyGeometry.nTrailHeight
                End If

                tyGeometry.byRadius = (byTrailHeightSign And &H3C) / 4
                tyGeometry.byBodyColor = (byBodyColor And &HE0) / 8 + (byTrailHeightSign And &H3)
                tyGeometry.byRoofColor = byBodyColor And 31
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            End Try

        End Sub

        ''' <summary>
        ''' Same layout from loose values, for callers holding no tGeometry; the three Pack
        ''' overloads and three Unpack overloads each repeat the bit arithmetic, so a layout change
        ''' must be made in all six.
        ''' </summary>
        Public Shared Sub Pack(ByVal nHeight As Short, ByVal nTrailHeight As Short, ByVal byRadius As Byte, _
                            ByVal byBodyColor As Byte, ByVal byRoofColor As Byte, ByRef abyData() As Byte, _
                            ByVal nStartIndex As Integer)

            Dim nAbsHeight As Short
            Dim nAbsTrailHeight As Short
            Dim byHeightSign As Byte
            Dim byTrailHeightSign As Byte
            Dim sNativeStackTrace As String
            sNativeStackTrace = String.Empty

            Try
                If nHeight < 0 Then
                    nAbsHeight = -nHeight
                    byHeightSign = &H80
                Else
                    nAbsHeight = nHeight
                End If

                If nTrailHeight < 0 Then
                    nAbsTrailHeight = -nTrailHeight
                    byTrailHeightSign = &H80
                Else
                    nAbsTrailHeight = nTrailHeight
                End If


                abyData(nStartIndex) = nAbsHeight And &HFF
                abyData(nStartIndex + 1) = byHeightSign Or nAbsTrailHeight And &H7F
                abyData(nStartIndex + 2) = byTrailHeightSign Or CByte((nAbsTrailHeight And &H80) / 2) Or _
                    (byRadius And 15) * 4 Or byBodyColor And 3
                abyData(nStartIndex + 3) = (byBodyColor And 28) * 8 Or byRoofColor
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            End Try
        End Sub

        ''' <summary>
        ''' Decodes into the five ByRef outputs with the same arithmetic as the other Unpack
        ''' overloads; if an accepted exception is caught, outputs already assigned keep their new
        ''' values.
        ''' </summary>
        Public Shared Sub Unpack(ByRef abyData() As Byte, ByVal nStartIndex As Integer, ByRef nHeight As Short, _
        ByRef nTrailHeight As Short, ByRef byRadius As Byte, ByRef byBodyColor As Byte, ByRef byRoofColor As Byte)
            Dim byHeight As Byte
            Dim byHeightSign As Byte
            Dim byTrailHeightSign As Byte
            Dim byTempBodyColor As Byte
            Dim sNativeStackTrace As String
            sNativeStackTrace = String.Empty

            Try
                'first byte - low 8 bits of nHeight
                byHeight = abyData(nStartIndex)
                'second byte: 1 sign bit, 7 low bits of nTrailHeight
                byHeightSign = abyData(nStartIndex + 1)
                'third byte: the sign bit, bit 8 of nTrailHeight, 4 bits radius, last 2 bits byTempBodyColor
                byTrailHeightSign = abyData(nStartIndex + 2)
                'fourth byte: bits1-3 remaining body color, last 5 for roof color
                byTempBodyColor = abyData(nStartIndex + 3)

                nHeight = byHeight
                If byHeightSign And &H80 Then
                    nHeight = -nHeight
                End If
                nTrailHeight = (byTrailHeightSign And &H40) * 2 + (byHeightSign And &H7F)
                If byTrailHeightSign And &H80 Then
                    nTrailHeight = -nTrailHeight
                End If

                byRadius = (byTrailHeightSign And &H3C) / 4
                byBodyColor = (byTempBodyColor And &HE0) / 8 + (byTrailHeightSign And &H3)
                byRoofColor = byTempBodyColor And 31
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            End Try

        End Sub

    End Structure

    Public Structure tListClock

        Dim nListId As enuScanList
        Dim nPeriodicity As Byte
        Dim nCompression As Byte
        Dim fClockTrend As Single
        Dim fClockLeading As Single
        Dim fClockLeadingPositive As Single
        Dim fClockLeadingNegative As Single

        ''' <summary>
        ''' Returns twice the mean of the summed values: a sum of 3 over 4 values gives 1.5. Single
        ''' arithmetic does not throw when nNumValues is 0; it yields infinity, or NaN when the sum
        ''' is also 0.
        ''' </summary>
        Public Shared Function CalculateClockLeading(ByVal fClockLeadingSum As Single, ByVal nNumValues As Integer) As Single
            Dim sNativeStackTrace As String
            sNativeStackTrace = String.Empty

            Try
                CalculateClockLeading = fClockLeadingSum * 2.0! / CSng(nNumValues)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            End Try

        End Function

        ''' <summary>
        ''' Two-thirds of the mean: a sum of 9 over 3 values gives (9 * 2 / 3) / 3 = 2. When
        ''' nNumValues is 0, the same Single division rules apply as in CalculateClockLeading.
        ''' </summary>
        Public Shared Function CalculateClockTrend(ByVal fClockTrendSum As Single, ByVal nNumValues As Integer) As Single
            Dim sNativeStackTrace As String
            sNativeStackTrace = String.Empty

            Try
                CalculateClockTrend = (fClockTrendSum * 2.0! / 3.0!) / CSng(nNumValues)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sNativeStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeStackTrace, False)
            End Try

        End Function


    End Structure

    ''' <summary>
    ''' Field order matches enuSetTransform members 1-6 and enuMeasuredItem 0-5.
    ''' </summary>
    Public Structure tTransformSettings
        Dim byHeight As Byte          'bit number 1
        Dim byRadius As Byte          'bit number 2
        Dim byBodyColor As Byte       'bit number 3
        Dim byRoofColor As Byte       'bit number 4
        Dim byClockLeading As Byte    'bit number 5
        Dim byClockTrend As Byte      'bit number 6
    End Structure
