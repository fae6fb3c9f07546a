Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices

''' <summary>
''' Abstract base for an indicator calculation. MarshalByRefObject lets instances be used across
''' application domains through a proxy. IComparer and IComparable let calculations be ordered and
''' matched by name, settings and results.
''' </summary>
Public MustInherit Class CCalculationsBase
    Inherits MarshalByRefObject
    Implements INSCalculations
    Implements IComparable
    Implements IComparer

#Region "Public enums"

    ''' <summary>
    ''' The fixed Guid gives the enum a stable identity for COM interop.
    ''' </summary>
    <Guid("594C2245-CA26-4E99-906A-0F358819E62E")> _
    Public Enum enumCalculationArrayType
        enuInteger
        enuSingle
        enuTrendline 'Trendline data
        enuPointAndFigure 'P&F data
        ''' <summary>
        ''' CompareArrays compares date arrays by length, then element by element.
        ''' </summary>
        enuDate
    End Enum

    ''' <summary>
    ''' The slots of an equity-curve calculation (090 CCalc_EquityCurve, filled by 096 CEquity):
    ''' the dates, the equity and the percent invested, and the BooleanValue that tells whether the
    ''' run met its constraints.
    ''' </summary>
    Public Const EQUITY As Short = 0
    Public Const COMPARATIVE As Short = 1
    Public Const CALCULATION As Short = 2
    Public Const ISCALCULATED As Short = 1

    ''' <summary>
    ''' The two arrays of a zigzag (pivot point) calculation: the high turning points, then the low
    ''' ones (090 CCalc_DPZigZags; 084 CDP reads the pivot before a date from them).
    ''' </summary>
    Public Enum ePoints
        HighTurningPoint = 0
        LowTurningPoint = 1
    End Enum

#End Region

#Region "Public properties and functions"

    ''' <summary>
    ''' The base returns Nothing; overrides supply the values.
    ''' </summary>
    Public Overridable ReadOnly Property OptionCurvesValues() As Single()
        Get
            Dim sStackTrace As String = String.Empty
            ' The exception filter runs before the stack unwinds, while
            ' Marshal.GetExceptionPointers still describes the fault; it also fills sStackTrace.
            ' If it returns False the exception propagates.
            Try
                Return Nothing
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The base keeps nothing: Set discards the value and Get returns an uninitialized
    ''' TypeOptionCurvesInfo.
    ''' </summary>
    Public Overridable Property OptionCurveSettings() As TypeOptionCurvesInfo
        Get
            Dim sStackTrace As String = String.Empty
            Dim tSettings As TypeOptionCurvesInfo
            Try
                Return tSettings
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
            End Try
        End Get
        Set(ByVal value As TypeOptionCurvesInfo)
        End Set
    End Property

    ''' <summary>
    ''' Compare dispatches on this for every index from 0 to NumArrays - 1, so it must return an
    ''' enum value for each of them.
    ''' </summary>
    Public MustOverride Function ArrayType(ByVal nArrayIndex As Integer) As enumCalculationArrayType

    Public MustOverride Function ArrayDateData(ByVal nArrayIndex As Integer) As Date()
    Public MustOverride Function ArrayIntegerData(ByVal nArrayIndex As Integer) As Integer()
    Public MustOverride ReadOnly Property ArrayName(ByVal nArrayIndex As Short) As String Implements INSCalculations.ArrayName
    Public MustOverride ReadOnly Property ArrayNumRec(ByVal nArrayIndex As Short) As Integer Implements INSCalculations.ArrayNumRec
    Public MustOverride Function ArraySingleData(ByVal nArrayIndex As Integer) As Single()
    Public MustOverride Sub Calculate(ByVal oDP As COTDPBase, ByVal lStartRec As Integer)
    Public MustOverride Function Clone() As CCalculationsBase
    Public MustOverride Property DateData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Date Implements INSCalculations.DateData
    Public MustOverride Property IntegerData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Integer Implements INSCalculations.IntegerData
    Public MustOverride ReadOnly Property Name() As String Implements INSCalculations.Name
    Public MustOverride ReadOnly Property NumArrays() As Short Implements INSCalculations.NumArrays
    Public MustOverride ReadOnly Property NumParameters() As Short Implements INSCalculations.NumParameters
    Public MustOverride Property ParameterValue(ByVal nIndex As Integer) As Single Implements INSCalculations.ParameterValue
    Public MustOverride ReadOnly Property ParameterValueDefault(ByVal nIndex As Integer) As Single

    Public MustOverride Sub PointAndFigureData(ByRef atColumns() As CPNFColumn, ByRef nNumColumns As Integer, ByRef atBoxes() As CPNFBox, ByRef nNumBoxes As Integer, ByRef afData()() As Single)
    'Description:
    '-----------
    'For a P&F chart, calculation array contains:
    'Array(0) = array with BoxCoordinatesType type elements
    'Array(1) = array with Box type elements
    'Array(2) = array with column data for each column with
    '                nFirstBox, nLastBox fields pointing to the Array(1) array.

    'Parameters:
    '----------
    '-atColumns - array with column data for each column with
    '               nFirstBox, nLastBox fields pointing to the atBoxes array.
    '-nNumColumns - index of last element in atColumns array, 0 based.
    '-atBoxes
    '-nNumBoxes- index of last element in atBoxes array, 0 based.
    '-Array(0) = coordinates of each of the boxes as calculated at the nEndDate or
    '           last bar in the chart - BoxCoordinatesType data, combined
    '           for the chart with multiple P&F data.
    'NOTE: []Array(0) is not guaranteed to be in any specific order, it is just linear combined array of all boxes
    '           that are "on" the screen

    Public MustOverride Function WildersPivotData(ByVal nRec As Integer, ByRef nPivotType As Integer, ByRef fNewPivot As Single, ByRef nNewPivotBar As Integer, ByRef anLowBar() As Integer, ByRef afLowPivot() As Single, ByRef anHighBar() As Integer, ByRef afHighPivot() As Single, ByRef bSignalOK As Boolean) As Boolean

    Public MustOverride Sub SetArrayDateData(ByVal nArrayIndex As Short, ByRef adData() As Date)
    Public MustOverride Sub SetArrayIntegerData(ByVal nArrayIndex As Short, ByRef anData() As Integer)
    Public MustOverride Sub SetArraySingleData(ByVal nArrayIndex As Short, ByRef afData() As Single)
    Public MustOverride Sub SetTrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer, ByRef nData As tTrendLine) Implements INSCalculations.SetTrendLineData

    Public MustOverride Property SingleData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Single Implements INSCalculations.SingleData

    Public MustOverride Property Term() As enuTerm Implements INSCalculations.Term

    'Should return uninitialized structure if tTrendLine.nStart is 0 if trendline does not exist in record
    Public MustOverride Function TrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer) As tTrendLine Implements INSCalculations.TrendLineData

    Public MustOverride ReadOnly Property TrendLineDataByRecord(ByVal bUpper As Boolean, ByVal lRec As Integer) As tTrendLine Implements INSCalculations.TrendLineDataByRecord

    Public MustOverride Property StringValue(ByVal nParam As Integer) As String
    Public MustOverride Property BooleanValue(ByVal nParam As Integer) As Boolean
    Public MustOverride Property DateValue(ByVal nParam As Integer) As Date
    Public MustOverride Property DoubleValue(ByVal nParam As Integer) As Double

    Public MustOverride ReadOnly Property UniqueID() As String Implements INSCalculations.UniqueID

    Public MustOverride ReadOnly Property UpdateOrder() As Integer Implements INSCalculations.UpdateOrder

#End Region

#Region "Implements INSCalculations"

    ''' <summary>
    ''' The interface members take Short indexes, which widen to Integer and forward to the
    ''' overridable members, so derived classes implement only the Integer versions.
    ''' </summary>
    Private Function INSCalculations_ArrayDateData(ByVal nArrayIndex As Short) As Date() Implements INSCalculations.ArrayDateData
        Return ArrayDateData(nArrayIndex)
    End Function

    Private Function INSCalculations_ArrayIntegerData(ByVal nArrayIndex As Short) As Integer() Implements INSCalculations.ArrayIntegerData
        Return ArrayIntegerData(nArrayIndex)
    End Function

    Private Function INSCalculations_ArraySingleData(ByVal nArrayIndex As Short) As Single() Implements INSCalculations.ArraySingleData
        Return ArraySingleData(nArrayIndex)
    End Function

    ''' <summary>
    ''' Option Strict Off lets oDP narrow from IOTDP to COTDPBase at run time; an IOTDP that is not
    ''' a COTDPBase raises InvalidCastException.
    ''' </summary>
    Private Sub INSCalculations_Calculate(ByVal oDP As IOTDP, ByVal lStartRec As Integer) Implements INSCalculations.Calculate
        Calculate(oDP, lStartRec)
    End Sub

    ''' <summary>
    ''' Clone returns CCalculationsBase, which converts to INSCalculations because the class
    ''' implements it.
    ''' </summary>
    Private Function INSCalculations_Clone() As INSCalculations Implements INSCalculations.Clone
        Return Clone()
    End Function

    Private Sub INSCalculations_PointAndFigureData(ByRef atColumns() As CPNFColumn, ByRef nNumColumns As Integer, ByRef atBoxes() As CPNFBox, ByRef nNumBoxes As Integer, ByRef afData()() As Single) Implements INSCalculations.PointAndFigureData
        PointAndFigureData(atColumns, nNumColumns, atBoxes, nNumBoxes, afData)
    End Sub

    Private Sub INSCalculations_SetArrayDateData(ByVal nArrayIndex As Short, ByRef adData() As Date) Implements INSCalculations.SetArrayDateData
        SetArrayDateData(nArrayIndex, adData)
    End Sub

    Private Sub INSCalculations_SetArrayIntegerData(ByVal nArrayIndex As Short, ByRef anData() As Integer) Implements INSCalculations.SetArrayIntegerData
        SetArrayIntegerData(nArrayIndex, anData)
    End Sub

    Private Sub INSCalculations_SetArraySingleData(ByVal nArrayIndex As Short, ByRef afData() As Single) Implements INSCalculations.SetArraySingleData
        SetArraySingleData(nArrayIndex, afData)
    End Sub

#End Region

#Region "Implements IComparer"

    ''' <summary>
    ''' Walks the arrays in index order and returns the first nonzero result. The caller has already
    ''' checked that NumArrays is equal, so oCalc2 is indexed over oCalc1's range.
    ''' </summary>
    Private Function CompareArrays(ByVal oCalc1 As CCalculationsBase, ByVal oCalc2 As CCalculationsBase) As Integer
        Dim i As Integer
        Dim nRetValue As Integer
        Dim a1 As Integer()
        Dim a2 As Integer()
        Dim af1 As Single()
        Dim af2 As Single()
        Dim ad1 As Date()
        Dim ad2 As Date()
        For i = 0 To oCalc1.NumArrays - 1
            Select Case oCalc1.ArrayType(i)
                Case enumCalculationArrayType.enuSingle
                    af1 = oCalc1.ArraySingleData(i)
                    af2 = oCalc2.ArraySingleData(i)
                    ' When both arrays are Nothing, no branch returns and the loop moves on to the
                    ' next array.
                    If af1 IsNot Nothing And af2 IsNot Nothing Then
                        If af1.Length <> af2.Length Then
                            ' A shorter array ranks lower whatever its contents: lengths 3 and 5
                            ' give 5 - 3 = 2 > 0, so the result is -1.
                            Return IIf(af2.Length - af1.Length > 0, -1, 1)
                        Else
                            Dim j As Integer
                            For j = 0 To af1.Length - 1
                                If af1(j) <> af2(j) Then
                                    'Return 1 or -1 but not the difference between values
                                    'because the difference between values it does not give
                                    'information as to whether the new value is better
                                    Return IIf(af2(j) - af1(j) > 0, -1, 1)
                                End If
                            Next j
                        End If
                        'One array is unitialized - compare null values with array
                    ElseIf af1 Is Nothing And af2 IsNot Nothing Then
                        ' Nothing ranks below any allocated array, even an empty one.
                        Return -1
                    ElseIf af1 IsNot Nothing And af2 Is Nothing Then
                        Return 1
                    End If
                Case enumCalculationArrayType.enuInteger
                    a1 = oCalc1.ArrayIntegerData(i)
                    a2 = oCalc2.ArrayIntegerData(i)
                    If a1 IsNot Nothing And a2 IsNot Nothing Then
                        If a1.Length <> a2.Length Then
                            Return IIf(a2.Length - a1.Length > 0, -1, 1)
                        Else
                            Dim j As Integer
                            For j = 0 To a1.Length - 1
                                If a1(j) <> a2(j) Then
                                    'Return 1 or -1 but not the difference between values
                                    'because the difference between values it does not give
                                    'information as to whether the new value is better
                                    Return IIf(a2(j) - a1(j) > 0, -1, 1)
                                End If
                            Next j
                        End If
                        'One array is unitialized - compare null values with array
                    ElseIf a1 Is Nothing And a2 IsNot Nothing Then
                        Return -1
                    ElseIf a1 IsNot Nothing And a2 Is Nothing Then
                        Return 1
                    End If
                Case enumCalculationArrayType.enuTrendline
                    'Logic of comparing trend line data
                    'For each record that is trendine Start, compare properties
                    'If at any point one of the properties of the best TL is different, 
                    'either return 0 or return sign of the difference between the
                    'property of two compared objects.
                    nRetValue = CompareTrendData(oCalc1, oCalc2, i)
                    ' Only a nonzero result stops the walk; equal trendline data moves on to the
                    ' next array.
                    If nRetValue <> 0 Then Return nRetValue
                Case enumCalculationArrayType.enuPointAndFigure
                    ' ComparePFData takes no array index, so every P&F array compares the same
                    ' full chart data.
                    nRetValue = ComparePFData(oCalc1, oCalc2)
                    If nRetValue <> 0 Then Return nRetValue
                Case enumCalculationArrayType.enuDate
                    ad1 = oCalc1.ArrayDateData(i)
                    ad2 = oCalc2.ArrayDateData(i)
                    If ad1 IsNot Nothing And ad2 IsNot Nothing Then
                        If ad1.Length <> ad2.Length Then
                            Return IIf(ad2.Length - ad1.Length > 0, -1, 1)
                        Else
                            Dim j As Integer
                            For j = 0 To ad1.Length - 1
                                If ad1(j) <> ad2(j) Then
                                    Return IIf(ad2(j) > ad1(j), -1, 1)
                                End If
                            Next j
                        End If
                        'One array is unitialized - compare null values with array
                    ElseIf ad1 Is Nothing And ad2 IsNot Nothing Then
                        Return -1
                    ElseIf ad1 IsNot Nothing And ad2 Is Nothing Then
                        Return 1
                    End If
                Case Else
                    Throw New System.NotSupportedException("Unknown array type")
            End Select
        Next i
        Return 0
    End Function

    ''' <summary>
    ''' Compares upper or lower trendlines record by record. Integer fields return their difference,
    ''' so the result can exceed 1 in magnitude.
    ''' </summary>
    Private Function CompareTrendData(ByVal oCalc1 As CCalculationsBase, ByVal oCalc2 As CCalculationsBase, ByVal nArray As Integer) As Integer
        Dim bUpper As Boolean
        Dim i As Integer
        Dim tTLData1 As tTrendLine
        Dim tTLData2 As tTrendLine
        Dim anTL1() As Integer

        ' Array index 2 means upper trendlines; any other index is treated as lower.
        bUpper = (nArray = 2)
        ' The record count comes from oCalc1's integer array 0 for upper or 1 for lower, and
        ' oCalc2 is read for the same records.
        anTL1 = oCalc1.ArrayIntegerData(IIf(bUpper, 0, 1))
        ' No data on oCalc1 counts as equal, whatever oCalc2 holds.
        If anTL1 Is Nothing Then Return 0
        For i = 0 To anTL1.Length - 1
            tTLData1 = oCalc1.TrendLineDataByRecord(bUpper, i)
            tTLData2 = oCalc2.TrendLineDataByRecord(bUpper, i)
            ' Fields are checked in a fixed priority: nStart, nStop, nBroken, nStopValid, nValid,
            ' then fIntercept and fSlope by sign only. Example: nStart 12 against 9 returns 3.
            If tTLData1.nStart <> tTLData2.nStart Then Return tTLData1.nStart - tTLData2.nStart
            If tTLData1.nStop <> tTLData2.nStop Then Return tTLData1.nStop - tTLData2.nStop
            If tTLData1.nBroken <> tTLData2.nBroken Then Return tTLData1.nBroken - tTLData2.nBroken
            If tTLData1.nStopValid <> tTLData2.nStopValid Then Return tTLData1.nStopValid - tTLData2.nStopValid
            If tTLData1.nValid <> tTLData2.nValid Then Return tTLData1.nValid - tTLData2.nValid
            If tTLData1.fIntercept <> tTLData2.fIntercept Then Return IIf(tTLData1.fIntercept - tTLData2.fIntercept < 0, 1, -1)
            If tTLData1.fSlope <> tTLData2.fSlope Then Return IIf(tTLData1.fSlope - tTLData2.fSlope < 0, 1, -1)
        Next i
        Return 0
    End Function

    ''' <summary>
    ''' Orders P&amp;F charts by column count, then box count, then each column and each box in
    ''' turn.
    ''' </summary>
    Private Function ComparePFData(ByVal oCalc1 As CCalculationsBase, ByVal oCalc2 As CCalculationsBase) As Integer
        Dim i As Integer

        Dim nNumBoxes1 As Integer
        Dim nNumBoxes2 As Integer
        Dim nNumColumns1 As Integer
        Dim nNumColumns2 As Integer
        Dim atColumns1() As CPNFColumn
        Dim atBoxes1() As CPNFBox
        Dim atColumns2() As CPNFColumn
        Dim atBoxes2() As CPNFBox
        Dim afData1()() As Single
        Dim afData2()() As Single

        ' Every output is ByRef and starts unset; each implementation fills them.
        oCalc1.PointAndFigureData(atColumns1, nNumColumns1, atBoxes1, nNumBoxes1, afData1)
        oCalc2.PointAndFigureData(atColumns2, nNumColumns2, atBoxes2, nNumBoxes2, afData2)

        ' Counts are compared first, so the loops below use one count for both sides.
        If nNumColumns1 <> nNumColumns2 Then Return nNumColumns1 - nNumColumns2
        If nNumBoxes1 <> nNumBoxes2 Then Return nNumBoxes1 - nNumBoxes2

        For i = 0 To nNumColumns1 - 1
            If ComparePFColumn(atColumns1(i), atColumns2(i)) <> 0 Then Return ComparePFColumn(atColumns1(i), atColumns2(i))
        Next i

        For i = 0 To nNumBoxes1 - 1
            If ComparePFBox(atBoxes1(i), atBoxes2(i)) <> 0 Then Return ComparePFBox(atBoxes1(i), atBoxes2(i))
        Next i
        Return 0
    End Function

    ''' <summary>
    ''' Compares the column's own fields before its anBox entries. nNumBoxes is already equal when
    ''' the loop runs, so both anBox arrays are read to the same bound.
    ''' </summary>
    Private Function ComparePFColumn(ByVal tColumn1 As CPNFColumn, ByVal tColumn2 As CPNFColumn) As Integer
        'Compare data structure elements, not data pointed to
        If tColumn1.nDirection <> tColumn2.nDirection Then Return tColumn1.nDirection - tColumn2.nDirection
        If tColumn1.nFirstBoxIndex <> tColumn2.nFirstBoxIndex Then Return tColumn1.nFirstBoxIndex - tColumn2.nFirstBoxIndex
        If tColumn1.nLastBoxIndex <> tColumn2.nLastBoxIndex Then Return tColumn1.nLastBoxIndex - tColumn2.nLastBoxIndex
        If tColumn1.nNumBoxes <> tColumn2.nNumBoxes Then Return tColumn1.nNumBoxes - tColumn2.nNumBoxes
        If tColumn1.nPriceIndex <> tColumn2.nPriceIndex Then Return tColumn1.nPriceIndex - tColumn2.nPriceIndex
        If tColumn1.nPriceIndexNextCol <> tColumn2.nPriceIndexNextCol Then Return tColumn1.nPriceIndexNextCol - tColumn2.nPriceIndexNextCol

        Dim i As Integer
        For i = 0 To tColumn1.nNumBoxes - 1
            If tColumn1.anBox(i) <> tColumn2.anBox(i) Then Return tColumn1.anBox(i) - tColumn2.anBox(i)
        Next i
        Return 0
    End Function

    ''' <summary>
    ''' Integer fields return their difference; fBoxPrice returns only its sign.
    ''' </summary>
    Private Function ComparePFBox(ByVal tRow1 As CPNFBox, ByVal tRow2 As CPNFBox) As Integer
        'Compare data structure elements, not data pointed to
        If tRow1.nBox <> tRow2.nBox Then Return tRow1.nBox - tRow2.nBox
        If tRow1.nBoxColIndex <> tRow2.nBoxColIndex Then Return tRow1.nBoxColIndex - tRow2.nBoxColIndex
        If tRow1.nColumn <> tRow2.nColumn Then Return tRow1.nColumn - tRow2.nColumn
        If tRow1.nDirection <> tRow2.nDirection Then Return tRow1.nDirection - tRow2.nDirection
        If tRow1.nPriceIndex <> tRow2.nPriceIndex Then Return tRow1.nPriceIndex - tRow2.nPriceIndex
        If tRow1.nPriceIndexNextBox <> tRow2.nPriceIndexNextBox Then Return tRow1.nPriceIndexNextBox - tRow2.nPriceIndexNextBox
        If tRow1.fBoxPrice <> tRow2.fBoxPrice Then Return IIf(tRow1.fBoxPrice - tRow2.fBoxPrice > 0, 1, -1)
        ' CInt(True) is -1 in VB, so an empty box ranks below a filled one: -1 - 0 = -1.
        If tRow1.bIsEmpty <> tRow2.bIsEmpty Then Return CInt(tRow1.bIsEmpty) - CInt(tRow2.bIsEmpty)
        Return 0
    End Function

    ''' <summary>
    ''' Passes Me first and the other object second, so a positive result means this instance ranks
    ''' above oObj, and CompareTo(Nothing) returns 1.
    ''' </summary>
    Public Overloads Function CompareTo(ByVal oObj As Object) As Integer Implements IComparable.CompareTo
        Dim sStackTrace As String = String.Empty
        Try
            Return Compare(Me, oObj)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try
    End Function

    Public Overloads Function Compare(ByVal oObj1 As Object, ByVal oObj2 As Object) As Integer Implements IComparer.Compare
        'Returns:
        'oCalc1 is greater: 1
        'oCalc1 is lower: -1
        'Equal: 0
        Dim sStackTrace As String = String.Empty
        Try
            ' Nothing ranks below any calculation, and two Nothings are equal.
            If oObj1 Is Nothing And oObj2 Is Nothing Then Return 0
            If oObj1 Is Nothing Then Return -1
            If oObj2 Is Nothing Then Return 1
            ' The type name goes into the ArgumentException parameter-name slot, not into the
            ' message.
            If TypeOf (oObj1) IsNot CCalculationsBase Then Throw New ArgumentException("Invalid object type (!=CCalculationsBase).", oObj1.ToString)
            If TypeOf (oObj2) IsNot CCalculationsBase Then Throw New ArgumentException("Invalid object type (!=CCalculationsBase).", oObj2.ToString)

            Dim oCalc1 As CCalculationsBase
            Dim oCalc2 As CCalculationsBase
            Dim i As Integer

            ' Implicit narrowing from Object is allowed by Option Strict Off; the TypeOf checks
            ' above make it succeed.
            oCalc1 = oObj1
            oCalc2 = oObj2

            ' Keys in priority order: Name, UniqueID, UpdateOrder, Term, parameter count and
            ' values, array count, then array contents. Two calculations compare 0 only when all
            ' of them match.
            If oCalc1.Name <> oCalc2.Name Then Return String.Compare(oCalc1.Name, oCalc2.Name)
            'Compare unique ID
            If oCalc1.UniqueID <> oCalc2.UniqueID Then Return String.Compare(oCalc1.UniqueID, oCalc2.UniqueID)
            'Compare order
            If oCalc1.UpdateOrder > oCalc2.UpdateOrder Then Return 1
            If oCalc1.UpdateOrder < oCalc2.UpdateOrder Then Return -1
            'Compare term
            If oCalc1.Term > oCalc2.Term Then Return 1
            If oCalc1.Term < oCalc2.Term Then Return -1
            'Compare params
            If oCalc1.NumParameters > oCalc2.NumParameters Then Return 1
            If oCalc1.NumParameters < oCalc2.NumParameters Then Return -1
            ' Parameters are compared by index; the first differing value decides, by sign only.
            For i = 0 To oCalc1.NumParameters - 1
                If oCalc1.ParameterValue(i) < oCalc2.ParameterValue(i) Then Return -1
                If oCalc1.ParameterValue(i) > oCalc2.ParameterValue(i) Then Return 1
            Next i
            'Compare array values, depending on the array type
            If oCalc1.NumArrays > oCalc2.NumArrays Then Return 1
            If oCalc1.NumArrays < oCalc2.NumArrays Then Return -1
            ' NumArrays is equal at this point, which CompareArrays relies on.
            Return CompareArrays(oCalc1, oCalc2)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sStackTrace)
            ' If the filter catches, nothing is returned after logging, so VB returns the default
            ' 0 and the two objects count as equal.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStackTrace, False)
        End Try
    End Function

#End Region

End Class
