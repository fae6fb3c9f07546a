' Computes a dynamic price target and its one-eighth step for each bar from the swing pivots of a
' Wilders pivot calculation, and exposes them through the CCalculationsBase interface as two
' Single arrays named Target and Eights. The six parameters go in and out through ParameterValue
' by index 0 to 5. Calculate must run after they are set, because it uses them to request the
' pivot calculation from the data provider, average recent swing ranges, and project that average
' from a base price. Results live in mafTarget and mafEights, sized to the provider's record
' count, and are read back through ArraySingleData or SingleData. Members for other data kinds
' only raise a shared error code. Most getters wrap their body in a Try whose filter passes the
' exception to modOTError.FilterNativeException; exceptions it accepts are logged and swallowed,
' so the member returns its type's default value.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
#If TWS = 1 Then
Imports VTDataSrc110

#End If
''' <summary>
''' Exposed to COM under the fixed class and interface identifiers given in the attribute, so
''' changing these GUIDs breaks COM clients bound to them.
''' </summary>
<ComClass("003FE67C-A1C5-4E8D-8C39-83F5F420DC96", "2B3A9E58-32F8-4EF7-8358-AE5D344370E6")> _
Public NotInheritable Class CCalc_DynamicTarget
    Inherits CCalculationsBase
    Implements IDisposable

#Region "Storage & Variable Declarations"

    ''' <summary>
    ''' The swing direction that WildersPivotData reports for a bar: up after a low pivot, down
    ''' after a high pivot.
    ''' </summary>
    Private Enum enuPivotType
        ''' <summary>
        ''' Compared directly against the Integer nPivotType filled in during Calculate, so these
        ''' must stay -1 and 1.
        ''' </summary>
        PIVOT_TYPE_DOWN = -1
        PIVOT_TYPE_UP = 1
    End Enum

    ''' <summary>
    ''' Stored and returned through Term and copied by Clone, but Calculate does not read it and
    ''' UniqueID does not include it.
    ''' </summary>
    Private mnTerm As enuTerm                           ' Required member variable for calculations
    ''' <summary>
    ''' Sets the ATR period passed to the pivot calculation and the warm-up length, because
    ''' Calculate starts at bar 2 * mnATRPeriods + 1.
    ''' </summary>
    Private mnATRPeriods As Integer                     ' ATR Periods
    ''' <summary>
    ''' A negative value makes Calculate exit at once; otherwise it sets how many swing ranges are
    ''' averaged.
    ''' </summary>
    Private mnPivotCount As Integer                     ' Pivot Count
    Private mfPivotSense As Single                      ' Pivot Sensitivity
    ''' <summary>
    ''' When True, every half cycle is averaged; when False, only slots aligned with the target side
    ''' are used, and twice as many pivots are requested.
    ''' </summary>
    Private mbAllCycles As Boolean                      ' All Cycles
    Private mbShortTarget As Boolean                    ' Short Target
    ''' <summary>
    ''' Percentage of the average swing that is added to or subtracted from the base price; 100
    ''' projects one full average swing.
    ''' </summary>
    Private mfTargetPercent As Single                   ' Target Percentage

    ''' <summary>
    ''' Set only when Calculate gets past its early exits, and returned for every array index by
    ''' ArrayNumRec.
    ''' </summary>
    Private mnNumRec As Integer                         ' Total number of records

    ''' <summary>
    ''' Both arrays are zero-based and indexed by record number, with one element per provider
    ''' record after Calculate.
    ''' </summary>
    Private mafTarget() As Single                       ' Dynamic Target
    Private mafEights() As Single                       ' Dynamic Target Eighths

#End Region

    ''' <summary>
    ''' Erase sets both result arrays to Nothing, so later SingleData reads throw and
    ''' ArraySingleData hands Nothing to CopyArray; mnNumRec is left unchanged.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sNativeInfo As String = String.Empty

        Try
            Erase mafTarget
            Erase mafEights
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub


    ''' <summary>
    ''' The constant also serves as the prefix of UniqueID.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get

            ' Name must be consistent if id dimension is to be used in symbol descriptions
            Dim sNativeInfo As String = String.Empty

            Try
                Name = "DynamicTarget"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    ''' <summary>
    ''' Joins Name with the six parameters in index order, separated by underscores. Booleans print
    ''' as True or False, so the defaults give DynamicTarget(14_10_1_True_False_100). Two objects
    ''' that differ only in Term share an ID.
    ''' </summary>
    Public Overrides ReadOnly Property UniqueID() As String
        Get
            ' Full name of calculation with dimension values of the parameters
            Dim sNativeInfo As String = String.Empty

            Try
                UniqueID = _
                        Name() & _
                        "(" & _
                        mnATRPeriods & _
                        "_" & _
                        mnPivotCount & _
                        "_" & _
                        mfPivotSense & _
                        "_" & _
                        mbAllCycles & _
                        "_" & _
                        mbShortTarget & _
                        "_" & _
                        mfTargetPercent & _
                        ")"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    Public Overrides Property Term() As enuTerm
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Term = mnTerm
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

        Set(ByVal Value As enuTerm)
            mnTerm = Value

        End Set
    End Property

    Public Overrides ReadOnly Property NumParameters() As Short
        Get
            ' Returns simply the number of parameters
            Dim sNativeInfo As String = String.Empty

            Try
                ' Must match the index range 0 to 5 handled by ParameterName, ParameterValue and
                ' ParameterValueDefault.
                NumParameters = 6
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Not an override, unlike the other parameter members. An out-of-range index throws inside the
    ''' Try, so whether the caller sees the error or gets Nothing depends on
    ''' modOTError.FilterNativeException.
    ''' </summary>
    Public ReadOnly Property ParameterName(ByVal nIndex As Integer) As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Select Case nIndex
                    Case 0
                        ParameterName = "ATR Periods"
                    Case 1
                        ParameterName = "Pivot Count"
                    Case 2
                        ParameterName = "Pivot Sensitivity"
                    Case 3
                        ParameterName = "All Cycles"
                    Case 4
                        ParameterName = "Short Target"
                    Case 5
                        ParameterName = "Target Percentage"
                    Case Else
                        ' Default for unknown parameters
                        Throw New ArgumentException("Invalid Parameter Index!")
                End Select
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    Public Overrides Property ParameterValue(ByVal nIndex As Integer) As Single
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Select Case nIndex
                    Case 0
                        ParameterValue = CSng(mnATRPeriods)
                    Case 1
                        ParameterValue = CSng(mnPivotCount)
                    Case 2
                        ParameterValue = mfPivotSense
                    Case 3
                        ' CSng of True is -1 in Visual Basic, so All Cycles and Short Target read
                        ' back as -1 or 0, not 1 or 0.
                        ParameterValue = CSng(mbAllCycles)
                    Case 4
                        ParameterValue = CSng(mbShortTarget)
                    Case 5
                        ParameterValue = mfTargetPercent
                    Case Else
                        ' Default for unknown parameters
                        Throw New ArgumentException("Invalid Parameter Index!")
                End Select
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
        Set(ByVal fValue As Single)
            ' There is no Try here, so an invalid index reaches the caller as ArgumentException.
            ' CInt rounds halves to even, so 14.5 becomes 14. CBool treats any nonzero value as
            ' True, including the -1 the getter returns.
            Select Case nIndex
                Case 0
                    mnATRPeriods = CInt(fValue)
                Case 1
                    mnPivotCount = CInt(fValue)
                Case 2
                    mfPivotSense = fValue
                Case 3
                    mbAllCycles = CBool(fValue)
                Case 4
                    mbShortTarget = CBool(fValue)
                Case 5
                    mfTargetPercent = fValue
                Case Else
                    ' Should never get here but just in case
                    Throw New ArgumentException("Invalid Parameter Index!")
            End Select

        End Set
    End Property

    Public Overrides ReadOnly Property ParameterValueDefault(ByVal nIndex As Integer) As Single
        Get
            ' Returns the default values for the parameters. 
            Dim sNativeInfo As String = String.Empty

            Try
                ' All Cycles defaults to 1, which the setter turns into True, and Short Target
                ' defaults to 0, so a default object computes a long, all-cycles target.
                Select Case nIndex
                    Case 0
                        '- "ATR Periods", Default = 14
                        ParameterValueDefault = 14
                    Case 1
                        '- "Pivot Count", Default = 10
                        ParameterValueDefault = 10
                    Case 2
                        '- "Pivot Sensitivity", Default = 1
                        ParameterValueDefault = 1
                    Case 3
                        '- "All Cycles", Default = 1
                        ParameterValueDefault = 1
                    Case 4
                        '- "Short Target", Default = 0
                        ParameterValueDefault = 0
                    Case 5
                        '- "Target Percentage", Default = 100
                        ParameterValueDefault = 100
                    Case Else
                        ' Default for unknown parameters
                        Throw New ArgumentException("Invalid Parameter Index!")
                End Select
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property NumArrays() As Short
        Get
            ' Returns the number of arrays returned by the calculation
            Dim sNativeInfo As String = String.Empty

            Try
                ' Matches the two indices, 0 and 1, that ArrayName, ArrayType, ArraySingleData and
                ' SingleData handle.
                NumArrays = 2
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property ArrayName(ByVal nArrayIndex As Short) As String
        Get
            ' Returns the names of the various arrays of data provided
            Dim sNativeInfo As String = String.Empty

            Try
                Select Case nArrayIndex

                    Case 0
                        ArrayName = "Target"
                    Case 1
                        ArrayName = "Eights"
                    Case Else
                        ' This is the error code that every unsupported member raises; the
                        ' assignment after it never runs because Err.Raise throws.
                        Err.Raise(&H80004001)
                        ArrayName = ""
                End Select
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property

    Public Overrides Function ArrayType(ByVal nArrayIndex As Integer) As CCalculationsBase.enumCalculationArrayType
        Dim sNativeInfo As String = String.Empty

        Try
            Select Case nArrayIndex
                Case 0
                    ArrayType = CCalculationsBase.enumCalculationArrayType.enuSingle
                Case 1
                    ArrayType = CCalculationsBase.enumCalculationArrayType.enuSingle
                Case Else
                    ' Both outputs are Single, which makes the Single accessors the only working
                    ' data paths.
                    Throw New ArgumentOutOfRangeException("nArrayIndex", nArrayIndex, "Invalid argument value to ArrayType()")
            End Select
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides ReadOnly Property ArrayNumRec(ByVal nArrayIndex As Short) As Integer
        Get
            ' Each array should return the same number of
            ' records as the calculation object itself
            Dim sNativeInfo As String = String.Empty

            Try
                ' Returns the same count for any index, with no range check. It is 0 until the
                ' first Calculate passes its checks, and it keeps the old count if a later call
                ' exits early.
                ArrayNumRec = mnNumRec
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

    End Property

    ''' <summary>
    ''' Raises for every index because neither output is an Integer array; the assignment after
    ''' Err.Raise never runs.
    ''' </summary>
    Public Overrides Function ArrayIntegerData(ByVal nArrayIndex As Integer) As Integer()
        Dim sNativeInfo As String = String.Empty

        Try
            ' Unreachable code to prevent compiler warnings
            Err.Raise(&H80004001)
            ArrayIntegerData = Nothing
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub SetArrayIntegerData(ByVal nArrayIndex As Short, ByRef anData() As Integer)
        Dim sNativeInfo As String = String.Empty

        Try
            Err.Raise(&H80004001)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    ''' <summary>
    ''' The getter raises inside its Try, while the setter raises with no handler, so a write always
    ''' reaches the caller as an error.
    ''' </summary>
    Public Overrides Property IntegerData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Integer
        Get
            ' Access array by record
            Dim sNativeInfo As String = String.Empty

            Try
                Err.Raise(&H80004001)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

        Set(ByVal Value As Integer)
            ' Store data into array by record

            Err.Raise(&H80004001)
        End Set
    End Property

    ''' <summary>
    ''' This calculation produces no trend-line data; the read, write and by-record forms only
    ''' raise.
    ''' </summary>
    Public Overrides Function TrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer) As tTrendLine
        Dim sNativeInfo As String = String.Empty

        Try
            Err.Raise(&H80004001)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
    Public Overrides Sub SetTrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer, ByRef nData As tTrendLine)
        Dim sNativeInfo As String = String.Empty

        Try
            Err.Raise(&H80004001)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub
    Public Overrides ReadOnly Property TrendLineDataByRecord(ByVal bUpper As Boolean, ByVal lRec As Integer) As tTrendLine
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Err.Raise(&H80004001)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get
    End Property
    ''' <summary>
    ''' Not supported here; the ByRef arguments are never assigned.
    ''' </summary>
    Public Overrides Sub PointAndFigureData(ByRef atColumns() As CPNFColumn, ByRef nNumColumns As Integer, ByRef atBoxes() As CPNFBox, ByRef nNumBoxes As Integer, ByRef afData()() As Single)
        Dim sNativeInfo As String = String.Empty

        Try
            Err.Raise(&H80004001)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' This object only consumes pivot data, from another calculation's WildersPivotData inside
    ''' Calculate; its own override only raises, so it cannot serve as a pivot source.
    ''' </summary>
    Public Overrides Function WildersPivotData(ByVal nRec As Integer, ByRef nPivotType As Integer, ByRef fNewPivot As Single, ByRef nNewPivotBar As Integer, ByRef anLowBar() As Integer, ByRef afLowPivot() As Single, ByRef anHighBar() As Integer, ByRef afHighPivot() As Single, ByRef bSignalOK As Boolean) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            Err.Raise(&H80004001)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns copy of array full of Single values
    ''' </summary>
    ''' <param name="nArrayIndex">Array index to the calc</param>
    ''' <returns>Returns a duplicate of the array contents</returns>
    ''' <remarks>This function returns copy of array full of Single values</remarks>
    Public Overrides Function ArraySingleData(ByVal nArrayIndex As Integer) As Single()
        ' Access array by record
        Dim sNativeInfo As String = String.Empty

        Try

            ' NOTE: The Arrays could just be returned directly since the indicator uses
            ' Rec=0 to represent the first record in the array. However, to make special
            ' case handling easier, you are encouraged to "copy" the internal arrays to
            ' another array before returning.

            Select Case nArrayIndex

                Case 0
                    ' If Calculate has never sized the arrays, the field passed here is still
                    ' Nothing.
                    ArraySingleData = CopyArray(mafTarget)

                Case 1
                    ArraySingleData = CopyArray(mafEights)

                Case Else
                    Err.Raise(&H80004001)
                    ArraySingleData = Nothing

            End Select
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides Sub SetArraySingleData(ByVal nArrayIndex As Short, ByRef afData() As Single)
        Dim sNativeInfo As String = String.Empty

        Try
            Select Case nArrayIndex
                Case 0
                    ' Assignment stores the caller's array reference, so later writes by the
                    ' caller or through SingleData show on both sides. mnNumRec is not changed, so
                    ' ArrayNumRec can disagree with the new array's length.
                    mafTarget = afData
                Case 1
                    mafEights = afData
                Case Else
                    Err.Raise(&H80004001)
            End Select
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Property SingleData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Single
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Select Case nArrayIndex
                    Case 0
                        ' lRec is used directly as a zero-based index; any value outside 0 to the
                        ' array's upper bound throws inside the Try.
                        SingleData = mafTarget(lRec)
                    Case 1
                        SingleData = mafEights(lRec)
                    Case Else
                        Err.Raise(&H80004001)
                End Select
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

        Set(ByVal fValue As Single)
            ' The setter has no Try, so a bad index or an unsized array throws straight to the
            ' caller.
            Select Case nArrayIndex
                Case 0
                    mafTarget(lRec) = fValue
                Case 1
                    mafEights(lRec) = fValue
                Case Else
                    Err.Raise(&H80004001)
            End Select


        End Set
    End Property

    ''' <summary>
    ''' lStartRec is not read; every call rebuilds both arrays from bar 2 * mnATRPeriods + 1 to the
    ''' last record. fTempSymMAX, fHLAverage, bPullBack and bInitialized are declared outside the
    ''' bar loop, so they keep their values from one bar to the next.
    ''' </summary>
    Public Overrides Sub Calculate(ByVal oDP As COTDPBase, ByVal lStartRec As Integer)
        ' Generally indicators will include code in this
        ' function to calculate the indicator.

        Dim nIC As CIndicatorLib

        'dimension variables
        Dim nRec As Integer
        Dim fHLAve As Single
        Dim fHLAverage As Single
        Dim nHLAveCount As Integer
        Dim bPullBack As Boolean
        Dim bNewHigh As Boolean
        Dim bInitialized As Boolean

        Dim afLowPivot() As Single
        Dim afHighPivot() As Single
        Dim anHighBar() As Integer
        Dim anLowBar() As Integer
        Dim nPivotType As Integer
        Dim nNewPivotBar As Integer
        Dim fNewPivot As Single
        Dim bSignalOK As Boolean

        Dim nPivotCount As Integer
        Dim nMinPivotCount As Integer

        Dim nStartRec As Integer

        Dim fTempSymMAX As Single
        Dim afHighestHigh() As Single
        Dim afLowestLow() As Single

        Dim sNativeInfo As String = String.Empty

        Try
            ' Supplies the highest-high and lowest-low scans used to find the base price.
            nIC = New CIndicatorLib

            ' Special case - check Param1 for special value
            If (mnPivotCount < 0) Then
                ' This and the later early exits leave mnNumRec and both arrays exactly as an
                ' earlier call left them.
                Exit Sub
            End If

            ' Worked count: with Pivot Count 10, aligned-only mode requests 20 pivots because it
            ' uses every second slot, and all-cycles mode requests 10.
            If (Not (mbAllCycles)) Then
                ' Only want one up one down
                nMinPivotCount = 2 * mnPivotCount
            Else
                ' Calculate each half cycle to build the average
                ' but only count mnParam2 of them
                nMinPivotCount = mnPivotCount
            End If

            ' Request the calculation object that supplies the pivots
            Dim nCalcBase As CCalculationsBase = oDP.GetDPCalculation( _
                    enuDPCalculationType.enuDPCalculationWildersPivots, _
                    -1, _
                    New Single() {mnATRPeriods, nMinPivotCount, mfPivotSense})

            ' The pivot calculation is recalculated from record 0 only when its count differs from
            ' the provider's record count.
            If (nCalcBase.ArrayNumRec(0) <> CType(oDP, CNSDPBase).NumRec) Then
                ' Update the data
                nCalcBase.Calculate(oDP, 0)
            End If

            ' Check that the array returned by the calculation object has updated
            ' data for the entire array
            If (nCalcBase.ArrayNumRec(0) <> CType(oDP, CNSDPBase).NumRec) Then
                ' Checked again so the loop only runs when the pivot data covers every provider
                ' record.
                Exit Sub
            End If

            ' Use the base object as the source for data on calculating objects etc
            nStartRec = (2 * mnATRPeriods) + 1
            ' Example: ATR Periods 14 gives a first bar of 29, so at least 30 records are needed;
            ' with fewer, the method exits before resizing anything.
            If (nStartRec > (CType(oDP, CNSDPBase).NumRec - 1)) Then
                ' Not enough records for calculation
                Exit Sub
            End If

            ' Set the T Array to the same number of records as the
            ' base data object to keep the arrays in "sync"
            mnNumRec = CType(oDP, CNSDPBase).NumRec

            ' ReDim without Preserve discards earlier results and zero-fills, so bars before
            ' nStartRec and bars where WildersPivotData returns False stay 0.
            ReDim mafTarget(mnNumRec - 1)
            ReDim mafEights(mnNumRec - 1)

            For nRec = nStartRec To (mnNumRec - 1)

                ' dimension vars
                bNewHigh = False
                ' Only the running sum, count and aligned flag are reset per bar; fHLAverage,
                ' fTempSymMAX and bPullBack are not.
                fHLAve = 0
                nHLAveCount = 0

                ' Only bars where this returns True change the outputs; the pivot type, price and
                ' bar arrays it passes back by reference drive everything below.
                If (nCalcBase.WildersPivotData(nRec, nPivotType, fNewPivot, nNewPivotBar, anLowBar, afLowPivot, anHighBar, afHighPivot, bSignalOK)) Then

                    ' bInitialized alternates across True bars. The first such bar after a reset
                    ' copies the previous bar's values and sets the flag; the next computes a
                    ' fresh target and clears it. New targets are therefore computed on every
                    ' second such bar.
                    If (bInitialized) Then

                        ' In aligned-only mode, the scan takes slot 0 only when the latest pivot
                        ' type matches the target side: up for a short target, down for a long
                        ' one.
                        If (Not (mbAllCycles)) Then
                            ' Not counting each half cycle
                            ' reset the counter at the start of a new cycle
                            If (mbShortTarget And (nPivotType = enuPivotType.PIVOT_TYPE_UP)) Then bNewHigh = True
                            If ((mbShortTarget = False) And (nPivotType = enuPivotType.PIVOT_TYPE_DOWN)) Then bNewHigh = True
                        End If

                        ' Taking a slot clears bNewHigh and skipping one sets it, so aligned-only
                        ' mode uses every second slot. Example: Pivot Count 10 with bNewHigh True
                        ' takes slots 0, 2 and so on up to 18. That is ten ranges, so the count
                        ' never reaches 20, the loop ends on the slot limit, and the average
                        ' divides by 10.
                        For nPivotCount = 0 To (nMinPivotCount - 1) Step 1

                            ' A zero price in either array at this slot ends the scan, so having
                            ' fewer pivots than requested just shortens the average.
                            If (afHighPivot(nPivotCount) = 0 Or afLowPivot(nPivotCount) = 0) Then
                                Exit For
                            End If
                            If (mbAllCycles = True Or bNewHigh = True) Then
                                ' Only slot 0 sets the base price fTempSymMAX and bPullBack; if
                                ' slot 0 is skipped, both keep their values from an earlier bar.
                                If (nPivotCount = 0) Then
                                    ' When this test passes, the base is the extreme reached since
                                    ' the slot-0 pivot and the first range runs from that pivot to
                                    ' it. Otherwise the base is one of the slot-0 pivots and the
                                    ' first range is the slot-0 high minus low.
                                    If (TIIf(mbShortTarget, nPivotType <> enuPivotType.PIVOT_TYPE_UP, nPivotType <> enuPivotType.PIVOT_TYPE_DOWN)) Then
                                        ' For a short target, the window runs from the slot-0 low
                                        ' bar through nRec inclusive, so a low at bar 40 and nRec
                                        ' 50 gives a length of 11. The base is the highest high
                                        ' read at index nRec.
                                        If (mbShortTarget = True) Then
                                            ' Short target at low
                                            nIC.indHighestHigh(anLowBar(nPivotCount), (nRec - anLowBar(nPivotCount) + 1), ((CType(oDP, CNSDPBase)).ArrHigh), (nRec - anLowBar(nPivotCount)), afHighestHigh)
                                            fTempSymMAX = afHighestHigh(nRec)
                                            fHLAve = fHLAve + (Math.Abs(afLowPivot(nPivotCount) - fTempSymMAX))
                                        Else
                                            ' long target at high
                                            nIC.indLowestLow(anHighBar(nPivotCount), (nRec - anHighBar(nPivotCount) + 1), ((CType(oDP, CNSDPBase)).ArrLow), (nRec - anHighBar(nPivotCount)), afLowestLow)

                                            ' Long-target mirror: the base is the lowest low since
                                            ' the slot-0 high bar, and the range is measured down
                                            ' from that high.
                                            fTempSymMAX = afLowestLow(nRec)
                                            fHLAve = fHLAve + (Math.Abs(fTempSymMAX - afHighPivot(nPivotCount)))
                                        End If
                                    Else
                                        ' hit target on cycle return automaticly
                                        fTempSymMAX = TIIf(mbShortTarget, afHighPivot(nPivotCount), afLowPivot(nPivotCount))
                                        ' In this branch the slot-0 range is added whole, whatever
                                        ' the direction.
                                        fHLAve = fHLAve + (Math.Abs(afLowPivot(nPivotCount) - afHighPivot(nPivotCount)))
                                    End If
                                    nHLAveCount = nHLAveCount + 1

                                    ' True when the slot-0 high came at a later bar than the
                                    ' slot-0 low; it picks which neighbouring pivots are paired in
                                    ' all-cycles mode.
                                    bPullBack = anHighBar(nPivotCount) > anLowBar(nPivotCount)

                                Else

                                    ' All-cycles mode adds up to two ranges per slot after slot 0,
                                    ' checking the limit between them so the count stops exactly
                                    ' at nMinPivotCount. Example: Pivot Count 10 gives 1 range at
                                    ' slot 0 and 9 after slot 4, and the first addition at slot 5
                                    ' reaches 10 and stops.
                                    If (mbAllCycles) Then
                                        If (bPullBack) Then
                                            fHLAve = fHLAve + (Math.Abs((afHighPivot(nPivotCount - 1) - afLowPivot(nPivotCount - 1))))
                                            nHLAveCount = nHLAveCount + 1
                                            If (nHLAveCount = nMinPivotCount) Then Exit For
                                            ' With a pullback, the second leg joins the previous
                                            ' slot's low to this slot's high.
                                            fHLAve = fHLAve + (Math.Abs((afLowPivot(nPivotCount - 1) - afHighPivot(nPivotCount))))
                                            nHLAveCount = nHLAveCount + 1
                                        Else
                                            fHLAve = fHLAve + (Math.Abs(afHighPivot(nPivotCount - 1) - afLowPivot(nPivotCount - 1)))
                                            nHLAveCount = nHLAveCount + 1

                                            If (nHLAveCount = nMinPivotCount) Then Exit For
                                            ' Without a pullback, the second leg joins the
                                            ' previous slot's high to this slot's low.
                                            fHLAve = fHLAve + (Math.Abs((afHighPivot(nPivotCount - 1) - afLowPivot(nPivotCount))))
                                            nHLAveCount = nHLAveCount + 1
                                        End If
                                    Else
                                        ' Aligned-only mode adds just this slot's own high-to-low
                                        ' range.
                                        fHLAve = fHLAve + (Math.Abs((afLowPivot(nPivotCount) - afHighPivot(nPivotCount))))
                                        nHLAveCount = nHLAveCount + 1
                                    End If


                                End If

                                ' Clearing the flag makes aligned-only mode skip the next slot;
                                ' all-cycles mode never reads the flag.
                                bNewHigh = False

                                If (nHLAveCount = nMinPivotCount) Then Exit For

                            Else
                                ' A skipped slot re-arms the flag so the following slot is taken.
                                bNewHigh = True
                            End If


                        Next nPivotCount

                        ' If no range was added, fHLAverage keeps its value from an earlier bar,
                        ' or 0 if there was none.
                        If (nHLAveCount > 0) Then fHLAverage = fHLAve / nHLAveCount

                        ' Ja wohl, we have a vaild average
                        If (mbShortTarget) Then
                            ' calc support target
                            mafTarget(nRec) = fTempSymMAX - (((mfTargetPercent * fHLAverage) / 100))
                            ' A short target sits below the base by mfTargetPercent of the
                            ' average. Base 100, average 8 and 50 percent give 96, with an eighth
                            ' step of (96 - 100) / 8 = -0.5.
                            mafEights(nRec) = (mafTarget(nRec) - fTempSymMAX) / 8
                        Else
                            ' calc resistance target
                            mafTarget(nRec) = fTempSymMAX + (((mfTargetPercent * fHLAverage) / 100))
                            ' A long target sits above the base. Base 100, average 8 and 100
                            ' percent give 108, with an eighth step of (100 - 108) / 8 = -1, so
                            ' both branches give a negative step for a positive average.
                            mafEights(nRec) = (fTempSymMAX - mafTarget(nRec)) / 8
                        End If


                        ' Clearing the flag makes the next True bar only carry values forward.
                        bInitialized = False

                    Else

                        ' Copies the previous bar's outputs, which are still 0 if that bar was
                        ' never written.
                        mafTarget(nRec) = mafTarget(nRec - 1)
                        mafEights(nRec) = mafEights(nRec - 1)
                        If (Not (bInitialized)) Then
                            ' Calc new target or keep old one
                            bInitialized = True
                        End If

                    End If

                End If

            Next nRec
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' If the filter accepts a failure in the loop, the bars already written stay, later
            ' bars stay 0, and mnNumRec keeps its new value.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Function Clone() As CCalculationsBase
        ' Returns an OT calculation object equal to the object being cloned
        Dim sNativeInfo As String = String.Empty

        Try
            '---Declare the new instance of this specific calculation object
            Dim nCalcBase As CCalculationsBase = New CCalc_DynamicTarget

            '---Copy the specific data

            nCalcBase.Term = mnTerm
            ' ParameterValue round-trips the Booleans, since -1 converts back to True. Result
            ' arrays and mnNumRec are not copied, so the clone needs its own Calculate.
            nCalcBase.ParameterValue(0) = ParameterValue(0)
            nCalcBase.ParameterValue(1) = ParameterValue(1)
            nCalcBase.ParameterValue(2) = ParameterValue(2)
            nCalcBase.ParameterValue(3) = ParameterValue(3)
            nCalcBase.ParameterValue(4) = ParameterValue(4)
            nCalcBase.ParameterValue(5) = ParameterValue(5)

            '--- return the new instance from this function
            Clone = nCalcBase
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Overrides ReadOnly Property UpdateOrder() As Integer
        ' The update order is used to ensure that calculations that
        ' rely on other calculations are updated in the correct order.
        ' When objects are matched for updating, the highest value goes first
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                UpdateOrder = 10
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

    End Property

    ''' <summary>
    ''' The Date, String, Boolean and Double accessors below all raise the shared error code;
    ''' getters do so inside a Try and setters without one, so a write always reaches the caller as
    ''' an error.
    ''' </summary>
    Public Overrides Property DateData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Date
        Get
            ' Access array by record
            Dim sNativeInfo As String = String.Empty

            Try
                Err.Raise(&H80004001)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

        Set(ByVal dDate As Date)
            ' Store data into array by record

            Err.Raise(&H80004001)
        End Set
    End Property

    Public Overrides Sub SetArrayDateData(ByVal nArrayIndex As Short, ByRef adData() As Date)
        Dim sNativeInfo As String = String.Empty

        Try
            Err.Raise(&H80004001)
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Overrides Function ArrayDateData(ByVal nArrayIndex As Integer) As Date()
        Dim sNativeInfo As String = String.Empty

        Try
            ' Unreachable code to prevent compiler warnings
            Err.Raise(&H80004001)
            ArrayDateData = Nothing
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' None of the six parameters is a string, Boolean, date or Double value here; all of them go
    ''' through ParameterValue as Single.
    ''' </summary>
    Public Overrides Property StringValue(ByVal nParam As Integer) As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Err.Raise(&H80004001)
                StringValue = ""
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

        Set(ByVal Value As String)
            Err.Raise(&H80004001)
        End Set
    End Property

    Public Overrides Property BooleanValue(ByVal nParam As Integer) As Boolean
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Err.Raise(&H80004001)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try

        End Get

        Set(ByVal Value As Boolean)
            Err.Raise(&H80004001)
        End Set
    End Property

    Public Overrides Property DateValue(ByVal nParam As Integer) As Date
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Err.Raise(&H80004001)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As Date)
            Err.Raise(&H80004001)
        End Set
    End Property
    Public Overrides Property DoubleValue(ByVal nParam As Integer) As Double
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Err.Raise(&H80004001)
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get

        Set(ByVal Value As Double)
            Err.Raise(&H80004001)
        End Set
    End Property

End Class
