Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' The state of a timeframe and its constructors, which the rest of CPeriod reads and its callers
''' use: New CPeriod(), New CPeriod(oPeriod), New CPeriod(nPeriodicity, nCompression) and
''' New CPeriod(nPeriodicity, nCompression, nBasePeriodicity, nBaseCompression, sParameters).
''' </summary>
Partial Public Class CPeriod

    ''' <summary>The text forms GetDescription produces: regular, nice case, short and extra short,
    ''' each also translated (TL).</summary>
    <Guid(enuCPeriodDescription_GUID)> _
    Public Enum enuCPeriodDescription
        enuRegular = 0
        enuRegularTL = 1
        enuNiceCase = 2
        enuNiceCaseTL = 3
        enuShort = 4
        enuShortTL = 5
        enuXShort = 6
        enuXShortTL = 7
    End Enum

    Private mnPeriodicity As enuPeriodicity
    Private mnCompression As Short
    Private mnBasePeriodicity As enuPeriodicity
    Private mnBaseCompression As Short
    Private msParameters As String = String.Empty
    Private mbAnalyzeStrategies As Boolean
    Private mbAnalyzePatterns As Boolean
    Private mnLastBars As Integer
    Private mnMinRecs As Integer
    Private mnNumBarsToLoad As Integer

    Public Sub New()
    End Sub

    ''' <summary>A plain timeframe is its own base.</summary>
    Public Sub New(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short)
        Initialize(nPeriodicity, nCompression, nPeriodicity, nCompression, String.Empty)
    End Sub

    Public Sub New(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nBasePeriodicity As enuPeriodicity, ByVal nBaseCompression As Short, ByVal sParameters As String)
        Initialize(nPeriodicity, nCompression, nBasePeriodicity, nBaseCompression, sParameters)
    End Sub

    Public Sub New(ByVal oPeriod As CPeriod)
        Initialize(oPeriod.mnPeriodicity, oPeriod.mnCompression, oPeriod.mnBasePeriodicity, oPeriod.mnBaseCompression, oPeriod.msParameters)
        mbAnalyzeStrategies = oPeriod.mbAnalyzeStrategies
        mbAnalyzePatterns = oPeriod.mbAnalyzePatterns
        mnLastBars = oPeriod.mnLastBars
        mnMinRecs = oPeriod.mnMinRecs
        mnNumBarsToLoad = oPeriod.mnNumBarsToLoad
    End Sub

    ''' <summary>How many bars to load for this timeframe (0: the default).</summary>
    Public Property NumBarsToLoad() As Integer Implements IPeriod.NumBarsToLoad
        Get
            Return mnNumBarsToLoad
        End Get
        Set(ByVal nNumBars As Integer)
            mnNumBarsToLoad = nNumBars
        End Set
    End Property
End Class
