Imports ZenveLor
Imports VelnoMex

''' <summary>
''' A made daily stock, MADE on NASDAQ, over the pattern tests' made series: its trade period is
''' the program's (the exchange manager's daily period), its profit data the program's, and the
''' point-and-figure chart the patterns ask for is the indicator library's calculation on its bars,
''' with the parameters the pattern asks for.
''' </summary>
Public Class CMadeSymbol
    Inherits CMadeDP

    Private ReadOnly moPeriod As New CPeriod
    Private moProfitData As IProfitData = New CProfitData With {.SymbolType = enuSymbolType.enuSymbolTypeStock, .PriceFactor = 1}

    Public Sub New(ByVal aafOHLC()() As Single)
        MyBase.New(aafOHLC)
        moPeriod.Initialize(enuPeriodicity.enuPeriodDaily, 1, enuPeriodicity.enuPeriodDaily, 1, "")
    End Sub

    Public Overrides Function GetDPCalculation(ByVal nType As enuDPCalculationType, ByVal nTerm As enuTerm, ByRef afParam() As Single) As CCalculationsBase
        If nType <> enuDPCalculationType.enuDPCalculationTypePointAndFigure Then Throw New NotSupportedException()
        Dim oCalc As New VTIndi110.CCalc_PointAndFigure
        For i As Integer = 0 To afParam.Length - 1
            oCalc.ParameterValue(i) = afParam(i)
        Next
        oCalc.Calculate(Me, 0)
        Return oCalc
    End Function

    Public Overrides ReadOnly Property Symbol() As String
        Get
            Return "MADE"
        End Get
    End Property
    Public Overrides ReadOnly Property Country() As String
        Get
            Return "US"
        End Get
    End Property
    Public Overrides ReadOnly Property Exchange() As String
        Get
            Return "NASDAQ"
        End Get
    End Property
    Public Overrides ReadOnly Property SymbolType() As enuSymbolType
        Get
            Return enuSymbolType.enuSymbolTypeStock
        End Get
    End Property
    Public Overrides ReadOnly Property Periodicity() As enuPeriodicity
        Get
            Return enuPeriodicity.enuPeriodDaily
        End Get
    End Property
    Public Overrides ReadOnly Property Compression() As Short
        Get
            Return 1
        End Get
    End Property
    Public Overrides ReadOnly Property Period() As IPeriod
        Get
            Return moPeriod
        End Get
    End Property
    Public Overrides Property TBO(ByVal nRec As Integer) As Integer
        Get
            Return ArrTBO(nRec)
        End Get
        Set(ByVal Value As Integer)
            Throw New NotSupportedException()
        End Set
    End Property
    Public Overrides ReadOnly Property TradePeriodPC() As INSTradePeriodPC
        Get
            Return CProfile.GetDefaultTP(enuPeriodicity.enuPeriodDaily, 1)
        End Get
    End Property
    Public Overrides Property ProfitData() As IProfitData
        Get
            Return moProfitData
        End Get
        Set(ByVal Value As IProfitData)
            moProfitData = Value
        End Set
    End Property
End Class
