Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Threading
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The market map's transformation settings (the measurements behind each item's height, radius,
''' body and roof colours, and the leading and trend clocks), the colours, the clocks per
''' timeframe, and the focus-list group clocks.
''' </summary>
Partial Public Class CTransform

    ''' <summary>
    ''' The sums behind one timeframe's focus-list group clock.
    ''' </summary>
    Private Class FLGroupClock
        Public oPeriod As CPeriod
        Public fFLGroupLeading As Single
        Public fFLGroupTrend As Single
        Public nFLGroupLeadingNum As Integer
        Public nFLGroupTrendNum As Integer
        Public nFLGroupClocklColor As Integer
    End Class

    Private Const INI_SECT_TRANSFORM As String = "Transform"
    ' The full value of a colour channel (also the alpha of the clock colours).
    Private Const MAXHEIGHT As Integer = 255

    Private msName As String = String.Empty
    Private mnPeriodicity As enuPeriodicity
    Private mnCompression As Short = 1
    Private mbOffsetEnabled As Boolean
    Private mdOffsetDate As Date
    Private msHighlightSymbol As String = String.Empty
    Private mnVBAScriptUniqueID As Integer
    Private mbCalculateMaxValue As Boolean
    Private mbCalculateFLClock As Boolean
    Private mnMAXRADIUS As Integer = 100

    Private moTransformHeight As CMeasurementBase
    Private moTransformRadius As CMeasurementBase
    Private moTransformBodyColor As CMeasurementBase
    Private moTransformRoofColor As CMeasurementBase
    Private moTransformClockLeading As CMeasurementBase
    Private moTransformClockTrend As CMeasurementBase

    Private mfHeightMultiplier As Single = 1
    Private mfRadiusMultiplier As Single = 1
    Private mfBodyColorMultiplier As Single = 1
    Private mfRoofColorMultiplier As Single = 1
    Private mnBodySaturation As Integer = 100
    Private mnRoofSaturation As Integer = 100

    Private mnUpColorR As Byte
    Private mnUpColorG As Byte
    Private mnUpColorB As Byte
    Private mnMedianColorR As Byte
    Private mnMedianColorG As Byte
    Private mnMedianColorB As Byte
    Private mnDownColorR As Byte
    Private mnDownColorG As Byte
    Private mnDownColorB As Byte
    Private mnHighlightColorR As Byte
    Private mnHighlightColorG As Byte
    Private mnHighlightColorB As Byte

    ' The main timeframe's clocks, their previous step, and how many symbols went into them.
    Private mfClockTrend As Single
    Private mfClockLeading As Single
    Private mfClockLeadingPositive As Single
    Private mfClockLeadingNegative As Single
    Private mfClockTrendValue As Single
    Private mfClockLeadingValue As Single
    Private mfClockLeadingPositiveValue As Single
    Private mfClockLeadingNegativeValue As Single
    Private mfClockTrendValueOld As Single
    Private mfClockLeadingValueOld As Single
    Private mfClockLeadingPositiveValueOld As Single
    Private mfClockLeadingNegativeValueOld As Single
    Private mnClockNumSymbolsTrend As Integer
    Private mnClockNumSymbolsLeading As Integer
    Private mcolClockData As New SortedList(Of Date, Single)

    Private mcolClocks As New SortedList(Of String, CLeadingIndicator)(StringComparer.CurrentCultureIgnoreCase)
    Private moFLGroupClocks As New SortedList(Of CPeriod, FLGroupClock)
    Private mcolMultiplier As New SortedList(Of String, SortedList(Of String, Single))
    Private mcolSumMultiplier As New SortedList(Of String, Single)
    Private mcolQueuedTransforms As New List(Of String)
    Private moSyncLock As New ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion)

End Class
