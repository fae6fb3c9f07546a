' Wraps a simple moving average as a COM-visible CCalculationsBase calculation that produces one
' output series of Single values. Callers set two indexed parameters, the window length and which
' price series to average, and then call Calculate with a data provider and the first record that
' changed. Calculate picks the price array, moves the start back by the window length, and hands
' the range to CIndicatorLib.indSimpleMovAvg, which fills mafMovAvg; it then stores the record
' count. Results are read back through ArraySingleData as a copy, or through SingleData one record
' at a time. Integer, date, trend line, pivot and typed-value members raise E_NOTIMPL; property
' getters and methods route exceptions through a FilterNativeException catch, while property
' setters have no handler.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports VelnoMex.VTLanguage110.modLanguage

''' <summary>
''' The two GUIDs are the COM class and interface identifiers used when the class is registered, so
''' COM clients already bound to them depend on their staying the same.
''' </summary>
<ComClass("0A156783-460D-4579-96C1-E8F941DB79AC", "7CA140F0-65CA-4B1B-AE6C-2E5F45C67F6B")>
Public NotInheritable Class CCalc_SimpleMovAvg
  Inherits CCalculationsBase

  Implements IDisposable

  ''' <summary>
  ''' Window length, exposed as parameter 0. Calculate also uses it to move its start record back,
  ''' and UniqueID includes it.
  ''' </summary>
  Private mnNumPeriods As Short
  ''' <summary>
  ''' Selects the source series, exposed as parameter 1. A value that matches none of the cases in
  ''' Calculate makes it average the close prices.
  ''' </summary>
  Private mnPriceType As enuPrice
  ''' <summary>
  ''' Record count that ArrayNumRec reports; it is zero until Calculate assigns oDP.NumRec, and
  ''' SetArraySingleData does not change it.
  ''' </summary>
  Private mlNumRec As Integer
  ''' <summary>
  ''' Output series. It is Nothing until Calculate or SetArraySingleData fills it, and Dispose sets
  ''' it back to Nothing; while it is Nothing, Calculate recomputes from record 0.
  ''' </summary>
  Private mafMovAvg() As Single
  ''' <summary>
  ''' Only stored, returned and copied into clones; nothing in this class's calculation reads it.
  ''' </summary>
  Private mnTerm As enuTerm

  Public Overrides ReadOnly Property Name() As String
    Get
      Const sPROC As String = "Name"
      Dim sNativeInfo As String = String.Empty

      Try

        ' The same text serves as the first part of UniqueID and as ArrayName(0).
        Name = "Simple Moving Average"

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
  End Property

  Public Overrides ReadOnly Property UniqueID() As String
    Get
      Const sPROC As String = "UniqueID"
      Dim sNativeInfo As String = String.Empty

      Try

        ' With the default window this gives "Simple Moving Average (14)". The price type is not
        ' part of the string, so two instances that differ only in price type give the same ID.
        UniqueID = Name & " (" & mnNumPeriods & ")"

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
  End Property

  Public Overrides Property Term() As enuTerm
    Get
      Const sPROC As String = "Term Get"
      Dim sNativeInfo As String = String.Empty

      Try

        Term = mnTerm

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
    Set(ByVal Value As enuTerm)
      mnTerm = Value
    End Set
  End Property

  Public Overrides ReadOnly Property NumParameters() As Short
    Get
      Const sPROC As String = "NumParameters"
      Dim sNativeInfo As String = String.Empty

      Try

        ' Must stay equal to the number of cases in ParameterName, ParameterValue and
        ' ParameterValueDefault; Clone also copies exactly indices 0 and 1.
        NumParameters = 2

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
  End Property

  Public ReadOnly Property ParameterName(ByVal nIndex As Integer) As String
    Get
      Const sPROC As String = "ParameterName"
      Dim sNativeInfo As String = String.Empty

      Try

        ' An index other than 0 or 1 throws ArgumentOutOfRangeException inside the Try, so whether
        ' the caller sees it depends on the filter in the Catch below.
        Select Case nIndex
          Case 0
            ParameterName = "Number of Periods"
          Case 1
            ParameterName = "Price Type"
          Case Else
            Throw New ArgumentOutOfRangeException(NameOf(nIndex), nIndex, "Invalid argument value to ParameterName()")
        End Select

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
  End Property

  Public Overrides Property ParameterValue(ByVal nIndex As Integer) As Single
    Get
      Const sPROC As String = "ParameterValue Get"
      Dim sNativeInfo As String = String.Empty

      Try

        ' Both parameters come back as Single: the Short window length widens exactly, and the
        ' price type is returned as its numeric enum value.
        Select Case nIndex
          Case 0 : ParameterValue = mnNumPeriods
          Case 1 : ParameterValue = mnPriceType
          Case Else
            Throw New ArgumentOutOfRangeException(NameOf(nIndex), nIndex, "Invalid argument value to ParameterValue()")
        End Select

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
    Set(ByVal fValue As Single)

      ' The setter has no Try, so a bad index or a failed conversion reaches the caller directly.
      ' CShort rounds to the nearest even number at .5 (14.5 gives 14, 15.5 gives 16) and throws
      ' OverflowException outside the Short range. The enum conversion does not check that the
      ' number is a defined enuPrice member.
      Select Case nIndex
        Case 0
          mnNumPeriods = CShort(fValue)
        Case 1
          mnPriceType = CType(fValue, enuPrice)
        Case Else
          Throw New ArgumentOutOfRangeException(NameOf(nIndex), nIndex, "Invalid argument value to ParameterValue()")
      End Select

    End Set
  End Property

  Public Overrides ReadOnly Property ParameterValueDefault(ByVal nIndex As Integer) As Single
    Get
      Const sPROC As String = "ParameterValueDefault"
      Dim sNativeInfo As String = String.Empty

      Try

        ' The defaults are returned as Single, like ParameterValue, so a caller can pass them
        ' straight to the ParameterValue setter; index 1 defaults to the close series.
        Select Case nIndex
          Case 0 : ParameterValueDefault = 14
          Case 1 : ParameterValueDefault = enuPrice.enuClose

          Case Else
            Throw New ArgumentOutOfRangeException(NameOf(nIndex), nIndex, "Invalid argument value to ParameterValueDefault()")
        End Select

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
  End Property

  Public Overrides ReadOnly Property NumArrays() As Short
    Get
      Const sPROC As String = "NumArrays"
      Dim sNativeInfo As String = String.Empty

      Try

        ' One output array, so index 0 is the only index that the array members below accept.
        NumArrays = 1

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
  End Property

  Public Overrides ReadOnly Property ArrayName(ByVal nArrayIndex As Short) As String
    Get
      Const sPROC As String = "ArrayName"
      Dim sNativeInfo As String = String.Empty

      Try

        Select Case nArrayIndex
          Case 0 : ArrayName = "Simple Moving Average"
          Case Else
            Throw New ArgumentOutOfRangeException(NameOf(nArrayIndex), nArrayIndex, "Invalid argument value to ArrayType()")
        End Select

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
  End Property

  Public Overrides Function ArrayType(ByVal nArrayIndex As Integer) As CCalculationsBase.enumCalculationArrayType
    Const sPROC As String = "ArrayType"
    Dim sNativeInfo As String = String.Empty

    Try

      Select Case nArrayIndex
        ' Declaring the array as Single directs callers to ArraySingleData and SingleData rather
        ' than to the integer or date members.
        Case 0 : ArrayType = CCalculationsBase.enumCalculationArrayType.enuSingle
        Case Else
          Throw New ArgumentOutOfRangeException(NameOf(nArrayIndex), nArrayIndex, "Invalid argument value to ArrayType()")
      End Select

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function

  Public Overrides ReadOnly Property ArrayNumRec(ByVal nArrayIndex As Short) As Integer
    Get
      Const sPROC As String = "ArrayNumRec"
      Dim sNativeInfo As String = String.Empty

      Try

        Select Case nArrayIndex
          Case 0
            ' Reports the NumRec seen by the last Calculate, not the length of mafMovAvg; after
            ' SetArraySingleData the two can differ.
            ArrayNumRec = mlNumRec
          Case Else
            Throw New ArgumentOutOfRangeException(NameOf(nArrayIndex), nArrayIndex, "Invalid argument value to ArrayType()")
        End Select

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
  End Property

  Public Overrides Function ArraySingleData(ByVal nArrayIndex As Integer) As Single()
    Const sPROC As String = "ArraySingleData"
    Dim sNativeInfo As String = String.Empty

    Try

      Select Case nArrayIndex
        Case 0
          ' Before the first Calculate the caller gets Nothing. Otherwise Clone returns a new
          ' array of the same Single values, so edits by the caller do not change the stored
          ' series.
          If mafMovAvg Is Nothing Then
            ArraySingleData = Nothing
          Else
            ArraySingleData = CType(mafMovAvg.Clone, Single())
          End If
        Case Else
          Throw New ArgumentOutOfRangeException(NameOf(nArrayIndex), nArrayIndex, "Invalid argument value to ArrayType()")
      End Select

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function

  Public Overrides Sub SetArraySingleData(ByVal nArrayIndex As Short, ByRef afData() As Single)
    Const sPROC As String = "SetArraySingleData"
    Dim sNativeInfo As String = String.Empty

    Try

      Select Case nArrayIndex
        ' Stores a copy, so later changes to the caller's array do not reach this object. A
        ' Nothing afData fails on Clone and goes to the Catch filter, and mlNumRec stays as it
        ' was.
        Case 0 : mafMovAvg = CType(afData.Clone, Single())
        Case Else
          Throw New ArgumentOutOfRangeException(NameOf(nArrayIndex), nArrayIndex, "Invalid argument value to ArrayType()")
      End Select

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub

  Public Overrides Property SingleData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Single
    Get
      Const sPROC As String = "SingleData Get"
      Dim sNativeInfo As String = String.Empty

      Try

        Select Case nArrayIndex

          ' Reads the stored array in place without copying. If the array is Nothing or lRec is
          ' outside its bounds, an exception is raised and handled by the filter, and the getter
          ' returns 0 if the filter swallows it.
          Case 0 : SingleData = mafMovAvg(lRec)

          Case Else
            Throw New ArgumentOutOfRangeException(NameOf(nArrayIndex), nArrayIndex, "Invalid argument value to ArrayType()")
        End Select

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
    Set(ByVal Value As Single)

      Select Case nArrayIndex
        ' Writes straight into the stored series with no handler, so a Nothing array or an lRec
        ' out of range throws to the caller.
        Case 0 : mafMovAvg(lRec) = Value
        Case Else
          Throw New ArgumentOutOfRangeException(NameOf(nArrayIndex), nArrayIndex, "Invalid argument value to ArrayType()")
      End Select

    End Set
  End Property

  Public Overrides Function ArrayIntegerData(ByVal nArrayIndex As Integer) As Integer()
    Const sPROC As String = "ArrayIntegerData"
    Dim sNativeInfo As String = String.Empty

    Try

      ' Err.Raise turns E_NOTIMPL into an exception, so the assignment after it never runs. The
      ' result is Nothing only when the filter swallows the error; otherwise the caller receives
      ' it.
      Err.Raise(E_NOTIMPL)
      ArrayIntegerData = Nothing

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function

  Public Overrides Sub SetArrayIntegerData(ByVal nArrayIndex As Short, ByRef anData() As Integer)
    Const sPROC As String = "SetArrayIntegerData"
    Dim sNativeInfo As String = String.Empty

    Try

      Err.Raise(E_NOTIMPL)

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub

  Public Overrides Property IntegerData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Integer
    Get
      Const sPROC As String = "IntegerData Get"
      Dim sNativeInfo As String = String.Empty

      Try

        Err.Raise(E_NOTIMPL)

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
    Set(ByVal Value As Integer)
      Const sPROC As String = "IntegerData Let"

      Err.Raise(E_NOTIMPL)

    End Set
  End Property

  Public Overrides Function TrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer) As tTrendLine
    Const sPROC As String = "TrendLineData"
    Dim sNativeInfo As String = String.Empty

    Try

      Err.Raise(E_NOTIMPL)

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function

  Public Overrides Sub SetTrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer, ByRef nData As tTrendLine)
    Const sPROC As String = "SetTrendLineData"
    Dim sNativeInfo As String = String.Empty

    Try

      Err.Raise(E_NOTIMPL)

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub

  Public Overrides ReadOnly Property TrendLineDataByRecord(ByVal bUpper As Boolean, ByVal lRec As Integer) As tTrendLine
    Get
      Const sPROC As String = "TrendLineDataByRecord Get"
      Dim sNativeInfo As String = String.Empty

      Try

        Err.Raise(E_NOTIMPL)

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
  End Property

  ''' <summary>
  ''' Incremental recompute: nStartRec is the first record whose input changed, and every average
  ''' whose window includes that record must be redone.
  ''' </summary>
  Public Overrides Sub Calculate(ByVal oDP As COTDPBase, ByVal nStartRec As Integer)
    Const sPROC As String = "Calculate"
    Dim sNativeInfo As String = String.Empty

    Dim oMT As CIndicatorLib
    Dim afData() As Single

    Try

      ' A new indicator library instance is created on each call; no state is kept in it between
      ' calls.
      oMT = New CIndicatorLib

      ' Moves back by the window length minus one so that each window touching the changed record
      ' is recomputed. For example, with nStartRec 100 and 14 periods, the start becomes 87.
      nStartRec = nStartRec - mnNumPeriods + 1

      ' Early records cannot move back a full window; for example, nStartRec 5 with 14 periods
      ' gives -8, which is clamped to 0.
      If nStartRec < 0 Then nStartRec = 0

      ' With no previous output there is nothing to extend, so the whole series is computed from
      ' the first record whatever the caller passed.
      If mafMovAvg Is Nothing Then nStartRec = 0

      ' Chooses the provider array that the average reads. Volume and open interest are averaged
      ' the same way as prices.
      Select Case mnPriceType

        Case enuPrice.enuOpen : afData = oDP.ArrOpen
        Case enuPrice.enuHigh : afData = oDP.ArrHigh
        Case enuPrice.enuLow : afData = oDP.ArrLow
        Case enuPrice.enuClose : afData = oDP.ArrClose
        Case enuPrice.enuVolume : afData = oDP.ArrVolume
        Case enuPrice.enuOpenInterest : afData = oDP.ArrOpenInt

        Case Else : afData = oDP.ArrClose

      End Select

      ' The count argument is the number of records from the start to the end. For example, NumRec
      ' 250 with start 87 gives 163 records, and mafMovAvg is passed as the array that receives
      ' the averages.
      oMT.indSimpleMovAvg(nStartRec, oDP.NumRec - nStartRec, afData, mnNumPeriods, mafMovAvg)
      ' Assigned only after the indicator call returns, so if that call throws, ArrayNumRec keeps
      ' reporting the previous count.
      mlNumRec = CInt(oDP.NumRec)

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub

  Public Overrides Function Clone() As CCalculationsBase
    Const sPROC As String = "Clone"
    Dim sNativeInfo As String = String.Empty

    Try

      ' Only the term and the two parameters are copied, not mafMovAvg. The clone has no data
      ' until its own Calculate, which then starts from record 0 because its array is Nothing.
      Clone = New CCalc_SimpleMovAvg
      Clone.Term = mnTerm

      ' The values pass through the Single getter and setter. The window length is already a whole
      ' Short and the price type an enum value, so both round-trip unchanged.
      Clone.ParameterValue(0) = Me.ParameterValue(0)
      Clone.ParameterValue(1) = Me.ParameterValue(1)

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function

  Public Overrides Sub PointAndFigureData(ByRef atColumns() As CPNFColumn, ByRef nNumColumns As Integer, ByRef atBoxes() As CPNFBox, ByRef nNumBoxes As Integer, ByRef afData()() As Single)
    Const sPROC As String = "PointAndFigureData"
    Dim sNativeInfo As String = String.Empty

    Try

      Err.Raise(E_NOTIMPL)

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub

  Public Overrides Function WildersPivotData(ByVal nRec As Integer, ByRef nPivotType As Integer, ByRef fNewPivot As Single, ByRef nNewPivotBar As Integer, ByRef anLowBar() As Integer, ByRef afLowPivot() As Single, ByRef anHighBar() As Integer, ByRef afHighPivot() As Single, ByRef bSignalOK As Boolean) As Boolean
    Const sPROC As String = "WildersPivotData"
    Dim sNativeInfo As String = String.Empty

    Try

      Err.Raise(E_NOTIMPL)

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function

  ''' <summary>
  ''' A fixed value that is the same for every instance and does not depend on the parameters.
  ''' </summary>
  Public Overrides ReadOnly Property UpdateOrder() As Integer
    Get
      Const sPROC As String = "UpdateOrder"
      Dim sNativeInfo As String = String.Empty

      Try

        UpdateOrder = 7

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
  End Property

  Public Overrides Property DateData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Date
    Get
      Const sPROC As String = "DateData Get"
      Dim sNativeInfo As String = String.Empty

      Try

        Err.Raise(E_NOTIMPL)

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
    Set(ByVal dDate As Date)

      Const sPROC As String = "DateData Let"

      Err.Raise(E_NOTIMPL)

    End Set
  End Property

  Public Overrides Sub SetArrayDateData(ByVal nArrayIndex As Short, ByRef adData() As Date)
    Const sPROC As String = "SetArrayDateData"
    Dim sNativeInfo As String = String.Empty

    Try

      Err.Raise(E_NOTIMPL)

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub

  Public Overrides Function ArrayDateData(ByVal nArrayIndex As Integer) As Date()
    Const sPROC As String = "ArrayDateData"
    Dim sNativeInfo As String = String.Empty

    Try

      Err.Raise(E_NOTIMPL)
      ArrayDateData = Nothing

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Function

  Public Overrides Property StringValue(ByVal nParam As Integer) As String
    Get
      Const sPROC As String = "StringValue Get"
      Dim sNativeInfo As String = String.Empty

      Try

        Err.Raise(E_NOTIMPL)
        StringValue = ""

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
    Set(ByVal Value As String)
      Const sPROC As String = "StringValue Let"

      Err.Raise(E_NOTIMPL)

    End Set
  End Property

  Public Overrides Property BooleanValue(ByVal nParam As Integer) As Boolean
    Get
      Const sPROC As String = "BooleanValue Get"
      Dim sNativeInfo As String = String.Empty

      Try

        Err.Raise(E_NOTIMPL)

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
    Set(ByVal Value As Boolean)

      Const sPROC As String = "BooleanValue Let"

      Err.Raise(E_NOTIMPL)

    End Set
  End Property

  Public Overrides Property DateValue(ByVal nParam As Integer) As Date
    Get
      Const sPROC As String = "DateValue Get"
      Dim sNativeInfo As String = String.Empty

      Try

        Err.Raise(E_NOTIMPL)

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
    Set(ByVal Value As Date)
      Const sPROC As String = "DateValue Let"

      Err.Raise(E_NOTIMPL)

    End Set
  End Property

  Public Overrides Property DoubleValue(ByVal nParam As Integer) As Double
    Get
      Const sPROC As String = "DoubleValue Get"
      Dim sNativeInfo As String = String.Empty

      Try

        Err.Raise(E_NOTIMPL)

      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
        LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
      End Try

    End Get
    Set(ByVal Value As Double)
      Const sPROC As String = "DateValue Let"

      Err.Raise(E_NOTIMPL)

    End Set
  End Property

  ''' <summary>
  ''' Only the output array is released. Term and parameters stay, so after Dispose, ArraySingleData
  ''' returns Nothing and a later Calculate rebuilds the whole series from record 0.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Const sPROC As String = "Terminate"
    Dim sNativeInfo As String = String.Empty

    Try

      mafMovAvg = Nothing

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try

  End Sub

End Class
