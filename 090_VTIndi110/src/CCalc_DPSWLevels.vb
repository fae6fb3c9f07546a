'================================================================================
'* CLASS: CCalc_DPSWLevels
'================================================================================

Option Strict On
Option Explicit On


Imports System.Runtime.InteropServices
Imports ZenveLor


''' <summary>
''' COM clients locate this class and its interface by the ComClass IDs, so changing either one
''' breaks existing registrations.
''' </summary>
<ComClass("69AC9E81-EE24-48DE-8C4E-56D39576EE3B", "48AA9897-12F8-4E60-B638-5E5B396C5BDC")> _
Public NotInheritable Class CCalc_DPSWLevels
    Inherits ZenveLor.CCalculationsBase
    Implements IDisposable
    ''' <summary>
    ''' Database file name for the SW levels data, made visible to the rest of the assembly through
    ''' Friend access.
    ''' </summary>
    Friend Const SWLEVELSDATABASE As String = "SWLvls.mdb"
#Region " DECLARATIONS "

    ''' <summary>
    ''' Shared by every instance of this class, so all symbols and terms read from one collection;
    ''' Calc looks up each symbol's CSWLevelData in it and does nothing at all while it is Nothing.
    ''' </summary>
    Private Shared moSWLevels As CSWLevels

    ''' <summary>
    ''' Number of records the four output arrays are sized for. After a Calc that found data, it
    ''' equals the source's last record index plus one. It drops to zero when the source reports no
    ''' records.
    ''' </summary>
    Private mnRecs As Integer

    ''' <summary>
    ''' Flag array for output index 0: 1 where the upper level applies to that bar, 0 otherwise. It
    ''' is indexed by the same record numbers as the source's date array.
    ''' </summary>
    Private manUseUpperLvl() As Integer
    ''' <summary>
    ''' Output index 1 holds the upper level value for each bar, set to 0 wherever the matching flag
    ''' is 0.
    ''' </summary>
    Private mafUpperLvl() As Single
    ''' <summary>
    ''' Output index 2 is the lower-level flag array, filled with 1 or 0 in step with the upper
    ''' flags.
    ''' </summary>
    Private manUseLowerLvl() As Integer
    ''' <summary>
    ''' Output index 3 holds the lower level for each bar, set to 0 where the lower flag is 0.
    ''' </summary>
    Private mafLowerLvl() As Single

    ''' <summary>
    ''' Term stored through the Term property and carried over by Clone; no calculation in this
    ''' class reads it.
    ''' </summary>
    Private mnTerm As ZenveLor.enuTerm

#End Region


    ''' <summary>
    ''' Returns the flag array for index 0 or 2 by reference, not a copy, so a caller that writes
    ''' into it changes this object's data. The Single indexes 1 and 3 are rejected here;
    ''' ArraySingleData serves them.
    ''' </summary>
    Public Overrides Function ArrayIntegerData(ByVal nArrayIndex As Integer) As Integer()
        Dim sNativeMessage As String = System.String.Empty
        Try
            Select Case nArrayIndex
                Case 0
                    Return manUseUpperLvl
                Case 2
                    Return manUseLowerLvl
                Case Else
                    ' Err.Raise throws, so the Return below is never reached. If the Catch filter
                    ' accepts the error, the function ends by returning Nothing.
                    Err.Raise(Number:=-2147467263)
                    Return Nothing
            End Select
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
            ' Every member repeats this pattern. The Catch runs only when FilterNativeException
            ' returns True; otherwise the error goes on to the caller. After logging, control
            ' falls out of the member, which then returns its type's default value.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
        End Try
    End Function

    ''' <summary>
    ''' Display names for the four output indexes. Their order must match ArrayType and the Select
    ''' cases in the data accessors, which pair 0 with 1 and 2 with 3 as flag and value.
    ''' </summary>
    Public Overrides ReadOnly Property ArrayName(ByVal nArrayIndex As Short) As String
        Get
            Dim sNativeMessage As String = System.String.Empty
            Try
                ' nArrayIndex is a Short here but an Integer in ArrayType and the whole-array
                ' accessors; the same index numbers apply to both.
                Select Case nArrayIndex
                    Case 0
                        Return "Use Upper Level"
                    Case 1
                        Return "Upper Level"
                    Case 2
                        Return "Use Lower Level"
                    Case 3
                        Return "Lower Level"
                    Case Else
                        Err.Raise(Number:=-2147467263)
                        Return Nothing
                End Select
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Indexes 0 and 2 are Integer flag arrays, and 1 and 3 are Single level arrays. Unlike its
    ''' siblings, this member throws an ArgumentOutOfRangeException rather than raising an error by
    ''' number.
    ''' </summary>
    Public Overrides Function ArrayType(ByVal nArrayIndex As Integer) As ZenveLor.CCalculationsBase.enumCalculationArrayType
        Dim sNativeMessage As String = System.String.Empty
        Try
            Select Case nArrayIndex
                Case 0
                    Return enumCalculationArrayType.enuInteger
                Case 1
                    Return enumCalculationArrayType.enuSingle
                Case 2
                    Return enumCalculationArrayType.enuInteger
                Case 3
                    Return enumCalculationArrayType.enuSingle
                Case Else
                    Throw New System.ArgumentOutOfRangeException("nArrayIndex", nArrayIndex, "Invalid argument value to ArrayType()")
            End Select
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
        End Try
    End Function

    Public Overrides ReadOnly Property ArrayNumRec(ByVal nArrayIndex As Short) As Integer
        Get
            Dim sNativeMessage As String = System.String.Empty
            Try
                ' All four arrays share one length. The check only tests the upper bound, so a
                ' negative index also returns mnRecs.
                If nArrayIndex < 4 Then
                    Return mnRecs
                Else
                    Err.Raise(Number:=-2147467263)
                End If
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Works like ArrayIntegerData but for the Single level arrays at indexes 1 and 3, again
    ''' returning the live arrays rather than copies.
    ''' </summary>
    Public Overrides Function ArraySingleData(ByVal nArrayIndex As Integer) As Single()
        Dim sNativeMessage As String = System.String.Empty
        Try
            Select Case nArrayIndex
                Case 1
                    Return mafUpperLvl
                Case 3
                    Return mafLowerLvl
                Case Else
                    Err.Raise(Number:=-2147467263)
                    Return Nothing
            End Select
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
        End Try
    End Function


    ''' <summary>
    ''' Recomputes from lStartRec to the last record of oDP. With oDP.NumRec of 0, the end record is
    ''' -1, which makes Calc empty everything.
    ''' </summary>
    Public Overrides Overloads Sub Calculate(ByVal oDP As ZenveLor.COTDPBase, ByVal lStartRec As Integer)
        '* FUNCTION: Calculate()
        '*        Perform calculation.
        '*        - set arrays for one or more stocks
        '* RETURNS: NONE
        Dim sNativeMessage As String = System.String.Empty
        Try
            ' The arrays and mnRecs are passed ByRef, so when Calc resizes or clears them, the
            ' instance fields themselves are replaced.
            Calc(oDP.Symbol, nStartRec:=lStartRec, nEndRec:=(oDP.NumRec - 1), _
                adDates:=oDP.ArrDate(), _
                anUseUpperLvl:=manUseUpperLvl, _
                afUpperLvl:=mafUpperLvl, _
                anUseLowerLvl:=manUseLowerLvl, _
                afLowerLvl:=mafLowerLvl, _
                nRecs:=mnRecs)
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
        End Try
    End Sub

    ''' <summary>
    ''' The copy gets only the term. Its arrays start as Nothing and its count as 0 until Calculate
    ''' runs on it.
    ''' </summary>
    Public Overrides Function Clone() As ZenveLor.CCalculationsBase
        '* FUNCTION: Clone()
        '*        Create us a new object along the same lines with of us.
        '* RETURNS: miscellaneous - copy of this object.
        Dim sNativeMessage As String = System.String.Empty
        Try
            Dim CopyMe As ZenveLor.CCalculationsBase = New CCalc_DPSWLevels

            CopyMe.Term = mnTerm

            Return CopyMe
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Reads or writes one record of a flag array. lRec must lie within 0 to mnRecs - 1, and
    ''' reading before any Calculate fails because the arrays are still Nothing.
    ''' </summary>
    Public Overrides Property IntegerData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Integer
        Get
            Dim sNativeMessage As String = System.String.Empty
            Try
                Select Case nArrayIndex
                    Case 0
                        Return manUseUpperLvl(lRec)
                    Case 2
                        Return manUseLowerLvl(lRec)
                    Case Else
                        Err.Raise(Number:=-2147467263)
                End Select
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' The setter has no Try block, so a bad index or record goes straight back to the
            ' caller without logging.
            Select Case nArrayIndex
                Case 0
                    manUseUpperLvl(lRec) = Value
                Case 2
                    manUseLowerLvl(lRec) = Value
                Case Else
                    Err.Raise(Number:=-2147467263)
            End Select
        End Set
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            '* PROPERTY:  Name
            '* READ:      return a String containing our name.
            Dim sNativeMessage As String = System.String.Empty
            Try
                ' UniqueID returns this same string.
                Return "SW Levels"
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
                Exit Property
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property NumArrays() As Short
        Get
            '* PROPERTY:  NumArrays
            '* READ:      return number of arrays that are needed.
            Dim sNativeMessage As String = System.String.Empty
            Try
                ' Four arrays, indexed 0 to 3 in the order laid out in ArrayName.
                Return 4
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
                Exit Property
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property NumParameters() As Short
        Get
            '* PROPERTY:  NumParameters
            '* READ:      return number of parameters
            Dim sNativeMessage As String = System.String.Empty
            Try
                ' The calculation takes no parameters, so every parameter member below rejects the
                ' indexes it is given.
                Return 0
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)

                Exit Property
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Not an Overrides member. It raises for every index and, once the error is logged, returns
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property ParameterName(ByVal nIndex As Integer) As String
        Get
            Dim sNativeMessage As String = System.String.Empty
            Try
                Err.Raise(Number:=-2147467263)
                Return Nothing
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
                Exit Property
            End Try
        End Get
    End Property

    Public Overrides Property ParameterValue(ByVal nIndex As Integer) As Single
        Get
            Dim sNativeMessage As String = System.String.Empty
            Try
                ' The getter raises for every index and returns 0 after logging.
                Err.Raise(Number:=-2147467263)
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            '*
            '* PROPERTY: ParameterValue
            '*    WRITE: Set value of the parameter.
            '*           syCopyEntry() uses this to set the default member value.
            Select Case nIndex
                ' Index 0 is accepted and ignored, so a caller writing a value for the first
                ' parameter gets no error even though nothing is stored.
                Case 0
                Case Else
                    '* attempt to change a parameter? you can't change parameters...
                    Err.Raise(Number:=-2147467263)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' With no parameters there is no default to give, so this raises for every index.
    ''' </summary>
    Public Overrides ReadOnly Property ParameterValueDefault(ByVal nIndex As Integer) As Single
        Get
            Dim sNativeMessage As String = System.String.Empty
            Try
                Err.Raise(Number:=-2147467263)
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
            End Try
        End Get
    End Property


    ''' <summary>
    ''' Stores a copy made with Array.Clone, so later changes to the caller's array leave this
    ''' object unaffected. mnRecs is left as it is.
    ''' </summary>
    Public Overrides Sub SetArrayIntegerData(ByVal nArrayIndex As Short, ByRef anData() As Integer)
        Dim sNativeMessage As String = System.String.Empty
        Try
            Select Case nArrayIndex
                Case 0
                    manUseUpperLvl = CType(anData.Clone, Integer())
                Case 2
                    manUseLowerLvl = CType(anData.Clone, Integer())
                Case Else
                    Err.Raise(Number:=-2147467263)
            End Select
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same copying rule as SetArrayIntegerData, for the level arrays at indexes 1 and
    ''' 3.
    ''' </summary>
    Public Overrides Sub SetArraySingleData(ByVal nArrayIndex As Short, ByRef afData() As Single)
        Dim sNativeMessage As String = System.String.Empty
        Try
            Select Case nArrayIndex
                Case 1
                    mafUpperLvl = CType(afData.Clone, Single())
                Case 3
                    mafLowerLvl = CType(afData.Clone, Single())
                Case Else
                    Err.Raise(Number:=-2147467263)
            End Select
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
        End Try
    End Sub


    ''' <summary>
    ''' This calculation produces no trend lines, so every call raises.
    ''' </summary>
    Public Overrides Sub SetTrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer, ByRef nData As ZenveLor.tTrendLine)
        Dim sNativeMessage As String = System.String.Empty
        Try
            Err.Raise(Number:=-2147467263)
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
        End Try
    End Sub

    ''' <summary>
    ''' Gives record-level access to the level arrays, with the same bounds on lRec as IntegerData.
    ''' </summary>
    Public Overrides Property SingleData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Single
        Get
            Dim sNativeMessage As String = System.String.Empty
            Try
                Select Case nArrayIndex
                    Case 1
                        Return mafUpperLvl(lRec)
                    Case 3
                        Return mafLowerLvl(lRec)
                    Case Else
                        Err.Raise(Number:=-2147467263)
                End Select
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            ' Like IntegerData's setter, this one has no Try block, so errors reach the caller
            ' unlogged.
            Select Case nArrayIndex
                Case 1
                    mafUpperLvl(lRec) = Value
                Case 3
                    mafLowerLvl(lRec) = Value
                Case Else
                    Err.Raise(Number:=-2147467263)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Only stores and returns the value; Clone reads it to carry the term over to the copy.
    ''' </summary>
    Public Overrides Property Term() As ZenveLor.enuTerm
        Get
            '* PROPERTY:  Term
            '* READ:      return long term or short term.
            '* NOTES:     we keep a separate datastream for each term.
            Dim sNativeMessage As String = System.String.Empty
            Try
                Return mnTerm
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)

                Exit Property
            End Try
        End Get

        Set(ByVal Value As ZenveLor.enuTerm)
            '* PROPERTY:  Term
            '* WRITE:     set long term or short term.
            mnTerm = Value
        End Set
    End Property


    ''' <summary>
    ''' No trend line data exists here. The call raises and, once the error is logged, returns a
    ''' default tTrendLine.
    ''' </summary>
    Public Overrides Function TrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer) As ZenveLor.tTrendLine
        Dim sNativeMessage As String = System.String.Empty
        Try
            Err.Raise(Number:=-2147467263)
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
        End Try
    End Function

    ''' <summary>
    ''' Behaves like TrendLineData but looks the line up by bar record instead.
    ''' </summary>
    Public Overrides ReadOnly Property TrendLineDataByRecord(ByVal bUpper As Boolean, ByVal lRec As Integer) As ZenveLor.tTrendLine
        Get
            Dim sNativeMessage As String = System.String.Empty
            Try
                Err.Raise(Number:=-2147467263)
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns Name, so every instance yields the same string.
    ''' </summary>
    Public Overrides ReadOnly Property UniqueID() As String
        Get
            '* PROPERTY:  UniqueID
            '* READ:      return a String that will provide uniqueness between
            '*            all instances of the same calculation.
            '*            <This is not checked for uniqueness by the OT.>
            Dim sNativeMessage As String = System.String.Empty
            Try
                Return Me.Name
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
                Exit Property
            End Try
        End Get
    End Property


    ''' <summary>
    ''' No point-and-figure output is produced; the call raises and leaves the ByRef arguments
    ''' untouched.
    ''' </summary>
    Public Overrides Sub PointAndFigureData(ByRef atColumns() As ZenveLor.CPNFColumn, ByRef nNumColumns As Integer, ByRef atBoxes() As ZenveLor.CPNFBox, ByRef nNumBoxes As Integer, ByRef afData()() As Single)
        Dim sNativeMessage As String = System.String.Empty
        Try
            Err.Raise(Number:=-2147467263)
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
        End Try
    End Sub

    ''' <summary>
    ''' Raises on every call. After logging, it returns False and leaves all ByRef outputs
    ''' unchanged.
    ''' </summary>
    Public Overrides Function WildersPivotData(ByVal nRec As Integer, ByRef nPivotType As Integer, ByRef fNewPivot As Single, ByRef nNewPivotBar As Integer, ByRef anLowBar() As Integer, ByRef afLowPivot() As Single, ByRef anHighBar() As Integer, ByRef afHighPivot() As Single, ByRef bSignalOK As Boolean) As Boolean
        Dim sNativeMessage As String = System.String.Empty
        Try
            Err.Raise(Number:=-2147467263)
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
        End Try
    End Function

    Public Overrides ReadOnly Property UpdateOrder() As Integer
        Get
            Dim sNativeMessage As String = System.String.Empty
            Try
                ' Every instance reports the same fixed value, 1.
                Return 1
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
                Exit Property
            End Try
        End Get
    End Property


    '$JalbevioEndOfPublicUnitMarker
#Region " JALBEVIOTerm STUBS "

    ''' <summary>
    ''' This calculation has no date arrays. Both getter and setter raise; the setter does so
    ''' without logging.
    ''' </summary>
    Public Overrides Property DateData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Date
        Get
            Dim sNativeMessage As String = System.String.Empty
            Try
                Err.Raise(Number:=-2147467263)
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
            End Try
        End Get
        Set(ByVal dDate As Date)
            Err.Raise(Number:=-2147467263)
        End Set
    End Property

    ''' <summary>
    ''' Raises for every index; the array passed in is neither copied nor kept.
    ''' </summary>
    Public Overrides Sub SetArrayDateData(ByVal nArrayIndex As Short, ByRef adData() As Date)
        Dim sNativeMessage As String = System.String.Empty
        Try
            Err.Raise(Number:=-2147467263)
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
        End Try
    End Sub

    ''' <summary>
    ''' Raises, then returns Nothing once the error is logged.
    ''' </summary>
    Public Overrides Function ArrayDateData(ByVal nArrayIndex As Integer) As Date()
        Dim sNativeMessage As String = System.String.Empty
        Try
            Err.Raise(Number:=-2147467263)
            Return Nothing
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' No string parameters exist, so both reading and writing raise.
    ''' </summary>
    Public Overrides Property StringValue(ByVal nParam As Integer) As String
        Get
            Dim sNativeMessage As String = System.String.Empty
            Try
                Err.Raise(Number:=-2147467263)
                Return Nothing
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
                Exit Property
            End Try
        End Get

        Set(ByVal Value As String)
            Err.Raise(Number:=-2147467263)
        End Set
    End Property

    ''' <summary>
    ''' No Boolean parameters exist, so both reading and writing raise.
    ''' </summary>
    Public Overrides Property BooleanValue(ByVal nParam As Integer) As Boolean
        Get
            Dim sNativeMessage As String = System.String.Empty
            Try
                Err.Raise(Number:=-2147467263)
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Err.Raise(Number:=-2147467263)
        End Set
    End Property

    ''' <summary>
    ''' No Date parameters exist, so both reading and writing raise.
    ''' </summary>
    Public Overrides Property DateValue(ByVal nParam As Integer) As Date
        Get
            Dim sNativeMessage As String = System.String.Empty
            Try
                Err.Raise(Number:=-2147467263)
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
            End Try
        End Get
        Set(ByVal Value As Date)
            Err.Raise(Number:=-2147467263)
        End Set
    End Property

    ''' <summary>
    ''' No Double parameters exist, so both reading and writing raise.
    ''' </summary>
    Public Overrides Property DoubleValue(ByVal nParam As Integer) As Double
        Get
            Dim sNativeMessage As String = System.String.Empty
            Try
                Err.Raise(Number:=-2147467263)
            Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
            End Try
        End Get
        Set(ByVal Value As Double)
            Err.Raise(Number:=-2147467263)
        End Set
    End Property

#End Region


#Region " UTILITY "

    ''' <summary>
    ''' Merges one symbol's level data into the bar arrays by matching calendar dates. adDates holds
    ''' one date per bar, and the symbol's records are walked in step with it. The merge relies on
    ''' both being in ascending date order. Bars with no matching date keep whatever value they
    ''' already held, which is 0 for slots added by a resize.
    ''' </summary>
    Private Shared Sub Calc(ByVal sSymbol As String, ByVal nStartRec As Integer, ByVal nEndRec As Integer, _
                            ByVal adDates() As Date, _
                            ByRef anUseUpperLvl() As Integer, ByRef afUpperLvl() As Single, _
                            ByRef anUseLowerLvl() As Integer, ByRef afLowerLvl() As Single, _
                            ByRef nRecs As Integer)
        '* Calculate The Array
        Dim nLoop1 As Integer

        ' nData holds one symbol's level records. nLoop1 walks the bars and nLoop2 walks nData's
        ' records.
        Dim nData As CSWLevelData
        Dim nLoop2 As Integer

        ' A negative end record means the source has no bars. All four arrays are released and the
        ' count is set to zero.
        If nEndRec < 0 Then
            '* just clear the initialized flag
            nRecs = 0
            anUseUpperLvl = Nothing
            afUpperLvl = Nothing
            anUseLowerLvl = Nothing
            afLowerLvl = Nothing
            Exit Sub
        End If

        ' Without the shared collection, the arrays and the count are left exactly as they were.
        If moSWLevels Is Nothing Then Exit Sub

        '* Get Piece Of Internal Data
        nData = moSWLevels.Item(sSymbol)

        '* Calculate Arrays
        nLoop1 = nStartRec
        ' Data scanning starts at the first record; the catch-up loop below moves it forward to
        ' the first date on or after the start bar.
        nLoop2 = 0
        ' When the symbol has no entry, the arrays are left untouched, including their size.
        If nData IsNot Nothing Then
            ' Resizes only when the bar count changed. ReDim Preserve keeps records already
            ' computed, so a later call from a higher lStartRec does not lose earlier values, and
            ' new slots start at 0. For example, mnRecs of 100 and NumRec of 101 grow each array
            ' to indexes 0 to 100.
            If nRecs <> (nEndRec + 1) Then
                '* need to resize the arrays for full size
                nRecs = nEndRec + 1
                ReDim Preserve anUseUpperLvl(nEndRec)
                ReDim Preserve afUpperLvl(nEndRec)
                ReDim Preserve anUseLowerLvl(nEndRec)
                ReDim Preserve afLowerLvl(nEndRec)
            End If

            '* catch up nData to the starting date
            Do While (nLoop2 < nData.NumRecs) AndAlso (adDates(nLoop1).Date > nData(nLoop2).Date)
                '* scroll thru until we are equal to or past the first data of our interest
                nLoop2 = nLoop2 + 1
            Loop

            ' Take bars on days 1, 2, 3 and 4 (records 0 to 3) and data on days 2 and 4, starting
            ' at record 0. Day 1 has no match and is skipped. Day 2 fills record 1 from data
            ' record 0, then the inner loop moves the data to day 4. Day 3 is skipped, and day 4
            ' fills record 3. Records 0 and 2 keep their earlier values.
            Do While (nLoop1 <= nEndRec) And (nLoop2 < nData.NumRecs)
                ' Only exact date matches write anything; .Date on both sides drops the time of
                ' day before comparing.
                If adDates(nLoop1).Date = nData(nLoop2).Date Then
                    ' IIf returns a boxed Short, which is converted so that each flag is stored as
                    ' exactly 1 or 0.
                    anUseUpperLvl(nLoop1) = CType(IIf(nData.UsesUpperLvl(nLoop2), 1S, 0S), Short)
                    anUseLowerLvl(nLoop1) = CType(IIf(nData.UsesLowerLvl(nLoop2), 1S, 0S), Short)

                    ' A level is copied only when its flag is set. Otherwise it is forced to 0, so
                    ' a stale value from an earlier run cannot survive behind a cleared flag.
                    If anUseUpperLvl(nLoop1) = 1 Then
                        afUpperLvl(nLoop1) = nData.UpperLvl(nLoop2)
                    Else
                        afUpperLvl(nLoop1) = 0
                    End If
                    If anUseLowerLvl(nLoop1) = 1 Then
                        afLowerLvl(nLoop1) = nData.LowerLvl(nLoop2)
                    Else
                        afLowerLvl(nLoop1) = 0
                    End If
                End If
                ' Moves to the next bar, then the inner loop skips data records dated before it.
                nLoop1 = nLoop1 + 1
                ' The nLoop1 <= nEndRec test stops adDates from being read past the last bar once
                ' nLoop1 has stepped beyond it.
                Do While (nLoop2 < nData.NumRecs) AndAlso (nLoop1 <= nEndRec) AndAlso (adDates(nLoop1).Date > nData(nLoop2).Date)
                    '* scroll thru until we are equal to or past the next piece of data
                    nLoop2 = nLoop2 + 1
                Loop
            Loop
        End If

    End Sub

#End Region

    ' These IDisposable methods were added to take care of the objects used in this project.
#Region " IDisposable Support "
    ''' <summary>
    ''' Releases the four arrays so their memory can be reclaimed. The shared collection and mnRecs
    ''' are left as they are.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sNativeMessage As String = System.String.Empty
        Try
            manUseUpperLvl = Nothing
            mafUpperLvl = Nothing
            manUseLowerLvl = Nothing
            mafLowerLvl = Nothing
        Catch ex As System.Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeMessage)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.CrLf & ControlChars.CrLf & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.CrLf & sNativeMessage, False)
        End Try
    End Sub
#End Region
End Class
