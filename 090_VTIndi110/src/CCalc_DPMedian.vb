' Computes a median-price series from each bar's high and low, plus a simple moving average over
' it, and exposes both through the members that CCalculationsBase defines. The host sets the
' period count through ParameterValue(0), then calls Calculate with a data provider and a start
' record. Calculate fills mafMedian and mafMAMedian through CIndicatorLib, and the host reads
' array 0 back through ArrayNumRec, ArraySingleData or SingleData. Only one parameter and one
' Single array are handled; the integer, date, trend-line, point-and-figure, pivot and
' typed-parameter members all raise &H80004001. Getters, functions and subs catch exceptions
' through a logging filter and then return their type's default, while setters have no handler and
' pass errors straight to the caller.
Option Strict On

Imports ZenveLor
Imports VelnoMex

''' <summary>
''' The two GUIDs fix the COM class and interface identity that COM clients bind to, so changing
''' either one breaks existing registrations; NotInheritable keeps that exposed surface fixed to
''' this class.
''' </summary>
<ComClass("028C3F0F-8EAE-4C56-B0B6-92A0358B4E71", "CDAEA6AA-3FE6-48D1-A34B-DB99AB2089F1")> _
Public NotInheritable Class CCalc_DPMedian
    Inherits CCalculationsBase
    Implements IDisposable

#Region "Instance Variable Declares"

    ''' <summary>
    ''' Holds the period count for the moving average and for how far Calculate backs up its start
    ''' record. It is 0 until ParameterValue(0) is set, because the default of 14 is only reported,
    ''' never assigned here.
    ''' </summary>
    Private mnNumPeriods As Short
    ''' <summary>
    ''' Record count copied from the data provider by the last Calculate that got past the
    ''' empty-data check, and reported by ArrayNumRec for array 0.
    ''' </summary>
    Private mlNumRec As Integer
    ''' <summary>
    ''' Median-price series filled by indMedianPrice; this is the only array exposed to the host as
    ''' array 0.
    ''' </summary>
    Private mafMedian() As Single
    ''' <summary>
    ''' Moving average of mafMedian written by indSimpleMovAvg. Calculate also treats Nothing here
    ''' as "never calculated" and starts again from record 0.
    ''' </summary>
    Private mafMAMedian() As Single

    ''' <summary>
    ''' Stored only for the Term property and copied by Clone; nothing in this class's math reads
    ''' it.
    ''' </summary>
    Private mnTerm As enuTerm

#End Region

#Region "Calculations Base Properties"

    ' Name of the calculation
    Public Overrides ReadOnly Property Name() As String
        Get
            ' sNativeInfo starts empty and is passed to FilterNativeException inside the Catch
            ' When filter. A filter runs before the stack unwinds, so GetExceptionPointers still
            ' refers to the live exception, and whatever text ends up in sNativeInfo is appended
            ' to the logged stack trace. If the filter returns False, the exception is not caught
            ' here and goes on to the caller. This same pattern wraps every getter, function and
            ' sub below.
            Dim sNativeInfo As String = String.Empty

            Try
                ' The fixed display name, which UniqueID also builds on.
                Name = "Median MovAvg"
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property UniqueID() As String
        Get
            Dim sNativeInfo As String = String.Empty

            ' Because mnNumPeriods starts at 0, this reads "Median MovAvg (0)" until a period
            ' count is set, and "Median MovAvg (14)" after ParameterValue(0) = 14.
            Try
                ' Some indicators change based on parameters - for those indicators
                ' we need to construct a name that would include the parameters (to make the
                ' name unique).
                '
                UniqueID = Name & " (" & CStr(mnNumPeriods) & ")"
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Property Term() As enuTerm
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' The getter returns whatever the setter last stored, or the enum's default on a
                ' new instance.
                Term = mnTerm
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As enuTerm)
            ' This setter has no handler, unlike the getter; Clone relies on it to carry the term
            ' across.
            mnTerm = Value
        End Set
    End Property

#End Region

#Region "Parameters"
    ' Number of parameters the calculation has
    Public Overrides ReadOnly Property NumParameters() As Short
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Must agree with the index checks below, where index 0 is the only parameter that
                ' ParameterName, ParameterValue and ParameterValueDefault accept.
                NumParameters = 1
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ' Name of parameter at position nIndex
    Public ReadOnly Property ParameterName(ByVal nIndex As Integer) As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Index 0 is the only valid parameter; any other index raises, and if the filter
                ' accepts the error the caller receives Nothing.
                Select Case nIndex
                    Case 0
                        ParameterName = "Number of Periods"
                    Case Else
                        Err.Raise(&H80004001)
                        ParameterName = Nothing
                End Select
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ' Value of parameter at position nIndex
    Public Overrides Property ParameterValue( _
                    ByVal nIndex As Integer) As Single
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Index 0 returns the Short period count widened to Single, so a stored 14 comes
                ' back as 14.0.
                Select Case nIndex
                    Case 0
                        ParameterValue = mnNumPeriods
                    Case Else
                        ' An unknown index raises; when the filter swallows it, the getter returns
                        ' 0.
                        Err.Raise(&H80004001)
                End Select
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal fValue As Single)
            ' This setter is unguarded, so a bad index or a conversion failure reaches the caller
            ' directly.
            Select Case nIndex
                Case 0
                    ' CShort rounds to the nearest whole number with ties going to even, so 14.5
                    ' becomes 14 and 15.5 becomes 16; a value outside the Short range throws
                    ' OverflowException. The arrays are not reset here, and the next Calculate
                    ' backs its start up by the new count.
                    mnNumPeriods = CShort(fValue)
                Case Else
                    Err.Raise(&H80004001)
            End Select
        End Set
    End Property

    ' Default value of parameter at position nIndex
    Public Overrides ReadOnly Property ParameterValueDefault( _
                    ByVal nIndex As Integer) As Single
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Select Case nIndex
                    Case 0
                        ' Only advertised to the host; mnNumPeriods is not set from it, so the
                        ' host must write it through ParameterValue(0) before calculating.
                        ParameterValueDefault = 14
                    Case Else
                        Err.Raise(&H80004001)
                End Select
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

#End Region

#Region "Data Storage"

    ' Number of arrays the calculation has
    Public Overrides ReadOnly Property NumArrays() As Short
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' One exposed array, even though the class holds two; only mafMedian is reachable
                ' by array index.
                NumArrays = 1
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ' Name of array at position nArrayIndex
    Public Overrides ReadOnly Property ArrayName( _
                    ByVal nArrayIndex As Short) As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Select Case nArrayIndex
                    Case 0
                        ' Array 0 is the median-price series; other indexes raise, and the caller
                        ' may get Nothing after logging.
                        ArrayName = "Median"
                    Case Else
                        Err.Raise(&H80004001)
                        ArrayName = Nothing
                End Select
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ' Number of records in array at position nArrayIndex
    Public Overrides ReadOnly Property ArrayNumRec( _
                    ByVal nArrayIndex As Short) As Integer
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Select Case nArrayIndex
                    Case 0
                        ' Reports the provider count saved by Calculate: 0 before the first
                        ' successful pass, and left unchanged by Dispose.
                        ArrayNumRec = mlNumRec
                    Case Else
                        Err.Raise(&H80004001)
                End Select
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ' Type of array at nArrayIndex (array of Singles, Integers, Dates, etc.)
    Public Overrides Function ArrayType( _
                    ByVal nArrayIndex As Integer) As enumCalculationArrayType
        Dim sNativeInfo As String = String.Empty

        Try
            Select Case nArrayIndex
                Case 0
                    ' Tells the host to use the Single accessors for array 0.
                    ArrayType = enumCalculationArrayType.enuSingle
                Case Else
                    ' Unlike the other members, a bad index here throws
                    ' ArgumentOutOfRangeException, which still passes through the same logging
                    ' filter.
                    Throw New ArgumentOutOfRangeException("nArrayIndex", nArrayIndex, "Invalid argument value to ArrayType()")
            End Select
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function 'ArrayType

    ' Array itself of Singles (full array)
    Public Overrides Function ArraySingleData( _
                    ByVal nArrayIndex As Integer) As Single()
        Dim sNativeInfo As String = String.Empty

        Try
            Select Case nArrayIndex
                Case 0
                    ' Before the first Calculate, or after Dispose, there is no array, so Nothing
                    ' is returned instead of calling Clone on a null reference.
                    If mafMedian Is Nothing Then
                        ArraySingleData = Nothing
                    Else
                        ' Returns a shallow copy of the Single array, so edits the caller makes to
                        ' the result don't touch mafMedian; writes must go through
                        ' SetArraySingleData or SingleData.
                        ArraySingleData = CType(mafMedian.Clone, Single())
                    End If

                Case Else
                    Err.Raise(&H80004001)
                    ArraySingleData = Nothing
            End Select
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ' By sending the full array back and forth (instead of individual element access)
    ' we get away with fewer calls between C++ and VB (across process/dll).
    Public Overrides Sub SetArraySingleData( _
                    ByVal nArrayIndex As Short, _
                    ByRef afData() As Single)
        Dim sNativeInfo As String = String.Empty

        Try
            Select Case nArrayIndex
                Case 0
                    ' Replaces the whole median array with the result of CopyArray; the next
                    ' Calculate recomputes from its adjusted start record over that array.
                    mafMedian = modMain.CopyArray(afData)

                Case Else
                    Err.Raise(&H80004001)
            End Select
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Property SingleData( _
                    ByVal nArrayIndex As Short, _
                    ByVal lRec As Integer) As Single
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Select Case nArrayIndex
                    Case 0
                        ' Reads the stored array directly, with no bounds check of its own. An
                        ' lRec outside the array, or a call before any Calculate, throws, and the
                        ' getter then logs and returns 0 if the filter accepts the exception.
                        SingleData = mafMedian(lRec)
                    Case Else
                        Err.Raise(&H80004001)
                End Select
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            Select Case nArrayIndex
                Case 0
                    ' Writes into the live array with no handler, so index or null errors reach
                    ' the caller; the value stands until a later Calculate overwrites that record.
                    mafMedian(lRec) = Value
                Case Else
                    Err.Raise(&H80004001)
            End Select
        End Set
    End Property

    ' Array itself of Integers (full array)
    Public Overrides Function ArrayIntegerData( _
                    ByVal nArrayIndex As Integer) As Integer()
        Dim sNativeInfo As String = String.Empty

        Try
            ' Integer arrays are not provided by this calculation; if the filter accepts the
            ' raised error, the function returns Nothing.
            Err.Raise(&H80004001)

            ArrayIntegerData = Nothing
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ' By sending the full array back and forth (instead of individual element access)
    ' we get away with fewer calls between C++ and VB (across process/dll).
    Public Overrides Sub SetArrayIntegerData( _
                    ByVal nArrayIndex As Short, _
                    ByRef anData() As Integer)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Integer array input is refused the same way; the passed array is left untouched.
            Err.Raise(&H80004001)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Property IntegerData( _
                    ByVal nArrayIndex As Short, _
                    ByVal lRec As Integer) As Integer
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Per-record integer access is refused; the getter returns 0 if the error is
                ' swallowed.
                Err.Raise(&H80004001)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' The setter raises directly to the caller because it has no handler.
            Err.Raise(&H80004001)
        End Set
    End Property

    ' Trend line data access
    Public Overrides Function TrendLineData( _
                    ByVal bUpper As Boolean, _
                    ByVal lTrendLineRec As Integer) As tTrendLine
        Dim sNativeInfo As String = String.Empty

        Try
            ' Trend lines are not produced by this calculation, so every trend-line member raises.
            Err.Raise(&H80004001)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function 'TrendLineData

    Public Overrides Sub SetTrendLineData( _
                    ByVal bUpper As Boolean, _
                    ByVal lTrendLineRec As Integer, _
                    ByRef nData As tTrendLine)
        Dim sNativeInfo As String = String.Empty

        Try
            ' The incoming tTrendLine is ignored and the raised error is logged.
            Err.Raise(&H80004001)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property TrendLineDataByRecord( _
                    ByVal bUpper As Boolean, _
                    ByVal lRec As Integer) As tTrendLine
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Record-based trend-line lookup is refused in the same way as TrendLineData.
                Err.Raise(&H80004001)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

#End Region

#Region "Prefab Specific Properties"
    Public Overrides Function Clone() As CCalculationsBase
        Dim sNativeInfo As String = String.Empty

        Try
            ' The copy carries only the term and the period count. Its arrays and record count
            ' start empty, so its first Calculate starts from record 0 because its mafMAMedian is
            ' Nothing.
            Dim nCalc As CCalculationsBase = New CCalc_DPMedian()
            nCalc.Term = mnTerm
            ' Goes through the public property on both sides, so the Short count makes a round
            ' trip through Single and CShort; whole numbers come back unchanged.
            nCalc.ParameterValue(0) = Me.ParameterValue(0)

            Clone = nCalc
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

#End Region

#Region "Calculate Function"

    ' Calculate will be called with CDP and index at which to start the calculation
    ' Previous indexes' calculated data can be used to start the calculation (value at nStartIndex is being
    ' calculated).
    Public Overrides Sub Calculate( _
                    ByVal oDP As COTDPBase, _
                    ByVal nStartRec As Integer)
        Dim sNativeInfo As String = String.Empty

        Try
            ' A fresh CIndicatorLib is created on each call, and no state is kept in it between
            ' runs.
            Dim oLib As New CIndicatorLib
            Dim fOK As Boolean

            ' The provider must actually be a CNSDPBase; otherwise CType throws
            ' InvalidCastException, which goes to the logging filter.
            With CType(oDP, CNSDPBase)
                ' Initialize mafMedian array (array to calculate)
                If .NumRec <= 0 Then
                    Exit Sub
                End If

                ' Backs the start up by one window less one record so the averages around the new
                ' data are redone. For example, nStartRec 100 with 14 periods gives 100 - 14 + 1 =
                ' 87, and nStartRec 5 gives -8, which is clamped to 0 below.
                nStartRec = nStartRec - mnNumPeriods + 1
                If nStartRec < 0 Then
                    nStartRec = 0
                End If

                ' No saved average means this is the first pass, or the first after Dispose, so
                ' the whole series is built from record 0 whatever start was requested.
                If mafMAMedian Is Nothing Then
                    nStartRec = 0
                End If

                ' Saved before the library calls so that ArrayNumRec matches the provider even if
                ' a library call fails.
                mlNumRec = .NumRec

                ' Counts run from the adjusted start to the end of the data; for example, 101
                ' records from start 87 gives 14 records. The moving average runs only when the
                ' median step succeeds, because it reads mafMedian over the same range; a failed
                ' median step leaves mafMAMedian as it was.
                If oLib.indMedianPrice(nStartRec, .NumRec - nStartRec, .ArrHigh, .ArrLow, mafMedian) Then
                    ' Calculate the Simple Moving Avg over the median price data
                    fOK = oLib.indSimpleMovAvg(nStartRec, .NumRec - nStartRec, mafMedian, mnNumPeriods, mafMAMedian)
                Else
                    ' Other error handled inside indMedianPrice()
                End If
            End With
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#End Region

#Region "Point and Figure Specific Functions"

    Public Overrides Sub PointAndFigureData( _
                     ByRef atColumns() As CPNFColumn, _
                     ByRef nNumColumns As Integer, _
                     ByRef atBoxes() As CPNFBox, _
                     ByRef nNumBoxes As Integer, _
                     ByRef afData()() As Single)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Point-and-figure output is not supported; none of the ByRef arguments is changed.
            Err.Raise(&H80004001)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#End Region

#Region "Wilder Pivot Point Function"

    Public Overrides Function WildersPivotData( _
                        ByVal nRec As Integer, _
                        ByRef nPivotType As Integer, _
                        ByRef fNewPivot As Single, _
                        ByRef nNewPivotBar As Integer, _
                        ByRef anLowBar() As Integer, _
                        ByRef afLowPivot() As Single, _
                        ByRef anHighBar() As Integer, _
                        ByRef afHighPivot() As Single, _
                        ByRef bSignalOK As Boolean) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            ' Wilder pivots are not supported; the ByRef outputs are left as passed, and the
            ' function returns False if the error is swallowed.
            Err.Raise(&H80004001)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

#End Region

#Region "Recursive Caller Order Propperty"

    Public Overrides ReadOnly Property UpdateOrder() As Integer
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' A fixed value of 2, returned whatever the parameters are, which the host reads
                ' through UpdateOrder.
                UpdateOrder = 2
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

#End Region

#Region "Property Sheet Support"

    ' Array value access (for example, the EOM adp uses this to store the earnings dates)
    Public Overrides Property DateData( _
                    ByVal nArrayIndex As Short, _
                    ByVal lRec As Integer) As Date
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Date data is not kept by this calculation; every date accessor raises.
                Err.Raise(&H80004001)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dDate As Date)
            ' The setter raises straight to the caller because it has no handler.
            Err.Raise(&H80004001)
        End Set
    End Property

    ' By sending the full array back and forth (instead of individual element access)
    ' we get away with fewer calls between C++ and VB (across process/dll).
    Public Overrides Sub SetArrayDateData( _
                    ByVal nArrayIndex As Short, _
                    ByRef adData() As Date)
        Dim sNativeInfo As String = String.Empty

        Try
            ' The incoming date array is ignored.
            Err.Raise(&H80004001)
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ' Array value access (for example, the EOM adp uses this to store the earnings dates)
    Public Overrides Function ArrayDateData( _
                    ByVal nArrayIndex As Integer) As Date()
        Dim sNativeInfo As String = String.Empty

        Try
            ' If the filter accepts the raised error, the function returns Nothing.
            Err.Raise(&H80004001)

            ArrayDateData = Nothing
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

#End Region

#Region "Parameter Value Access"

    Public Overrides Property StringValue( _
                    ByVal nParam As Integer) As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Only numeric parameter access through ParameterValue is supported; the typed
                ' accessors for string, boolean, date and double all raise.
                Err.Raise(&H80004001)

                StringValue = Nothing
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As String)
            ' The string setter raises unguarded, like the other typed setters.
            Err.Raise(&H80004001)
        End Set
    End Property

    Public Overrides Property BooleanValue( _
                    ByVal nParam As Integer) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Boolean parameters don't exist for this calculation; the getter returns False if
                ' the error is swallowed.
                Err.Raise(&H80004001)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Err.Raise(&H80004001)
        End Set
    End Property

    Public Overrides Property DateValue( _
                    ByVal nParam As Integer) As Date
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Date parameters are refused; the getter returns the default Date if the error is
                ' swallowed.
                Err.Raise(&H80004001)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Date)
            Err.Raise(&H80004001)
        End Set
    End Property

    Public Overrides Property DoubleValue( _
                    ByVal nParam As Integer) As Double
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Double parameters are refused; the period count is read through ParameterValue
                ' instead.
                Err.Raise(&H80004001)
            Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Double)
            Err.Raise(&H80004001)
        End Set
    End Property

#End Region

#Region "IDisposable"

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sNativeInfo As String = String.Empty

        Try
            ' Dropping both arrays makes ArraySingleData return Nothing and forces the next
            ' Calculate to rebuild from record 0. mlNumRec and the parameters are kept, so the
            ' object can be recalculated after Dispose.
            mafMedian = Nothing
            mafMAMedian = Nothing
        Catch ex As Exception When modOTError.FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

#End Region

End Class
