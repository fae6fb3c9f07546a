' Wraps a zig-zag peak-and-valley indicator as a COM-visible calculation built on
' CCalculationsBase. A caller sets Term, and optionally ParameterValue(0), to fix the period
' count. Calculate then reads the high and low arrays and the record count from the price series
' and hands them, with the period count, to CIndicatorLib.indZigZag. Afterwards the class reads
' peaks and valleys only from manZZP (index 0) and manZZV (index 1), through ArrayIntegerData,
' IntegerData and ArrayNumRec. The single, date, string, double, boolean, trend-line,
' point-and-figure and pivot members of the base contract all raise error &H80004001. Most members
' wrap their bodies in a Try whose Catch is gated by FilterNativeException and logs through
' LogError.
Imports System.Runtime.InteropServices
Imports ZenveLor.modOTError
Imports ZenveLor.CCalculationsBase.enumCalculationArrayType
Imports ZenveLor
Imports VelnoMex.modCommon
Imports VelnoMex.modMarketTime

''' <summary>
''' Registered for COM with the class GUID and interface GUID given to ComClass. NotInheritable, so
''' any change in behaviour has to be made in this class.
''' </summary>
<ComClass("A4C151DA-E530-4B3B-B6A8-68DB4034BEF2", "5709E75F-6B25-4033-BC71-983B63696CED")> _
Public NotInheritable Class CCalc_DPZigZags
    Inherits ZenveLor.CCalculationsBase
    Implements IDisposable

    ''' <summary>
    ''' Current term. The Term setter stores it and resets mnPeriods from it, and Clone copies it
    ''' before the period count.
    ''' </summary>
    Private mnTerm As ZenveLor.enuTerm
    ''' <summary>
    ''' Period count passed to indZigZag. It comes from the term default (3, 7 or 16) or from
    ''' ParameterValue(0); Calculate replaces anything below 1 with the term default.
    ''' </summary>
    Private mnPeriods As Integer
    Private mbTempZigZags As Boolean
    ''' <summary>
    ''' Record count of the last series given to Calculate. ArrayNumRec returns it for both arrays,
    ''' and it is 0 until the first Calculate.
    ''' </summary>
    Private mnNumRec As Integer
    ''' <summary>
    ''' Peak results, exposed as array index 0 ("Peaks"). Filled around Calculate, or replaced
    ''' through SetArrayIntegerData and the IntegerData setter.
    ''' </summary>
    Private manZZP() As Integer
    ''' <summary>
    ''' Valley results, exposed as array index 1 ("Valleys"), handled exactly like manZZP.
    ''' </summary>
    Private manZZV() As Integer

    Public Overrides ReadOnly Property Name() As String
        Get
            Const csFUNCTION As String = "Name"
            Dim sNativeInfo As String = String.Empty

            Try
                ' The reported name is "PivotPoints", not the class name. UniqueID is built on
                ' this value, so changing it changes every unique ID this class reports.
                Name = "PivotPoints"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' The Catch takes only exceptions for which FilterNativeException returns True.
                ' sNativeInfo is empty until that filter runs and is appended after the managed
                ' stack trace, so native details reach the log. Other exceptions pass to the
                ' caller, and when one is logged the property returns its type's default.
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property UniqueID() As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' With Term medium and no override, mnPeriods is 7 and the ID is "PivotPoints(7)".
                ' A short-term instance with ParameterValue(0) set to 7 gets the same ID, because
                ' the term is not part of the key.
                UniqueID = Name() & "(" & mnPeriods & ")"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Property Term() As ZenveLor.enuTerm
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                Term = mnTerm
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As ZenveLor.enuTerm)
            Const csFUNCTION As String = "Term"
            ' The term is stored before GetTermDefaultPeriods runs, and this setter has no Try. An
            ' unsupported term therefore raises to the caller with mnTerm already changed and
            ' mnPeriods left as it was.
            mnTerm = Value
            ' Setting Term discards any period count set earlier through ParameterValue. To keep a
            ' custom count, set Term first and the parameter second, as Clone does.
            mnPeriods = GetTermDefaultPeriods(mnTerm)
        End Set
    End Property

    Public Overrides ReadOnly Property NumParameters() As Short
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' One tunable parameter, the period count, reached as index 0 through
                ' ParameterName, ParameterValue and ParameterValueDefault.
                NumParameters = 1
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public ReadOnly Property ParameterName(ByVal nIndex As Integer) As String
        Get
            Const csFUNCTION As String = "ParameterName"
            Dim sNativeInfo As String = String.Empty

            Try
                ' The same label is returned for every nIndex; the index is not checked.
                ParameterName = "Number of periods"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Property ParameterValue(ByVal nIndex As Integer) As Single
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Every nIndex returns mnPeriods, widened to Single.
                ParameterValue = mnPeriods
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal fValue As Single)
            Const csFUNCTION As String = "ParameterValue"

            ' Values of 1 or less mean "use the term default", so 0 with Term medium gives 7.
            ' Values above 1 go through CInt, which rounds halves to even: 7.6 gives 8, 2.5 gives
            ' 2, and 1.4 passes the check but stores 1. There is no Try, so an unsupported mnTerm
            ' raises to the caller.
            If fValue <= 1 Then
                mnPeriods = GetTermDefaultPeriods(mnTerm)
            Else
                mnPeriods = CInt(fValue)
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property ParameterValueDefault(ByVal nIndex As Integer) As Single
        Get
            Const csFUNCTION As String = "ParameterValueDefault"
            Dim sNativeInfo As String = String.Empty

            Try
                Select Case nIndex
                    Case 0
                        ' The default is always the medium-term count, 7, whatever Term holds. It
                        ' can therefore differ from the value the ParameterValue setter falls back
                        ' to, such as 3 for a short term.
                        ParameterValueDefault = GetTermDefaultPeriods(enuTerm.enuTermMedium)
                    Case Else
                        ' Any other index raises error &H80004001 inside the Try, and
                        ' FilterNativeException decides whether it is logged or reaches the
                        ' caller.
                        Err.Raise(&H80004001)
                End Select
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property NumArrays() As Short
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' Two output arrays. ArrayName, ArrayType, ArrayIntegerData, SetArrayIntegerData
                ' and IntegerData all map index 0 to peaks and index 1 to valleys, so these
                ' members must change together.
                NumArrays = 2
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property ArrayName(ByVal nArrayIndex As Short) As String
        Get
            Const csFUNCTION As String = "ArrayName"
            Dim sNativeInfo As String = String.Empty

            Try
                Select Case nArrayIndex
                    Case 0
                        ArrayName = "Peaks"
                    Case 1
                        ArrayName = "Valleys"
                    Case Else
                        Err.Raise(&H80004001)
                        ArrayName = ""
                End Select
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function ArrayType(ByVal nArrayIndex As Integer) As ZenveLor.CCalculationsBase.enumCalculationArrayType
        Const csFUNCTION As String = "ArrayType"
        Dim sNativeInfo As String = String.Empty

        Try
            Select Case nArrayIndex
                Case 0
                    ArrayType = enumCalculationArrayType.enuInteger
                Case 1
                    ArrayType = enumCalculationArrayType.enuInteger
                Case Else
                    ' Here an invalid index throws ArgumentOutOfRangeException carrying the index
                    ' value, so the caller sees a managed exception type rather than an Err code.
                    Throw New ArgumentOutOfRangeException(NameOf(nArrayIndex), nArrayIndex, "Invalid argument value to ArrayType()")
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides ReadOnly Property ArrayNumRec(ByVal nArrayIndex As Short) As Integer
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' The same count is returned for both arrays and for any index, since both arrays
                ' come from one indZigZag call over mnNumRec records.
                ArrayNumRec = mnNumRec
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function ArrayIntegerData(ByVal nArrayIndex As Integer) As Integer()
        Const csFUNCTION As String = "ArrayIntegerData"
        Dim sNativeInfo As String = String.Empty

        Try
            Select Case nArrayIndex
                Case 0
                    ' Both outputs pass through CopyArray on the way out, as SetArrayIntegerData
                    ' does on the way in. Before the first Calculate, or after Dispose, the field
                    ' is Nothing, and the result is whatever CopyArray returns for that.
                    ArrayIntegerData = CopyArray(manZZP)
                Case 1
                    ArrayIntegerData = CopyArray(manZZV)
                Case Else
                    Err.Raise(&H80004001)
                    ArrayIntegerData = Nothing
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub SetArrayIntegerData(ByVal nArrayIndex As Short, ByRef anData() As Integer)
        Const csFUNCTION As String = "SetIntegerData"
        Dim sNativeInfo As String = String.Empty

        Try
            Select Case nArrayIndex
                Case 0
                    ' Replaces the stored peaks with the result of CopyArray on the caller's
                    ' array. mnNumRec is not touched, so ArrayNumRec keeps reporting the count
                    ' from the last Calculate even if the new array has a different length.
                    manZZP = CopyArray(anData)
                Case 1
                    manZZV = CopyArray(anData)
                Case Else
                    Err.Raise(&H80004001)
            End Select
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides Property IntegerData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Integer
        Get
            Const csFUNCTION As String = "IntegerData"
            Dim sNativeInfo As String = String.Empty

            Try
                Select Case nArrayIndex
                    Case 0
                        ' lRec is used as a zero-based index without a bounds check. Outside 0 to
                        ' the upper bound, or on a Nothing array, the access throws, and the Catch
                        ' filter decides whether it is logged.
                        IntegerData = manZZP(lRec)
                    Case 1
                        IntegerData = manZZV(lRec)
                    Case Else
                        Err.Raise(&H80004001)
                End Select
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            Const csFUNCTION As String = "IntegerData"

            ' The setter has no Try, so a bad index, an out-of-range lRec or a Nothing array
            ' raises straight to the caller. Valid writes change the stored array in place.
            Select Case nArrayIndex
                Case 0
                    manZZP(lRec) = Value
                Case 1
                    manZZV(lRec) = Value
                Case Else
                    Err.Raise(&H80004001)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' This calculation produces only the two integer arrays. This member, like the other
    ''' trend-line, point-and-figure and pivot members below, raises &amp;H80004001 on every call.
    ''' </summary>
    Public Overrides Function TrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer) As ZenveLor.tTrendLine
        Const csFUNCTION As String = "TrendLineData"
        Dim sNativeInfo As String = String.Empty

        Try
            Err.Raise(&H80004001)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub SetTrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer, ByRef nData As ZenveLor.tTrendLine)
        Const csFUNCTION As String = "SetTrendLineData"
        Dim sNativeInfo As String = String.Empty

        Try
            Err.Raise(&H80004001)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    Public Overrides ReadOnly Property TrendLineDataByRecord(ByVal bUpper As Boolean, ByVal lRec As Integer) As ZenveLor.tTrendLine
        Get
            Const csFUNCTION As String = "TrendLineDataByRecord"
            Dim sNativeInfo As String = String.Empty

            Try
                Err.Raise(&H80004001)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The ByRef arguments are left exactly as the caller passed them.
    ''' </summary>
    Public Overrides Sub PointAndFigureData(ByRef atColumns() As ZenveLor.CPNFColumn, ByRef nNumColumns As Integer, ByRef atBoxes() As ZenveLor.CPNFBox, ByRef nNumBoxes As Integer, ByRef afData()() As Single)
        Const csFUNCTION As String = "PointAndFigureData"
        Dim sNativeInfo As String = String.Empty

        Try
            Err.Raise(&H80004001)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' When the raise is caught and logged, the function returns False and every ByRef output keeps
    ''' the value it was passed.
    ''' </summary>
    Public Overrides Function WildersPivotData(ByVal nRec As Integer, ByRef nPivotType As Integer, ByRef fNewPivot As Single, ByRef nNewPivotBar As Integer, ByRef anLowBar() As Integer, ByRef afLowPivot() As Single, ByRef anHighBar() As Integer, ByRef afHighPivot() As Single, ByRef bSignalOK As Boolean) As Boolean
        Const csFUNCTION As String = "WildersPivotData"
        Dim sNativeInfo As String = String.Empty

        Try
            Err.Raise(&H80004001)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' No Single arrays exist here, and ArrayType reports both arrays as integer, so callers must
    ''' use ArrayIntegerData or IntegerData instead.
    ''' </summary>
    Public Overrides Function ArraySingleData(ByVal nArrayIndex As Integer) As Single()
        Const csFUNCTION As String = "ArraySingleData"
        Dim sNativeInfo As String = String.Empty

        Try
            Err.Raise(&H80004001)
            ArraySingleData = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Sub SetArraySingleData(ByVal nArrayIndex As Short, ByRef afData() As Single)
        Const csFUNCTION As String = "SetArraySingleData"
        Dim sNativeInfo As String = String.Empty

        Try
            Err.Raise(&H80004001)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The getter raises inside a filtered Try. The setter raises directly, so its error always
    ''' reaches the caller.
    ''' </summary>
    Public Overrides Property SingleData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Single
        Get
            Const csFUNCTION As String = "SingleData"
            Dim sNativeInfo As String = String.Empty

            Try
                Err.Raise(&H80004001)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            Const csFUNCTION As String = "SingleData"

            Err.Raise(&H80004001)
        End Set
    End Property

    ''' <summary>
    ''' Recomputes both arrays over the whole series. The start index given to indZigZag is 0 and
    ''' the count is mnNumRec, so each call replaces all earlier results rather than extending them.
    ''' </summary>
    Public Overrides Sub Calculate(ByVal oDP As ZenveLor.COTDPBase, ByVal lStartRec As Integer)
        Const csFUNCTION As String = "Calculate"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim afHigh() As Single
            Dim afLow() As Single
            Dim afClose() As Single
            Dim lRec As Integer
            ' A new CIndicatorLib is created on every call. Between calls the class keeps only the
            ' result fields and mnNumRec.
            Dim indicatorLib As New CIndicatorLib

            ' oDP must actually be a CNSDPBase. Any other COTDPBase subtype makes CType throw
            ' InvalidCastException, which then goes through the Catch filter.
            afHigh = CType(oDP, CNSDPBase).ArrHigh()
            afLow = CType(oDP, CNSDPBase).ArrLow()
            ' mnNumRec is updated before the calculation runs. If indZigZag fails, ArrayNumRec
            ' already reports the new count while the arrays may still hold earlier results.
            mnNumRec = CType(oDP, CNSDPBase).NumRec

            If mbTempZigZags Then
                ReDim afClose(mnNumRec - 1)

                For lRec = 0 To mnNumRec - 1
                    afClose(lRec) = CType(oDP, CNSDPBase).ATREx(lRec, 14)
                Next
            End If

            ' Covers a fresh object whose mnPeriods is still 0. The default then depends on
            ' whatever mnTerm holds, and an unsupported term raises from GetTermDefaultPeriods
            ' into this Try.
            If mnPeriods < 1 Then mnPeriods = GetTermDefaultPeriods(mnTerm)

            ' The arguments are the start index 0, the record count, the highs, the lows, the
            ' period count, then the peak and valley fields. Those two fields are the only places
            ' the rest of the class reads results from.
            indicatorLib.indZigZag(0, mnNumRec, afHigh, afLow, mnPeriods, manZZP, manZZV)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The clone receives only the term and the period count. The result arrays and mnNumRec are
    ''' not carried over, so the clone must be calculated before its data is read.
    ''' </summary>
    Public Overrides Function Clone() As ZenveLor.CCalculationsBase
        Const csFUNCTION As String = "Clone"
        Dim sNativeInfo As String = String.Empty

        Try
            Dim oRet As ZenveLor.CCalculationsBase

            oRet = New CCalc_DPZigZags
            ' Term must be set before the period count, because setting Term resets periods to the
            ' term default. In the reverse order, a custom count of 10 on a medium term would come
            ' back as 7.
            oRet.Term = mnTerm
            ' The count goes through the clone's ParameterValue setter, so a source count of 1
            ' (reachable by setting 1.4) becomes the term default in the clone, for example 7 for
            ' medium.
            oRet.ParameterValue(0) = ParameterValue(0)

            Clone = oRet

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides ReadOnly Property UpdateOrder() As Integer
        Get
            Dim sNativeInfo As String = String.Empty

            Try
                ' A fixed value reported to the base class; it does not depend on the term or the
                ' period count.
                UpdateOrder = 5
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Maps terms to period counts: short 3, medium 7, long 16. It is Shared and has no Try, so for
    ''' any other term the raise goes to the caller of this function. From the Term and
    ''' ParameterValue setters it reaches their callers; from Calculate and ParameterValueDefault it
    ''' lands in their filtered Catch.
    ''' </summary>
    Private Shared Function GetTermDefaultPeriods(ByVal nTerm As ZenveLor.enuTerm) As Integer
        Select Case nTerm
            Case enuTerm.enuTermShort
                GetTermDefaultPeriods = 3
            Case enuTerm.enuTermMedium
                GetTermDefaultPeriods = 7
            Case enuTerm.enuTermLong
                GetTermDefaultPeriods = 16
            Case Else
                ' The source and description name this class and include the rejected term value,
                ' so the log shows which term was passed.
                Err.Raise(&H80004001, "CCalc_DPZigZags.GetTermDefaultPeriods", "Invalid Term: " & nTerm)
        End Select
    End Function

    ''' <summary>
    ''' The date, string, boolean and double members below follow the same pattern as SingleData.
    ''' Getters raise &amp;H80004001 inside a filtered Try; setters raise it directly to the caller.
    ''' </summary>
    Public Overrides Property DateData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Date
        Get
            Const csFUNCTION As String = "DateData"
            Dim sNativeInfo As String = String.Empty

            Try
                Err.Raise(&H80004001)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal dDate As Date)
            Const csFUNCTION As String = "DateData"

            Err.Raise(&H80004001)
        End Set
    End Property

    ''' <summary>
    ''' The incoming array is ignored and &amp;H80004001 is raised.
    ''' </summary>
    Public Overrides Sub SetArrayDateData(ByVal nArrayIndex As Short, ByRef adData() As Date)
        Const csFUNCTION As String = "SetArrayDateData"
        Dim sNativeInfo As String = String.Empty

        Try
            Err.Raise(&H80004001)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub

    ''' <summary>
    ''' The raise means the Nothing assignment after it is never reached when the Catch logs the
    ''' error; the function then returns Nothing as its default.
    ''' </summary>
    Public Overrides Function ArrayDateData(ByVal nArrayIndex As Integer) As Date()
        Const csFUNCTION As String = "ArrayDateData"
        Dim sNativeInfo As String = String.Empty

        Try
            Err.Raise(&H80004001)
            ArrayDateData = Nothing
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Property StringValue(ByVal nParam As Integer) As String
        Get
            Const csFUNCTION As String = "StringValue"
            Dim sNativeInfo As String = String.Empty

            Try
                Err.Raise(&H80004001)
                ' Like the other getters, this returns the type default when the raise is caught
                ' and logged.
                StringValue = ""
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As String)
            Const csFUNCTION As String = "StringValue"

            Err.Raise(&H80004001)
        End Set
    End Property

    Public Overrides Property BooleanValue(ByVal nParam As Integer) As Boolean
        Get
            Const csFUNCTION As String = "BooleanValue"
            Dim sNativeInfo As String = String.Empty

            Try
                Err.Raise(&H80004001)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Const csFUNCTION As String = "BooleanValue"

            Err.Raise(&H80004001)
        End Set
    End Property

    Public Overrides Property DateValue(ByVal nParam As Integer) As Date
        Get
            Const csFUNCTION As String = "DateValue"
            Dim sNativeInfo As String = String.Empty

            Try
                Err.Raise(&H80004001)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Date)
            Const csFUNCTION As String = "DateValue"

            Err.Raise(&H80004001)
        End Set
    End Property

    Public Overrides Property DoubleValue(ByVal nParam As Integer) As Double
        Get
            Const csFUNCTION As String = "DoubleValue"
            Dim sNativeInfo As String = String.Empty

            Try
                Err.Raise(&H80004001)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
        Set(ByVal Value As Double)
            Const csFUNCTION As String = "DoubleValue"

            Err.Raise(&H80004001)
        End Set
    End Property


    ''' <summary>
    ''' Releases only the two result arrays. Term, period count and mnNumRec are kept, so after
    ''' Dispose ArrayNumRec can still report a count while IntegerData meets a Nothing array.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Const csFUNCTION As String = "Dispose"
        Dim sNativeInfo As String = String.Empty

        Try
            manZZP = Nothing
            manZZV = Nothing

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Sub
End Class
