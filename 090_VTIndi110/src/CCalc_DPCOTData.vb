' Turns per-report long and short position counts into per-bar net long series for three groups
' (commercial, non-commercial, unreportable), plus the per-bar minimum and maximum of those three,
' and lists the bars that fall on a report date. Calculate is the only member that produces data:
' it reads the report records from the COTCmdtyData of the COTDPBase it is given, walks bars and
' reports together in one forward pass, and fills the private arrays and counts. The other data
' members read or overwrite those arrays by index, with indexes 0 to 4 naming the Single series
' and 5 naming the Integer list of bar indexes. Calculate must run before any read, and each run
' replaces all earlier results. The parameter, date, trend line and point and figure members raise
' E_NOTIMPL or return defaults.
Option Strict On
Option Explicit On

Imports ZenveLor
Imports System.Math
Imports VelnoMex

''' <summary>
''' Registered for COM through ComClass with fixed class and interface GUIDs, so COM clients that
''' already reference them depend on these values staying the same.
''' </summary>
<ComClass("31FB1039-99DE-41CA-95E2-0A5EC42386BE", "DAEE9B9B-CC22-4433-94CD-1DD21E1AA562")> _
Public NotInheritable Class CCalc_DPCOTData
    Inherits CCalculationsBase
    Implements System.IDisposable

#Region "Member Variables"
    
    ''' <summary>
    ''' Number of bars holding results after Calculate, which is also the length of the five Single
    ''' arrays. It is set to the index of the last bar matched to a report plus one, so bars before
    ''' the first matched bar are counted but hold zeros.
    ''' </summary>
    Private mnRecs As Integer
    ''' <summary>
    ''' Number of valid entries in manWeekDPRecs, reported by ArrayNumRec for array index 5.
    ''' </summary>
    Private mnWeekRecs As Integer

    ''' <summary>
    ''' Per-bar commercial long minus commercial short, taken from the report that covers the bar;
    ''' array index 0.
    ''' </summary>
    Private mafNetLongCommercial() As Single
    ''' <summary>
    ''' Per-bar non-commercial long minus non-commercial short; array index 1.
    ''' </summary>
    Private mafNetLongNonCommercial() As Single
    ''' <summary>
    ''' Per-bar unreportable long minus unreportable short; array index 2.
    ''' </summary>
    Private mafNetLongUnreportable() As Single

    ''' <summary>
    ''' Per-bar smallest of the three net long values; array index 3.
    ''' </summary>
    Private mafMin() As Single
    ''' <summary>
    ''' Per-bar largest of the three net long values; array index 4.
    ''' </summary>
    Private mafMax() As Single

    ''' <summary>
    ''' Ascending bar indexes whose date is the same calendar day as a report's date, one entry per
    ''' such bar. Calculate sizes it to the bar count, and each bar adds at most one entry, so
    ''' writes never run past its end.
    ''' </summary>
    Private manWeekDPRecs() As Integer

    ''' <summary>
    ''' Set through the Term property and carried over by Clone; Calculate does not read it.
    ''' </summary>
    Private mnTerm As enuTerm

#End Region

    ''' <summary>
    ''' Whole-array read for Integer data, where only index 5 exists; ArrayType tells callers which
    ''' accessor applies to an index.
    ''' </summary>
    Public Overrides Function ArrayIntegerData(ByVal nArrayIndex As Integer) As Integer()
        '------------------------------------------------------------------
        ' Returns the array specified by nArrayIndex  
        ' Integer array
        '------------------------------------------------------------------
        Dim sCaller As String = ""

        ArrayIntegerData = Nothing
        Try

            Select Case nArrayIndex
                Case 5
                    ' Index 5 is the list of bar indexes that fall on a report day; after
                    ' Calculate its length equals mnWeekRecs, or it is Nothing when that count is
                    ' 0.
                    ArrayIntegerData = CopyArray(manWeekDPRecs)
                Case Else
                    ' Every index other than 5, including the Single indexes 0 to 4, raises
                    ' E_NOTIMPL here.
                    Err.Raise(E_NOTIMPL)
                    ArrayIntegerData = Nothing
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
            ' The When clause lets modOTError.FilterNativeException decide, before the stack
            ' unwinds, whether this handler takes the exception. Exceptions it rejects propagate
            ' to the caller; accepted ones are logged with sCaller appended and the member returns
            ' the default assigned before the Try. Every Catch in this class follows this pattern.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
        End Try
    End Function

    ''' <summary>
    ''' Names for the six arrays in the same index order used by every accessor; 3 and 4 are the
    ''' per-bar minimum and maximum of the three net long values.
    ''' </summary>
    Public Overrides ReadOnly Property ArrayName(ByVal nArrayIndex As Short) As String
        Get
            '------------------------------------------------------------------
            ' Returns the name of the specified array
            '------------------------------------------------------------------
            Dim sCaller As String = ""

            ArrayName = Nothing
            Try

                Select Case nArrayIndex
                    Case 0
                        ArrayName = "Net Long Commercial"
                    Case 1
                        ArrayName = "Net Long Non-Commercial"
                    Case 2
                        ArrayName = "Net Long Unreportable"
                    Case 3
                        ArrayName = "Net Min"
                    Case 4
                        ArrayName = "Net Max"
                    Case 5
                        ArrayName = "Week DP Records"
                    Case Else
                        Err.Raise(E_NOTIMPL)
                        ArrayName = Nothing
                End Select

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Indexes 0 to 4 are Single series and 5 is Integer. An index outside 0 to 5 throws
    ''' ArgumentOutOfRangeException rather than raising E_NOTIMPL, and that exception also goes
    ''' through the When filter.
    ''' </summary>
    Public Overrides Function ArrayType(ByVal nArrayIndex As Integer) As CCalculationsBase.enumCalculationArrayType
        '------------------------------------------------------------------
        ' Returns the type of the specified array
        '------------------------------------------------------------------
        Dim sCaller As String = ""

        Try

            Select Case nArrayIndex
                Case 0
                    ArrayType = CCalculationsBase.enumCalculationArrayType.enuSingle
                Case 1
                    ArrayType = CCalculationsBase.enumCalculationArrayType.enuSingle
                Case 2
                    ArrayType = CCalculationsBase.enumCalculationArrayType.enuSingle
                Case 3
                    ArrayType = CCalculationsBase.enumCalculationArrayType.enuSingle
                Case 4
                    ArrayType = CCalculationsBase.enumCalculationArrayType.enuSingle
                Case 5
                    ArrayType = CCalculationsBase.enumCalculationArrayType.enuInteger
                Case Else
                    Throw New ArgumentOutOfRangeException("nArrayIndex", nArrayIndex, "Invalid argument value to ArrayType()")
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
        End Try
    End Function

    ''' <summary>
    ''' Counts come from the last Calculate. Indexes 0 to 4 share mnRecs because all five Single
    ''' arrays are trimmed to the same length.
    ''' </summary>
    Public Overrides ReadOnly Property ArrayNumRec(ByVal nArrayIndex As Short) As Integer
        Get
            '------------------------------------------------------------------
            ' Returns the number of records in the specified array
            '------------------------------------------------------------------
            Dim sCaller As String = ""

            ArrayNumRec = 0
            Try

                If nArrayIndex < 5 Then
                    ArrayNumRec = mnRecs
                ElseIf nArrayIndex < 6 Then
                    ' Index 5 is sized by the number of report-day bars, not by the number of
                    ' bars.
                    ArrayNumRec = mnWeekRecs
                Else
                    Err.Raise(E_NOTIMPL)
                End If

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Whole-series read for indexes 0 to 4 through CopyArray. Index 5 holds Integer data and
    ''' raises E_NOTIMPL here, as does any other index.
    ''' </summary>
    Public Overrides Function ArraySingleData(ByVal nArrayIndex As Integer) As Single()
        '------------------------------------------------------------------
        ' Returns the array specified by nArrayIndex
        ' Single array
        '------------------------------------------------------------------
        Dim sCaller As String = ""

        ArraySingleData = Nothing
        Try

            Select Case nArrayIndex
                Case 0
                    ArraySingleData = CopyArray(mafNetLongCommercial)
                Case 1
                    ArraySingleData = CopyArray(mafNetLongNonCommercial)
                Case 2
                    ArraySingleData = CopyArray(mafNetLongUnreportable)
                Case 3
                    ArraySingleData = CopyArray(mafMin)
                Case 4
                    ArraySingleData = CopyArray(mafMax)
                Case Else
                    Err.Raise(E_NOTIMPL)
                    ArraySingleData = Nothing
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds every result from scratch on each call, covering all bars of oDP. Each bar takes
    ''' the report with the latest date on or before the bar's date, so one report's values repeat
    ''' on every bar until the next report. Example with reports on day 0 and day 7 and bars on days
    ''' -1, 0, 3, 7, 9: bar 0 gets nothing, bars 1 and 2 take report 0, bars 3 and 4 take report 1,
    ''' manWeekDPRecs becomes 1 and 3, mnWeekRecs is 2 and mnRecs is 5.
    ''' </summary>
    Public Overrides Sub Calculate(ByVal oDP As COTDPBase, ByVal lStartRec As Integer)
        '------------------------------------------------------------------
        ' Does the calculations on the dp object
        '------------------------------------------------------------------
        Dim sCaller As String = ""

        Try

            Dim adtDates() As DateTime
            Dim bUpdated As Boolean
            Dim fNetLong As Single
            Dim fMin As Single
            Dim fMax As Single

            Dim oCOT As CCOTCommodityDataBase
            Dim lIndex As Integer
            Dim lRec As Integer
            Dim lDaysRec As Integer
            Dim lWeekRec As Integer

            ' Report records come from the data object itself, while the bars come from oDP.NumRec
            ' and oDP.ArrDate.
            oCOT = oDP.COTCmdtyData
            ' Results and counts from any earlier run are cleared, so both early exits leave none.
            mnRecs = 0
            mnWeekRecs = 0
            mafNetLongCommercial = Nothing
            mafNetLongNonCommercial = Nothing
            mafNetLongUnreportable = Nothing
            mafMin = Nothing
            mafMax = Nothing
            manWeekDPRecs = Nothing
            If oCOT Is Nothing Then
                Exit Sub
            End If

            ' With no report records there is nothing to match, so the counts stay 0 and the
            ' arrays stay Nothing.
            If oCOT.NumRecs = 0 Then
                Exit Sub
            End If

            ' The full bar count is used here only to size the arrays; after the loop it is
            ' replaced by lDaysRec.
            mnRecs = oDP.NumRec
            ' The loop indexes adtDates by bar, so it needs at least oDP.NumRec entries.
            adtDates = oDP.ArrDate()

            ' lDaysRec holds one past the last matched bar, and lWeekRec counts the entries
            ' written to manWeekDPRecs.
            lDaysRec = 0
            lWeekRec = 0

            ' Bars that never match a report keep the 0 that ReDim fills in, which is how bars
            ' dated before the first report read.
            ReDim mafNetLongCommercial(mnRecs - 1)
            ReDim mafNetLongNonCommercial(mnRecs - 1)
            ReDim mafNetLongUnreportable(mnRecs - 1)

            ReDim mafMin(mnRecs - 1)
            ReDim mafMax(mnRecs - 1)

            ' Sized to the bar count because each bar can add at most one report-day entry.
            ReDim manWeekDPRecs(mnRecs - 1)

            For lIndex = 0 To oDP.NumRec - 1

                ' Reset for each bar so the inner loop stops as soon as this bar gets its values.
                bUpdated = False
                ' Walks the report cursor forward until it finds the report whose week holds this
                ' bar. lRec is not reset between bars, so both the bar dates and the report dates
                ' must be in ascending order. Each report is passed over once in the whole run,
                ' which keeps the pass linear in bars plus reports. A bar dated before the
                ' current report is left unmatched without moving the cursor.
                Do While (lRec < oCOT.NumRecs) And (bUpdated = False)
                    ' A bar belongs to report lRec when its date is on or after that report's date
                    ' and before the next report's date. .Date drops the time of day, so a bar
                    ' stamped later on the report day still matches. OrElse keeps lRec + 1 in
                    ' range. Bars on or after the last report's date belong to the last report.
                    If adtDates(lIndex).Date < oCOT.Date(lRec).Date Then
                        ' The bar predates the current report, so it stays at zero. lRec does not
                        ' advance, so later bars can still match this report.
                        Exit Do
                    ElseIf lRec = oCOT.NumRecs - 1 OrElse adtDates(lIndex).Date < (oCOT.Date(lRec + 1)).Date Then
                        ' Net long is long minus short, so it is negative when shorts exceed
                        ' longs. For example, commercial long 500 and short 800 gives -300.
                        fNetLong = oCOT.CommercialLong(lRec) - oCOT.CommercialShort(lRec)
                        ' The commercial value seeds the running minimum and maximum, so the
                        ' three-way comparison needs no sentinel value.
                        fMax = fNetLong
                        fMin = fNetLong
                        mafNetLongCommercial(lIndex) = fNetLong

                        fNetLong = oCOT.NonCommercialLong(lRec) - oCOT.NonCommercialShort(lRec)
                        ' Continuing the example, non-commercial long 1200 and short 700 gives
                        ' 500, which raises fMax to 500 while fMin stays -300.
                        fMax = Max(fMax, fNetLong)
                        fMin = Min(fMin, fNetLong)
                        mafNetLongNonCommercial(lIndex) = fNetLong

                        ' Unreportable long 300 and short 200 gives 100, which moves neither
                        ' bound.
                        fNetLong = oCOT.UnreportableLong(lRec) - oCOT.UnreportableShort(lRec)
                        fMax = Max(fMax, fNetLong)
                        fMin = Min(fMin, fNetLong)
                        mafNetLongUnreportable(lIndex) = fNetLong

                        ' In the example the bar stores -300 as its minimum and 500 as its
                        ' maximum.
                        mafMin(lIndex) = fMin
                        mafMax(lIndex) = fMax

                        ' Ends the inner loop for this bar and leaves lRec on the matched report,
                        ' so the next bar starts its search there.
                        bUpdated = True

                        ' Records the last matched bar. After the loop this becomes mnRecs, which
                        ' drops any unmatched bars at the end.
                        lDaysRec = lIndex + 1

                        ' A bar is listed only when it falls on the same calendar day as the
                        ' report. A week with no bar on the report day adds no entry: in the
                        ' example, bar 3 on day 7 is listed but bar 4 on day 9 is not.
                        If adtDates(lIndex).Date = oCOT.Date(lRec).Date Then
                            manWeekDPRecs(lWeekRec) = lIndex
                            lWeekRec += 1
                        End If

                    Else
                        ' The bar is on or after the next report's date, so the cursor moves to
                        ' that report and the test runs again; the cursor never moves backward.
                        lRec += 1
                    End If
                Loop
            Next lIndex

            ' Keeps the bars up to the last match. Unmatched bars at the start stay in the series
            ' and read as zero.
            mnRecs = lDaysRec
            mnWeekRecs = lWeekRec

            ' No bar matched any report, for instance when every bar is dated before the first
            ' report.
            If mnRecs = 0 Then
                mafNetLongCommercial = Nothing
                mafNetLongNonCommercial = Nothing
                mafNetLongUnreportable = Nothing
            Else
                ' ReDim Preserve keeps the values already computed and drops the entries past the
                ' last matched bar.
                ReDim Preserve mafNetLongCommercial(mnRecs - 1)
                ReDim Preserve mafNetLongNonCommercial(mnRecs - 1)
                ReDim Preserve mafNetLongUnreportable(mnRecs - 1)

                ReDim Preserve mafMin(mnRecs - 1)
                ReDim Preserve mafMax(mnRecs - 1)
            End If

            ' No bar fell on a report day, so index 5 reports no data.
            If mnWeekRecs = 0 Then
                manWeekDPRecs = Nothing
            Else
                ' Cuts the unused tail left over from sizing the array to the bar count.
                ReDim Preserve manWeekDPRecs(mnWeekRecs - 1)
            End If

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
            ' An exception raised inside the loop skips the trimming above, leaving the arrays at
            ' full bar length and mnRecs at the bar count.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
        End Try

    End Sub

    ''' <summary>
    ''' Creates a fresh instance that carries only Term. No computed arrays come along, so the clone
    ''' has no results until its own Calculate runs.
    ''' </summary>
    Public Overrides Function Clone() As CCalculationsBase
        '------------------------------------------------------------------
        ' Returns a copy of this calculation object.  Should be cast back
        '   to the correct type.
        '------------------------------------------------------------------
        Dim sCaller As String = ""

        Clone = Nothing
        Try

            Dim oClone As CCalculationsBase

            oClone = New CCalc_DPCOTData
            oClone.Term = mnTerm

            Clone = oClone

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
        End Try
    End Function

    ''' <summary>
    ''' No date series exists. Reading raises E_NOTIMPL and returns the default Date if the filter
    ''' logs it; the setter raises outside any Try, so its error always reaches the caller.
    ''' </summary>
    Public Overrides Property DateData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Date
        Get
            '------------------------------------------------------------------
            ' Returns the specified data
            '------------------------------------------------------------------
            Dim sCaller As String = ""

            DateData = Nothing
            Try

                Err.Raise(E_NOTIMPL)

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
        Set(ByVal dDate As Date)
            '------------------------------------------------------------------
            ' Sets the specified data
            '------------------------------------------------------------------
            Err.Raise(E_NOTIMPL)
        End Set
    End Property

    ''' <summary>
    ''' Per-record access to index 5. lRec indexes manWeekDPRecs, so valid values run from 0 to
    ''' mnWeekRecs - 1, and each value read is a bar index that can be used with SingleData.
    ''' </summary>
    Public Overrides Property IntegerData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Integer
        Get
            '------------------------------------------------------------------
            ' Returns the specifed item
            '------------------------------------------------------------------
            Dim sCaller As String = ""

            IntegerData = 0
            Try

                Select Case nArrayIndex
                    Case 5
                        IntegerData = manWeekDPRecs(lRec)
                    Case Else
                        Err.Raise(E_NOTIMPL)
                End Select

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
        Set(ByVal Value As Integer)
            '------------------------------------------------------------------
            ' Sets the specifed value
            '------------------------------------------------------------------

            Select Case nArrayIndex
                Case 5
                    ' The setter has no Try, so a bad index or an unset array fails straight to
                    ' the caller instead of being logged.
                    manWeekDPRecs(lRec) = Value
                Case Else
                    Err.Raise(E_NOTIMPL)
            End Select

        End Set
    End Property

    ''' <summary>
    ''' Name doubles as UniqueID, so any change here changes that identifier too.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            '------------------------------------------------------------------
            ' Returns the common name of this calculation
            '------------------------------------------------------------------
            Dim sCaller As String = ""

            Name = Nothing
            Try

                Name = "COT Net Longs"

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Six arrays, indexes 0 to 5, matching ArrayName, ArrayType and ArrayNumRec.
    ''' </summary>
    Public Overrides ReadOnly Property NumArrays() As Short
        Get
            '------------------------------------------------------------------
            ' Returns the number of data arrays created by this calculation
            '------------------------------------------------------------------
            Dim sCaller As String = ""

            NumArrays = 0
            Try

                NumArrays = 6

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' No parameters, which is why the parameter members below raise E_NOTIMPL or do nothing.
    ''' </summary>
    Public Overrides ReadOnly Property NumParameters() As Short
        Get
            '------------------------------------------------------------------
            ' Returns the number of parameters this calculation uses
            '------------------------------------------------------------------
            Dim sCaller As String = ""

            NumParameters = 0
            Try

                NumParameters = 0

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other parameter members this one is not Overrides. It raises E_NOTIMPL on every
    ''' call and returns Nothing when the filter logs the error.
    ''' </summary>
    Public ReadOnly Property ParameterName(ByVal nIndex As Integer) As String
        Get
            '------------------------------------------------------------------
            ' Returns the specified paramenter name
            '------------------------------------------------------------------
            Dim sCaller As String = ""

            ParameterName = Nothing
            Try

                Err.Raise(E_NOTIMPL)
                ParameterName = vbNullString

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The getter raises E_NOTIMPL for every index. The setter accepts index 0 without storing
    ''' anything, and for any other index it raises E_NOTIMPL outside a Try, so that error is not
    ''' logged here.
    ''' </summary>
    Public Overrides Property ParameterValue(ByVal nIndex As Integer) As Single
        Get
            '------------------------------------------------------------------
            ' Return the specified paramenter data
            '------------------------------------------------------------------
            Dim sCaller As String = ""

            ParameterValue = 0
            Try

                Err.Raise(E_NOTIMPL)

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            '------------------------------------------------------------------
            ' Sets the specified paramenter to the specified value.  The value
            '   is an index into the same object as returned by the 
            '   ParameterValueList() method.  To ensure that the value has
            '   not changed
            '------------------------------------------------------------------

            If Not nIndex = 0 Then
                Err.Raise(E_NOTIMPL)
            End If
        End Set
    End Property

    ''' <summary>
    ''' No defaults exist because there are no parameters, so every call raises E_NOTIMPL.
    ''' </summary>
    Public Overrides ReadOnly Property ParameterValueDefault(ByVal nIndex As Integer) As Single
        Get
            '------------------------------------------------------------------
            ' Retuns the default setting for this parameter.
            '------------------------------------------------------------------
            Dim sCaller As String = ""

            ParameterValueDefault = 0
            Try

                Err.Raise(E_NOTIMPL)

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Replaces the week index list through CopyArray. mnWeekRecs is not changed, so ArrayNumRec(5)
    ''' keeps reporting the count from the last Calculate.
    ''' </summary>
    Public Overrides Sub SetArrayIntegerData(ByVal nArrayIndex As Short, ByRef anData() As Integer)
        '------------------------------------------------------------------
        ' Sets the array specified by nArrayIndex to anData()
        ' Integer array
        '------------------------------------------------------------------
        Dim sCaller As String = ""

        Try

            Select Case nArrayIndex
                Case 5
                    manWeekDPRecs = CopyArray(anData)
                Case Else
                    Err.Raise(E_NOTIMPL)
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces one Single series through CopyArray. mnRecs is not changed, so ArrayNumRec still
    ''' reports the count from the last Calculate whatever the length of afData.
    ''' </summary>
    Public Overrides Sub SetArraySingleData(ByVal nArrayIndex As Short, ByRef afData() As Single)
        '------------------------------------------------------------------
        ' Sets the array specified by nArrayIndex to afData()
        ' Single array
        '------------------------------------------------------------------
        Dim sCaller As String = ""

        Try

            Select Case nArrayIndex
                Case 0
                    mafNetLongCommercial = CopyArray(afData)
                Case 1
                    mafNetLongNonCommercial = CopyArray(afData)
                Case 2
                    mafNetLongUnreportable = CopyArray(afData)
                Case 3
                    mafMin = CopyArray(afData)
                Case 4
                    mafMax = CopyArray(afData)
                Case Else
                    Err.Raise(E_NOTIMPL)
            End Select

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
        End Try
    End Sub

    ''' <summary>
    ''' Trend lines are not supported, so this raises E_NOTIMPL and changes nothing.
    ''' </summary>
    Public Overrides Sub SetTrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer, ByRef nData As tTrendLine)
        '--------------------------------------------------------------------
        ' Sets the specified trend line definitions
        '--------------------------------------------------------------------
        Dim sCaller As String = ""

        Try

            Err.Raise(E_NOTIMPL)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
        End Try

    End Sub

    ''' <summary>
    ''' Per-bar read of one Single series. After Calculate, lRec runs from 0 to ArrayNumRec(index) -
    ''' 1, and an out-of-range value throws inside the Try.
    ''' </summary>
    Public Overrides Property SingleData(ByVal nArrayIndex As Short, ByVal lRec As Integer) As Single
        Get
            '------------------------------------------------------------------
            ' Returns the specified data
            '------------------------------------------------------------------
            Dim sCaller As String = ""

            SingleData = 0
            Try

                Select Case nArrayIndex
                    Case 0
                        SingleData = mafNetLongCommercial(lRec)
                    Case 1
                        SingleData = mafNetLongNonCommercial(lRec)
                    Case 2
                        SingleData = mafNetLongUnreportable(lRec)
                    Case 3
                        SingleData = mafMin(lRec)
                    Case 4
                        SingleData = mafMax(lRec)
                    Case Else
                        Err.Raise(E_NOTIMPL)
                End Select

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
        Set(ByVal Value As Single)
            '------------------------------------------------------------------
            ' Sets the specifed value
            '------------------------------------------------------------------


            Select Case nArrayIndex
                Case 0
                    ' The setter has no Try, so an index error reaches the caller directly. It
                    ' writes the value in place and does not recompute the min and max series from
                    ' the changed net long values.
                    mafNetLongCommercial(lRec) = Value
                Case 1
                    mafNetLongNonCommercial(lRec) = Value
                Case 2
                    mafNetLongUnreportable(lRec) = Value
                Case 3
                    mafMin(lRec) = Value
                Case 4
                    mafMax(lRec) = Value
                Case Else
                    Err.Raise(E_NOTIMPL)
            End Select

        End Set
    End Property

    ''' <summary>
    ''' Only stored here. Calculate ignores it, so changing Term does not change results.
    ''' </summary>
    Public Overrides Property Term() As enuTerm
        Get
            '------------------------------------------------------------------
            ' Returns Short Term or Long Term
            '------------------------------------------------------------------
            Dim sCaller As String = ""

            Term = Nothing
            Try

                Term = mnTerm

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
        Set(ByVal Value As enuTerm)
            mnTerm = Value
        End Set
    End Property

    ''' <summary>
    ''' Raises E_NOTIMPL on every call and returns Nothing if the filter logs the error.
    ''' </summary>
    Public Overrides Function TrendLineData(ByVal bUpper As Boolean, ByVal lTrendLineRec As Integer) As tTrendLine
        '--------------------------------------------------------------------
        ' Returns the specified trend line definition by trend line order (as
        '   defined by the user).
        '   Should raise an error if there is no trend line defined.
        '--------------------------------------------------------------------
        Dim sCaller As String = ""

        TrendLineData = Nothing
        Try

            Err.Raise(E_NOTIMPL)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
        End Try
    End Function

    ''' <summary>
    ''' Raises E_NOTIMPL for every record and returns Nothing if the filter logs the error.
    ''' </summary>
    Public Overrides ReadOnly Property TrendLineDataByRecord(ByVal bUpper As Boolean, ByVal lRec As Integer) As tTrendLine
        Get
            '--------------------------------------------------------------------
            ' For trend lines.  Returns the definition of the specified trend
            '   line, as recorded in the DB, by trend line record.
            '   Should raise an error if there is no trend line at the specified
            '   record.
            '--------------------------------------------------------------------
            Dim sCaller As String = ""

            TrendLineDataByRecord = Nothing
            Try

                Err.Raise(E_NOTIMPL)

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' With no parameters, every instance gets the same identifier, its Name.
    ''' </summary>
    Public Overrides ReadOnly Property UniqueID() As String
        Get
            '------------------------------------------------------------------
            ' Returns a string that identifies this calculation.  The UID is
            '   used for matching up trend lines with calculations.
            '   Should contain the name and parameters.
            '------------------------------------------------------------------
            Dim sCaller As String = ""

            UniqueID = Nothing
            Try

                UniqueID = Name

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' No point and figure output is produced; the method raises E_NOTIMPL and writes none of the
    ''' ByRef arguments.
    ''' </summary>
    Public Overrides Sub PointAndFigureData(ByRef atColumns() As CPNFColumn, ByRef nNumColumns As Integer, ByRef atBoxes() As CPNFBox, ByRef nNumBoxes As Integer, ByRef afData()() As Single)
        '--------------------------------------------------------------------
        ' Defines Column and Box data 
        '--------------------------------------------------------------------
        Dim sCaller As String = ""

        Try

            Err.Raise(E_NOTIMPL)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
        End Try
    End Sub

    ''' <summary>
    ''' Raises E_NOTIMPL before doing anything, so the result stays False and no ByRef argument is
    ''' written.
    ''' </summary>
    Public Overrides Function WildersPivotData(ByVal nRec As Integer, ByRef nPivotType As Integer, ByRef fNewPivot As Single, ByRef nNewPivotBar As Integer, ByRef anLowBar() As Integer, ByRef afLowPivot() As Single, ByRef anHighBar() As Integer, ByRef afHighPivot() As Single, ByRef bSignalOK As Boolean) As Boolean
        ' do not calculate
        Dim sCaller As String = ""

        WildersPivotData = False
        Try

            Err.Raise(E_NOTIMPL)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
        End Try
    End Function

    Public Overrides ReadOnly Property UpdateOrder() As Integer
        Get
            Dim sCaller As String = ""

            UpdateOrder = 0
            Try

                UpdateOrder = 1

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' No date array exists, so any attempt to set one raises E_NOTIMPL and stores nothing.
    ''' </summary>
    Public Overrides Sub SetArrayDateData(ByVal nArrayIndex As Short, ByRef adData() As Date)
        '------------------------------------------------------------------
        ' Sets the array specified by nArrayIndex to adData()
        ' Date array
        '------------------------------------------------------------------
        Dim sCaller As String = ""

        Try

            Err.Raise(E_NOTIMPL)

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
        End Try
    End Sub

    ''' <summary>
    ''' No date array exists, so this raises E_NOTIMPL and returns Nothing if the filter logs the
    ''' error.
    ''' </summary>
    Public Overrides Function ArrayDateData(ByVal nArrayIndex As Integer) As Date()
        '------------------------------------------------------------------
        ' Returns the array specified by nArrayIndex
        ' Date array
        '------------------------------------------------------------------
        Dim sCaller As String = ""

        ArrayDateData = Nothing
        Try

            Err.Raise(E_NOTIMPL)
            ArrayDateData = Nothing

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
        End Try
    End Function

    ''' <summary>
    ''' The getter raises E_NOTIMPL; the setter raises it outside any Try, so that error always
    ''' reaches the caller.
    ''' </summary>
    Public Overrides Property StringValue(ByVal nParam As Integer) As String
        Get
            '------------------------------------------------------------------
            ' Returns the string values for the specified parameter
            '------------------------------------------------------------------
            Dim sCaller As String = ""

            StringValue = Nothing
            Try

                Err.Raise(E_NOTIMPL)
                StringValue = Nothing

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
        Set(ByVal Value As String)
            Err.Raise(E_NOTIMPL)
        End Set
    End Property
    ''' <summary>
    ''' Same behaviour as StringValue: the getter raises E_NOTIMPL inside the Try and the setter
    ''' raises it straight to the caller.
    ''' </summary>
    Public Overrides Property BooleanValue(ByVal nParam As Integer) As Boolean
        Get
            '------------------------------------------------------------------
            ' Returns the boolean values for the specified parameter
            '------------------------------------------------------------------
            Dim sCaller As String = ""

            BooleanValue = Nothing
            Try

                Err.Raise(E_NOTIMPL)

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Err.Raise(E_NOTIMPL)
        End Set
    End Property
    ''' <summary>
    ''' Unlike the other parameter members, neither accessor raises: the getter returns the default
    ''' Date and the setter discards the value.
    ''' </summary>
    Public Overrides Property DateValue(ByVal nParam As Integer) As Date
        Get

            Dim sCaller As String = ""

            DateValue = Nothing
            Try

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
        Set(ByVal Value As Date)
        End Set
    End Property
    ''' <summary>
    ''' Behaves like DateValue: the getter returns 0 and the setter discards the value.
    ''' </summary>
    Public Overrides Property DoubleValue(ByVal nParam As Integer) As Double
        Get
            Dim sCaller As String = ""

            DoubleValue = Nothing
            Try

            Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
            End Try
        End Get
        Set(ByVal Value As Double)
        End Set
    End Property

    ''' <summary>
    ''' Drops the five Single series. A later Calculate allocates them again, so the object can
    ''' still be reused after this call.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        '------------------------------------------------------------------
        ' Raised when this object is no longer needed.  Used to release
        '   references in order to clean up resources.
        '------------------------------------------------------------------
        Dim sCaller As String = ""

        Try

            mafNetLongCommercial = Nothing
            mafNetLongNonCommercial = Nothing
            mafNetLongUnreportable = Nothing

            mafMin = Nothing
            mafMax = Nothing

        Catch ex As Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers, sCaller)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sCaller, False)
        End Try
    End Sub

End Class
