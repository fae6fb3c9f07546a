' Computes upper and lower trendlines over a price series and exposes them through the
' CCalculationsBase array interface. Calculate gets peak and valley indices from a pivot-point
' calculation owned by the data provider. It then runs CDCalcTrendLine twice, with nType 1 for
' highs and -1 for lows; the sign flips every comparison so one routine serves both sides.
' CDCalcTrendLine walks the records and fits each line through two vertices of a convex hull built
' by QuickHull, AddPoint and ShiftHull, tracking where each line breaks and stops. Its results
' replace manIndexPeak/manIndexValley with per-record trendline indices and fill
' matTrendLineUpper/matTrendLineLower, which the getters read afterwards.
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' ComClass exposes the class to COM under the given class and interface identifiers, so its public
''' members form the COM-visible interface.
''' </summary>
<ComClass("E65E93A2-B59E-4AA5-AD07-685F6B980215", "8D743C54-04BC-4A08-AD5B-7285BC9A1D53")>
Public NotInheritable Class CCalc_DPTrendLines
    Inherits CCalculationsBase
    Implements IDisposable

    ''' <summary>
    ''' Growth step, in entries, for the temporary trendline buffer in addLineTLA; CDCalcTrendLine
    ''' also uses it as the buffer's starting capacity.
    ''' </summary>
    Const TLACHUNKSIZE As Integer = 32
    ''' <summary>
    ''' Growth step for the hull index stack in AddPoint, whose starting capacity of 20 is set in
    ''' CDCalcTrendLine.
    ''' </summary>
    Const HULL_INCREMENT As Integer = 32

    ''' <summary>
    ''' Record count from the last Calculate that got pivot data. ArrayNumRec reports it for every
    ''' array, and CDCalcTrendLine uses it as the value of nBroken and nStop that means "not broken"
    ''' and "not stopped".
    ''' </summary>
    Dim mlNumRec As Integer
    ''' <summary>
    ''' Chooses the option value Calculate passes to the pivot-point calculation and the suffix
    ''' UniqueID adds to Name.
    ''' </summary>
    Dim mnTerm As enuTerm

    ''' <summary>
    ''' These hold whatever SetArrayIntegerData or IntegerData put there, but a successful
    ''' CDCalcTrendLine replaces them with, for each record, an index into the matching trendline
    ''' array.
    ''' </summary>
    Dim manIndexPeak() As Integer
    Dim manIndexValley() As Integer
    ''' <summary>
    ''' One count shared by both trendline arrays; SetTrendLineData resizes the upper and lower
    ''' arrays together to it, and CDCalcTrendLine overwrites it from its own buffer.
    ''' </summary>
    Dim mnNumTrendlines As Integer
    Dim matTrendLineUpper() As tTrendLine
    Dim matTrendLineLower() As tTrendLine

    Public Overrides ReadOnly Property Name() As String
        Get

            Dim sMsg As String = String.Empty


            ' The When filter runs before the stack unwinds, so the exception pointers still
            ' describe the failing call. An exception the filter rejects propagates to the caller.
            ' One it accepts is logged, and the getter then ends without a Return and yields
            ' Nothing.
            Try


                Return "TrendLines"


            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property UniqueID() As String
        Get
            Dim sMsg As String = String.Empty

            Try

                ' The label follows the term: Medium gives "TrendLines Medium Term". Any term not
                ' listed, such as enuTermNone, gives the bare Name.
                Select Case mnTerm
                    Case enuTerm.enuTermShort
                        Return Name & " Short Term"
                    Case enuTerm.enuTermMedium
                        Return Name & " Medium Term"
                    Case enuTerm.enuTermLong
                        Return Name & " Long Term"
                    Case Else
                        Return Name
                End Select

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)
            End Try

        End Get
    End Property

    Public Overrides Property Term() As enuTerm
        Get
            Dim sMsg As String = String.Empty


            Try


                Return mnTerm


            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Get
        Set(Value As enuTerm)

            ' No validation and no recalculation here; the new term only takes effect on the next
            ' Calculate, which maps it to the pivot option value.
            mnTerm = Value

        End Set
    End Property

    Public Overrides ReadOnly Property NumParameters() As Short
        Get
            Dim sMsg As String = String.Empty


            Try


                ' The calculation has no tunable parameters, so the parameter accessors below
                ' raise instead of returning values.
                Return 0


            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Get
    End Property

    Public ReadOnly Property ParameterName(nIndex As Integer) As String
        Get
            Dim sMsg As String = String.Empty


            Try


                ' Raised inside the Try, so the filter decides whether the error is logged
                ' (returning Nothing) or reaches the caller.
                Err.Raise(-2147467263)

                Return ""

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Get
    End Property

    Public Overrides Property ParameterValue(nIndex As Integer) As Single
        Get
            Dim sMsg As String = String.Empty


            Try

                Err.Raise(-2147467263)


            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Get
        Set(Value As Single)
            ' Zero is accepted and discarded. Any other value raises, and with no Try in this
            ' setter the error goes straight to the caller.
            If Value = 0F Then
            Else
                Err.Raise(-2147467263)
            End If

        End Set
    End Property

    Public Overrides ReadOnly Property ParameterValueDefault(nIndex As Integer) As Single
        Get
            Dim sMsg As String = String.Empty


            Try

                Err.Raise(-2147467263)


            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property NumArrays() As Short
        Get
            Dim sMsg As String = String.Empty


            Try


                ' Arrays 0 and 1 are per-record integer indices; 2 and 3 name the trendline record
                ' sets described by ArrayName and ArrayType.
                Return 4


            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Get
    End Property

    Public Overrides ReadOnly Property ArrayName(nArrayIndex As Short) As String
        Get
            Dim sMsg As String = String.Empty


            Try


                ' Index order matches ArrayType and the two integer accessors. Any other index
                ' raises, so a logged error returns Nothing.
                Select Case nArrayIndex
                    Case 0
                        Return "Upper trendline index"
                    Case 1
                        Return "Lower trendline index"
                    Case 2
                        Return "Upper trendline data"
                    Case 3
                        Return "Lower trendline data"

                    Case Else
                        Err.Raise(-2147467263)
                        Return ""
                End Select


            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Get
    End Property

    Public Overrides Function ArrayType(nArrayIndex As Integer) As enumCalculationArrayType
        Dim sMsg As String = String.Empty

        Try

            Select Case nArrayIndex
                Case 0
                    Return enumCalculationArrayType.enuInteger
                Case 1
                    Return enumCalculationArrayType.enuInteger
                Case 2
                    Return enumCalculationArrayType.enuSingle
                Case 3
                    Return enumCalculationArrayType.enuSingle
                Case Else
                    ' Unlike the other accessors, a bad index throws ArgumentOutOfRangeException;
                    ' if the filter accepts and logs it, the function returns the enum's default
                    ' value.
                    Throw New ArgumentOutOfRangeException(paramName:="nArrayIndex", actualValue:=nArrayIndex, message:="Invalid argument value to ArrayType()")
            End Select

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)
        End Try

    End Function

    Public Overrides ReadOnly Property ArrayNumRec(nArrayIndex As Short) As Integer
        Get
            Dim sMsg As String = String.Empty


            Try


                ' The same count is returned for any index, including indices ArrayName rejects.
                Return mlNumRec


            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Get
    End Property

    Public Overrides Function ArrayIntegerData(nArrayIndex As Integer) As Integer()
        Dim sMsg As String = String.Empty

        Try

            Select Case nArrayIndex
                Case 0
                    ' After Calculate this array holds trendline indices per record, not the pivot
                    ' peak indices its name suggests.
                    Return CopyArray(Me.manIndexPeak)
                Case 1
                    Return CopyArray(Me.manIndexValley)
                Case Else
                    Err.Raise(-2147467263)
                    Return Nothing
            End Select

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)
        End Try

    End Function

    Public Overrides Sub SetArrayIntegerData(nArrayIndex As Short, ByRef anData() As Integer)
        Dim sMsg As String = String.Empty

        Try

            Select Case nArrayIndex
                Case 0
                    ' The whole array is replaced; the next Calculate overwrites it again with
                    ' trendline indices.
                    manIndexPeak = CopyArray(anData)
                Case 1
                    manIndexValley = CopyArray(anData)

                Case Else
                    Err.Raise(-2147467263)
            End Select

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)
        End Try
    End Sub

    Public Overrides Property IntegerData(nArrayIndex As Short, lRec As Integer) As Integer
        Get
            Dim sMsg As String = String.Empty


            Try

                Select Case nArrayIndex
                    Case 0
                        ' No bounds check: an lRec outside the array raises
                        ' IndexOutOfRangeException, which the filter may log, returning 0.
                        Return manIndexPeak(lRec)
                    Case 1
                        Return manIndexValley(lRec)
                    Case Else
                        Err.Raise(-2147467263)
                End Select

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Get
        Set(Value As Integer)
            ' The setter has no Try and never resizes, so lRec must already lie inside the array
            ' or the error reaches the caller.
            Select Case nArrayIndex
                Case 0
                    manIndexPeak(lRec) = Value
                Case 1
                    manIndexValley(lRec) = Value
                Case Else
                    Err.Raise(-2147467263)
            End Select

        End Set
    End Property

    Public Overrides ReadOnly Property TrendLineDataByRecord(bUpper As Boolean, nRec As Integer) As tTrendLine
        Get
            Dim sMsg As String = String.Empty


            Try

                ' Two-step lookup: the per-record index picks the line. For example,
                ' manIndexPeak(120) = 4 returns matTrendLineUpper(4), the line in force at record
                ' 120.
                If (bUpper = True) Then
                    Return matTrendLineUpper(manIndexPeak(nRec))
                Else
                    Return matTrendLineLower(manIndexValley(nRec))
                End If

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Get
    End Property

    Public Overrides Function TrendLineData(bUpper As Boolean, lTrendLineRec As Integer) As tTrendLine
        Dim sMsg As String = String.Empty

        Try

            If (bUpper = True) Then
                ' Indexes the line buffer directly by line number, as stored by CDCalcTrendLine or
                ' SetTrendLineData.
                Return matTrendLineUpper(lTrendLineRec)
            Else
                Return matTrendLineLower(lTrendLineRec)
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)
        End Try

    End Function

    Public Overrides Sub SetTrendLineData(bUpper As Boolean, nTrendLineRec As Integer, ByRef nData As tTrendLine)
        Dim sMsg As String = String.Empty

        Try

            ' Grows both arrays so the index fits. With 5 lines and nTrendLineRec 7, the count
            ' becomes 8, both arrays span 0..7, and slots 5 and 6 keep default values. CShort
            ' throws OverflowException once nTrendLineRec + 1 exceeds 32767.
            If (nTrendLineRec >= mnNumTrendlines) Then
                mnNumTrendlines = CShort(nTrendLineRec + 1)
                ReDim Preserve matTrendLineUpper(0 To mnNumTrendlines - 1S)
                ReDim Preserve matTrendLineLower(0 To mnNumTrendlines - 1S)
            End If

            ' Only one side is written; after a resize, the other side's new slots stay default
            ' tTrendLine values.
            If bUpper = True Then
                matTrendLineUpper(nTrendLineRec) = nData
            Else
                matTrendLineLower(nTrendLineRec) = nData
            End If

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)
        End Try

    End Sub

    Public Overrides Function ArraySingleData(nArrayIndex As Integer) As Single()
        Dim sMsg As String = String.Empty


            Try

                ' Raises for any index. Trendline records are read through TrendLineData and
                ' TrendLineDataByRecord instead.
                Err.Raise(-2147467263)
                Return Nothing

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try
    End Function

    Public Overrides Sub SetArraySingleData(nArrayIndex As Short, ByRef afData() As Single)
        Dim sMsg As String = String.Empty

            Try

                ' Single arrays cannot be set either; the error goes through the same filter and
                ' log path.
                Err.Raise(-2147467263)


            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Sub

    Public Overrides Property SingleData(nArrayIndex As Short, lRec As Integer) As Single
        Get
            Dim sMsg As String = String.Empty


            Try

                Err.Raise(-2147467263)


            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Get
        Set(Value As Single)

            Err.Raise(-2147467263)

        End Set
    End Property

    Public Overrides Sub Calculate(oDP As COTDPBase, lStartRec As Integer)
        Dim sMsg As String = String.Empty

        Try
            ' The term becomes the single option value for the pivot calculation: Long 16, Medium
            ' 7, Short 3, None 0. A term outside these cases leaves the initial 0.
            Dim afDPCalculationOptParams() As Single = {0.0}
            Select Case mnTerm
                Case enuTerm.enuTermLong
                    afDPCalculationOptParams(0) = 16
                Case enuTerm.enuTermMedium
                    afDPCalculationOptParams(0) = 7
                Case enuTerm.enuTermShort
                    afDPCalculationOptParams(0) = 3
                Case enuTerm.enuTermNone
                    afDPCalculationOptParams(0) = 0

            End Select
            ' oDP supplies the pivot-point calculation for this term and option value; its array 0
            ' holds peaks and array 1 holds valleys.
            Dim oCalcPeakTroughs As CCalculationsBase = oDP.GetDPCalculation(enuDPCalculationType.enuDPCalculationTypePivotPoints, mnTerm, afDPCalculationOptParams)
            ' The pivot calculation is rerun from record 0 when it covers fewer records than the
            ' data now holds.
            If oCalcPeakTroughs.ArrayNumRec(0) < oDP.NumRec Then
                oCalcPeakTroughs.Calculate(oDP, 0)
            End If
            Dim anPP() As Integer = oCalcPeakTroughs.ArrayIntegerData(0)
            Dim anpV() As Integer = oCalcPeakTroughs.ArrayIntegerData(1)
            ' Leaving here changes no field, so the previous results and mlNumRec stay in place.
            If (anPP Is Nothing) OrElse (anpV Is Nothing) Then Exit Sub
            ' Padding fills new slots with 0, and CDCalcTrendLine ignores peak entries that are
            ' not above 0, so short pivot data reads as "no peak" rather than going out of range.
            If (anPP.Length() < oDP.NumRec) Then ReDim Preserve anPP(0 To oDP.NumRec - 1)
            ' This must be set before CDCalcTrendLine, which uses mlNumRec as the "not broken /
            ' not stopped" value.
            mlNumRec = oDP.NumRec
            ' Upper side first, lower second. Their Boolean results are not checked; a failed side
            ' leaves its fields as they were.
            CDCalcTrendLine(oDP, anPP, anpV, 1)
            CDCalcTrendLine(oDP, anPP, anpV, -1)
            oCalcPeakTroughs = Nothing
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

        End Try

    End Sub


    ''' <summary>
    ''' Builds the trendlines for one side. nType 1 bounds the highs above peaks; nType -1 swaps
    ''' peaks with valleys and highs with lows so the same steps bound the lows. Returns False when
    ''' QuickHull fails, leaving the instance fields untouched. Otherwise it stores per-record line
    ''' indices and the line buffer and returns True.
    ''' </summary>
    Private Function CDCalcTrendLine(oDP As COTDPBase, ByRef anPP() As Integer, ByRef anpV() As Integer, nType As Integer) As Boolean
        Dim tTL As tTrendLine, tCurHull As tHULL
        'Trend line array
        Dim tTLA As tTEMPLINEARRAY
        Dim nLastPeak As Integer, nEP As Integer
        Dim Value4 As Single
        Dim Slope As Single
        Dim nLoop As Integer
        Dim Intercept As Single
        Dim nTLCreated As Integer
        Dim nLP As Integer, nNewPeak As Integer, nGoal As Integer, nNI As Integer
        Dim nP As Integer, nV As Integer, nNextHull As Integer
        Dim nEndRec As Integer
        Dim Value1 As Single, Value2 As Single
        Dim anIndexPeak() As Integer
        Dim anIndexValley() As Integer
        Dim anTLIndex() As Integer
        Dim abHull As Boolean
        Dim abContinueLine As Boolean
        Dim abNewLine As Boolean
        Dim bOK As Boolean

        Dim afHigh() As Single
        Dim afLow() As Single
        Dim alTBO() As Long
        ' Fresh buffers for each call: 32 line slots, and a 20-entry hull stack that QuickHull's
        ' result replaces before first use.
        tTLA = New tTEMPLINEARRAY With {.nMax = TLACHUNKSIZE, .atStack = New tTrendLine(TLACHUNKSIZE - 1) {}}

        tCurHull = New tHULL With {.nSize = 20, .anStack = New Integer(19) {}}
        nTLCreated = 0
        nLastPeak = 0
        ' nLastPeak 0 means no peak seen yet; nP and nV then track the newest peak and the peak
        ' where the current run started.
        nP = -1
        nV = 0
        nLP = 0
        nNI = 0
        nNextHull = 0
        Intercept = 0 : Slope = 0
        nEndRec = oDP.NumRec

        ReDim afHigh(0 To nEndRec - 1)
        ReDim afLow(0 To nEndRec - 1)
        ReDim alTBO(0 To nEndRec - 1)
        ReDim anTLIndex(0 To nEndRec - 1)
        ' After this swap afHigh always holds the side being bounded and afLow the opposite side,
        ' whichever nType was given.
        If nType > 0 Then
            anIndexPeak = anPP
            anIndexValley = anpV
            Array.Copy(oDP.ArrHigh, afHigh, nEndRec)
            Array.Copy(oDP.ArrLow, afLow, nEndRec)
        Else
            anIndexPeak = anpV
            anIndexValley = anPP
            Array.Copy(oDP.ArrLow, afHigh, nEndRec)
            Array.Copy(oDP.ArrHigh, afLow, nEndRec)
        End If
        ' alTBO gives the x coordinate for every slope, intercept and hull turn test; afHigh gives
        ' the y coordinate.
        Array.Copy(oDP.ArrTBO, alTBO, nEndRec)

        ' Seeds tTL as a flat line and pushes it as the buffer's first entry. A slope of 0 is also
        ' what the change test below treats as "no line yet".
        tTL.fSlope = 0
        tTL.fIntercept = 0
        tTL.nStart = 0
        tTL.nBroken = 0
        tTL.nStop = 0
        tTL.nStopValid = 0
        tTL.nValid = -1
        addLineTLA(tTLA, tTL)

        For nLoop = 0 To nEndRec - 1
            abContinueLine = False
            ' Acts only on a record that reports a peak different from the last one handled, so
            ' repeated entries for the same peak are ignored.
            If (anIndexPeak(nLoop) > 0) And (anIndexPeak(nLoop) <> nLastPeak) Then
                ' The first peak starts a run: nP and nV both point at it, and abHull requests a
                ' new hull.
                If nLastPeak = 0 Then
                    nLastPeak = anIndexPeak(nLoop)
                    nP = nLastPeak
                    nV = nLastPeak
                    abHull = True


                ElseIf (afHigh(anIndexPeak(nLoop)) - afHigh(nP)) * nType <= 0 Then


                    ' Reached when the new peak does not go past nP (for nType 1, a high not above
                    ' the previous peak). The run continues: nV stays at the run's first peak
                    ' while nP moves on.
                    nLastPeak = anIndexPeak(nLoop)
                    nP = nLastPeak
                    abContinueLine = True
                Else
                    ' A peak beyond nP restarts the run at that peak, with abHull set again.
                    If nV = nP Then
                        nLastPeak = anIndexPeak(nLoop)
                        nP = nLastPeak
                        nV = nLastPeak
                        abHull = True
                    Else
                        nLastPeak = anIndexPeak(nLoop)
                        nP = nLastPeak
                        nV = nLastPeak
                        abHull = True
                    End If
                End If
                ' This holds after a continuing peak, because nV then points at an earlier peak.
                ' After a restart nV equals the new peak and no line is fitted.
                If ((nLastPeak = anIndexPeak(nLoop) And nLastPeak = nP) And nV <> nLastPeak) Or abNewLine Then
                    abNewLine = False

                    nNewPeak = Math.Max(0, anIndexPeak(nLoop))
                    nGoal = 0
                    ' Once a sloped line exists, the line is refitted only when some record from
                    ' the current valley up to nLoop goes past that valley on the opposite side.
                    ' nGoal stops at the first such record, or at nLoop + 1 if none.
                    If (abHull = False) Then

                        nGoal = anIndexValley(nLoop)
                        While (nGoal <= nLoop) AndAlso (((afLow(nGoal) - afLow(anIndexValley(nLoop))) * nType) >= 0)
                            nGoal = nGoal + 1
                        End While
                    End If
                    ' No refit when the valley scan found nothing, or when the run's first peak is
                    ' not before the current peak.
                    If (nGoal > nLoop) OrElse (nV >= Math.Max(0, anIndexPeak(nLoop))) Then

                    Else
                        nLP = nNewPeak
                        Value1 = afHigh(nLP)

                        ' Finds the record from the peak up to nLoop whose value is least extreme
                        ' (for nType 1, the lowest high), taking the latest on ties. The hull then
                        ' spans nV to that record.
                        For nGoal = nNewPeak + 1 To nLoop
                            If ((afHigh(nGoal) - Value1) * nType <= 0) Then
                                nLP = nGoal
                                Value1 = afHigh(nGoal)
                            End If
                        Next nGoal
                        ' This Exit For leaves the record loop itself. The remaining records keep
                        ' anTLIndex 0, and the results are stored as they stand.
                        If nLP <= nV Then
                            Exit For
                        End If
                        tCurHull.Destroy()

                        ' The hull uses -nType, so for nType 1 it keeps points above each chord
                        ' and traces the boundary over the highs between nV and nLP.
                        tCurHull = QuickHull(nV, nLP, -nType, alTBO, afHigh, bOK)
                        If (tCurHull.nSize <= 0) OrElse (bOK = False) Then
                            tCurHull.Destroy()
                            ' On failure the index array is emptied and False is returned before
                            ' any field is assigned.
                            ReDim anTLIndex(-1)
                            Return False
                        End If
                        ' Steps back from near the top of the hull stack to the last vertex that
                        ' lies before the current peak. That vertex and the one after it define
                        ' the line.
                        nEP = tCurHull.nSP - 2
                        Do While (nEP >= 0) AndAlso (tCurHull.anStack(nEP) >= anIndexPeak(nLoop))
                            nEP = nEP - 1
                        Loop
                        If nEP >= 0 Then
                            nNI = tCurHull.anStack(nEP)
                            nLP = tCurHull.anStack(nEP)
                            nNextHull = tCurHull.anStack(nEP + 1)
                            nNewPeak = tCurHull.anStack(nEP + 1)
                            ' Two-point fit on (alTBO, afHigh). For example, points (10, 50) and
                            ' (20, 45) give a slope of (50 − 45)/(10 − 20) = −0.5 and an intercept
                            ' of 50 − (−0.5 × 10) = 55.
                            Slope = (afHigh(nLP) - afHigh(nNewPeak)) / (alTBO(nLP) - alTBO(nNewPeak))

                            Intercept = (afHigh(nLP) - Slope * alTBO(nLP))
                            ' Clearing abHull once a sloped line exists turns on the valley test
                            ' above for later peaks.
                            If (abHull) And (Slope <> 0) Then
                                abHull = False
                            End If
                        End If
                    End If
                End If
            End If

            ' Treated as a new line only when it is sloped and differs from tTL by more than
            ' 0.0001 in slope or 0.001 in intercept, or starts at a different vertex.
            If (Slope <> 0) AndAlso ((floatAbs(Slope - tTL.fSlope) > 0.0001) OrElse (floatAbs(Intercept - tTL.fIntercept) > 0.001) OrElse (nNI <> tTL.nStart)) Then

                ' Scans from just after the second vertex for the first record past the line (for
                ' nType 1, a high above it by more than 0.00001). If none is found, the For leaves
                ' nLP at nLoop + 1. For example, nNextHull 40 and nLoop 45 give nLP 46.
                For nLP = nNextHull + 1 To nLoop
                    Value4 = Slope * alTBO(nLP) + Intercept
                    If ((Value4 - afHigh(nLP)) * nType) < -0.00001 Then
                        Exit For
                    End If
                Next

                ' The new line is recorded when the run continues, when the current line is
                ' already broken, or when the new line is still unbroken.
                If abContinueLine OrElse (tTL.nBroken <> mlNumRec) OrElse (nLP > nLoop) Then
                    tTL.nValid = nLoop
                    ' TIIf is given the breaking record when the scan stopped within nLoop, and
                    ' mlNumRec otherwise.
                    tTL.nBroken = VelnoMex.TIIf(nLP <= nLoop, nLP, mlNumRec)
                    ' nStop takes the current valley only if that valley lies after the break;
                    ' otherwise mlNumRec marks the line as not stopped. nStopValid follows with -1
                    ' or nLoop.
                    tTL.nStop = VelnoMex.TIIf(anIndexValley(nLoop) > tTL.nBroken, anIndexValley(nLoop), mlNumRec)
                    tTL.nStopValid = VelnoMex.TIIf(tTL.nStop = mlNumRec, -1, nLoop)
                    tTL.fSlope = Slope
                    tTL.fIntercept = Intercept
                    tTL.nStart = nNI
                    ' The returned flag is checked, and a failure is reported in a modal message
                    ' box.
                    If Not addLineTLA(tTLA, tTL) Then
                        MsgBox(TL("AddLineTLA failed"), MsgBoxStyle.Critical, TL("Error in DataLoad"))
                    End If
                    nTLCreated = tTLA.nIdx - 1
                ElseIf (tTL.nStop = mlNumRec) AndAlso (anIndexValley(nLoop) > tTL.nBroken) Then
                    tTL.nStop = anIndexValley(nLoop)
                    tTL.nStopValid = nLoop
                    tTLA.atStack(tTLA.nIdx - 1).nStop = tTL.nStop
                    tTLA.atStack(tTLA.nIdx - 1).nStopValid = tTL.nStopValid
                End If

            Else

                ' For an unchanged, unbroken line, the current record is tested against it.
                If tTL.nBroken = mlNumRec Then

                    Value2 = Slope * alTBO(nLoop) + Intercept
                    ' A record past the line marks it broken at nLoop. For example, slope −0.5,
                    ' intercept 55 and x 30 give 40, so a high of 41 breaks an upper line.
                    If ((Value2 - afHigh(nLoop)) * nType) < 0 Then

                        tTLA.atStack(tTLA.nIdx - 1).nBroken = nLoop
                        tTL.nBroken = nLoop
                    ElseIf (tTL.nStop = mlNumRec) AndAlso (anIndexValley(nLoop) > tTL.nBroken) Then
                        tTL.nStop = anIndexValley(nLoop)
                        tTL.nStopValid = nLoop
                        tTLA.atStack(tTLA.nIdx - 1).nStop = tTL.nStop
                        tTLA.atStack(tTLA.nIdx - 1).nStopValid = tTL.nStopValid
                    End If

                End If
                ' Records that reach this branch take the line number from nTLCreated, which
                ' starts at 0, so records before the first line point at the seed entry.
                If nTLCreated >= 0 Then
                    anTLIndex(nLoop) = nTLCreated
                ElseIf (nLoop > 0) AndAlso (anTLIndex(nLoop - 1) > 0) Then
                    anTLIndex(nLoop) = anTLIndex(nLoop - 1)
                Else
                    anTLIndex(nLoop) = 0
                End If
            End If
        Next nLoop
        ' The per-record line indices replace the pivot index array for this side. This is what
        ' TrendLineDataByRecord relies on.
        If nType > 0 Then
            manIndexPeak = anTLIndex
            matTrendLineUpper = tTLA.atStack

        Else
            manIndexValley = anTLIndex
            matTrendLineLower = tTLA.atStack
        End If
        ' Both sides write this shared count; since Calculate runs the lower side second, the
        ' lower count is the one that remains.
        Me.mnNumTrendlines = tTLA.nIdx + 1

        ' The hull and the temporary buffer wrapper are released only after atStack has been
        ' handed to the field.
        tCurHull.Destroy()
        tTLA.Destroy()

        Return True

    End Function


    ''' <summary>
    ''' Grows the buffer once nIdx reaches nMax - 1, then advances nIdx and stores the line there.
    ''' With nMax 32 and nIdx 31, the buffer grows to 64 slots and the line lands at index 32.
    ''' </summary>
    Private Function addLineTLA(ByRef tTLA As tTEMPLINEARRAY, ByRef tAsstLine As tTrendLine) As Boolean
        If (tTLA.nIdx >= (tTLA.nMax - 1)) Then
            ReDim Preserve tTLA.atStack(0 To tTLA.nMax + TLACHUNKSIZE - 1)
            tTLA.nMax = tTLA.nMax + TLACHUNKSIZE
        End If
        tTLA.nIdx = tTLA.nIdx + 1
        tTLA.atStack(tTLA.nIdx) = tAsstLine
        addLineTLA = True
    End Function
    Private Function AddPoint(nAddeddum As Integer, ByRef tHullLine As tHULL) As Boolean
        ' When nAllocation is 1 no point is pushed and False is returned, which QuickHull treats
        ' as a hull failure.
        If tHullLine.nAllocation = 1 Then
            AddPoint = False
        Else
            ' The stack grows by HULL_INCREMENT before the push whenever nSP has reached nSize -
            ' 1, so the stored index always fits.
            If (tHullLine.nSP >= (tHullLine.nSize - 1)) Then
                ReDim Preserve tHullLine.anStack(0 To tHullLine.nSize + HULL_INCREMENT - 1)
                tHullLine.nSize = tHullLine.nSize + HULL_INCREMENT
            End If
            tHullLine.nSP = tHullLine.nSP + 1
            tHullLine.anStack(tHullLine.nSP) = nAddeddum
            AddPoint = True
        End If
    End Function

    ''' <summary>
    ''' Returns the sign of the 2-D cross product of vectors (fX1, fY1) and (fX2, fY2): 1 for a
    ''' counterclockwise turn, −1 for clockwise, 0 for collinear. For example, (1, 0) then (0, 1)
    ''' gives 1.
    ''' </summary>
    Private Function CCW1(fX1 As Single, fY1 As Single, fX2 As Single, fY2 As Single) As Integer
        Dim slTemp As Single
        slTemp = (fX1 * fY2) - (fY1 * fX2)
        If slTemp > 0 Then
            CCW1 = 1
        ElseIf slTemp < 0 Then
            CCW1 = -1
        Else
            CCW1 = 0
        End If
    End Function

    ''' <summary>
    ''' Restores convexity after a push. While the last three points turn the wrong way for nType
    ''' (or are collinear), the middle point is removed, so only vertices turning in the nType
    ''' direction remain.
    ''' </summary>
    Private Function ShiftHull(nType As Integer, ByRef tHullLine As tHULL, anX() As Long, afY() As Single) As Boolean
        Dim anS() As Integer
        Dim lC As Integer, lB As Integer, lA As Integer, lSP As Integer

        If tHullLine.nSize <= 0 Then
            ShiftHull = False
        Else
            lSP = tHullLine.nSP

            ' Arrays are reference types, so anS is the same array as tHullLine.anStack and the
            ' removals below edit the hull in place.
            anS = tHullLine.anStack

            ' Only the sign of nType matters, because it multiplies CCW1's −1, 0 or 1 result.
            If nType > 0 Then
                nType = 1
            ElseIf nType < 0 Then
                nType = -1
            End If
            ' With fewer than three points there is no turn to test, so the hull is left
            ' unchanged.
            If lSP < 3 Then
                ShiftHull = True

                Exit Function

            End If

            lA = anS(lSP - 3)
            lB = anS(lSP - 2)
            lC = anS(lSP - 1)

            ' A, B and C are the three newest points. The test compares the step A→B with the step
            ' B→C in (x, y) space.
            Do While lSP >= 3 AndAlso (nType * CCW1(anX(lB) - anX(lA), afY(lB) - afY(lA), anX(lC) - anX(lB), afY(lC) - afY(lB)) <= 0)

                ' B is dropped by moving C into its slot and marking C's old slot −1. A new A is
                ' then read from further down, and C stays the newest point.
                anS(lSP - 2) = lC
                anS(lSP - 1) = -1
                lSP = lSP - 1
                If lSP > 2 Then
                    lB = lA
                    lA = anS(lSP - 3)
                End If
            Loop

            ' Only the stack pointer needs writing back, since the entries were changed in the
            ' shared array.
            tHullLine.nSP = lSP
            ShiftHull = True

        End If
    End Function

    ''' <summary>
    ''' Builds a one-sided hull from nStart to nGoal. It keeps a chord to nGoal and pushes each
    ''' point lying past it on the side opposite nType, then aims the chord from that point and lets
    ''' ShiftHull drop vertices that are no longer convex.
    ''' </summary>
    Private Function QuickHull(nStart As Integer, nGoal As Integer, nType As Integer, anx() As Long, afy() As Single, ByRef bOK As Boolean) As tHULL
        Dim lLoop As Integer, Slope As Single, Intercept As Single
        Dim fTemp As Single

        Dim tAns As New tHULL
        lLoop = 0: Slope = 0: Intercept = 0
        fTemp = 0
        ' Equal x values would divide by zero, so this case falls through past End If to
        ' HULLFAILED and returns with bOK False.
        If anx(nGoal) = anx(nStart) Then

        Else
            Slope = (afy(nGoal) - afy(nStart)) / (anx(nGoal) - anx(nStart))
            Intercept = (afy(nStart) - Slope * anx(nStart))
            AddPoint(nStart, tAns)
            lLoop = nStart + 1

            Do While lLoop < nGoal
                ' fTemp is the vertical distance of the point from the current chord; positive
                ' means above it.
                fTemp = afy(lLoop) - Slope * anx(lLoop) - Intercept
                ' Points on the nType side of the chord, or exactly on it, are skipped and never
                ' enter the hull.
                If fTemp * nType >= 0 Then
                    lLoop = lLoop + 1
                ElseIf Not AddPoint(lLoop, tAns) Then
                    GoTo HULLFAILED
                ElseIf anx(nGoal) = anx(lLoop) Then
                    GoTo HULLFAILED
                Else
                    ' Example: a chord from (0, 10) to (10, 0) has slope −1 and intercept 10. The
                    ' point (5, 7) gives fTemp 2, and with nType −1 it is pushed. The new chord
                    ' from (5, 7) to (10, 0) has slope −1.4 and intercept 14.
                    Slope = (afy(nGoal) - afy(lLoop)) / (anx(nGoal) - anx(lLoop))
                    Intercept = (afy(lLoop) - Slope * anx(lLoop))
                    ShiftHull(nType, tAns, anx, afy)
                    lLoop = lLoop + 1
                End If
            Loop
            ' The goal is pushed last and a final ShiftHull settles the last turn before success
            ' is reported.
            AddPoint(nGoal, tAns)
            ShiftHull(nType, tAns, anx, afy)
            bOK = True
            Return tAns

        End If

' Reached from either failure Goto or from equal end x values; the hull is destroyed and the
' caller must check bOK.
HULLFAILED:
        tAns.Destroy()
        bOK = False
        Return tAns

    End Function

    ''' <summary>
    ''' Used only by the change test in CDCalcTrendLine to compare slope and intercept differences
    ''' against their tolerances.
    ''' </summary>
    Private Function floatAbs(x As Single) As Single
        floatAbs = VelnoMex.TIIf(x < 0, CSng(x * -1), x)

    End Function

    Public Overrides Function Clone() As CCalculationsBase
        Dim sMsg As String = String.Empty


        Try
            ' Only the term is carried over; the clone has no arrays or record count until its own
            ' Calculate runs.
            Dim oClone As CCalculationsBase = New CCalc_DPTrendLines()
            oClone.Term = mnTerm
            Return oClone

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

        End Try

    End Function

    Public Overrides Sub PointAndFigureData(ByRef atColumns() As CPNFColumn, ByRef nNumColumns As Integer, ByRef atBoxes() As CPNFBox, ByRef nNumBoxes As Integer, ByRef afData()() As Single)
        Dim sMsg As String = String.Empty


        Try


            ' Point-and-figure output does not apply here, so this raises through the usual filter
            ' and log path.
            Err.Raise(-2147467263)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

        End Try
    End Sub

    Public Overrides Function WildersPivotData(nRec As Integer, ByRef nPivotType As Integer, ByRef fNewPivot As Single, ByRef nNewPivotBar As Integer, ByRef anLowBar() As Integer, ByRef afLowPivot() As Single, ByRef anHighBar() As Integer, ByRef afHighPivot() As Single, ByRef bSignalOK As Boolean) As Boolean
        Dim sMsg As String = String.Empty


        Try
            ' As above, and when logged the function returns False with the ByRef arguments
            ' untouched.
            Err.Raise(-2147467263)
        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)
        End Try
    End Function

    Public Overrides ReadOnly Property UpdateOrder() As Integer
        Get
            Dim sMsg As String = String.Empty


            Try


                Return 3


            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Get
    End Property

    Public Overrides Property DateData(nArrayIndex As Short, lRec As Integer) As Date
        Get
            Dim sMsg As String = String.Empty


            Try

                ' Date, string, boolean and double accessors all raise the same error; their
                ' setters have no Try, so setter errors reach the caller unlogged.
                Err.Raise(-2147467263)

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Get
        Set(dDate As Date)

            Err.Raise(-2147467263)

        End Set
    End Property

    Public Overrides Sub SetArrayDateData(nArrayIndex As Short, ByRef adData() As Date)
        Dim sMsg As String = String.Empty


            Try

                Err.Raise(-2147467263)

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Sub

    Public Overrides Function ArrayDateData(nArrayIndex As Integer) As Date()
        Dim sMsg As String = String.Empty

            Try

                Err.Raise(-2147467263)
                Return Nothing

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try
    End Function

    Public Overrides Property StringValue(nParam As Integer) As String
        Get
            Dim sMsg As String = String.Empty

            Try

                Err.Raise(-2147467263)

                Return ""

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Get
        Set(Value As String)

                ' No Try in this setter, so the raised error is not logged here.
                Err.Raise(-2147467263)


        End Set
    End Property

    Public Overrides Property BooleanValue(nParam As Integer) As Boolean
        Get
            Dim sMsg As String = String.Empty


            Try

                Err.Raise(-2147467263)


            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Get
        Set(Value As Boolean)

            Err.Raise(-2147467263)


        End Set
    End Property

    Public Overrides Property DateValue(nParam As Integer) As Date
        Get
            Dim sMsg As String = String.Empty

            Try

                Err.Raise(-2147467263)


            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Get
        Set(Value As Date)

                Err.Raise(-2147467263)


        End Set
    End Property

    Public Overrides Property DoubleValue(nParam As Integer) As Double
        Get
            Dim sMsg As String = String.Empty


            Try

                Err.Raise(-2147467263)

            Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

            End Try

        End Get
        Set(Value As Double)
            Err.Raise(-2147467263)
        End Set
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sMsg As String = String.Empty


        Try

            ' Only the array references are released. mlNumRec, mnNumTrendlines and mnTerm keep
            ' their values, so the count getters still report the last results.
            manIndexPeak = Nothing
            manIndexValley = Nothing
            matTrendLineUpper = Nothing
            matTrendLineLower = Nothing

        Catch ex As Exception When FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sMsg)

            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sMsg, False)

        End Try

    End Sub
End Class
