' Builds point-and-figure columns and boxes from a price series, where box number n sits at price
' A × n² × multiplier, so box height grows with price. Calculate passes the data provider to
' CalculatePNF. CalculatePNF loads high/low, close or typical prices into mafData, then starts or
' resumes a column. It then walks each bar, either extending the current column through
' ScanForNextBox or opening a reversed column when the opposite side moves at least Reversal
' boxes. Results live in the shared matColumns and matBoxes arrays and their counts; AllocColumns
' and AllocBoxes grow those arrays, CalculatePNF trims them, and PointAndFigureData hands them
' out. The calculation reads only the parameter fields, so ParameterValue or NumBarsToRun must set
' them before Calculate.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports ZenveLor

''' <summary>
''' The ComClass attribute fixes the class and interface GUIDs that COM clients bind to, so changing
''' them breaks existing registrations.
''' </summary>
<ComClass("F1844935-EA40-4E3F-9D7C-3BDC470DA254", "69AC80EB-3B9A-4C1A-B92F-6934A1313486")> _
Public NotInheritable Class CCalc_PointAndFigure
   Inherits CCalculationsBase
   Implements IDisposable

   Public Sub New()
      MyBase.New()
   End Sub

   ''' <summary>
   ''' enuMin and enuMax share their values with enuHighLow and enuTypical, so they mark the valid
   ''' range 1 to 3. The Select in CalculatePNF handles only the three named kinds.
   ''' </summary>
   Enum enuPriceType
      enuMin = 1
      enuHighLow = 1
      enuClose = 2
      enuTypical = 3
      enuMax = 3
   End Enum
   ''' <summary>
   ''' These are the indexes used by ParameterName, ParameterValue and ParameterValueDefault.
   ''' enuNumParameters equals the count of 4 that NumParameters returns and that Clone loops over.
   ''' </summary>
   Public Enum enuPNFParam
      enuPriceType = 0
      enuBoxMultiplier = 1
      enuReversal = 2
      enuNumBarsToRun = 3
      enuNumParameters = 4
   End Enum

   ''' <summary>
   ''' These are the slot numbers in mafData. CalculatePNF also indexes mafData and each column's
   ''' two-element anBox by a direction value, and counts a column's boxes as anBox(1) - anBox(0) +
   ''' 1, which treats slot 1 as the top box number and slot 0 as the bottom.
   ''' </summary>
   Const mnHIGH As Integer = 1
   Const mnLOW As Integer = 0
   Const mnPRECISION As Integer = 2
   ''' <summary>
   ''' This is the scale factor in the box price formula A × n² × multiplier. With multiplier 1, box
   ''' 120 sits at 0.007 × 14400 = 100.8.
   ''' </summary>
   Const A As Single = 0.007F
   Const MAX_BOXES As Integer = 100000 'Don't allow a column to go on forever and ever if the user happens to catch the program in an infinite loop.

   ''' <summary>
   ''' The constructor sets none of these, so they start at zero until ParameterValue or
   ''' NumBarsToRun assigns them; ParameterValueDefault only reports defaults.
   ''' </summary>
   Private mnPriceType As enuPriceType
   Private mfBoxMultiplier As Single
   Private mnReversal As Integer
   Private mnNumBarsToRun As Integer

   ''' <summary>
   ''' AllocColumns grows this array with spare slots, so its Length may exceed mnNumColumns during
   ''' a calculation. The end of CalculatePNF trims it so that Length equals mnNumColumns. It starts
   ''' as an empty array.
   ''' </summary>
   Private matColumns(-1) As CPNFColumn
   Private mnNumColumns As Integer
   ''' <summary>
   ''' Holds one entry per box, in creation order across all columns. Each column's nFirstBoxIndex
   ''' to nLastBoxIndex addresses its run in this array, and the count lives in mnNumBoxes.
   ''' </summary>
   Private matBoxes(-1) As CPNFBox
   Private mnNumBoxes As Integer

   ''' <summary>
   ''' This is a jagged pair indexed by mnLOW and mnHIGH. For close and typical prices both slots
   ''' point at the same array, so up and down scans read the same series.
   ''' </summary>
   Private mafData(1)() As Single

   Public Overrides ReadOnly Property Name() As String
      Get
         Dim sETXT As String = String.Empty
         Try
            Name = "Point & Figure"
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
   End Property

   Public Overrides ReadOnly Property UniqueID() As String
      Get
         Dim sETXT As String = String.Empty
         Try
            ' The ID is built from the name, the price type as an integer, the box multiplier and
            ' the reversal, in that order.
            UniqueID = String.Format("{0} ({1},{2},{3}", Name, CInt(mnPriceType), mfBoxMultiplier, mnReversal)
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
   End Property


   Public Overrides ReadOnly Property NumParameters() As Short
      Get
         Dim sETXT As String = String.Empty
         Try
            NumParameters = 4 'enuNumParameters
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
   End Property

   Public ReadOnly Property ParameterName(ByVal nIndex As Integer) As String
      Get
         Dim sETXT As String = String.Empty
         Try
            ' The raw index is cast to enuPNFParam. Any index outside 0 to 3 falls to Case Else
            ' and raises error &H80004001.
            Select Case CType(nIndex, enuPNFParam)
               Case enuPNFParam.enuPriceType : ParameterName = "Price Type: High-Low, Close, Typical"
               Case enuPNFParam.enuBoxMultiplier : ParameterName = "Box Size Multiplier"
               Case enuPNFParam.enuReversal : ParameterName = "Reversal amount (boxes)"
               Case enuPNFParam.enuNumBarsToRun : ParameterName = "Number of Bars to Run"
               Case Else
                  Err.Raise(&H80004001)
                  ParameterName = Nothing
            End Select
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
   End Property

   Public Overrides Property ParameterValue(ByVal nIndex As Integer) As Single
      Get
         Dim sETXT As String = String.Empty
         Try
            Select Case CType(nIndex, enuPNFParam)
               ' Every parameter is reported as a Single; the price type goes out as its integer
               ' value (for example, Close becomes 2).
               Case enuPNFParam.enuPriceType : ParameterValue = CInt(mnPriceType)
               Case enuPNFParam.enuBoxMultiplier : ParameterValue = mfBoxMultiplier
               Case enuPNFParam.enuReversal : ParameterValue = mnReversal
               Case enuPNFParam.enuNumBarsToRun : ParameterValue = mnNumBarsToRun
               Case Else
                  Err.Raise(&H80004001)
            End Select
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
      Set(ByVal fValue As Single)
         ' The setter has no Try block, so errors raised here reach the caller directly. CInt
         ' rounds halves to even: a reversal of 2.5 is stored as 2 and 3.5 as 4.
         Select Case CType(nIndex, enuPNFParam)
            Case enuPNFParam.enuPriceType : mnPriceType = CType(CInt(fValue), enuPriceType)
            Case enuPNFParam.enuBoxMultiplier : mfBoxMultiplier = fValue
            Case enuPNFParam.enuReversal : mnReversal = CInt(fValue)
            Case enuPNFParam.enuNumBarsToRun : mnNumBarsToRun = CInt(fValue)
            Case Else
               Err.Raise(&H80004001)
         End Select
      End Set
   End Property

   'Get the default value of the given parameter
   Public Overrides ReadOnly Property ParameterValueDefault(ByVal nIndex As Integer) As Single
      Get
         Dim sETXT As String = String.Empty
         Try
            Select Case nIndex
               ' The defaults are Close prices, multiplier 1, a 3-box reversal and bars-to-run -1.
               ' CalculatePNF applies the bar limit only when it is above zero, so -1 means no
               ' limit.
               Case enuPNFParam.enuPriceType : ParameterValueDefault = CInt(enuPriceType.enuClose)
               Case enuPNFParam.enuBoxMultiplier : ParameterValueDefault = 1
               Case enuPNFParam.enuReversal : ParameterValueDefault = 3
               Case enuPNFParam.enuNumBarsToRun : ParameterValueDefault = -1
               Case Else
                  Err.Raise(&H80004001)
            End Select
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
   End Property

   ''' <summary>
   ''' Hands back the internal arrays and their counts by reference, with no copy made. After
   ''' CalculatePNF reaches its end, each array's Length equals its count.
   ''' </summary>
   Public Overrides Sub PointAndFigureData(ByRef atColumns() As CPNFColumn, ByRef nNumColumns As Integer, ByRef atBoxes() As CPNFBox, ByRef nNumBoxes As Integer, ByRef afData()() As Single)
      Dim sETXT As String = String.Empty

      Try
         atColumns = matColumns
         nNumColumns = mnNumColumns
         atBoxes = matBoxes
         nNumBoxes = mnNumBoxes
         afData = mafData
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
      End Try
   End Sub

   Public Overrides Function WildersPivotData( _
                                             ByVal nRec As Integer, _
                                             ByRef nPivotType As Integer, _
                                             ByRef fNewPivot As Single, _
                                             ByRef nNewPivotBar As Integer, _
                                             ByRef anLowBar() As Integer, _
                                             ByRef afLowPivot() As Single, _
                                             ByRef anHighBar() As Integer, _
                                             ByRef afHighPivot() As Single, _
                                             ByRef bSignalOK As Boolean _
                                             ) As Boolean
      Dim sETXT As String = String.Empty

      Try
         ' This calculation produces no pivot data. Like the other unsupported data and value
         ' accessors below, it raises error &H80004001 instead of filling its outputs.
         Err.Raise(&H80004001)
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
      End Try
   End Function

   Public Overrides Function ArrayType(ByVal nArrayIndex As Integer) As enumCalculationArrayType
      Dim sETXT As String = String.Empty
      Try
         ' The calculation exposes a single array, index 0, which matches NumArrays and ArrayName.
         ' Any other index throws an ArgumentOutOfRangeException into the Catch filter.
         Select Case nArrayIndex
            Case 0
               Return enumCalculationArrayType.enuPointAndFigure
            Case Else
               Throw New ArgumentOutOfRangeException("nArrayIndex", nArrayIndex, "Invalid argument value to ArrayType()")
         End Select
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
      End Try
   End Function

   Public Overrides Sub Calculate(ByVal oDP As COTDPBase, ByVal nStartRec As Integer)
      Dim sETXT As String = String.Empty
      Dim oIndicatorLib As CIndicatorLibBase

      Try
         ' A new indicator library is created on each call, for typical prices. The record count
         ' is always oDP.NumRec, so every calculation runs through the last available record.
         oIndicatorLib = New CIndicatorLib
         CalculatePNF(nStartRec, oDP.NumRec, oDP, oIndicatorLib)
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
      End Try
   End Sub

   Public Overrides Function Clone() As CCalculationsBase
      Dim sETXT As String = String.Empty
      Dim oNewPNF As CCalculationsBase
      Dim nParam As Integer

      Try
         ' Only the four parameters are copied, by index, through the base-class ParameterValue.
         ' The clone has no columns or boxes until its own Calculate runs.
         oNewPNF = New CCalc_PointAndFigure
         For nParam = 0 To oNewPNF.NumParameters - 1
            oNewPNF.ParameterValue(nParam) = ParameterValue(nParam)
         Next nParam

         Clone = oNewPNF
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
      End Try
   End Function

   Public Overrides ReadOnly Property UpdateOrder() As Integer
      Get
         Dim sETXT As String = String.Empty
         Try
            UpdateOrder = 6
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
   End Property

   Public Overrides Property DateData( _
         ByVal nArrayIndex As Short, _
         ByVal lRec As Integer) As Date
      Get
         Dim sETXT As String = String.Empty

         Try
            Err.Raise(&H80004001)
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
      Set(ByVal dDate As Date)
         Err.Raise(&H80004001)
      End Set
   End Property

   Public Overrides Sub SetArrayDateData( _
         ByVal nArrayIndex As Short, _
         ByRef adData() As Date)
      Dim sETXT As String = String.Empty
      Try
         Err.Raise(&H80004001)
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
      End Try
   End Sub

   Public Overrides Function ArrayDateData( _
         ByVal nArrayIndex As Integer) As Date()
      Dim sETXT As String = String.Empty
      Try
         Err.Raise(&H80004001)
         ArrayDateData = Nothing
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
      End Try
   End Function

   Public Overrides Property Term() As enuTerm
      Get
         Dim sETXT As String = String.Empty
         Try
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
      Set(ByVal Value As enuTerm)
      End Set
   End Property

   Public Overrides ReadOnly Property NumArrays() As Short
      Get
         Dim sETXT As String = String.Empty
         Try
            ' The count of 1 matches the single index accepted by ArrayType and ArrayName.
            Return 1
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
   End Property

   Public Overrides ReadOnly Property ArrayName( _
               ByVal nArrayIndex As Short) As String
      Get
         Dim sETXT As String = String.Empty
         Try
            Select Case nArrayIndex
               Case 0
                  Return "P&F Data"
               Case Else
                  Throw New ArgumentOutOfRangeException("nArrayIndex", nArrayIndex, "Invalid argument value to ArrayName()")
            End Select
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
   End Property

   Public Overrides ReadOnly Property ArrayNumRec( _
      ByVal nArrayIndex As Short) As Integer
      Get
         Dim sETXT As String = String.Empty
         Try
            ' This calculation's record counts are available only through the counts returned by
            ' PointAndFigureData.
            Err.Raise(&H80004001)
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
   End Property

   Public Overrides Function ArraySingleData( _
         ByVal nArrayIndex As Integer) As Single()
      Dim sETXT As String = String.Empty
      Try
         Err.Raise(&H80004001)
         ArraySingleData = Nothing
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
      End Try
   End Function

   Public Overrides Sub SetArraySingleData( _
         ByVal nArrayIndex As Short, _
         ByRef afData() As Single)
      Dim sETXT As String = String.Empty
      Try
         Err.Raise(&H80004001)
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
      End Try
   End Sub

   Public Overrides Property SingleData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Single
      Get
         Dim sETXT As String = String.Empty
         Try
            Err.Raise(&H80004001)
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
      Set(ByVal Value As Single)
         Err.Raise(&H80004001)
      End Set
   End Property

   Public Overrides Function ArrayIntegerData( _
         ByVal nArrayIndex As Integer) As Integer()
      Dim sETXT As String = String.Empty
      Try
         Err.Raise(&H80004001)
         ArrayIntegerData = Nothing
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
      End Try
   End Function

   Public Overrides Sub SetArrayIntegerData( _
         ByVal nArrayIndex As Short, _
         ByRef anData() As Integer)
      Dim sETXT As String = String.Empty
      Try
         Err.Raise(&H80004001)
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
      End Try
   End Sub

   Public Overrides Property IntegerData( _
         ByVal nArrayIndex As Short, _
         ByVal lRec As Integer) As Integer
      Get
         Dim sETXT As String = String.Empty
         Try
            Err.Raise(&H80004001)
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try

      End Get
      Set(ByVal fData As Integer)
         Err.Raise(&H80004001)

      End Set
   End Property

   Public Overrides Function TrendLineData( _
            ByVal bUpper As Boolean, _
            ByVal lTrendLineRec As Integer _
         ) As tTrendLine
      Dim sETXT As String = String.Empty

      Try
         Err.Raise(&H80004001)
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
      End Try
   End Function

   Public Overrides Sub SetTrendLineData( _
            ByVal bUpper As Boolean, _
            ByVal lTrendLineRec As Integer, _
            ByRef nData As tTrendLine _
         )
      Dim sETXT As String = String.Empty
      Try
         Err.Raise(&H80004001)
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
      End Try
   End Sub

   Public Overrides ReadOnly Property TrendLineDataByRecord( _
            ByVal bUpper As Boolean, _
            ByVal lRec As Integer _
         ) As tTrendLine
      Get
         Dim sETXT As String = String.Empty

         Try
            Err.Raise(&H80004001)
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
   End Property

   Public Overrides Property StringValue( _
         ByVal nParam As Integer _
         ) As String
      Get
         Dim sETXT As String = String.Empty
         Try
            Err.Raise(&H80004001)
            StringValue = Nothing
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
      Set(ByVal Value As String)
         Err.Raise(&H80004001)
      End Set
   End Property

   Public Overrides Property BooleanValue( _
         ByVal nParam As Integer _
         ) As Boolean
      Get
         Dim sETXT As String = String.Empty
         Try
            Err.Raise(&H80004001)
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
      Set(ByVal Value As Boolean)
         Err.Raise(&H80004001)
      End Set
   End Property

   Public Overrides Property DateValue( _
         ByVal nParam As Integer _
         ) As Date
      Get
         Dim sETXT As String = String.Empty
         Try
            Err.Raise(&H80004001)
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
      Set(ByVal Value As Date)
         Err.Raise(&H80004001)
      End Set
   End Property

   Public Overrides Property DoubleValue( _
         ByVal nParam As Integer _
         ) As Double
      Get
         Dim sETXT As String = String.Empty
         Try
            Err.Raise(&H80004001)
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
      Set(ByVal Value As Double)
         Err.Raise(&H80004001)
      End Set
   End Property

   Private Shared Function QuadraticFormula( _
         ByVal fA As Single, _
         ByVal fC As Single) As Single

      ' Gives the positive root of a·x² + c = 0 with b = 0: sqrt(-4ac)/(2a) reduces to
      ' sqrt(-a·c)/a. A real root needs a and c of opposite signs; GetBoxByPrice passes c =
      ' -|price|, so a positive multiplier satisfies this.
      QuadraticFormula = CSng(System.Math.Sqrt(-fA * fC) / fA)

   End Function

   ''' <summary>
   ''' Fills matColumns and matBoxes from nStartRec to nNumRec - 1 and returns False on every early
   ''' exit. If earlier results exist and nStartRec &gt; 0, it resumes from the box that covered
   ''' record nStartRec - 1 and overwrites everything after it. Otherwise it starts a fresh chart at
   ''' nStartRec.
   ''' </summary>
   Private Function CalculatePNF( _
            ByVal nStartRec As Integer, _
            ByVal nNumRec As Integer, _
            ByVal oDP As CNSDPBase, _
            ByVal oIndicatorLib As CIndicatorLibBase _
         ) As Boolean

      Dim fBoxMultiplier As Single

      CalculatePNF = False

      'Make sure we have enough data to do something.
      If oDP.NumRec - nStartRec < 2 Then
         Exit Function
      End If

      ' Intraday data gets a scaled multiplier (see ResizeMultiplier); other periodicities use the
      ' parameter as is.
      fBoxMultiplier = ResizeMultiplier(mfBoxMultiplier, oDP)

      ' Example: with 500 records, nStartRec 0 and a limit of 100 bars, the start moves to 400.
      ' The Math.Max keeps at least two bars even when the limit is 1.
      If mnNumBarsToRun > 0 Then
         If nNumRec - nStartRec > mnNumBarsToRun Then
            nStartRec = nNumRec - Math.Max(mnNumBarsToRun, 2)
         End If
      End If

      'Read the appropriate price data into our intermediate array.
      Dim afPriceData() As Single
      Dim nPriceIndex As Integer
      ' The direction value later picks the slot: up columns scan the high slot and down columns
      ' scan the low slot, so close and typical prices feed both sides from one series.
      Select Case mnPriceType
         Case enuPriceType.enuClose
            mafData(mnHIGH) = oDP.ArrClose
            mafData(mnLOW) = oDP.ArrClose
         Case enuPriceType.enuTypical
            ' The typical price comes back through the ByRef afPriceData. If the library call
            ' fails, the function exits before any column or box is touched.
            If Not oIndicatorLib.indTypicalPrice( _
                  nStartRec, nNumRec, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, afPriceData) Then
               Exit Function
            End If
            mafData(mnHIGH) = afPriceData
            mafData(mnLOW) = mafData(mnHIGH)
         Case enuPriceType.enuHighLow
            mafData(mnHIGH) = oDP.ArrHigh
            mafData(mnLOW) = oDP.ArrLow
      End Select

      Dim fBoxPrice As Single
      Dim fSign As Single
      Dim nBoxPrice As Integer
      Dim nBoxIndex As Integer
      Dim nBoxColIndex As Integer
      Dim enuColDirection As enuDirection
      Dim nCurBox As Integer
      Dim nOpposingBox As Integer
      Dim nNewBoxPrice As Integer
      Dim nCurColumn As Integer
      Dim enuReverseDirection As enuDirection

      Dim nTargetBox As Integer

      'Start a new column.  If we have existing columns to start from,
      'start with parameters from those.  If not, we are beginning a new
      'Point & Figure calculation from scratch at the beginning of the data.
      'Note that for sequential calcs, suppose that nStartRec-1 is a partial
      'column, for which the top and/or bottom haven't been determined yet,
      'and we are calculating it this time.  In that case, this code will
      'replace that column with a new column that represents the same
      'information.
      'This is the desired result -- provide solid continuity between
      'calculation segments for this indicator.
      If (nStartRec > 0) And (mnNumBoxes > 0) Then
         'Start in the middle of existing data.
         'Start looking at the box at the previous priceindex (there's always one)
         nStartRec = nStartRec - 1
         ' Steps back one record and searches backward from the last box for the box whose
         ' price-index range covers that record. Its column, box number, direction, position in
         ' the column and price become the starting state, and later boxes are overwritten.
         nBoxIndex = DataIndexToBoxIndex(nStartRec, -1, mnNumBoxes - 1)
         ' No covering box means nothing can be resumed. The function exits and leaves the
         ' previous results and counts unchanged.
         If nBoxIndex < 0 Then
            Exit Function
         End If

         ' After this block nBoxIndex is advanced one past the found box, so the first new box is
         ' written right after it and matBoxes(nBoxIndex - 1) is the found box.
         With matBoxes(nBoxIndex)
            enuColDirection = .nDirection
            nCurColumn = .nColumn
            nCurBox = .nBox
            nBoxColIndex = .nBoxColIndex + 1
            fBoxPrice = .fBoxPrice
         End With

         'See what the next box is
         nBoxIndex = nBoxIndex + 1

      Else
         'Start at the beginning of our data
         fBoxPrice = GetBoxByPrice(fBoxMultiplier, mafData(mnHIGH)(nStartRec), nBoxPrice)
         'Try this: one line for enum choice rather than a huge If-Then for the direction.
         enuColDirection = DirectCast(IIf(oDP.Close(nStartRec) < oDP.Close(nStartRec + 1), enuDirection.enuDirectionUp, enuDirection.enuDirectionDown), enuDirection)
         ' The fresh start seeds box 0 from the price in the high slot at nStartRec. For a price
         ' of 100 with multiplier 1 that is box 120 at 100.8. The column goes up when the next
         ' close is higher, and down otherwise, including on an equal close.
         AllocColumns(1)
         matColumns(0).nDirection = enuColDirection
         ' A one-box column has the same box number at both ends.
         matColumns(0).anBox(0) = nBoxPrice
         matColumns(0).anBox(1) = nBoxPrice
         matColumns(0).anBox(CInt(enuColDirection)) = nBoxPrice
         matColumns(0).nPriceIndex = nStartRec
         nCurBox = nBoxPrice
         ' nBoxIndex is still 0 here because it is a fresh local, so column 0 starts at box 0 and
         ' nBoxIndex becomes 1.
         matColumns(0).nFirstBoxIndex = nBoxIndex
         nBoxIndex = nBoxIndex + 1
         nCurColumn = 0
         AllocBoxes(1)
         matBoxes(0).nBox = nBoxPrice
         matBoxes(0).nColumn = 0
         matBoxes(0).nDirection = enuColDirection
         matBoxes(0).nPriceIndex = nStartRec
         ' nBoxColIndex is the 1-based position of a box within its column; box 0 is position 1,
         ' so the next box in this column gets 2.
         matBoxes(0).nBoxColIndex = 1
         matBoxes(0).fBoxPrice = fBoxPrice
         nBoxColIndex = 2
      End If

      ' Each bar either extends the current column or, when it does not, is tested for a reversal.
      ' Nothing else happens on a bar.
      For nPriceIndex = nStartRec + 1 To nNumRec - 1
         enuColDirection = matColumns(nCurColumn).nDirection
         enuReverseDirection = ReverseDirection(enuColDirection)
         ' fSign is +1 for up and -1 for down. It serves as the box-number step and as the offset
         ' for a new column's far end.
         fSign = DirectCast(IIf(enuColDirection = enuDirection.enuDirectionUp, 1.0F, -1.0F), Single)

         'If we have a huge number of boxes allocated, then something ugly has happened with our data...
         If System.Math.Abs(nBoxIndex) > MAX_BOXES Then
            ' A runaway box count clears all results and counts, so PointAndFigureData then
            ' returns empty arrays instead of a partial chart.
            ReDim matColumns(-1)
            ReDim matBoxes(-1)
            mnNumColumns = 0
            mnNumBoxes = 0
            Exit Function
         End If

         'Is there another box in this column?
         nBoxPrice = ScanForNextBox(enuColDirection, nCurBox, fBoxMultiplier, mafData(enuColDirection)(nPriceIndex))
         ' A different box number means the bar's price reached at least one further box in the
         ' column's direction. Example: in an up column at box 120 with a high of 103, the scan
         ' returns box 121.
         If nBoxPrice <> nCurBox Then
            'There's a new box in the current column.  Allocate boxes
            'and store them.
            nCurBox = nBoxPrice
            matColumns(nCurColumn).anBox(enuColDirection) = nBoxPrice
            ' Every box number between the last stored box and the new one gets its own entry, so
            ' a three-box jump on one bar appends three boxes.
            For nNewBoxPrice = matBoxes(nBoxIndex - 1).nBox + CInt(fSign) To nBoxPrice Step CInt(fSign)
               AllocBoxes(nBoxIndex + 1)
               ' Asking for the box after nNewBoxPrice - fSign yields the price of nNewBoxPrice
               ' itself; nTargetBox receives that same number.
               fBoxPrice = GetNextBox(enuColDirection, fBoxMultiplier, nNewBoxPrice - CInt(fSign), nTargetBox)
               matBoxes(nBoxIndex).fBoxPrice = fBoxPrice
               matBoxes(nBoxIndex).nBox = nNewBoxPrice
               matBoxes(nBoxIndex).nColumn = nCurColumn
               matBoxes(nBoxIndex).nDirection = enuColDirection
               matBoxes(nBoxIndex).nPriceIndex = nPriceIndex
               matBoxes(nBoxIndex).nBoxColIndex = nBoxColIndex
               ' The previous box ends where this one begins. It is flagged empty when it was
               ' created on this same bar, which happens for every intermediate box of a multi-box
               ' jump. The first box of the jump starts on this bar, so the flag does not apply to
               ' it.
               matBoxes(nBoxIndex - 1).nPriceIndexNextBox = nPriceIndex
               matBoxes(nBoxIndex - 1).bIsEmpty = (matBoxes(nBoxIndex - 1).nPriceIndex = nPriceIndex)
               nBoxColIndex = nBoxColIndex + 1
               nBoxIndex = nBoxIndex + 1
            Next nNewBoxPrice

         Else
            'New price in opposing direction?
            nBoxPrice = ScanForNextBox(enuReverseDirection, nCurBox, fBoxMultiplier, mafData(enuReverseDirection)(nPriceIndex))

            ' Reversal test: with a reversal of 3 in an up column at box 121, the down scan must
            ' reach box 118. That box sits at 0.007 × 13924 ≈ 97.47, so a low at or below about
            ' 97.47 opens a new column.
            If System.Math.Abs(nBoxPrice - nCurBox) >= mnReversal Then
               'It's a valid reversal.
               'Prepare a new column.  Copy various data to it as appropriate.
               'This means copying the last coordinates before the reversal
               'over to it as the new column's starting coordinates, and then
               'record the data point index of that last pair.

               'Preserve the last pair of box indicies for the prior column
               nOpposingBox = nCurColumn
               'Set up a new column.  First look for the parameters we will
               'need to reverse-engineer roughly.  Note that by doing things
               'this way, we smoothly convert some information to sequential
               'info.
               nCurColumn = nCurColumn + 1
               ' The prior column's index is kept in nOpposingBox so its closing fields can be
               ' filled after the new column is allocated.
               AllocColumns(nCurColumn + 1)
               enuColDirection = enuReverseDirection
               enuReverseDirection = ReverseDirection(enuColDirection)
               fSign = DirectCast(IIf(enuColDirection = enuDirection.enuDirectionUp, 1.0F, -1.0F), Single)
               ' The new column's boxes start at the next free entry in matBoxes.
               matColumns(nCurColumn).nFirstBoxIndex = nBoxIndex
               ' The prior column's final size is fixed only now, because its far end could still
               ' grow until the reversal.
               matColumns(nOpposingBox).nNumBoxes = matColumns(nOpposingBox).anBox(1) - matColumns(nOpposingBox).anBox(0) + 1
               matColumns(nCurColumn).nDirection = enuColDirection
               nCurBox = nBoxPrice
               matColumns(nCurColumn).anBox(enuColDirection) = nBoxPrice
               ' The new column's near end sits one box inside the prior column's extreme. After
               ' an up column topped at 121, the new down column spans 120 down to 118.
               matColumns(nCurColumn).anBox(enuReverseDirection) = matColumns(nOpposingBox).anBox(enuReverseDirection) + CInt(fSign)
               matColumns(nCurColumn).nPriceIndex = nPriceIndex
               ' The prior column's last box is the one just before this bar's boxes, and the
               ' column ends on this bar.
               matColumns(nOpposingBox).nLastBoxIndex = nBoxIndex - 1
               matColumns(nOpposingBox).nPriceIndexNextCol = nPriceIndex
               ' Positions restart at 1 for the new column.
               nBoxColIndex = 1
               'Allocate the new boxes for the newly-reversed column
               For nNewBoxPrice = matBoxes(nBoxIndex - 1).nBox + CInt(fSign) To nBoxPrice Step CInt(fSign)
                  ' The first box appended is one step from the prior column's last box, which is
                  ' its extreme. In the example the entries are 120, 119 and 118, matching the new
                  ' column's anBox range.
                  AllocBoxes(nBoxIndex + 1)
                  fBoxPrice = GetNextBox(enuColDirection, fBoxMultiplier, nNewBoxPrice - CInt(fSign), nTargetBox)
                  matBoxes(nBoxIndex).fBoxPrice = fBoxPrice
                  matBoxes(nBoxIndex).nBox = nNewBoxPrice
                  matBoxes(nBoxIndex).nColumn = nCurColumn
                  matBoxes(nBoxIndex).nDirection = enuColDirection
                  matBoxes(nBoxIndex).nPriceIndex = nPriceIndex
                  matBoxes(nBoxIndex).nBoxColIndex = nBoxColIndex
                  matBoxes(nBoxIndex - 1).nPriceIndexNextBox = nPriceIndex
                  matBoxes(nBoxIndex - 1).bIsEmpty = (matBoxes(nBoxIndex - 1).nPriceIndex = nPriceIndex)
                  nBoxColIndex = nBoxColIndex + 1
                  nBoxIndex = nBoxIndex + 1
               Next nNewBoxPrice
            End If
         End If
      Next nPriceIndex

      ' After the loop nPriceIndex equals nNumRec, one past the last bar. This leaves the open
      ' column and its last box marked as running through the end of the data, so a later resume
      ' treats them as covering the last record.
      matColumns(nCurColumn).nNumBoxes = matColumns(nCurColumn).anBox(1) - matColumns(nCurColumn).anBox(0) + 1
      matColumns(nCurColumn).nLastBoxIndex = nBoxIndex - 1
      matColumns(nCurColumn).nPriceIndexNextCol = nPriceIndex
      mnNumColumns = nCurColumn + 1
      ' The arrays are trimmed to their exact counts so that callers of PointAndFigureData can
      ' rely on Length.
      If matColumns.Length <> mnNumColumns Then
         ReDim Preserve matColumns(mnNumColumns - 1)
      End If
      ' nBoxIndex is one past the last written box, so it is the box count.
      mnNumBoxes = nBoxIndex
      matBoxes(nBoxIndex - 1).nPriceIndexNextBox = nPriceIndex
      matBoxes(nBoxIndex - 1).bIsEmpty = (matBoxes(nBoxIndex - 1).nPriceIndex = nPriceIndex)
      If matBoxes.Length <> mnNumBoxes Then
         ReDim Preserve matBoxes(mnNumBoxes - 1)
      End If

   End Function

   ''' <summary>
   ''' Walks box numbers from nCurBox in direction nDir for as long as the next box's price is
   ''' reached by fData. It returns the last box reached, or nCurBox itself when even the next box
   ''' is out of reach.
   ''' </summary>
   Private Shared Function ScanForNextBox( _
         ByVal nDir As enuDirection, _
         ByVal nCurBox As Integer, _
         ByVal fBoxMultiplier As Single, _
         ByVal fData As Single) As Integer

      Dim nNextBox As Integer
      Dim fSign As Single

      fSign = CSng(IIf(nDir = enuDirection.enuDirectionUp, 1.0F, -1.0F))

      'Is there another box in this column?
      Do While (((GetNextBox(nDir, fBoxMultiplier, nCurBox, nNextBox) - fData) * fSign) <= 0) AndAlso (Math.Abs(nCurBox) < MAX_BOXES)
         nCurBox = nNextBox
      Loop

      Return nCurBox

   End Function

   ''' <summary>
   ''' Finds the box whose half-open range from nPriceIndex up to nPriceIndexNextBox contains
   ''' nDataRec, stepping by nStepDir from nStartLookingAtBox. When no box matches, the walk leaves
   ''' the table and the result is -1 when stepping backward or mnNumBoxes when stepping forward.
   ''' </summary>
   Private Function DataIndexToBoxIndex( _
         ByVal nDataRec As Integer, _
         ByVal nStepDir As Integer, _
         ByVal nStartLookingAtBox As Integer) _
         As Integer

      Dim nCurBoxIndex As Integer

      nCurBoxIndex = nStartLookingAtBox

      'Preconditions
      If (nCurBoxIndex >= mnNumBoxes) Or (nCurBoxIndex < 0) Then
         Return -1
      End If

      'Set nCurBoxIndex properly at the starting end
      If nStepDir >= 0 Then
         If matBoxes(nCurBoxIndex).nPriceIndex > nDataRec Then
            nCurBoxIndex = 0
         End If
      Else
         If matBoxes(nCurBoxIndex).nPriceIndexNextBox < nDataRec Then
            nCurBoxIndex = mnNumBoxes - 1
         End If
      End If

      'Look up from the starting point until we either ...
      ' a) hit a box whose index is greater than our current data point
      ' b) run off the end of the table.
      Do While 0 <= nCurBoxIndex And nCurBoxIndex < mnNumBoxes AndAlso Not (matBoxes(nCurBoxIndex).nPriceIndex <= nDataRec And nDataRec < matBoxes(nCurBoxIndex).nPriceIndexNextBox)
         nCurBoxIndex = nCurBoxIndex + nStepDir
      Loop

      Return nCurBoxIndex

   End Function

   ''' <summary>
   ''' Ensures matColumns can hold nNumColumns entries. Existing entries are preserved and new slots
   ''' get a fresh CPNFColumn with a two-element anBox, which CalculatePNF indexes by direction.
   ''' </summary>
   Private Sub AllocColumns(ByVal nNumColumns As Integer)

      Dim nNewSize As Integer
      Dim nCurSize As Integer
      Dim nCurIndex As Integer

      If matColumns.Length >= nNumColumns Then
         Exit Sub
      End If

      nCurSize = matColumns.Length
      ' Growth doubles plus 5. From empty, a request for 1 gives upper bound 5, or 6 slots; a
      ' request larger than that uses twice the request plus 5.
      nNewSize = matColumns.Length * 2 + 5
      If nNumColumns > nNewSize Then
         nNewSize = nNumColumns * 2 + 5
      End If
      ' ReDim takes an upper bound, so the array gets nNewSize + 1 elements.
      ReDim Preserve matColumns(nNewSize)

      ' Only the slots added by this growth are filled, so existing columns keep their data.
      For nCurIndex = nCurSize To matColumns.Length - 1
         matColumns(nCurIndex) = New CPNFColumn
         ReDim matColumns(nCurIndex).anBox(1)
      Next nCurIndex
   End Sub

   ''' <summary>
   ''' Same growth rule as AllocColumns, applied to matBoxes; new slots get a fresh CPNFBox each.
   ''' </summary>
   Private Sub AllocBoxes(ByVal nNumBoxes As Integer)
      Dim nNewSize As Integer
      Dim nCurSize As Integer
      Dim nCurIndex As Integer

      If matBoxes.Length >= nNumBoxes Then
         Exit Sub
      End If

      nCurSize = matBoxes.Length
      nNewSize = matBoxes.Length * 2 + 5
      If nNumBoxes > nNewSize Then
         nNewSize = nNumBoxes * 2 + 5
      End If
      ReDim Preserve matBoxes(nNewSize)
      For nCurIndex = nCurSize To matBoxes.Length - 1
         matBoxes(nCurIndex) = New CPNFBox
      Next nCurIndex
   End Sub

   ''' <summary>
   ''' Any value other than up maps to up, so only up and down are expected.
   ''' </summary>
   Private Shared Function ReverseDirection(ByVal enuDir As enuDirection) As enuDirection

      If enuDir = enuDirection.enuDirectionUp Then
         Return enuDirection.enuDirectionDown
      Else
         Return enuDirection.enuDirectionUp
      End If

   End Function

   ''' <summary>
   ''' Reads and writes the same field as parameter index 3 of ParameterValue.
   ''' </summary>
   Public Property NumBarsToRun() As Integer
      Get
         Dim sETXT As String = String.Empty

         Try
            NumBarsToRun = mnNumBarsToRun
         Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
         End Try
      End Get
      Set(ByVal Value As Integer)
         mnNumBarsToRun = Value
      End Set
   End Property

   ''' <summary>
   ''' Moves one box number in nDir, returns that box's price and passes the new number back through
   ''' nBox. Example: up from 120 gives nBox 121 and 0.007 × 14641 ≈ 102.49 with multiplier 1.
   ''' </summary>
   Public Shared Function GetNextBox( _
         ByVal nDir As enuDirection _
         , ByVal fBoxMultiplier As Single _
         , ByVal nOldBox As Integer _
         , ByRef nBox As Integer _
         ) As Single
      Dim sETXT As String = String.Empty

      Try
         'Which way we are going?
         If nDir = enuDirection.enuDirectionUp Then
            nBox = nOldBox + 1
         Else
            nBox = nOldBox - 1
         End If

         Return GetBoxByNumber(fBoxMultiplier, nBox)
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
      End Try
   End Function

   ''' <summary>
   ''' Inverts A × n² × multiplier for the given price and returns the price of the resulting box
   ''' along with its number.
   ''' </summary>
   Public Shared Function GetBoxByPrice( _
         ByVal fBoxMultiplier As Single, _
         ByVal fTargetPrice As Single, _
         ByRef nBox As Integer) As Single
      'Do this by Quadratic Formula.  a = 1*Mult*A, b = 0, c = -Price

      Dim sETXT As String = String.Empty
      Dim fBox As Single

      Try
         fBox = QuadraticFormula(fBoxMultiplier * A, -Math.Abs(fTargetPrice))
         ' The ceiling picks the first box at or above the price. Example: price 100 with
         ' multiplier 1 gives sqrt(100 / 0.007) ≈ 119.52, rounded up to box 120 at 100.8. The
         ' price's sign carries into the box number.
         nBox = CInt(Math.Ceiling(fBox * Math.Sign(fTargetPrice)))
         Return GetBoxByNumber(fBoxMultiplier, nBox)
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
      End Try

   End Function

   Public Shared Function GetBoxByNumber( _
         ByVal fBoxMultiplier As Single, _
         ByVal nTargetBox As Integer _
         ) As Single
      Dim sETXT As String = String.Empty

      Try
         ' Squaring the box number makes the step from box n to n + 1 equal A × multiplier × (2n +
         ' 1). At n = 120 that is 0.007 × 241 ≈ 1.69, about 1.7% of the price.
         Return A * nTargetBox * nTargetBox * fBoxMultiplier
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
      End Try

   End Function

   ''' <summary>
   ''' Scales the multiplier by bar length for minute data; every other periodicity returns the
   ''' multiplier unchanged.
   ''' </summary>
   Public Shared Function ResizeMultiplier( _
                     ByVal fMultiplier As Single, _
                     ByVal oDP As CNSDPBase _
                     ) As Single

      Dim sETXT As String = String.Empty

      Try
         Select Case oDP.Periodicity
            Case enuPeriodicity.enuPeriodMinutes
               'Count by minutes
               Return fMultiplier * oDP.Compression / 420 * 2
            Case Else
               Return fMultiplier
         End Select
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
      End Try

   End Function

   Public Sub Dispose() Implements System.IDisposable.Dispose
      Dim sETXT As String = String.Empty
      Try
         ' Releasing the arrays drops this instance's references to the computed chart; references
         ' already handed out by PointAndFigureData still point at the arrays.
         matColumns = Nothing
         matBoxes = Nothing
      Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sETXT)
         LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sETXT, False)
      End Try
   End Sub

End Class
