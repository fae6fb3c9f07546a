Imports ZenveLor

''' <summary>
''' The point-and-figure chart of a made series, worked out by hand: each column runs from its
''' first bar up to the next column's first bar, and every bar in a column adds one box to it.
''' </summary>
Public Class CMadePnF
    Inherits CCalculationsBase

    Private ReadOnly matColumns() As CPNFColumn
    Private ReadOnly matBoxes() As CPNFBox

    ''' <summary>Columns as pairs of direction and first bar; nNumBars ends the last one.</summary>
    Public Sub New(ByVal nNumBars As Integer, ByVal ParamArray aoColumns() As Object)
        Dim lstBoxes As New List(Of CPNFBox), lstColumns As New List(Of CPNFColumn)
        For c As Integer = 0 To aoColumns.Length - 1 Step 2
            Dim nFirst As Integer = CInt(aoColumns(c + 1))
            Dim nNext As Integer = If(c + 3 < aoColumns.Length, CInt(aoColumns(c + 3)), nNumBars)
            Dim oColumn As New CPNFColumn With {.nDirection = CType(aoColumns(c), enuDirection), .nFirstBoxIndex = lstBoxes.Count, .nPriceIndex = nFirst, .nPriceIndexNextCol = nNext, .nNumBoxes = nNext - nFirst}
            For nBar As Integer = nFirst To nNext - 1
                lstBoxes.Add(New CPNFBox With {.nBox = lstBoxes.Count, .nColumn = lstColumns.Count, .nBoxColIndex = nBar - nFirst, .nDirection = oColumn.nDirection, .nPriceIndex = nBar, .nPriceIndexNextBox = nBar + 1})
            Next
            oColumn.nLastBoxIndex = lstBoxes.Count - 1
            lstColumns.Add(oColumn)
        Next
        matColumns = lstColumns.ToArray()
        matBoxes = lstBoxes.ToArray()
    End Sub

    Public Overrides Function ArrayType(ByVal nArrayIndex As Integer) As enumCalculationArrayType
        Throw New NotImplementedException()
    End Function

    Public Overrides Function ArrayDateData(ByVal nArrayIndex As Integer) As Date()
        Throw New NotImplementedException()
    End Function

    Public Overrides Function ArrayIntegerData(ByVal nArrayIndex As Integer) As Integer()
        Throw New NotImplementedException()
    End Function

    Public Overrides ReadOnly Property ArrayName(ByVal nArrayIndex As Short) As String
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides ReadOnly Property ArrayNumRec(ByVal nArrayIndex As Short) As Integer
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides Function ArraySingleData(ByVal nArrayIndex As Integer) As Single()
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub Calculate(ByVal oDP As COTDPBase, ByVal lStartRec As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function Clone() As CCalculationsBase
        Throw New NotImplementedException()
    End Function

    Public Overrides Property DateData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Date
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal Value As Date)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides Property IntegerData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Integer
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal Value As Integer)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides ReadOnly Property NumArrays() As Short
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides ReadOnly Property NumParameters() As Short
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides Property ParameterValue(ByVal nIndex As Integer) As Single
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal Value As Single)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides ReadOnly Property ParameterValueDefault(ByVal nIndex As Integer) As Single
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides Sub PointAndFigureData(ByRef atColumns() As CPNFColumn, ByRef nNumColumns As Integer, ByRef atBoxes() As CPNFBox, ByRef nNumBoxes As Integer, ByRef afData()() As Single)
        atColumns = matColumns : nNumColumns = matColumns.Length
        atBoxes = matBoxes : nNumBoxes = matBoxes.Length
        afData = Nothing
    End Sub

    Public Overrides Function WildersPivotData(ByVal nRec As Integer, ByRef nPivotType As Integer, ByRef fNewPivot As Single, ByRef nNewPivotBar As Integer, ByRef anLowBar() As Integer, ByRef afLowPivot() As Single, ByRef anHighBar() As Integer, ByRef afHighPivot() As Single, ByRef bSignalOK As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overrides Sub SetArrayDateData(ByVal nArrayIndex As Short, ByRef adData() As Date)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Sub SetArrayIntegerData(ByVal nArrayIndex As Short, ByRef anData() As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Sub SetArraySingleData(ByVal nArrayIndex As Short, ByRef afData() As Single)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Sub SetTrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer, ByRef nData As tTrendLine)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Property SingleData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Single
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal Value As Single)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides Property Term() As enuTerm
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal Value As enuTerm)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides Function TrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer) As tTrendLine
        Throw New NotImplementedException()
    End Function

    Public Overrides ReadOnly Property TrendLineDataByRecord(ByVal bUpper As Boolean, ByVal lRec As Integer) As tTrendLine
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides Property StringValue(ByVal nParam As Integer) As String
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal Value As String)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides Property BooleanValue(ByVal nParam As Integer) As Boolean
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal Value As Boolean)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides Property DateValue(ByVal nParam As Integer) As Date
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal Value As Date)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides Property DoubleValue(ByVal nParam As Integer) As Double
        Get
            Throw New NotImplementedException()
        End Get
        Set(ByVal Value As Double)
            Throw New NotImplementedException()
        End Set
    End Property

    Public Overrides ReadOnly Property UniqueID() As String
        Get
            Throw New NotImplementedException()
        End Get
    End Property

    Public Overrides ReadOnly Property UpdateOrder() As Integer
        Get
            Throw New NotImplementedException()
        End Get
    End Property

End Class
