' Wraps one volatility series as a ZenveLor.CCalculationsBase calculation, exposed to COM. The
' caller sets the period count through ParameterValue(0), and optionally Term, then calls
' Calculate with a data provider and a start record. Calculate hands the provider's high, low and
' close arrays to CIndicatorLib.indWildersVolatility and records the provider's record count. The
' result lives in mafVolatility and is read back through ArraySingleData, SingleData and
' ArrayNumRec, all at array index 0. The integer, date, trend-line, point-and-figure, pivot and
' typed-value members only raise the class's shared error code. Most getters and methods route
' exceptions through a FilterNativeException filter and LogError, while the setters let errors
' reach the caller.
Imports System.Runtime.InteropServices
Imports ZenveLor.modCommon
Imports VelnoMex.modUtility
Imports ZenveLor.modOTError

''' <summary>
''' Registers the class for COM with a fixed class GUID and interface GUID. Changing either one
''' changes the identity that COM clients are bound to.
''' </summary>
<Microsoft.VisualBasic.ComClass("B12500CA-91DF-46A8-97AE-8CF27E770D2C", "BFF95508-469B-49EF-82B2-45B92E4AC827")> _
Public NotInheritable Class CCalc_DPVolatility
    Inherits ZenveLor.CCalculationsBase
    Implements IDisposable

    ' Member variables 
    Private mnNumPeriods As Short
    ''' <summary>
    ''' Record count taken from the data provider on the last Calculate that got past its early
    ''' exits. ArrayNumRec reports this value. SetArraySingleData and Dispose leave it as it is, so
    ''' it can differ from the length of mafVolatility.
    ''' </summary>
    Private mlNumRec As Integer
    ''' <summary>
    ''' The single output series, held at array index 0. It stays Nothing until something fills it.
    ''' While it is Nothing, Calculate recalculates from record 0 and ArraySingleData returns
    ''' Nothing.
    ''' </summary>
    Private mafVolatility() As Single

    ''' <summary>
    ''' Stored only so that Term can return it and Clone can copy it. Nothing else in this class
    ''' reads it.
    ''' </summary>
    Private mnTerm As ZenveLor.enuTerm

    '
    ' Name property
    '
    Public Overloads Overrides ReadOnly Property Name() As String
        Get
            Const sPROCEDURE As String = "Name"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                ' The same fixed text is used as the array name, and it prefixes UniqueID.
                Name = "Volatility"

                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                ' This block runs only when FilterNativeException returns True for the exception;
                ' otherwise the exception propagates to the caller unchanged. VB fills Err from
                ' the caught exception, so LogError receives its number and description. The
                ' managed stack trace is followed by the text in sNatStack under a native-stack
                ' heading.
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                ' Jumping to the label ends the getter with whatever was already assigned to its
                ' name, which here is the String default, Nothing, if the assignment had not
                ' happened.
                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
    End Property

    '
    ' UniqueID property
    '
    Public Overloads Overrides ReadOnly Property UniqueID() As String
        Get
            Const sPROCEDURE As String = "UniqueID"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                ' Built from the live period count. With 14 periods this gives "Volatility (14)".
                ' A new instance reads "Volatility (0)" until ParameterValue(0) is set.
                UniqueID = Name & " (" & mnNumPeriods & ")"
                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
    End Property

    '
    ' Term Property
    '
    Public Overloads Overrides Property Term() As ZenveLor.enuTerm
        Get
            Const sPROCEDURE As String = "Term"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                ' Returns the stored term with no validation. If the catch path runs, the result
                ' is the enum's default value.
                Term = mnTerm
                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
        Set(ByVal Value As ZenveLor.enuTerm)

            ' The setter has no Try block, so any failure here reaches the caller directly and is
            ' not logged.
            mnTerm = Value

        End Set
    End Property

    '
    ' NumParameters property
    '
    Public Overloads Overrides ReadOnly Property NumParameters() As Short
        Get
            Const sPROCEDURE As String = "NumParameters"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                ' There is one parameter, so index 0 is the only valid index for ParameterName,
                ' ParameterValue and ParameterValueDefault.
                NumParameters = 1
                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
    End Property

    '
    ' ParameterName
    '
    Public Overloads ReadOnly Property ParameterName(ByVal nIndex As Integer) As String
        Get
            Const sPROCEDURE As String = "ParameterName"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                ' Only index 0 has a name. Any other index raises the shared error code inside the
                ' Try, so it passes through the filter above. If caught, the getter returns
                ' Nothing.
                Select Case nIndex
                Case 0
                    ParameterName = "Number of Periods"
                Case Else
                    Err.Raise(-2147467263)
                    ParameterName = ""
                End Select
                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
    End Property

    '
    ' ParameterValue
    '
    Public Overloads Overrides Property ParameterValue(ByVal nIndex As Integer) As Single
        Get
            Const sPROCEDURE As String = "ParameterValue"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                Select Case nIndex
                Case 0
                    ' The Short period count widens to Single without loss. For example, 14 is
                    ' returned as 14.0.
                    ParameterValue = mnNumPeriods
                Case Else
                    Err.Raise(-2147467263)
                End Select

                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
        Set(ByVal fValue As Single)
            Const sPROCEDURE As String = "ParameterValue"

            ' Unlike the getter, the setter has no Try block. An invalid index, or a value that
            ' fails conversion, is raised straight to the caller.
            Select Case nIndex
            Case 0
                ' CShort rounds to the nearest whole number and sends exact halves to the even
                ' neighbour: 14.4 gives 14, 14.5 gives 14, and 15.5 gives 16. A value outside the
                ' Short range throws an OverflowException. Zero or a negative count is stored as
                ' given, but it makes Calculate exit without computing anything.
                mnNumPeriods = CShort(fValue)
            Case Else
                Err.Raise(-2147467263)
            End Select

        End Set
    End Property

    '
    ' ParameterValueDefault
    '
    Public Overloads Overrides ReadOnly Property ParameterValueDefault(ByVal nIndex As Integer) As Single
        Get
            Const sPROCEDURE As String = "ParameterValueDefault"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                Select Case nIndex
                Case 0
                    ' Only reports the suggested value and never writes it into mnNumPeriods. The
                    ' field starts at 0, so Calculate does nothing until a caller sets
                    ' ParameterValue(0), for example to this default.
                    ParameterValueDefault = 14 ' Wilders recommended default for # of days
                Case Else
                    Err.Raise(-2147467263)
                End Select

                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
    End Property

    '
    ' NumArrays Property
    '
    Public Overloads Overrides ReadOnly Property NumArrays() As Short
        Get
            Const sPROCEDURE As String = "NumArrays"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                ' There is one output array, so index 0 is the only valid array index for the
                ' name, count, type and data members below.
                NumArrays = 1
                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
    End Property

    '
    ' ArrayName Property
    '
    Public Overloads Overrides ReadOnly Property ArrayName(ByVal nArrayIndex As Short) As String
        Get
            Const sPROCEDURE As String = "ArrayName"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                Select Case nArrayIndex
                Case 0
                    ' Reuses the same text as Name for the single output series.
                    ArrayName = "Volatility"
                Case Else
                    Err.Raise(-2147467263)
                    ArrayName = ""
                End Select

                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
    End Property

    '
    ' ArrayNumRec Property
    '
    Public Overloads Overrides ReadOnly Property ArrayNumRec(ByVal nArrayIndex As Short) As Integer
        Get
            Const sPROCEDURE As String = "ArrayNumRec"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                Select Case nArrayIndex
                Case 0
                    ' Reports the count saved by the last Calculate, not the length of
                    ' mafVolatility. It is 0 before any calculation has run.
                    ArrayNumRec = mlNumRec
                Case Else
                    Err.Raise(-2147467263)
                End Select

                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
    End Property

    '
    ' ArrayType function
    '
    Public Overloads Overrides Function ArrayType(ByVal nArrayIndex As Integer) As ZenveLor.CCalculationsBase.enumCalculationArrayType
        Const sPROCEDURE As String = "ArrayType"

        Dim ex As Exception
        Dim sNatStack As String = String.Empty

        Try

            Select Case nArrayIndex
            Case 0
                ArrayType = enumCalculationArrayType.enuSingle
            Case Else
                ' This is the only member that rejects a bad index with a .NET exception instead
                ' of the shared error code. It still passes through the same filter before
                ' reaching the caller.
                Throw New ArgumentOutOfRangeException("nArrayIndex", nArrayIndex, "Invalid argument value to ArrayType()")
            End Select

            Exit Function

        Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

            GoTo STANDARD_CATCH_EXIT
        End Try

STANDARD_CATCH_EXIT:
    End Function


    '
    ' ArraySingleData function
    '
    Public Overloads Overrides Function ArraySingleData(ByVal nArrayIndex As Integer) As Single()
        Const sPROCEDURE As String = "ArraySingleData"

        Dim ex As Exception
        Dim sNatStack As String = String.Empty

        Try

            Select Case nArrayIndex
            Case 0
                ' Guards the Clone call below, which would throw on Nothing. Before any data
                ' exists, callers get Nothing rather than an error.
                If mafVolatility Is Nothing Then
                    ArraySingleData = Nothing
                Else
                    ' Returns a copy, so a caller who edits the returned array does not change the
                    ' stored series. Writes made later through SingleData do not show up in copies
                    ' already handed out.
                    ArraySingleData = CType(mafVolatility.Clone, Single())
                End If
            Case Else
                Err.Raise(-2147467263)
                ArraySingleData = Nothing
            End Select

            Exit Function

        Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

            GoTo STANDARD_CATCH_EXIT
        End Try

STANDARD_CATCH_EXIT:
    End Function

    '
    ' SetArraySingleData method
    '
    Public Overloads Overrides Sub SetArraySingleData(ByVal nArrayIndex As Short, ByRef afData() As Single)
        Const sPROCEDURE As String = "SetArraySingleData"

        Dim ex As Exception
        Dim sNatStack As String = String.Empty

        Try

            Select Case nArrayIndex
            Case 0
                ' Stores a copy, so later changes to the caller's array do not leak in. If afData
                ' is Nothing, calling Clone throws a NullReferenceException, which goes to the
                ' filter. mlNumRec keeps its previous value.
                mafVolatility = CType(afData.Clone, Single())
            Case Else
                Err.Raise(-2147467263)
            End Select

            Exit Sub

        Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

            GoTo STANDARD_CATCH_EXIT
        End Try

STANDARD_CATCH_EXIT:
    End Sub

    '
    ' SingleData Property
    '
    Public Overloads Overrides Property SingleData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Single
        Get
            Const sPROCEDURE As String = "SingleData"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                Select Case nArrayIndex
                Case 0
                    ' Reads the stored array directly with no bounds check of its own. If lRec is
                    ' outside the array, an IndexOutOfRangeException is thrown, and reading before
                    ' any data exists throws a NullReferenceException. Both go to the filter, and
                    ' when caught the getter returns 0.
                    SingleData = mafVolatility(lRec)
                Case Else
                    Err.Raise(-2147467263)
                End Select

                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
        Set(ByVal Value As Single)
            Const sPROCEDURE As String = "SingleData"

            Select Case nArrayIndex
            Case 0
                ' Writes into the stored array in place, with no Try block. Bad indexes, or
                ' writing before any data exists, throw straight to the caller.
                mafVolatility(lRec) = Value
            Case Else
                Err.Raise(-2147467263)
            End Select

        End Set
    End Property

    '
    ' ArrayIntegerData function
    '
    Public Overloads Overrides Function ArrayIntegerData(ByVal nArrayIndex As Integer) As Integer()

        Const sPROCEDURE As String = "ArrayIntegerData"

        Dim ex As Exception
        Dim sNatStack As String = String.Empty

        Try

            ' Integer arrays are not offered, so every call raises the shared error code. When the
            ' filter accepts it, the function returns Nothing.
            Err.Raise(-2147467263)
            ArrayIntegerData = Nothing

            Exit Function

        Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

            GoTo STANDARD_CATCH_EXIT
        End Try

STANDARD_CATCH_EXIT:
    End Function

    '
    ' SetArrayIntegerData method
    '
    Public Overloads Overrides Sub SetArrayIntegerData(ByVal nArrayIndex As Short, ByRef anData() As Integer)
        Const sPROCEDURE As String = "SetArrayIntegerData"

        Dim ex As Exception
        Dim sNatStack As String = String.Empty

        Try

            ' Always raises the shared error code. The passed array is never read or kept.
            Err.Raise(-2147467263)

            Exit Sub

        Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

            GoTo STANDARD_CATCH_EXIT
        End Try

STANDARD_CATCH_EXIT:
    End Sub

    '
    ' IntegerData Property
    '
    Public Overloads Overrides Property IntegerData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Integer
        Get
            Const sPROCEDURE As String = "IntegerData"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                ' Always raises the shared error code. If caught, the getter returns 0.
                Err.Raise(-2147467263)

                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
        Set(ByVal Value As Integer)
            Const sPROCEDURE As String = "IntegerData"

            ' This setter has no Try block, so the raised error goes straight to the caller.
            Err.Raise(-2147467263)

        End Set
    End Property

    '
    ' TrendLineData function
    '
    Public Overloads Overrides Function TrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer) As ZenveLor.tTrendLine
        Const sPROCEDURE As String = "TrendLineData"

        Dim ex As Exception
        Dim sNatStack As String = String.Empty

        Try

            ' Trend lines are not offered. The call always raises the shared error code and, if
            ' caught, returns a default tTrendLine.
            Err.Raise(-2147467263)

            Exit Function

        Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

            GoTo STANDARD_CATCH_EXIT
        End Try

STANDARD_CATCH_EXIT:
    End Function

    '
    ' SetTrendLineData function
    '
    Public Overloads Overrides Sub SetTrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer, ByRef nData As ZenveLor.tTrendLine)
        Const sPROCEDURE As String = "SetTrendLineData"

        Dim ex As Exception
        Dim sNatStack As String = String.Empty

        Try

            ' Always raises the shared error code. nData is never read or assigned.
            Err.Raise(-2147467263)

            Exit Sub

        Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

            GoTo STANDARD_CATCH_EXIT
        End Try

STANDARD_CATCH_EXIT:
    End Sub

    '
    ' TrendLineDataByRecord property
    '
    Public Overloads Overrides ReadOnly Property TrendLineDataByRecord(ByVal bUpper As Boolean, ByVal lRec As Integer) As ZenveLor.tTrendLine
        Get
            Const sPROCEDURE As String = "TrendLineDataByRecord"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                ' Always raises the shared error code. If caught, the getter returns a default
                ' tTrendLine.
                Err.Raise(-2147467263)

                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
    End Property

    '
    ' Clone method
    '
    Public Overloads Overrides Function Clone() As ZenveLor.CCalculationsBase
        Const sPROCEDURE As String = "Clone"

        Dim ex As Exception
        Dim sNatStack As String = String.Empty

        Try
            Dim objNew As ZenveLor.CCalculationsBase

            ' Builds a fresh instance, which starts with no output array and a record count of 0.
            objNew = New CCalc_DPVolatility

            objNew.Term = mnTerm
            ' Copies the settings only, through the public setter, so the period count goes
            ' through the same CShort conversion. The computed series is not copied, so the
            ' clone's first Calculate starts from record 0.
            objNew.ParameterValue(0) = ParameterValue(0)

            Clone = objNew

            Exit Function

        Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

            GoTo STANDARD_CATCH_EXIT
        End Try

STANDARD_CATCH_EXIT:
    End Function

    '
    ' Calculate method
    '   - Performs actual calculation.  Just updates arrays, no drawing functionality
    '

    Public Overloads Overrides Sub Calculate(ByVal oDP As ZenveLor.COTDPBase, ByVal nStartRec As Integer)
        Const sPROCEDURE As String = "Calculate"

        Dim ex As Exception
        Dim sNatStack As String = String.Empty

        Try
            ' A new library object is created on every call, before the early-exit checks run.
            Dim objCILib As New CIndicatorLib

            ' If the provider has no records, the method leaves the stored series and record count
            ' exactly as they were.
            If oDP.NumRec <= 0 Then
                Exit Sub
            End If

            ' With a period count of zero or less there is nothing to compute. This is the case on
            ' a new instance until ParameterValue(0) is set.
            If mnNumPeriods <= 0 Then
                Exit Sub
            End If

            ' Steps the start back by one window less one record, so the values that feed the
            ' first requested record are covered again. For example, a start of 100 with 14
            ' periods becomes 87.
            nStartRec -= (mnNumPeriods - 1)
            ' Clamps a start that was stepped back past the beginning. For example, a start of 5
            ' with 14 periods gives -8, which becomes 0.
            If nStartRec < 0 Then nStartRec = 0
            ' With no earlier output there is nothing to update partially, so the whole range is
            ' calculated from record 0.
            If mafVolatility Is Nothing Then nStartRec = 0

            ' Saved before the library call, so ArrayNumRec reports the provider's count even if
            ' that call fails.
            mlNumRec = oDP.NumRec

            With objCILib
                ' Passes the clamped start, the number of records from there to the end, the
                ' provider's high, low and close arrays, the period count as Integer, and the
                ' output array. For example, 120 records with a start of 87 gives a count of 33.
                .indWildersVolatility(nStartRec, mlNumRec - nStartRec, oDP.ArrHigh, oDP.ArrLow, oDP.ArrClose, CInt(mnNumPeriods), mafVolatility)
            End With

            Exit Sub

        Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

            GoTo STANDARD_CATCH_EXIT
        End Try

STANDARD_CATCH_EXIT:
    End Sub

    ''' <summary>
    ''' Point-and-figure data is not offered. Every call raises the shared error code, and none of
    ''' the ByRef arguments are assigned.
    ''' </summary>
    Public Overloads Overrides Sub PointAndFigureData(ByRef atColumns() As ZenveLor.CPNFColumn, ByRef nNumColumns As Integer, ByRef atBoxes() As ZenveLor.CPNFBox, ByRef nNumBoxes As Integer, ByRef afData()() As Single)
        Const sPROCEDURE As String = "PointAndFigureData"

        Dim ex As Exception
        Dim sNatStack As String = String.Empty

        Try

            Err.Raise(-2147467263)

            Exit Sub

        Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

            GoTo STANDARD_CATCH_EXIT
        End Try

STANDARD_CATCH_EXIT:
    End Sub

    '
    ' WildersPivotData function
    '
    Public Overloads Overrides Function WildersPivotData(ByVal nRec As Integer, ByRef nPivotType As Integer, ByRef fNewPivot As Single, ByRef nNewPivotBar As Integer, ByRef anLowBar() As Integer, ByRef afLowPivot() As Single, ByRef anHighBar() As Integer, ByRef afHighPivot() As Single, ByRef bSignalOK As Boolean) As Boolean
        Const sPROCEDURE As String = "WildersPivotData"

        Dim ex As Exception
        Dim sNatStack As String = String.Empty

        Try

            ' Always raises the shared error code before any ByRef output is assigned. If caught,
            ' the function returns False.
            Err.Raise(-2147467263)

            Exit Function

        Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

            GoTo STANDARD_CATCH_EXIT
        End Try

STANDARD_CATCH_EXIT:
    End Function

    '
    ' UpdateOrder Property
    '
    Public Overloads Overrides ReadOnly Property UpdateOrder() As Integer
        Get
            Const sPROCEDURE As String = "UpdateOrder"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                ' Returns the fixed value 4 on every call. It does not depend on the parameters or
                ' on the data.
                UpdateOrder = 4

                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
    End Property

    '
    ' DateData Property
    '
    Public Overloads Overrides Property DateData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Date
        Get
            Const sPROCEDURE As String = "DateData"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                ' Date data is not offered. The getter always raises the shared error code and, if
                ' caught, returns the Date default.
                Err.Raise(-2147467263)

                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
        Set(ByVal dDate As Date)
            Const sPROCEDURE As String = "DateData"

            ' Raised with no Try block, so the error goes straight to the caller.
            Err.Raise(-2147467263)

        End Set
    End Property

    '
    ' SetArrayDateData method
    '
    Public Overloads Overrides Sub SetArrayDateData(ByVal nArrayIndex As Short, ByRef adData() As Date)
        Const sPROCEDURE As String = "SetArrayDateData"

        Dim ex As Exception
        Dim sNatStack As String = String.Empty

        Try

            ' Always raises the shared error code. The passed date array is never read.
            Err.Raise(-2147467263)

            Exit Sub

        Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

            GoTo STANDARD_CATCH_EXIT
        End Try

STANDARD_CATCH_EXIT:
    End Sub

    '
    ' ArrayDateData function
    '
    Public Overloads Overrides Function ArrayDateData(ByVal nArrayIndex As Integer) As Date()
        Const sPROCEDURE As String = "ArrayDateData"

        Dim ex As Exception
        Dim sNatStack As String = String.Empty

        Try

            ' Always raises the shared error code. If caught, the function returns Nothing.
            Err.Raise(-2147467263)
            ArrayDateData = Nothing

            Exit Function

        Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

            GoTo STANDARD_CATCH_EXIT
        End Try

STANDARD_CATCH_EXIT:
    End Function

    '
    ' StringValue property
    '
    Public Overloads Overrides Property StringValue(ByVal nParam As Integer) As String
        Get
            Const sPROCEDURE As String = "StringValue"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                ' There are no string parameters. The getter always raises the shared error code
                ' and, if caught, returns Nothing.
                Err.Raise(-2147467263)
                StringValue = Nothing

                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
        Set(ByVal Value As String)
            Const sPROCEDURE As String = "StringValue"

            ' The setter has no Try block, so the error reaches the caller directly.
            Err.Raise(-2147467263)
        End Set
    End Property

    '
    ' BooleanValue property
    '
    Public Overloads Overrides Property BooleanValue(ByVal nParam As Integer) As Boolean
        Get
            Const sPROCEDURE As String = "BooleanValue"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                ' There are no Boolean parameters. If caught, the getter returns False.
                Err.Raise(-2147467263)

                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
        Set(ByVal Value As Boolean)
            Const sPROCEDURE As String = "BooleanValue"

            ' Raised with no Try block, so the error goes straight to the caller.
            Err.Raise(-2147467263)
        End Set
    End Property

    '
    ' DateValue property
    '
    Public Overloads Overrides Property DateValue(ByVal nParam As Integer) As Date
        Get
            Const sPROCEDURE As String = "DateValue"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                ' There are no date parameters. If caught, the getter returns the Date default.
                Err.Raise(-2147467263)

                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
        Set(ByVal Value As Date)
            Const sPROCEDURE As String = "DateValue"

            ' Raised with no Try block, so the error goes straight to the caller.
            Err.Raise(-2147467263)
        End Set
    End Property

    '
    ' DoubleValue property
    '
    Public Overloads Overrides Property DoubleValue(ByVal nParam As Integer) As Double
        Get
            Const sPROCEDURE As String = "DoubleValue"

            Dim ex As Exception
            Dim sNatStack As String = String.Empty

            Try

                ' There are no Double parameters. If caught, the getter returns 0.
                Err.Raise(-2147467263)

                Exit Property

            Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

                GoTo STANDARD_CATCH_EXIT
            End Try

            Exit Property

STANDARD_CATCH_EXIT:
        End Get
        Set(ByVal Value As Double)
            Const sPROCEDURE As String = "DoubleValue"

            ' Raised with no Try block, so the error goes straight to the caller.
            Err.Raise(-2147467263)
        End Set
    End Property

    '
    ' Dispose method
    '
    Public Sub Dispose() Implements IDisposable.Dispose
        Const sPROCEDURE As String = "Dispose"

        Dim ex As Exception
        Dim sNatStack As String = String.Empty

        Try

            ' Drops only the output series. The settings and mlNumRec remain. Afterwards
            ' ArraySingleData returns Nothing, SingleData fails, and the next Calculate starts
            ' from record 0.
            mafVolatility = Nothing

        Catch ex When FilterNativeException(Marshal.GetExceptionPointers(), sNatStack)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNatStack, False)

            GoTo STANDARD_CATCH_EXIT
        End Try

STANDARD_CATCH_EXIT:
    End Sub

End Class
