' Keeps one symbol's identity (index, symbol, country, exchange, type, periodicity, compression)
' together with its pattern results array and a table of per-pattern analysis dates. The
' constructor fills the identity fields, which stay read-only afterwards, and starts an empty
' statistics table. SaveAnalysisStats inserts or updates one entry per pattern name. GetStatInfo
' and DeleteStat look up that same entry, and Statistics exposes all entries.
Imports ZenveLor

Friend Class CPatternResult

#Region " Member Variables "

    Private mnSymbolIndex As Integer
    Private msSymbol As String
    Private msCountry As String
    Private msExchange As String
    Private mnSymbolType As enuSymbolType
    Private mnPeriodicity As enuPeriodicity
    Private mnCompression As Short
    ''' <summary>
    ''' The caller's array is stored by reference, so changes the caller makes to its elements later
    ''' show through Results.
    ''' </summary>
    Private matResults() As CPatternBase.TypePatternResult
    ''' <summary>
    ''' Keyed by pattern name; each value is a CPatternStatistic holding a last bar date and a last
    ''' analysis date.
    ''' </summary>
    Private mcolStats As Collections.Hashtable

#End Region

#Region " Public Methods "

    Public Sub New(ByVal nSymbolIndex As Integer, _
                            ByVal sSymbol As String, _
                            ByVal sCountry As String, _
                            ByVal sExchange As String, _
                            ByVal nSymbolType As enuSymbolType, _
                            ByVal nPeriodicity As enuPeriodicity, _
                            ByVal nCompression As Short, _
                            ByVal atResults() As CPatternBase.TypePatternResult, _
                            ByVal nNumPatterns As Integer)
        mnSymbolIndex = nSymbolIndex
        msSymbol = sSymbol
        msCountry = sCountry
        msExchange = sExchange
        mnSymbolType = nSymbolType
        mnPeriodicity = nPeriodicity
        mnCompression = nCompression
        ' nNumPatterns only sets the initial capacity, so more names can still be added; a
        ' negative value makes the Hashtable constructor throw.
        mcolStats = New Collections.Hashtable(nNumPatterns)
        matResults = atResults
    End Sub

    Public Sub SaveAnalysisStats(ByVal sPatternName As String, _
                                ByVal dLastBarDate As Date, _
                                ByVal dAnalysisDate As Date)

        Dim cStat As CPatternStatistic

        ' The Hashtable indexer returns Nothing for an unknown name, which selects the insert
        ' branch instead of raising an error.
        cStat = CType(mcolStats(sPatternName), CPatternStatistic)

        If cStat Is Nothing Then
            mcolStats.Add(sPatternName, New CPatternStatistic(sPatternName, dLastBarDate, dAnalysisDate))

        Else 'stat exists

            ' Updating the existing object in place keeps one entry per name, whereas calling Add
            ' again would throw on the duplicate key.
            cStat.LastBarDate = dLastBarDate
            cStat.LastAnalyzed = dAnalysisDate

        End If

    End Sub

    Public Sub DeleteStat(ByVal sPatternName As String)
        ' Removing a name that is not present leaves the table unchanged and raises no error.
        mcolStats.Remove(sPatternName)
    End Sub

    Public Function GetStatInfo(ByVal sPatternName As String, ByRef dLastBarDate As Date, ByRef dLastAnalyzed As Date) As Boolean
        Dim cStat As CPatternStatistic

        cStat = CType(mcolStats(sPatternName), CPatternStatistic)

        If cStat Is Nothing Then
            ' Both dates are set to MinValue on a miss, so callers that ignore the False result
            ' still get a defined value.
            dLastBarDate = Date.MinValue
            dLastAnalyzed = Date.MinValue
            Return False

        Else
            dLastBarDate = cStat.LastBarDate
            dLastAnalyzed = cStat.LastAnalyzed
            Return True

        End If
    End Function

#End Region

#Region " Public Properties "

    Public ReadOnly Property SymbolIndex() As Integer
        Get
            Return mnSymbolIndex
        End Get
    End Property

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

    Public ReadOnly Property Exchange() As String
        Get
            Return msExchange
        End Get
    End Property

    Public ReadOnly Property SymbolType() As enuSymbolType
        Get
            Return mnSymbolType
        End Get
    End Property

    Public ReadOnly Property Periodicity() As enuPeriodicity
        Get
            Return mnPeriodicity
        End Get
    End Property

    Public ReadOnly Property Compression() As Short
        Get
            Return mnCompression
        End Get
    End Property

    Public Property Results() As CPatternBase.TypePatternResult()
        Get
            Return matResults
        End Get
        Set(ByVal Value As CPatternBase.TypePatternResult())
            matResults = Value
        End Set
    End Property

    Public ReadOnly Property Statistics() As Collections.ICollection
        Get
            ' Values is a live view of the table in no fixed order; adding or removing stats while
            ' it is being enumerated makes the enumerator throw.
            Return mcolStats.Values
        End Get
    End Property
#End Region

End Class
