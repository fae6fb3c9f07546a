Imports ZenveLor


''' <summary>
''' Swing pivot indicator. Results are read only through WildersPivotData. NumArrays is 0, and the
''' generic array, element, trend line and value accessors all raise an error.
''' </summary>
<ComClass("0DA55122-889B-4F57-9AB9-8BF3FC823B59", "3E133AF5-C425-4243-A379-25107E4936AB")>
Public NotInheritable Class CCalc_WildersPivots
    Inherits CCalculationsBase
    Implements IDisposable

    '
    'parameters
    Private mnNumRec As Integer
    ''' <summary>
    ''' Bars used to smooth the average true range. It also sets the warm-up length of 2 * periods +
    ''' 1 bars before the first pivot search.
    ''' </summary>
    Private mnATRPeriods As Integer
    ''' <summary>
    ''' Number of past pivots tracked per side. The history buffers hold two more slots than this.
    ''' </summary>
    Private mnPivotCount As Integer
    ''' <summary>
    ''' Multiple of the ATR that a close must move away from the swing extreme's close before a
    ''' pivot is confirmed. 0 confirms on any close beyond the extreme-bar close.
    ''' </summary>
    Private mfPivotSense As Single
    '
    Private manPivotType() As Integer
    ''' <summary>
    ''' Per bar: the running extreme price of the unconfirmed swing.
    ''' </summary>
    Private mafNewPivot() As Single
    ''' <summary>
    ''' Per bar: the bar number of that running extreme.
    ''' </summary>
    Private manNewPivotBar() As Integer
    ''' <summary>
    ''' Per bar: a snapshot of the low pivot bar numbers, with the newest at index 0.
    ''' </summary>
    Private manLowBar()() As Integer
    ''' <summary>
    ''' Per bar: a snapshot of the low pivot prices, aligned index for index with manLowBar.
    ''' </summary>
    Private mafLowPivot()() As Single
    ''' <summary>
    ''' Per bar: a snapshot of the high pivot bar numbers, with the newest at index 0.
    ''' </summary>
    Private manHighBar()() As Integer
    ''' <summary>
    ''' Per bar: a snapshot of the high pivot prices, aligned index for index with manHighBar.
    ''' </summary>
    Private mafHighPivot()() As Single
    '
    Private mabSignalOK() As Boolean
    '
    Private mnTerm As enuTerm
    '
    Public Sub Dispose() Implements IDisposable.Dispose
        Const csFUNC As String = "Finalize"
        Dim sSource As String = String.Empty

        Try
            '
            ' clear out memory
            Erase manPivotType
            ' Erase sets each array to Nothing. After this WildersPivotData returns False for
            ' every bar until Calculate runs again.
            Erase mafNewPivot
            Erase manNewPivotBar
            Erase manLowBar
            Erase mafLowPivot
            Erase manHighBar
            Erase mafHighPivot
            Erase mabSignalOK
            '
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    '**********************************************************************
    ' Name Property     : Name
    '
    ' Description       : This property returns the name of the calculation
    '
    ' Inputs            : None
    '
    ' Returns           : String
    '**********************************************************************
    Public Overrides ReadOnly Property Name() As String
        Get
            Const csFUNC As String = "Name"
            Dim sSource As String = String.Empty

            Try
                '
                Name = "WildersPivots"
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
                Exit Property
            End Try
        End Get
    End Property

    '**********************************************************************
    ' Name Property     : UniqueID
    '
    ' Description       : This property returns the unique ID for this
    '                     calculation. Calculations with identical
    '                     UniqueIDs are the same
    '
    ' Inputs            : None
    '
    ' Returns           : String
    '**********************************************************************
    Public Overrides ReadOnly Property UniqueID() As String
        Get
            Const csFUNC As String = "UniqueID"
            Dim sSource As String = String.Empty

            Try
                '
                UniqueID = Name & "(" & mnATRPeriods & "_" & mnPivotCount & "_" & mfPivotSense & ")"
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
                Exit Property
            End Try
        End Get
    End Property

    '**********************************************************************
    ' Name Property     : Term
    '
    ' Description       : This property is used to control the length of
    '                     the analysis
    '
    ' Inputs            : None
    '
    ' Returns           : Term
    '**********************************************************************
    Public Overrides Property Term() As enuTerm
        Get
            Const csFUNC As String = "Term_Get"
            Dim sSource As String = String.Empty

            Try
                '
                Term = mnTerm
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
                Exit Property
            End Try
        End Get
        Set(ByVal Value As enuTerm)
            mnTerm = Value
        End Set
    End Property


    '**********************************************************************
    ' Name Property     : NumParameters
    '
    ' Description       : This property returns the number of parameters
    '                     used in the calculation
    '
    ' Inputs            : None
    '
    ' Returns           : Short
    '**********************************************************************
    Public Overrides ReadOnly Property NumParameters() As Short
        Get
            Const csFUNC As String = "NumParameters_Get"
            Dim sSource As String = String.Empty

            Try
                '
                NumParameters = 3
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
                Exit Property
            End Try
        End Get
    End Property

    '**********************************************************************
    ' Name Property     : ParameterName
    '
    ' Description       : This property returns the name of the specified
    '                     parameter
    '
    ' Inputs            : Long - index of the parameter
    '
    ' Returns           : String
    '**********************************************************************
    Public ReadOnly Property ParameterName(ByVal nIndex As Integer) As String
        Get
            Const csFUNC As String = "ParameterName_Get"
            Dim sSource As String = String.Empty

            Try
                '
                Select Case nIndex
                    Case 0
                        ParameterName = "ATR Periods"
                    Case 1
                        ParameterName = "Pivot Count"
                    Case 2
                        ParameterName = "Pivot Sensitivity"
                    Case Else
                        ' The throw is caught by the handler below only if the exception filter
                        ' accepts it. Otherwise it reaches the caller.
                        Throw New ArgumentException("Invalid Parameter Index!")
                End Select
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
                Exit Property
            End Try
        End Get
    End Property

    '**********************************************************************
    ' Name Property     : ParameterValue
    '
    ' Description       : This property is used to set and get the
    '                     values of the parameters
    '
    ' Inputs            : Long - index of the parameter
    '                     Single - value of parameter
    '**********************************************************************
    Public Overrides Property ParameterValue(ByVal nIndex As Integer) As Single
        Get
            Const csFUNC As String = "ParameterValue_Get"
            Dim sSource As String = String.Empty

            Try
                '
                Select Case nIndex
                    Case 0
                        ParameterValue = mnATRPeriods
                    Case 1
                        ParameterValue = mnPivotCount
                    Case 2
                        ParameterValue = mfPivotSense
                    Case Else
                        Throw New ArgumentException("Invalid Parameter Index!")
                End Select
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
                Exit Property
            End Try
        End Get
        Set(ByVal fValue As Single)
            '
            Select Case nIndex
                Case 0
                    ' CInt rounds to the nearest even integer on a tie. Example: 14.5 becomes 14
                    ' and 15.5 becomes 16. The value is not range checked here.
                    mnATRPeriods = CInt(fValue)
                Case 1
                    mnPivotCount = CInt(fValue)
                Case 2
                    mfPivotSense = fValue
                Case Else
                    Throw New ArgumentException("Invalid Parameter Index!")
            End Select
            '
        End Set
    End Property

    '**********************************************************************
    ' Name Property     : ParameterValueDefault
    '
    ' Description       : This property returns the default value of the
    '                     specified parameter
    '
    ' Inputs            : Long - index of the parameter
    '
    ' Returns           : Single
    '**********************************************************************
    Public Overrides ReadOnly Property ParameterValueDefault(ByVal nIndex As Integer) As Single
        Get
            Const csFUNC As String = "ParameterValueDefault_Get"
            Dim sSource As String = String.Empty

            Try
                '
                Select Case nIndex
                    Case 0
                        ' Defaults in index order: 14 ATR periods, 10 pivots, sensitivity 1.
                        ParameterValueDefault = 14
                    Case 1
                        ParameterValueDefault = 10
                    Case 2
                        ParameterValueDefault = 1
                    Case Else
                        Throw New ArgumentException("Invalid Parameter Index!")
                End Select
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
                Exit Property
            End Try
        End Get
    End Property

    '**********************************************************************
    ' Name Property     : NumArrays
    '
    ' Description       : This property returns the number of arrays
    '                     used in the calculation
    '
    ' Inputs            : None
    '
    ' Returns           : Short
    '**********************************************************************
    Public Overrides ReadOnly Property NumArrays() As Short
        Get
            Const csFUNC As String = "NumArrays_Get"
            Dim sSource As String = String.Empty

            Try
                '
                NumArrays = 0
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
                Exit Property
            End Try
        End Get
    End Property

    '**********************************************************************
    ' Name Property     : ArrayName
    '
    ' Description       : This property returns the name of the specified
    '                     array
    '
    ' Inputs            : Long - index of the array
    '
    ' Returns           : String
    '**********************************************************************
    Public Overrides ReadOnly Property ArrayName(ByVal nArrayIndex As Short) As String
        Get
            Const csFUNC As String = "ArrayName_Get"
            Dim sSource As String = String.Empty

            Try
                '
                Call Err.Raise(-2147467263)
                ArrayName = ""
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
                Exit Property
            End Try
        End Get
    End Property

    '**********************************************************************
    ' Name Property     : ArrayType
    '
    ' Description       : This property returns the type of data in the
    '                     calculation's specified array
    '
    ' Inputs            : Long - index of the array
    '
    ' Returns           : enumCalculationArrayType
    '**********************************************************************
    Public Overrides Function ArrayType(ByVal nArrayIndex As Integer) As enumCalculationArrayType
        Const csFUNC As String = "ArrayType"
        Dim sSource As String = String.Empty

        Try
            '
            Call Err.Raise(-2147467263)
            '
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    '**********************************************************************
    ' Name Property     : ArrayNumRec
    '
    ' Description       : This property returns the number of records
    '                     in the calculation's specified array
    '                     used in the calculation
    '
    ' Inputs            : None
    '
    ' Returns           : Long
    '**********************************************************************
    Public Overrides ReadOnly Property ArrayNumRec(ByVal nArrayIndex As Short) As Integer
        Get
            Const csFUNC As String = "ArrayNumRec_Get"
            Dim sSource As String = String.Empty

            Try
                '
                ArrayNumRec = mnNumRec
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
                Exit Property
            End Try
        End Get
    End Property

    '**********************************************************************
    ' Name Property     : ArrayIntegerData
    '
    ' Description       : This property is used to set and get the
    '                     calculation's array of Long data
    '
    ' Inputs            : Long - index of the array
    '**********************************************************************
    Public Overrides Function ArrayIntegerData(ByVal nArrayIndex As Integer) As Integer()
        Const csFUNC As String = "GetArrayIntegerData"
        Dim sSource As String = String.Empty

        Try
            '
            Call Err.Raise(-2147467263)
            ArrayIntegerData = Nothing
            '
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            Exit Function
        End Try
    End Function
    '
    '**********************************************************************
    ' Name Property     : ArrayIntegerData
    '
    ' Description       : This property is used to set and get the
    '                     calculation's array of Long data
    '
    ' Inputs            : Long - index of the array
    '**********************************************************************
    Public Overrides Sub SetArrayIntegerData(ByVal nArrayIndex As Short, ByRef anData() As Integer)
        Const csFUNC As String = "SetArrayIntegerData"
        Dim sSource As String = String.Empty

        Try
            '
            Call Err.Raise(-2147467263)
            '
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            Exit Sub
        End Try
    End Sub

    '**********************************************************************
    ' Name Property     : IntegerData
    '
    ' Description       : This property is used to set and get the
    '                     calculation's elements of Long data
    '
    ' Inputs            : Long - index of the array
    '                     Long - index of the element
    '                     Long - value of the element
    '**********************************************************************
    Public Overrides Property IntegerData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Integer
        Get
            Const csFUNC As String = "GetIntegerData"
            Dim sSource As String = String.Empty

            Try
                '
                Call Err.Raise(-2147467263)
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            '
            Call Err.Raise(-2147467263)
            '
        End Set
    End Property

    '**********************************************************************
    ' Name Property     : TrendLineData
    '
    ' Description       : This property is used to set and get the
    '                     calculation's trend line data.
    '                     bUpper is true if you want the upper TL.
    '
    ' Inputs            : Boolean - TL type
    '                     Long - index of the trend line
    '**********************************************************************
    Public Overrides Function TrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer) As tTrendLine
        Const csFUNC As String = "GetTrendLineData"
        Dim sSource As String = String.Empty

        Try
            '
            Call Err.Raise(-2147467263)
            '
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            Exit Function
        End Try
    End Function

    '**********************************************************************
    ' Name Property     : TrendLineData
    '
    ' Description       : This property is used to set and get the
    '                     calculation's trend line data.
    '                     bUpper is true if you want the upper TL.
    '
    ' Inputs            : Boolean - TL type
    '                     Long - index of the trend line
    '**********************************************************************
    Public Overrides Sub SetTrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer, ByRef nData As tTrendLine)
        Const csFUNC As String = "SetTrendLineData"
        Dim sSource As String = String.Empty

        Try
            '
            Call Err.Raise(-2147467263)
            '
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            Exit Sub
        End Try
    End Sub

    '**********************************************************************
    ' Name Property     : TrendLineDataByRecord
    '
    ' Description       : This property is used to get the
    '                     calculation's trend line data.
    '
    '   bUpper is true if you want the upper TL.
    '   lRec is the given record of data
    '
    ' Returns           : tTrendLine
    '**********************************************************************
    Public Overrides ReadOnly Property TrendLineDataByRecord(ByVal bUpper As Boolean, ByVal lRec As Integer) As tTrendLine
        Get
            Const csFUNC As String = "TrendLineDataByRecord_Get"
            Dim sSource As String = String.Empty

            Try
                '
                Call Err.Raise(-2147467263)
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
                Exit Property
            End Try
        End Get
    End Property

    '**********************************************************************
    ' Name Property     : PointAndFigureData
    '**********************************************************************
    Public Overrides Sub PointAndFigureData(ByRef atColumns() As CPNFColumn, _
                                           ByRef nNumColumns As Integer, _
                                           ByRef atBoxes() As CPNFBox, _
                                           ByRef nNumBoxes As Integer, _
                                           ByRef afData()() As Single)
        Const csFUNC As String = "PointAndFigureData"
        Dim sSource As String = String.Empty

        Try
            '
            Call Err.Raise(-2147467263)
            '
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            Exit Sub
        End Try
    End Sub

    '**********************************************************************
    ' Method Name   : WildersPivotData
    '
    ' Description   : Wilders Computation
    '
    ' Inputs        : [Long    ]  Record Number
    '               : [Integer ]  Pivot Type (1 or -1)
    '               : [Single  ]  Pivot Value
    '               : [Integer ]  Pivot Record Number
    '               : [Integer ]  Pivot Low Bar
    '               : [Single  ]  Pivot Low Low Pivot Price
    '               : [Integer ]  Pivot High Bar
    '               : [Single  ]  Pivot High High Pivot Price
    '               : [Boolean ]  Pivot Signal Confirmed
    '
    ' Outputs       : [Boolean ]  Correct Data Available -- TRUE or FALSE
    '**********************************************************************
    Public Overrides Function WildersPivotData(ByVal nRec As Integer, _
                                             ByRef nPivotType As Integer, _
                                             ByRef fNewPivot As Single, _
                                             ByRef nNewPivotBar As Integer, _
                                             ByRef anLowBar() As Integer, _
                                             ByRef afLowPivot() As Single, _
                                             ByRef anHighBar() As Integer, _
                                             ByRef afHighPivot() As Single, _
                                             ByRef bSignalOK As Boolean) As Boolean
        Const csFUNC As String = "WildersPivotData"
        Dim sSource As String = String.Empty

        Try
            ' Returns False for any bar that has not been calculated: bars before the ATR warm-up,
            ' runs that stopped early, or arrays cleared by Dispose. Bar 0 is never valid.
            If manPivotType Is Nothing OrElse nRec <= 0 OrElse nRec > manPivotType.Length - 1 OrElse manPivotType(nRec) = 0 Then
                WildersPivotData = False
            ElseIf manHighBar Is Nothing OrElse nRec > manHighBar.Length - 1 Then
                WildersPivotData = False
            ElseIf manLowBar Is Nothing OrElse nRec > manLowBar.Length - 1 Then
                WildersPivotData = False
            ElseIf manHighBar(nRec) Is Nothing OrElse manLowBar(nRec) Is Nothing Then
                WildersPivotData = False
            Else
                '
                nPivotType = manPivotType(nRec)

                fNewPivot = mafNewPivot(nRec)
                ' These describe the swing still in progress as of nRec: its extreme price and the
                ' bar where that extreme occurred.
                nNewPivotBar = manNewPivotBar(nRec)
                '
                anLowBar = manLowBar(nRec)
                afLowPivot = mafLowPivot(nRec)
                anHighBar = manHighBar(nRec)
                afHighPivot = mafHighPivot(nRec)
                ' bSignalOK is True only when this bar confirmed a pivot. Callers that act once
                ' per reversal should test it rather than a change in nPivotType.
                bSignalOK = mabSignalOK(nRec)
                '
                WildersPivotData = True
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            Exit Function
        End Try
    End Function

    '**********************************************************************
    ' Name Property     : ArraySingleData
    '
    ' Description       : This property is used to set and get the
    '                     calculation's array of Single data
    '
    ' Inputs            : Long - index of the array
    '**********************************************************************
    Public Overrides Function ArraySingleData(ByVal nArrayIndex As Integer) As Single()
        Const csFUNC As String = "GetArraySingleData"
        Dim sSource As String = String.Empty

        Try
            '
            Call Err.Raise(-2147467263)
            ArraySingleData = Nothing
            '
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            Exit Function
        End Try
    End Function
    '
    '**********************************************************************
    ' Name Property     : ArraySingleData
    '
    ' Description       : This property is used to set and get the
    '                     calculation's array of Single data
    '
    ' Inputs            : Long - index of the array
    '**********************************************************************
    Public Overrides Sub SetArraySingleData(ByVal nArrayIndex As Short, ByRef afData() As Single)
        Const csFUNC As String = "SetArraySingleData"
        Dim sSource As String = String.Empty

        Try
            '
            Call Err.Raise(-2147467263)
            '
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            Exit Sub
        End Try
    End Sub

    '**********************************************************************
    ' Name Property     : SingleData
    '
    ' Description       : This property is used to set and get the
    '                     calculation's elements of Single data
    '
    ' Inputs            : Long - index of the array
    '                     Long - index of the element
    '                     Single - value of the element
    '
    ' Returns           : Single
    '**********************************************************************
    Public Overrides Property SingleData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Single
        Get
            Const csFUNC As String = "GetSingleData"
            Dim sSource As String = String.Empty

            Try
                '
                Call Err.Raise(-2147467263)
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            '
            Call Err.Raise(-2147467263)
            '
        End Set
    End Property

    '**********************************************************************
    ' Name Property     : Calculate
    '
    ' Description       : This method calculates the elements of the
    '                     arrays
    '
    ' Inputs            : nDP
    '                   : long - starting position for calculation
    '**********************************************************************
    Public Overrides Sub Calculate(ByVal oDP As COTDPBase, ByVal nStartRec As Integer)
        Const csFUNC As String = "Calculate"
        Dim sSource As String = String.Empty

        Try
            ' Working pivot buffers for the current run. They are cloned into the per-bar members
            ' on every bar.
            Dim anLowBar() As Integer
            Dim afLow() As Single
            Dim anHighBar() As Integer
            Dim afHigh() As Single

            Dim afATR() As Single 'Full length ATR
            Dim oIndi As New CIndicatorLib
            '

            ' check the dp
            If oDP Is Nothing OrElse oDP.NumRec <= 0 Then Exit Sub

            ' A negative pivot count would give a negative ReDim bound below, so the run stops
            ' here. In that case the previous results and mnNumRec are left untouched.
            If mnPivotCount < 0 Then Exit Sub

            ' number of records needed before calculation
            Dim lATR_Start As Integer

            ' avg ran is the first element in the ATR array.
            ' we need to make sure we have enough records before we
            ' can properly calculate the avg ran for our initial peak used
            ' in our Wilder's style search for pivots

            ' find the line
            lATR_Start = 2 * mnATRPeriods + 1

            ' check to make sure we have enough data
            If lATR_Start > oDP.NumRec - 1 Then Exit Sub

            ' set numrec
            mnNumRec = oDP.NumRec

            ' One slot per bar, indexed by bar number. Bars before lATR_Start are never written,
            ' so their manPivotType stays 0 and WildersPivotData reports no data for them.
            ReDim mabSignalOK(0 To mnNumRec - 1)
            ReDim manHighBar(0 To mnNumRec - 1)
            ReDim manLowBar(0 To mnNumRec - 1)
            ReDim manNewPivotBar(0 To mnNumRec - 1)
            ReDim manPivotType(0 To mnNumRec - 1)
            ReDim mafHighPivot(0 To mnNumRec - 1)
            ReDim mafLowPivot(0 To mnNumRec - 1)
            ReDim mafNewPivot(0 To mnNumRec - 1)

            ' Each pivot buffer has mnPivotCount + 2 elements, because ReDim takes an upper bound.
            ' Example: a pivot count of 10 gives indices 0 to 11. A pivot count of 0 still gives
            ' two slots.
            ReDim anLowBar(mnPivotCount + 1)
            ReDim afLow(mnPivotCount + 1)
            ReDim anHighBar(mnPivotCount + 1)
            ReDim afHigh(mnPivotCount + 1)

            'Now calculate the ATR
            If Not oIndi.indWildersVolatility(0, mnNumRec, oDP.ArrHigh(), oDP.ArrLow(), oDP.ArrClose(), mnATRPeriods, afATR) Then
                Exit Sub
            End If

            Dim nDir As Integer
            Dim fPeak As Single  'High
            Dim nPeakBar As Integer
            Dim bSignal As Boolean
            Dim i As Integer

            'Initialize pivot arrays
            For i = 0 To mnPivotCount - 1
                ' Pivot history slots start at the close of the first calculated bar. This gives
                ' the buffers a price level near the data until real pivots shift in. When
                ' mnPivotCount is 0 the loop body does not run.
                afHigh(i) = oDP.Close(lATR_Start)
                afLow(i) = oDP.Close(lATR_Start)
                anLowBar(i) = lATR_Start
                anHighBar(i) = lATR_Start
            Next
            'Determine initial direction
            If oDP.High(lATR_Start) > oDP.High(lATR_Start - 1) Then
                nDir = 1
                ' In an up start, this bar's low is taken as the most recent low pivot, and its
                ' high becomes the peak candidate.
                anLowBar(0) = lATR_Start
                afLow(0) = oDP.Low(lATR_Start)
                fPeak = oDP.High(lATR_Start)
                nPeakBar = lATR_Start
            Else
                nDir = -1
                ' In a down start, this bar's high is taken as the most recent high pivot, and its
                ' low becomes the trough candidate.
                anHighBar(0) = lATR_Start
                afHigh(0) = oDP.High(lATR_Start)
                fPeak = oDP.Low(lATR_Start)
                nPeakBar = lATR_Start
            End If

            ' Every run rebuilds the whole series from lATR_Start to the last bar. nStartRec does
            ' not limit the range.
            For lBar As Integer = lATR_Start To mnNumRec - 1

                bSignal = False

                If nDir > 0 Then
                    ' In an up swing, a strictly higher high moves the peak forward. An equal or
                    ' lower high goes to the reversal test instead, which compares closes, not
                    ' highs. The close must fall below the close on the peak bar by more than
                    ' mfPivotSense times the ATR of the current bar. Example: peak-bar close 100,
                    ' ATR 2, sensitivity 1.5 gives a threshold of 97, so only a close under 97
                    ' confirms a high pivot.
                    If oDP.High(lBar) > fPeak Then
                        fPeak = oDP.High(lBar)
                        nPeakBar = lBar
                    Else
                        'Check for pivot signal
                        If oDP.Close(lBar) < oDP.Close(nPeakBar) - mfPivotSense * afATR(lBar) Then
                            'It's a High Pivot!!!
                            'Shift arrays back
                            For i = afHigh.Length - 1 To 1 Step -1
                                ' The buffers are shifted from the end toward the front before
                                ' slot 0 is written. Index 0 always holds the newest pivot, and
                                ' the oldest entry drops off the last slot. Reversing this order
                                ' would overwrite slot 0 before it is copied into slot 1.
                                afHigh(i) = afHigh(i - 1)
                                anHighBar(i) = anHighBar(i - 1)
                            Next
                            ' The confirmed high pivot is the extreme high reached during the
                            ' swing, not the close used for the test. Its bar is the peak bar,
                            ' which can lie several bars before the bar that confirmed it.
                            afHigh(0) = fPeak
                            anHighBar(0) = nPeakBar
                            nDir = -1
                            ' After a high pivot the search restarts at the confirming bar. Its
                            ' low becomes the first trough candidate, so that bar can itself
                            ' become the next low pivot.
                            fPeak = oDP.Low(lBar)
                            nPeakBar = lBar
                            bSignal = True
                        End If
                    End If
                ElseIf nDir < 0 Then
                    ' The down swing mirrors this. A strictly lower low moves the trough.
                    ' Otherwise the close must rise above the trough-bar close by more than
                    ' mfPivotSense times the current ATR. Example: trough-bar close 50, ATR 1,
                    ' sensitivity 1 confirms a low pivot only on a close above 51.
                    If oDP.Low(lBar) < fPeak Then
                        fPeak = oDP.Low(lBar)
                        nPeakBar = lBar
                    Else
                        'Check for pivot signal
                        If oDP.Close(lBar) > oDP.Close(nPeakBar) + mfPivotSense * afATR(lBar) Then
                            'It's a Low Pivot!!!
                            'Shift arrays back
                            For i = afLow.Length - 1 To 1 Step -1
                                ' Same newest-first shift as for highs: slot 0 is freed for the
                                ' new low and the last slot is discarded.
                                afLow(i) = afLow(i - 1)
                                anLowBar(i) = anLowBar(i - 1)
                            Next
                            afLow(0) = fPeak
                            anLowBar(0) = nPeakBar
                            nDir = 1
                            ' After a low pivot the confirming bar's high seeds the next peak,
                            ' which mirrors the restart after a high pivot.
                            fPeak = oDP.High(lBar)
                            nPeakBar = lBar
                            bSignal = True
                        End If
                    End If
                End If
                ' True only on the bar where a reversal was confirmed. Every other bar stores
                ' False, even inside a swing that follows a signal.
                mabSignalOK(lBar) = bSignal
                ' Each bar gets its own copy of the pivot buffers. Arrays are reference types, so
                ' storing anHighBar itself would make every bar share one array, and later shifts
                ' would rewrite the history of earlier bars.
                manHighBar(lBar) = anHighBar.Clone
                manLowBar(lBar) = anLowBar.Clone
                mafHighPivot(lBar) = afHigh.Clone
                mafLowPivot(lBar) = afLow.Clone
                ' manNewPivotBar and mafNewPivot hold the running extreme of the current, still
                ' unconfirmed swing. They are not the last confirmed pivot.
                manNewPivotBar(lBar) = nPeakBar
                ' nDir is only ever set to 1 or -1 before this point. A stored 0 therefore always
                ' means the bar was not calculated.
                manPivotType(lBar) = nDir
                mafNewPivot(lBar) = fPeak
            Next
            '
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub

    '**********************************************************************
    ' Name Property     : Clone
    '
    ' Description       : This property returns a new instance of this
    '                     calculation
    '
    ' Inputs            : None
    '
    ' Returns           : CCalculationsBase
    '**********************************************************************
    Public Overrides Function Clone() As CCalculationsBase
        Const csFUNC As String = "Clone"
        Dim sSource As String = String.Empty

        Try
            '
            Dim oClone As CCalculationsBase = New CCalc_WildersPivots
            '
            oClone.Term = mnTerm
            ' Only Term and the three parameters are copied. The new instance has no results until
            ' its own Calculate runs.
            oClone.ParameterValue(0) = ParameterValue(0)
            oClone.ParameterValue(1) = ParameterValue(1)
            oClone.ParameterValue(2) = ParameterValue(2)
            '
            Clone = oClone
            '
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Function

    '**********************************************************************
    ' Name Property     : UpdateOrder
    '
    ' Description       : This property returns the order in which the
    '                     calculation gets updated during calculation
    '
    ' Inputs            : None
    '
    ' Returns           : Integer
    '**********************************************************************
    Public Overrides ReadOnly Property UpdateOrder() As Integer
        Get
            Const csFUNC As String = "UpdateOrder_Get"
            Dim sSource As String = String.Empty

            Try
                '
                UpdateOrder = 9
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
    End Property


    Private Shared Function GetTermDefaultPeriods(ByVal nTerm As enuTerm) As Integer
        Err.Raise(-2147467263)
    End Function


    '**********************************************************************
    ' Name Property     : DateData
    '
    ' Description       : This property is used to set and get the
    '                     calculation's elements of Date data
    '
    ' Inputs            : Long - index of the array
    '                     Long - index of the element
    '                     Date - value of the element
    '**********************************************************************
    Public Overrides Property DateData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Date
        Get
            Const csFUNC As String = "GetDateData"
            Dim sSource As String = String.Empty

            Try
                '
                Call Err.Raise(-2147467263)
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal dDate As Date)
            '
            Call Err.Raise(-2147467263)
            '
        End Set
    End Property
    '
    '**********************************************************************
    ' Name Property     : DateData
    '
    ' Description       : This property is used to set and get the
    '                     calculation's array of Date data
    '
    ' Inputs            : Long - index of the array
    '**********************************************************************
    Public Overrides Sub SetArrayDateData(ByVal nArrayIndex As Short, ByRef adData() As Date)
        Const csFUNC As String = "SetArrayDateData"
        Dim sSource As String = String.Empty

        Try
            '
            Call Err.Raise(-2147467263)
            '
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            Exit Sub
        End Try
    End Sub

    '**********************************************************************
    ' Name Property     : ArrayDateData
    '
    ' Description       : This property is used to set and get the
    '                     calculation's array of Date data
    '
    ' Inputs            : Long - index of the array
    '**********************************************************************
    Public Overrides Function ArrayDateData(ByVal nArrayIndex As Integer) As Date()
        Const csFUNC As String = "GetArrayDateData"
        Dim sSource As String = String.Empty

        Try
            '
            Call Err.Raise(-2147467263)
            ArrayDateData = Nothing
            '
        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            Exit Function
        End Try
    End Function

    '**********************************************************************
    ' Name Property     : StringValue
    '
    ' Description       : This property is used to set and get the
    '                     value of a string parameter
    '
    ' Inputs            : Long - index of the parameter
    '
    ' Returns           : String
    '**********************************************************************
    Public Overrides Property StringValue(ByVal nParam As Integer) As String
        Get
            Const csFUNC As String = "GetStringValue"
            Dim sSource As String = String.Empty

            Try
                '
                Call Err.Raise(-2147467263)
                StringValue = ""
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
                Exit Property
            End Try
        End Get
        Set(ByVal Value As String)
            Call Err.Raise(-2147467263)
        End Set
    End Property

    '**********************************************************************
    ' Name Property     : BooleanValue
    '
    ' Description       : This property is used to set and get the
    '                     value of a Boolean parameter
    '
    ' Inputs            : Long - index of the parameter
    '                     Boolean - value of the parameter
    '
    ' Returns           : Boolean
    '**********************************************************************
    Public Overrides Property BooleanValue(ByVal nParam As Integer) As Boolean
        Get
            Const csFUNC As String = "GetBooleanValue"
            Dim sSource As String = String.Empty

            Try
                '
                Call Err.Raise(-2147467263)
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Call Err.Raise(-2147467263)
        End Set
    End Property

    '**********************************************************************
    ' Name Property     : DateValue
    '
    ' Description       : This property is used to set and get the
    '                     value of a Date parameter
    '
    ' Inputs            : Long - index of the parameter
    '                     Date - value of the parameter
    '
    ' Returns           : Date
    '**********************************************************************
    Public Overrides Property DateValue(ByVal nParam As Integer) As Date
        Get
            Const csFUNC As String = "GetDateValue"
            Dim sSource As String = String.Empty

            Try
                '
                Call Err.Raise(-2147467263)
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Date)
            Call Err.Raise(-2147467263)
        End Set
    End Property

    '**********************************************************************
    ' Name Property     : DoubleValue
    '
    ' Description       : This property is used to set and get the
    '                     value of a double parameter
    '
    ' Inputs            : Long - index of the parameter
    '                     Double - value of the parameter
    '
    ' Returns           : Double
    '**********************************************************************
    Public Overrides Property DoubleValue(ByVal nParam As Integer) As Double
        Get
            Const csFUNC As String = "GetDoubleValue"
            Dim sSource As String = String.Empty

            Try
                '
                Call Err.Raise(-2147467263)
                '
            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sSource)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
            End Try
        End Get
        Set(ByVal Value As Double)
            Call Err.Raise(-2147467263)
        End Set
    End Property

End Class
