' Runs one pattern from the shared collection gcolPatterns, chosen by index, through a set of
' checks: property round-trips, plotting and finding on generated data sets of several sizes, two
' look-ahead checks, and a timing and blob-size run. Every public test takes the caller's running
' counters nNumTests and nNumFailed ByRef, adds one test per call and one failure per problem
' found, so results from many calls add up. Data comes from the IOTTesting object, which hands out
' a DP through GetDP and fills it with CreateDataSet. The pattern's FindPatterns output is checked
' by ValidateResults, or sorted with CResultsComparer and compared element by element, and the two
' OutputDetailed helpers dump the data and log a report. bErrorOnFailure chooses between returning
' at the first failure and counting on, then throwing ApplicationException at the end.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.modMain
''' <summary>
''' The two GUIDs give the class and its default interface fixed COM identities, so COM clients that
''' registered against them keep finding the same class.
''' </summary>
<ComClass("B520D579-4901-471C-99FF-84768016B3B6", "4FA66F1E-D7FC-4C01-868D-B0F5F3C92E17")> _
Public Class CTesting

    '----------------------------------------------------------------------------------------
    ' Procedure : TestPatternProperties
    ' DateTime  : 5/28/2002
    ' Purpose   : Tests the properties of a given pattern to make sure they are done correctly
    '----------------------------------------------------------------------------------------
    '
    Public Sub TestPatternProperties(ByVal nPatternIndex As Integer, ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)

        ' Handed to FilterNativeException in the outer Catch filter and then added to the stack
        ' text that LogError records.
        Dim sStructExceptionType As String = String.Empty
        ' The outer Try only catches exceptions for which FilterNativeException returns True; any
        ' other exception, including the ApplicationException thrown below, passes on to the
        ' caller.
        Try

            ' The test is counted before the index is checked, so a bad index still counts as one
            ' test run as well as one failure.
            nNumTests += 1
            ' An index past the end of the collection, or a missing collection, counts as a
            ' failure. With bErrorOnFailure False the method returns here.
            If gcolPatterns Is Nothing OrElse nPatternIndex > gcolPatterns.Count - 1 Then
                nNumFailed += 1
                ' This early return is the pattern used at every check in this class: with
                ' bErrorOnFailure False a method stops at its first failure, and with it True it
                ' counts the failure and goes on.
                If Not bErrorOnFailure Then Exit Sub
            End If

            ' Holds each parameter's original value so it can be written back after the round-trip
            ' check.
            Dim value As Single
            Dim nLineIndex As Integer
            Dim i As Integer
            Dim oPattern As CPatternBase

            ' The inner Try only rethrows, so every exception reaches the outer handler and its
            ' filter.
            Try

                '
                ' Get the pattern object
                '
                oPattern = gcolPatterns.GetByIndex(nPatternIndex)

                '
                ' Begin testing
                '
                goProcess.ProcessMajor = "Testing description properties for '" & oPattern.ShortName & "'"
                ' The name, short name parameter and description are checked separately, so one
                ' pattern can add up to three failures here before the parameter checks start.
                If oPattern.Name Is Nothing OrElse oPattern.Name.Length = 0 Then
                    Log("The pattern '" & oPattern.ShortName & "' does not have a name set!")
                    nNumFailed += 1
                    If Not bErrorOnFailure Then Exit Sub
                End If
                If oPattern.ShortNameParam Is Nothing OrElse oPattern.ShortNameParam.Length = 0 Then
                    Log("The pattern '" & oPattern.ShortName & "' does not have a short name set!")
                    nNumFailed += 1
                    If Not bErrorOnFailure Then Exit Sub
                End If
                If oPattern.Description Is Nothing OrElse oPattern.Description.Length = 0 Then
                    Log("The pattern '" & oPattern.ShortName & "' does not have a description set!")
                    nNumFailed += 1
                    If Not bErrorOnFailure Then Exit Sub
                End If
                goProcess.ProcessMajor = "Testing parameter properties for '" & oPattern.ShortName & "'"
                ' Each parameter is saved, set to the fixed test value -33, read back and then
                ' restored. A getter that does not return what the setter stored fails this check.
                For i = 0 To oPattern.NumParameters - 1
                    value = oPattern.ParameterValue(i)
                    oPattern.ParameterValue(i) = -33
                    ' The comparison is done on the Single returned by ParameterValue, so -33 must
                    ' survive the set and get exactly.
                    If oPattern.ParameterValue(i) <> -33 Then
                        Log("The parameter properties in pattern '" & oPattern.ShortName & "' are not implemented correctly. ParamIndex=(" & i & ")")
                        nNumFailed += 1
                        If Not bErrorOnFailure Then Exit Sub
                    End If
                    ' The original value goes back so later tests in the same run see the
                    ' pattern's real parameter settings.
                    oPattern.ParameterValue(i) = value
                Next
                goProcess.ProcessMajor = "Testing line style properties for '" & oPattern.ShortName & "'"
                ' Each line's width, style and color are set to 2, dot and red and then read back
                ' together.
                For nLineIndex = 0 To oPattern.NumLines - 1
                    oPattern.LineWidth(nLineIndex) = 2
                    oPattern.LineStyle(nLineIndex) = ZenveLor.enuLineStyle.enuLineStyleDot
                    oPattern.LineColor(nLineIndex) = Color.Red
                    ' Or instead of OrElse means all three getters run even when the first
                    ' comparison already failed.
                    If (oPattern.LineWidth(nLineIndex) <> 2) Or (oPattern.LineStyle(nLineIndex) <> ZenveLor.enuLineStyle.enuLineStyleDot) Or _
                        (oPattern.LineColor(nLineIndex).ToArgb <> Color.Red.ToArgb) Then
                        Log("One or more of the line properties in pattern '" & oPattern.ShortName & "' are not implemented correctly. LineIndex=(" & nLineIndex & ")")
                        nNumFailed += 1
                        If Not bErrorOnFailure Then Exit Sub
                    End If
                Next nLineIndex
                ' nNumFailed holds the caller's running total, so any failure counted before this
                ' call also makes this throw when bErrorOnFailure is True.
                If (bErrorOnFailure) And (nNumFailed > 0) Then Throw New ApplicationException("The pattern '" & oPattern.ShortName & "' has failed testing of its properties.")

            Catch exc As Exception
                ' The exception is rethrown so the outer handler's filter decides whether it is
                ' logged.
                Throw exc

            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStructExceptionType)
            ' Err.Number and Err.Description come from the Visual Basic Err object, which a caught
            ' exception also sets, and the filter's text is added after the managed stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStructExceptionType, False)
        End Try

    End Sub

    '----------------------------------------------------------------------------------------
    ' Procedure : TestPatternPlotBadData
    ' DateTime  : 5/28/2002
    ' Purpose   : Tests a given pattern against bad DP data to make sure it can plot when
    '           : a DP has no data in it.
    '----------------------------------------------------------------------------------------
    '
    Public Sub TestPatternPlotBadData(ByVal nPatternIndex As Integer, ByVal oTestOT As ZenveLor.IOTTesting, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal bShortRun As Boolean, ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)

        ' Filled by the outer Catch filter and added to the logged stack text.
        Dim sStructExceptionType As String = String.Empty
        Dim nStartRec As Integer
        Dim nNumRec As Integer
        Try

            ' Counted once per call, whatever the number of plots made below.
            nNumTests += 1
            If gcolPatterns Is Nothing OrElse nPatternIndex > gcolPatterns.Count - 1 Then
                nNumFailed += 1
                If Not bErrorOnFailure Then Exit Sub
            End If

            Dim nTest As Integer
            Dim oDP As ZenveLor.IOTDP
            Dim oGraphManager As ZenveLor.IOTGraphManager
            Dim oPattern As CPatternBase
            Dim oSystemPlot As ZenveLor.CSystemPlotBase

            ' Reaching the loops below needs CPRM3 True on the pattern; when it is False the
            ' method returns with the test counted and no failure added.
            Try

                '
                ' Get the pattern object
                '
                oPattern = gcolPatterns.GetByIndex(nPatternIndex)

                '
                ' Begin testing
                '
                If Not oPattern.CPRM3 Then Exit Sub

                ' Five record counts, each with two generated data sets picked by nStartRec, give
                ' ten plots per call.
                For nTest = 1 To 5
                    ' nStartRec is passed as the first argument of CreateDataSet, which picks
                    ' which of the two generated data sets is built.
                    For nStartRec = 0 To 1

                        '
                        ' Ride herd on the Form Message Pump
                        '
                        goProcess.DoEvents(False)

                        ' Record counts rise by 50 per test on a short run and by 100 on a full
                        ' run; for example nTest 3 gives 150 records short or 300 full.
                        Select Case nTest
                            Case 1
                                ' IIf returns Object and evaluates both branches, so the result
                                ' goes through CInt.
                                nNumRec = CInt(IIf(bShortRun, 50, 100))
                            Case 2
                                nNumRec = CInt(IIf(bShortRun, 100, 200))
                            Case 3
                                nNumRec = CInt(IIf(bShortRun, 150, 300))
                            Case 4
                                nNumRec = CInt(IIf(bShortRun, 200, 400))
                            Case 5
                                nNumRec = CInt(IIf(bShortRun, 250, 500))
                        End Select


                        '
                        ' Create our data for this pattern test
                        '
                        oDP = oTestOT.GetDP
                        ' Each pass builds a fresh daily data set in the DP returned by GetDP, so
                        ' no pass reuses the previous pass's records.
                        oTestOT.CreateDataSet(nStartRec, oDP, nNumRec, ZenveLor.enuPeriodicity.enuPeriodDaily, 1, False)

                        ' The status shows oDP.NumRec as the data set reports it after
                        ' CreateDataSet, not the requested nNumRec.
                        goProcess.ProcessMajor = "Plotting patterns for '" & oPattern.ShortName & "' against bad data; Test(" & nTest & ") of (" & 5 & "); Dataset(" & nStartRec & "); NumRec(" & oDP.NumRec & ")"

                        oGraphManager = oTestOT.GetGraphManager
                        ' A new plot is created for every data set so each PlotAllPatterns call
                        ' draws onto its own plot.
                        oSystemPlot = oTestOT.CreatePlot(oPattern.ShortName, oDP, oGraphManager)

                        ' No result is checked here: the only way this test can fail inside the
                        ' loop is an exception from plotting.
                        oPattern.PlotAllPatterns(oDP, oIndicatorLib, oSystemPlot)

                        ' Both references are dropped before the next pass creates new ones.
                        oGraphManager = Nothing
                        oSystemPlot = Nothing

                    Next nStartRec
                Next nTest

                ' nNumFailed is only raised in this method by the index check, so this throws when
                ' that check or an earlier call counted a failure.
                If (bErrorOnFailure) And (nNumFailed > 0) Then Throw New ApplicationException("The pattern '" & oPattern.ShortName & "' has failed plotting against bad data.")

                ' The status text is reset so the progress display does not keep the last data
                ' set's message.
                goProcess.ProcessMajor = "Done"

            Catch exc As Exception
                Throw exc

            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStructExceptionType)
            ' Same logging as the other tests: native exception details from the filter are
            ' appended to the managed stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStructExceptionType, False)
        End Try

    End Sub

    '----------------------------------------------------------------------------------------
    ' Procedure : TestPatternBadData
    ' DateTime  : 5/28/2002
    ' Purpose   : Tests a given pattern against bad DP data to make sure it can handle cases
    '           : when there is no data provided in the DP
    '----------------------------------------------------------------------------------------
    '
    Public Sub TestPatternBadData(ByVal nPatternIndex As Integer, ByVal oTestOT As ZenveLor.IOTTesting, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal bShortRun As Boolean, ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)

        ' Declared outside the Select cases so the value set for one nTest stays in place when a
        ' later nTest matches no case.
        Dim nMaxNumRec As Integer

        Dim sStructExceptionType As String = String.Empty
        Try

            ' Holds the FindPatterns output for the data set being checked; ValidateResults treats
            ' Nothing and an empty array as valid.
            Dim oResults() As ZenveLor.CPatternBase.TypePatternResult
            Dim nRec As Integer
            Dim nStartRec As Integer
            Dim nNumRec As Integer
            Dim nTest As Integer
            Dim oDP As ZenveLor.IOTDP
            Dim oPattern As CPatternBase
            ' Filled by ValidateResults through its ByRef message argument when a result fails,
            ' and logged after the loops.
            Dim sCurrentTest As String = ""
            ' Snapshot of the caller's failure total, so the loops below can stop on failures
            ' found by this call alone.
            Dim nFailedBefore As Integer = nNumFailed

            ' Counted once per call, however many data sets the loops build.
            nNumTests += 1
            If gcolPatterns Is Nothing OrElse nPatternIndex > gcolPatterns.Count - 1 Then
                nNumFailed += 1
                If Not bErrorOnFailure Then Exit Sub
            End If

            ' Reaching the loops requires CPRM3 True; otherwise the method returns below with the
            ' test counted and no failure added.
            Try

                '
                ' Get the pattern object
                '
                oPattern = gcolPatterns.GetByIndex(nPatternIndex)

                '
                ' Begin testing
                '
                If Not oPattern.CPRM3 Then Exit Sub

                ' Case 0 is never reached by this loop, and nTest 4 matches no case, so it keeps
                ' the nMaxNumRec set for nTest 3: 75 on a short run or 250 on a full run.
                For nTest = 1 To 4 Step 1
                    If bShortRun Then
                        Select Case nTest
                            Case 0
                                nMaxNumRec = 0
                            Case 1
                                ' nMaxNumRec is passed to FindPatterns as the first record to
                                ' search and to ValidateResults as the lowest allowed break
                                ' record.
                                nMaxNumRec = 25
                            Case 2
                                nMaxNumRec = 50
                            Case 3
                                nMaxNumRec = 75
                        End Select
                    Else
                        Select Case nTest
                            Case 0
                                nMaxNumRec = 0
                            Case 1
                                nMaxNumRec = 100
                            Case 2
                                nMaxNumRec = 200
                            Case 3
                                nMaxNumRec = 250
                        End Select
                    End If
                    ' Each nTest runs over both generated data sets selected by nStartRec.
                    For nStartRec = 0 To 1
                        ' For nTest 1 and 2, nRec sweeps from 0 to 100 (short) or 0 to 500 (full);
                        ' for nTest 3 and 4 the range collapses to that single top value, so there
                        ' is one pass per data set.
                        For nRec = CInt(IIf(nTest < 3, 0, IIf(bShortRun, 100, 500))) To CInt(IIf(bShortRun, 100, 500))

                            '
                            ' Ride herd on the Form Message Pump
                            '
                            goProcess.DoEvents(False)

                            ' nTest 1 and 2 build data sets of every size from 0 up, nTest 3 one
                            ' data set of 100 or 500 records, and nTest 4 always 500 records even
                            ' on a short run.
                            If nTest < 3 Then
                                nNumRec = nRec
                            ElseIf nTest = 3 Then
                                nNumRec = CInt(IIf(bShortRun, 100, 500))
                            Else
                                nNumRec = 500
                            End If

                            '
                            ' First create our data sets
                            '
                            oDP = oTestOT.GetDP
                            ' With nNumRec 0 the DP is built with no records, which is the empty
                            ' case this test is after.
                            oTestOT.CreateDataSet(nStartRec, oDP, nNumRec, ZenveLor.enuPeriodicity.enuPeriodDaily, 1, False)

                            ' The status shows the requested nNumRec, and test counts are reported
                            ' out of 4.
                            goProcess.ProcessMajor = "Finding patterns for '" & oPattern.ShortName & "' against bad data; Test(" & nTest & ") of (" & 4 & "); Dataset(" & nStartRec & "); NumRec(" & nNumRec & ")"

                            '
                            ' Begin testing
                            '
                            oResults = oPattern.FindPatterns(oDP, oIndicatorLib, Nothing, nMaxNumRec, oDP.NumRec - 1)

                            ' FindPatterns is asked to search from nMaxNumRec to the last record.
                            ' When the data set has no more records than nMaxNumRec the start lies
                            ' past the end; with no records the end is -1. Example: full run,
                            ' nTest 1, nRec 50 gives start 100 and end 49. ValidateResults then
                            ' requires every break record to fall inside that same range.
                            If Not ValidateResults(oDP, oResults, nMaxNumRec, oDP.NumRec - 1, sCurrentTest) Then
                                nNumFailed += 1
                                ' Leaves the nRec loop at the first bad result set; the checks
                                ' after each enclosing loop carry the exit outward.
                                Exit For
                            End If

                        Next nRec
                        ' Only a failure counted during this call stops the loops; failures the
                        ' caller counted earlier do not.
                        If nNumFailed > nFailedBefore Then Exit For
                    Next nStartRec
                    ' Ends the whole test once this call has found a failure, so only the first
                    ' bad data set is reported.
                    If nNumFailed > nFailedBefore Then Exit For
                Next nTest

                ' Uses the caller's total, so earlier failures also cause the throw when
                ' bErrorOnFailure is True.
                If (bErrorOnFailure) And (nNumFailed > 0) Then Throw New ApplicationException("The pattern '" & oPattern.ShortName & "' has failed against bad data.")
                ' This comes after the throw, so with bErrorOnFailure True a failure message from
                ' ValidateResults is not logged here.
                If sCurrentTest.Length > 0 Then
                    Log(oPattern.ShortName & " (TestPatternBadData): " & sCurrentTest)
                End If

                ' Clears the progress message once every data set has been checked.
                goProcess.ProcessMajor = "Done"

            Catch exc As Exception
                Throw exc

            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStructExceptionType)
            ' Native exception details from the filter are logged with the managed stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStructExceptionType, False)
        End Try

    End Sub

    '----------------------------------------------------------------------------------------
    ' Procedure : TestPatternAntiCheat1
    ' DateTime  : 3/22/2003
    ' Purpose   : Tests the data in the pattern to make sure no data from the future creeped
    '           : in to this pattern's output.  The test done is we will set NumRec=5
    '           : then call FindPatterns using DP.NumRec for our MaxNumRec.  Then we will
    '           : set MaxNumRec to 4 and compare our results.  If the number of results
    '           : for 4 is greater then the number of results for 5 then some data from
    '           : the future has been used => Cheat!
    '----------------------------------------------------------------------------------------
    '
    Public Sub TestPatternAntiCheat1(ByVal nPatternIndex As Integer, ByVal oTestOT As ZenveLor.IOTTesting, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal bShortRun As Boolean, ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)

        ' Filled by the outer Catch filter for the logged stack text.
        Dim sStructExceptionType As String = String.Empty
        Try

            ' Results from the current record count; after each comparison they become
            ' oResultsPrev for the next, smaller count.
            Dim oResults() As ZenveLor.CPatternBase.TypePatternResult
            ' Starts as Nothing so the first pass can tell it has nothing to compare against yet.
            Dim oResultsPrev() As ZenveLor.CPatternBase.TypePatternResult = Nothing

            ' One test is counted per call, no matter how many record counts are tried.
            nNumTests += 1
            If gcolPatterns Is Nothing OrElse nPatternIndex > gcolPatterns.Count - 1 Then
                nNumFailed += 1
                If Not bErrorOnFailure Then Exit Sub
            End If

            ' Set for each formed pair by CompareTo; zero means the two results match.
            Dim bAreEqual As Boolean
            Dim i As Integer
            Dim nStartNumRec As Integer
            Dim oDP As ZenveLor.IOTDP
            Dim oPattern As CPatternBase
            Dim y As Integer

            ' Reaching the code below requires CPRM3 True; otherwise the method returns with the
            ' test counted and no failure.
            Try

                '
                ' Get the pattern object
                '
                oPattern = gcolPatterns.GetByIndex(nPatternIndex)

                '
                ' Begin testing
                '
                If Not oPattern.CPRM3 Then Exit Sub

                ' One 500-record daily data set from data set 0 is built once and then shortened a
                ' record at a time.
                oDP = oTestOT.GetDP
                ' The data set is never rebuilt in this test, so every pass works on the same
                ' prices with one fewer record at the end.
                oTestOT.CreateDataSet(0, oDP, 500, ZenveLor.enuPeriodicity.enuPeriodDaily, 1, False)
                ' Keeps the starting record count so the first pass can be recognised and reported
                ' in the status text.
                nStartNumRec = oDP.NumRec
                ' i is not used as an index; it counts the passes and marks the first one, while
                ' SetNumRec at the end of each pass shortens the DP itself. The bounds are fixed
                ' from the starting NumRec.
                For i = oDP.NumRec - 1 To 1 Step -1
                    ' The full range of the current DP is searched from record 0 each pass.
                    oResults = oPattern.FindPatterns(oDP, oIndicatorLib, Nothing, 0, oDP.NumRec - 1)
                    ' On the first pass the results are copied into oResultsPrev, so that pass
                    ' compares the set with itself and only sets the baseline.
                    If (i = nStartNumRec - 1) And (oResults IsNot Nothing AndAlso oResults.Length > 0) Then
                        ' A copy is taken so that sorting oResults later does not reorder the
                        ' baseline through a shared array.
                        ReDim oResultsPrev(oResults.Length - 1)
                        oResults.CopyTo(oResultsPrev, 0)
                    End If
                    goProcess.ProcessMajor = "Testing pattern '" & oPattern.ShortName & "' for cheating 'Anti-Cheat1'; Starting NumRec(" & nStartNumRec & "); Current NumRec(" & i & ")"
                    ' The loop ends as soon as either the current or the previous result set is
                    ' empty, since there is nothing left to pair up.
                    If (oResults Is Nothing OrElse oResults.Length <= 0) OrElse (oResultsPrev Is Nothing OrElse oResultsPrev.Length <= 0) Then Exit For

                    ' Both arrays are sorted with the same comparer so that element y in one lines
                    ' up with element y in the other.
                    Array.Sort(oResults, New CResultsComparer)
                    Array.Sort(oResultsPrev, New CResultsComparer)

                    ' Dropping a record must not add results. Example: 6 results at 500 records
                    ' but 7 at 499 counts as a failure.
                    If oResults.Length > oResultsPrev.Length Then
                        Log("The number of patterns increased while decreasing NumRec, possible cheating.")
                        nNumFailed += 1
                        If Not bErrorOnFailure Then Exit Sub
                    End If

                    For y = 0 To oResults.Length - 1
                        ' Only pairs where both entries are of type enuPatternFormed are compared;
                        ' other result types at the same position are skipped.
                        If oResults(y).nType = ZenveLor.CPatternBase.enuPatternType.enuPatternFormed And oResultsPrev(y).nType = ZenveLor.CPatternBase.enuPatternType.enuPatternFormed Then
                            bAreEqual = (oResults(y).CompareTo(oResultsPrev(y)) = 0)
                            If Not bAreEqual Then
                                ' The helper prints the current set as obtained with oDP.NumRec
                                ' records and the previous one as NumRec + 1, which matches the DP
                                ' before SetNumRec runs below.
                                OutputDetailedAntiCheat1Log(oResults, oResultsPrev, oTestOT, oDP, oPattern.ShortName)
                                nNumFailed += 1
                                If Not bErrorOnFailure Then Exit Sub
                            End If
                        End If
                    Next y

                    ' The current results become the baseline for the next, one-record-shorter
                    ' pass.
                    ReDim oResultsPrev(oResults.Length - 1)
                    oResults.CopyTo(oResultsPrev, 0)

                    ' Shortens the DP by one record, so the next FindPatterns call cannot see the
                    ' record just dropped.
                    oDP.SetNumRec(oDP.NumRec - 1)

                Next i

                ' Uses the caller's running total, so earlier failures also cause this throw when
                ' bErrorOnFailure is True.
                If (bErrorOnFailure) And (nNumFailed > 0) Then Throw New ApplicationException("The pattern '" & oPattern.ShortName & "' has failed 'Anti-Cheat1' test.")

                ' Clears the progress message after the last pass.
                goProcess.ProcessMajor = "Done"

            Catch exc As Exception
                Throw exc

            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStructExceptionType)
            ' Native exception details from the filter are appended to the logged stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStructExceptionType, False)
        End Try

    End Sub


    '----------------------------------------------------------------------------------------
    ' Procedure : TestPatternAntiCheat2
    ' DateTime  : 3/23/2003
    ' Purpose   : Tests the data in the pattern to make sure no data from the future creeped
    '           : in to this pattern's output.  The test done is for each reported pattern on
    '           : a wide range of dates test to see if the pattern remains the same or does
    '           : not change when the data is modified ahead of the break date of the pattern.
    '           : If the pattern was found on date "X" then when modifying data after date "X"
    '           : the pattern should not change.
    '----------------------------------------------------------------------------------------
    '
    Public Sub TestPatternAntiCheat2(ByVal nPatternIndex As Integer, ByVal oTestOT As ZenveLor.IOTTesting, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal bShortRun As Boolean, ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)

        ' Filled by the outer Catch filter for the logged stack text.
        Dim sStructExceptionType As String = String.Empty
        ' Results after one record past a break has been edited.
        Dim oResults() As ZenveLor.CPatternBase.TypePatternResult
        ' Baseline results for the unedited data set, searched over all of its records.
        Dim oResultsPrev() As ZenveLor.CPatternBase.TypePatternResult
        Dim bAreEqual As Boolean
        ' The record's original prices, kept so they can be restored and shown in the report.
        Dim open, high, low, close As Single
        ' The edited prices, kept for the report written on a mismatch.
        Dim changedClose, changedOpen, changedHigh, changedLow As Single
        Dim y As Integer
        Dim i As Integer
        Dim nStartRec As Integer
        Dim nEndRec As Integer
        Try

            ' Counted once per call, however many tests and data sets run.
            nNumTests += 1
            If gcolPatterns Is Nothing OrElse nPatternIndex > gcolPatterns.Count - 1 Then
                nNumFailed += 1
                ' Unlike the other tests, this guard returns whatever bErrorOnFailure is.
                Exit Sub
            End If

            Dim nTest As Integer
            Dim oDP As ZenveLor.IOTDP
            Dim oPattern As CPatternBase

            ' Reaching the loops needs CPRM3 True; otherwise the method returns with the test
            ' counted and no failure.
            Try

                '
                ' Get the pattern object
                '
                oPattern = gcolPatterns.GetByIndex(nPatternIndex)

                '
                ' Begin testing
                '
                If Not oPattern.CPRM3 Then Exit Sub

                ' 150 passes over both generated data sets, each of 500 records; CreateDataSet
                ' gets the same arguments on every pass of nTest.
                For nTest = 1 To 150 Step 1
                    For nStartRec = 0 To 1

                        '
                        ' Ride herd on the Form Message Pump
                        '
                        goProcess.DoEvents(False)

                        ' The status shows the requested 500 records and the pass count out of
                        ' 150.
                        goProcess.ProcessMajor = "Testing pattern '" & oPattern.ShortName & "' for cheating 'Anti-Cheat2'; Test(" & nTest & ") of (" & 150 & "); Dataset(" & nStartRec & "); NumRec(" & 500 & ")"

                        '
                        ' Create our data for this pattern test
                        '
                        oDP = oTestOT.GetDP
                        ' A fresh DP is filled each pass, so edits from the previous pass are not
                        ' carried into this one.
                        oTestOT.CreateDataSet(nStartRec, oDP, 500, ZenveLor.enuPeriodicity.enuPeriodDaily, 1, False)

                        '
                        ' Now get the pattern results on this DP to test against
                        '
                        oResultsPrev = oPattern.FindPatterns(oDP, oIndicatorLib, Nothing, 0, oDP.NumRec - 1)
                        ' This Continue For moves on to the next dataset, so an empty result set
                        ' on dataset 0 does not skip dataset 1 for this test.
                        If oResultsPrev Is Nothing OrElse oResultsPrev.Length = 0 Then Continue For
                        ' Starts at 0 for each data set, so the first result whose break record is
                        ' past record 0 is tested.
                        nEndRec = 0
                        For i = 0 To oResultsPrev.Length - 1
                            ' nEndRec is reset for each dataset and only grows within it, so it
                            ' carries over between results. A result is tested
                            ' only when its break record lies past the highest break record
                            ' handled so far.
                            If (nEndRec < oDP.FindRecordByDate(oResultsPrev(i).dEndDate)) Then

                                '
                                ' Reset endrec to the end of this interval
                                '
                                nEndRec = oDP.FindRecordByDate(oResultsPrev(i).dEndDate) + 1

                                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                ' Dang, the end date is before the last date in the DP so first
                                ' modify the prices on the next rec in the future and reevaluate
                                ' the pattern
                                ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
                                If nEndRec < oDP.NumRec Then

                                    '
                                    ' Backup existing prices, we will restore them after this
                                    '
                                    open = oDP.Open(nEndRec)
                                    ' Together with the open saved above, these four values let
                                    ' the record be restored after both edits and appear as the
                                    ' before prices in any report.
                                    high = oDP.High(nEndRec)
                                    low = oDP.Low(nEndRec)
                                    close = oDP.Close(nEndRec)

                                    '
                                    ' Modify the prices and re-evaluate
                                    '
                                    changedClose = oDP.Close(nEndRec) - 0.5F
                                    ' First edit: close down 0.5, high and low one above and below
                                    ' the close, open half the previous record's open. Example:
                                    ' previous open 40 and close 50 give open 20, high 51, low 49,
                                    ' close 49.5.
                                    changedHigh = oDP.Close(nEndRec) + 1
                                    changedOpen = oDP.Open(nEndRec - 1) / 2
                                    changedLow = oDP.Close(nEndRec) - 1
                                    ' SetPrice takes the prices in the order close, high, low,
                                    ' open, followed by volume and open interest, which are kept
                                    ' unchanged here.
                                    oDP.SetPrice(nEndRec, changedClose, changedHigh, changedLow, changedOpen, oDP.Volume(nEndRec), oDP.OpenInt(nEndRec))

                                    '
                                    ' Re-evaluate the pattern
                                    '
                                    oResults = oPattern.FindPatterns(oDP, oIndicatorLib, Nothing, 0, nEndRec)
                                    ' The re-run only searches up to the edited record. It must
                                    ' return more than i results so that entries 0 through i exist
                                    ' to compare; otherwise the report is written with bMissing
                                    ' True and index 0.
                                    If (oResults IsNot Nothing) AndAlso (oResults.Length > i) Then

                                        ' Sorting oResultsPrev in place also reorders the array
                                        ' the outer loop reads dEndDate from by index i, so later
                                        ' values of i refer to the sorted order.
                                        Array.Sort(oResultsPrev, New CResultsComparer)
                                        Array.Sort(oResults, New CResultsComparer)

                                        ' Entries 0 to i are compared, up to the result under
                                        ' test; only pairs that are both of type enuPatternFormed
                                        ' are compared.
                                        For y = 0 To i
                                            If oResults(y).nType = ZenveLor.CPatternBase.enuPatternType.enuPatternFormed And oResultsPrev(y).nType = ZenveLor.CPatternBase.enuPatternType.enuPatternFormed Then
                                                bAreEqual = (oResultsPrev(y).CompareTo(oResults(y)) = 0)
                                                If Not bAreEqual Then
                                                    OutputDetailedAntiCheat2Log(oResults, oResultsPrev, oTestOT, oDP, oPattern.ShortName, _
                                                        open, high, low, close, changedOpen, changedHigh, changedLow, changedClose, y, nEndRec, False)
                                                    nNumFailed += 1
                                                    If Not bErrorOnFailure Then Exit Sub
                                                End If
                                            End If
                                        Next y
                                    Else
                                        ' With bMissing True the report shows only the baseline
                                        ' entry at index 0 and states that no results came back.
                                        OutputDetailedAntiCheat2Log(oResults, oResultsPrev, oTestOT, oDP, oPattern.ShortName, _
                                            open, high, low, close, changedOpen, changedHigh, changedLow, changedClose, 0, nEndRec, True)
                                        nNumFailed += 1
                                        If Not bErrorOnFailure Then Exit Sub
                                    End If
                                    ' Cleared so the second re-run's result is not confused with
                                    ' the first.
                                    oResults = Nothing

                                    '
                                    ' Now modify the prices of this record and test upper limit
                                    '
                                    changedClose = oDP.Close(nEndRec) - 0.5F
                                    ' Second edit starts from the record as already edited, so
                                    ' with the example above the close becomes 49, high 50.5, low
                                    ' 48.5.
                                    changedHigh = oDP.Close(nEndRec) + 1
                                    ' This edit doubles the previous record's open instead of
                                    ' halving it, testing the upper side; with a previous open of
                                    ' 40 it becomes 80.
                                    changedOpen = oDP.Open(nEndRec - 1) * 2
                                    changedLow = oDP.Close(nEndRec) - 1
                                    ' Same argument order as the first edit: close, high, low,
                                    ' open, then unchanged volume and open interest.
                                    oDP.SetPrice(nEndRec, changedClose, changedHigh, changedLow, changedOpen, oDP.Volume(nEndRec), oDP.OpenInt(nEndRec))

                                    '
                                    ' Re-evaluate the pattern
                                    '
                                    oResults = oPattern.FindPatterns(oDP, oIndicatorLib, Nothing, 0, nEndRec)
                                    ' Only oResults is sorted here; oResultsPrev is used in
                                    ' whatever order it is in at this point, which is sorted if
                                    ' the first check reached its sort.
                                    If (oResults IsNot Nothing) AndAlso (oResults.Length > i) Then

                                        Array.Sort(oResults, New CResultsComparer)

                                        ' Compares the same entries 0 to i as the first edit,
                                        ' again only for formed pairs.
                                        For y = 0 To i
                                            If oResults(y).nType = ZenveLor.CPatternBase.enuPatternType.enuPatternFormed And oResultsPrev(y).nType = ZenveLor.CPatternBase.enuPatternType.enuPatternFormed Then
                                                bAreEqual = (oResultsPrev(y).CompareTo(oResults(y)) = 0)
                                                If Not bAreEqual Then
                                                    OutputDetailedAntiCheat2Log(oResults, oResultsPrev, oTestOT, oDP, oPattern.ShortName, _
                                                        open, high, low, close, changedOpen, changedHigh, changedLow, changedClose, y, nEndRec, False)
                                                    nNumFailed += 1
                                                    If Not bErrorOnFailure Then Exit Sub
                                                End If
                                            End If
                                        Next y
                                    Else
                                        ' No usable results after the second edit: reported with
                                        ' bMissing True against baseline entry 0.
                                        OutputDetailedAntiCheat2Log(oResults, oResultsPrev, oTestOT, oDP, oPattern.ShortName, _
                                            open, high, low, close, changedOpen, changedHigh, changedLow, changedClose, 0, nEndRec, True)
                                        nNumFailed += 1
                                        If Not bErrorOnFailure Then Exit Sub
                                    End If

                                    '
                                    ' Restore original prices
                                    '
                                    oDP.SetPrice(nEndRec, open, high, low, close, oDP.Volume(nEndRec), oDP.OpenInt(nEndRec))
                                End If

                            End If
                        Next i
                    Next nStartRec
                Next nTest

                ' Uses the caller's running total, so earlier failures also trigger this throw
                ' when bErrorOnFailure is True.
                If (bErrorOnFailure) And (nNumFailed > 0) Then Throw New ApplicationException("The pattern '" & oPattern.ShortName & "' has failed 'Anti-Cheat2' test.")
                goProcess.ProcessMajor = "Done"

            Catch exc As Exception
                Throw exc

            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStructExceptionType)
            ' Native exception details from the filter are appended to the logged stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStructExceptionType, False)
        End Try

    End Sub

    '----------------------------------------------------------------------------------------
    ' Procedure : TestPatternSpeed
    ' DateTime  : 12/5/2003
    ' Purpose   : Tests the speed of a given pattern so we can determine response times
    '           : and affect on startup of the program
    '----------------------------------------------------------------------------------------
    '
    Public Sub TestPatternSpeed(ByVal nPatternIndex As Integer, ByVal oTestOT As ZenveLor.IOTTesting, ByVal oIndicatorLib As ZenveLor.CIndicatorLibBase, ByVal bShortRun As Boolean, ByVal bErrorOnFailure As Boolean, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)

        ' Filled by the outer Catch filter for the logged stack text.
        Dim sStructExceptionType As String = String.Empty
        Dim oDPs() As ZenveLor.IOTDP
        ' Starts as Nothing and is passed as the buffer argument of every FindPatterns call in
        ' this method.
        Dim oResultsBuffer() As ZenveLor.CPatternBase.TypePatternResult
        Dim oResults() As ZenveLor.CPatternBase.TypePatternResult
        ' Average blob length, left at 0 when no result has blob data.
        Dim dCurPatternSize As Double
        Dim dTotalBlobSize As Double
        ' Despite the prefix these hold seconds as Double, built from tick differences.
        Dim nSECsTotalFind As Double
        Dim nSECsTotalPlot As Double
        Dim lStartTicks As Long
        Dim i As Integer
        Dim nNumBlobs As Integer
        Dim nTests As Integer
        Dim nDPIndex As Integer
        Dim nEndRec As Integer
        Dim nStartBrokeRec As Integer
        Dim oGraphManager As ZenveLor.IOTGraphManager
        Dim oPattern As CPatternBase
        Dim oSystemPlot As ZenveLor.CSystemPlotExBase
        Dim sPatternName As String
        Try

            ' Set before the guard so the buffer is Nothing even if the method returns early.
            oResultsBuffer = Nothing

            ' A speed run counts as one test; slow results never count as failures, only a bad
            ' index or too few bars do.
            nNumTests += 1
            If gcolPatterns Is Nothing OrElse nPatternIndex > gcolPatterns.Count - 1 Then
                nNumFailed += 1
                If Not bErrorOnFailure Then Exit Sub
            End If

            ' The inner Try only rethrows, so all exceptions reach the outer filter.
            Try

                '
                ' Get the pattern object
                '
                oPattern = gcolPatterns.GetByIndex(nPatternIndex)

                '
                ' Begin testing
                '
                oTestOT.CreateStandardProfile("DOW30-Test", False, "Dow 30", 1000)
                ' A standard daily profile is created first, and GetDPs then reads its data sets
                ' from the focus list.
                oDPs = GetDPs(oTestOT)
                ' When fewer than 1000 bars are available, the message CheckMinBars leaves in
                ' sPatternName is logged and the method returns, whatever bErrorOnFailure is.
                If Not oTestOT.CheckMinBars(1000, sPatternName) Then
                    Log(sPatternName)
                    nNumFailed += 1
                    Exit Sub
                End If
                ' DateTime ticks are 100-nanosecond units, so dividing the elapsed ticks by
                ' 10,000,000 gives seconds; for example 25,000,000 ticks is 2.500 seconds.
                lStartTicks = Now.Ticks
                ' 20 find passes over every data set with at least 1000 records; the logged time
                ' is the total for all passes, not per call.
                For nTests = 1 To 20

                    goProcess.DoEvents(False)
                    goProcess.ProcessMajor = "Testing pattern find speed for '" & oPattern.ShortName & "'; DataSet (" & nTests & ") of (" & 20 & "); NumRec(" & 1000 & ")"

                    ' Data sets shorter than 1000 records are skipped in all three loops, so every
                    ' timing and size uses the same set of data.
                    For nDPIndex = 0 To oDPs.Length - 1
                        If oDPs(nDPIndex).NumRec >= 1000 Then
                            ' Each call searches the whole data set; only the elapsed time matters
                            ' here, not the results.
                            oResults = oPattern.FindPatterns(oDPs(nDPIndex), oIndicatorLib, oResultsBuffer, 0, oDPs(nDPIndex).NumRec - 1)
                        End If
                    Next nDPIndex
                Next nTests
                ' The elapsed time is added to the find total before the clock is restarted for
                ' plotting.
                nSECsTotalFind += CDbl(Now.Ticks - lStartTicks) / 10000000.0#
                lStartTicks = Now.Ticks

                ' The plot timing covers five passes and includes a fresh FindPatterns call, plot
                ' creation and plot teardown per data set, not drawing alone.
                For nTests = 1 To 5
                    goProcess.DoEvents(False)
                    goProcess.ProcessMajor = "Testing plotting speed for '" & oPattern.ShortName & "'; DataSet (" & nTests & ") of (" & 5 & "); NumRec(" & 1000 & ")"
                    For nDPIndex = 0 To oDPs.Length - 1
                        If oDPs(nDPIndex).NumRec >= 1000 Then
                            oResults = oPattern.FindPatterns(oDPs(nDPIndex), oIndicatorLib, oResultsBuffer, 0, oDPs(nDPIndex).NumRec - 1)
                            oGraphManager = oTestOT.GetGraphManager
                            oSystemPlot = oTestOT.CreatePlot(oPattern.ShortName, oDPs(nDPIndex), oGraphManager)

                            If oResults IsNot Nothing Then
                                For i = 0 To oResults.Length - 1
                                    ' The record indices of each result's start and break dates
                                    ' are looked up so PlotSpecificPattern draws that one result
                                    ' over its own span.
                                    nStartBrokeRec = oDPs(nDPIndex).FindRecordByDate(oResults(i).dStartDate)
                                    nEndRec = oDPs(nDPIndex).FindRecordByDate(oResults(i).dEndDate)
                                    oPattern.PlotSpecificPattern(
                                        oDPs(nDPIndex),
                                        oIndicatorLib,
                                        oSystemPlot,
                                        oResults(i),
                                        nStartBrokeRec,
                                        nEndRec)
                                Next i
                            End If

                            oGraphManager = Nothing
                            ' The plot is terminated before its reference is dropped, so each data
                            ' set's plot is torn down inside the timed loop.
                            oSystemPlot.Terminate(False)
                            oSystemPlot = Nothing
                        End If
                    Next nDPIndex
                Next nTests
                ' Closes the plotting time started before the plot loop.
                nSECsTotalPlot += CDbl(Now.Ticks - lStartTicks) / 10000000.0#

                ' A single untimed pass that collects the length of every result's blob data.
                For nTests = 1 To 1
                    goProcess.DoEvents(False)
                    goProcess.ProcessMajor = "Testing blob size for '" & oPattern.ShortName & "'; DataSet (" & nTests & ") of (" & 1 & "); NumRec(" & 1000 & ")"
                    For nDPIndex = 0 To oDPs.Length - 1
                        If oDPs(nDPIndex).NumRec >= 1000 Then
                            oResults = oPattern.FindPatterns(oDPs(nDPIndex), oIndicatorLib, oResultsBuffer, 0, oDPs(nDPIndex).NumRec - 1)
                            If oResults IsNot Nothing Then
                                For i = 0 To oResults.Length - 1
                                    ' Results with no blob data are left out of both the total and
                                    ' the count, so they do not lower the average.
                                    If oResults(i).anBlobData IsNot Nothing Then
                                        dTotalBlobSize += oResults(i).anBlobData.Length
                                        nNumBlobs += 1
                                    End If
                                Next i
                            End If
                        End If
                    Next nDPIndex
                Next nTests

                goProcess.ProcessMajor = ""
                ' Average length per blob; example: blobs of 40, 60 and 80 elements give 60.000.
                ' With no blobs the average stays 0.
                If nNumBlobs > 0 Then dCurPatternSize = dTotalBlobSize / nNumBlobs
                ' Each line is tab-separated: kind, measure, short name, the 1000-bar minimum and
                ' the value with three decimals.
                Log("SPEED" & vbTab & "FIND" & vbTab & oPattern.ShortName & vbTab & 1000 & vbTab & Format(nSECsTotalFind, "0.000"))
                Log("SPEED" & vbTab & "PLOT" & vbTab & oPattern.ShortName & vbTab & 1000 & vbTab & Format(nSECsTotalPlot, "0.000"))
                Log("SIZE" & vbTab & "BLOBS" & vbTab & oPattern.ShortName & vbTab & 1000 & vbTab & Format(dCurPatternSize, "0.000"))

            Catch exc As Exception
                ' Rethrown so the outer filter decides whether it is logged.
                Throw exc

            End Try

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sStructExceptionType)
            ' Native exception details from the filter are appended to the logged stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sStructExceptionType, False)
        End Try

    End Sub

    '----------------------------------------------------------------------------------------
    ' Procedure : GetDPs
    ' DateTime  : 7/17/2003
    ' Purpose   : Get all DPs from our focus list that are of the given periodicity
    '----------------------------------------------------------------------------------------
    '
    Private Function GetDPs(ByVal oTestOT As ZenveLor.IOTTesting) As ZenveLor.IOTDP()
        ' Starts as Nothing so that a call which fills nothing leaves it Nothing.
        Dim oDPs() As ZenveLor.IOTDP = Nothing
        Dim nNumDPs As Integer
        ' Asks for daily data sets with a value of 1 and receives the array and its count through
        ' the last two arguments; only the array is used.
        Call oTestOT.GetFocusListData(ZenveLor.enuPeriodicity.enuPeriodDaily, 1, oDPs, nNumDPs)
        ' Nothing is returned when the focus list gave no data sets.
        If oDPs Is Nothing Then Return Nothing
        Return oDPs
    End Function

    '----------------------------------------------------------------------------------------
    ' Procedure : ValidateResults
    ' DateTime  : 5/22/2007
    ' Purpose   : Assures the pattern results as given are correct based on the DP passed in
    '----------------------------------------------------------------------------------------
    '
    Private Function ValidateResults(ByVal oDP As ZenveLor.IOTDP, ByVal atResults() As ZenveLor.CPatternBase.TypePatternResult, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByRef sErrorMsg As String) As Boolean

        ' An empty or missing result set passes, so a pattern that finds nothing in bad data is
        ' treated as correct.
        If (atResults Is Nothing) OrElse (atResults.Length = 0) Then Return True

        ' Record of the result's end date, called its break record in the messages.
        Dim nBrokeRec As Integer
        Dim nStartEndRec As Integer
        Dim tResults As ZenveLor.CPatternBase.TypePatternResult

        '
        ' Check for obvious problems such as instance start or end date not being in DP
        ' and other such obvious bugs
        '
        For Each tResults In atResults

            '
            ' Get records for our start and end dates
            '
            nStartEndRec = oDP.FindRecordByDate(tResults.dStartDate)
            ' A record index of 0 or below is treated as not found, so a date on record 0 is also
            ' rejected.
            nBrokeRec = oDP.FindRecordByDate(tResults.dEndDate)
            ' The first check that fails sets sErrorMsg and returns, so later results are not
            ' examined and only one message is produced.
            If nStartEndRec <= 0 Then
                sErrorMsg = "Pattern start date is not found in the data set: " & tResults.dStartDate
                Return False
            ElseIf nBrokeRec <= 0 Then
                sErrorMsg = "Pattern broke date is not found in the data set: " & tResults.dEndDate
                Return False
            ElseIf nStartEndRec > nBrokeRec Then
                sErrorMsg = "Pattern start date cannot be greater than the break date; StartDate: '" & tResults.dStartDate & "'; Broke Date: '" & tResults.dEndDate & "'"
                Return False
            ElseIf nBrokeRec < nStartRec Then
                sErrorMsg = "Pattern broke record cannot be before the start record given."
                Return False
            ElseIf nBrokeRec > nEndRec Then
                sErrorMsg = "Pattern broke record cannot be after the end record given."
                Return False
            End If

        Next tResults

        ' Reached only when every result passed all checks.
        Return True
    End Function

    '----------------------------------------------------------------------------------------
    ' Procedure : OutputDetailedAntiCheat1Log
    ' DateTime  : 8/10/2003
    ' Purpose   : Output detailed log information
    '----------------------------------------------------------------------------------------
    '
    Private Sub OutputDetailedAntiCheat1Log(ByVal atResults() As ZenveLor.CPatternBase.TypePatternResult, ByVal atResultsCompare() As ZenveLor.CPatternBase.TypePatternResult, ByVal oTestOT As ZenveLor.IOTTesting, ByVal oDP As ZenveLor.IOTDP, ByVal sPatternName As String)
        ' Index into whichever result array is being written to the report.
        Dim nIndex As Integer
        Dim sMsg As String

        '
        ' Output info
        '
        sMsg = vbCrLf
        ' The report is built as one string and logged in a single call so its lines stay
        ' together.
        sMsg = sMsg & "========================================================================================" & vbCrLf
        sMsg = sMsg & "An Anti-Cheat error has occurred when testing the '" & sPatternName & "' pattern." & vbCrLf
        sMsg = sMsg & vbCrLf
        ' The comparison set is labelled with NumRec + 1 because the caller logs before shortening
        ' the DP, so the previous set came from one more record.
        sMsg = sMsg & "Here are the contents of the pattern results array obtained using (" & oDP.NumRec + 1 & ") records:" & vbCrLf
        ' The comparison set may be Nothing or empty, so it is checked before indexing.
        If (atResultsCompare IsNot Nothing) AndAlso (atResultsCompare.Length > 0) Then
            For nIndex = 0 To atResultsCompare.Length - 1
                sMsg = sMsg & "atResultsCompare(" & nIndex & ") - Pattern:" & atResultsCompare(nIndex).sPatternName & "; Key:" & atResultsCompare(nIndex).sPatternKey & "; Description:" & atResultsCompare(nIndex).sDescription & "; Type:" & atResultsCompare(nIndex).nType & "; Strength:" & atResultsCompare(nIndex).nStrength & "; Direction:" & atResultsCompare(nIndex).nDirection & "; StartDate:" & atResultsCompare(nIndex).dStartDate & "; FormDate:" & atResultsCompare(nIndex).dFormDate & "; EndDate:" & atResultsCompare(nIndex).dEndDate & vbCrLf
            Next nIndex
        Else
            sMsg = sMsg & "There are the no results to compare against." & vbCrLf
        End If

        sMsg = sMsg & vbCrLf
        sMsg = sMsg & "Here are the contents of the pattern results array obtained using (" & oDP.NumRec & ") records:" & vbCrLf
        ' atResults is indexed without a check; the caller only logs after confirming the set is
        ' not empty.
        For nIndex = 0 To atResults.Length - 1
            sMsg = sMsg & "atResults(" & nIndex & ") - Pattern:" & atResults(nIndex).sPatternName & "; Key:" & atResults(nIndex).sPatternKey & "; Description:" & atResults(nIndex).sDescription & "; Type:" & atResults(nIndex).nType & "; Strength:" & atResults(nIndex).nStrength & "; Direction:" & atResults(nIndex).nDirection & "; StartDate:" & atResults(nIndex).dStartDate & "; FormDate:" & atResults(nIndex).dFormDate & "; EndDate:" & atResults(nIndex).dEndDate & vbCrLf
        Next nIndex
        sMsg = sMsg & vbCrLf
        sMsg = sMsg & "Anti-Cheat Test Description:" & vbCrLf
        ' The description text is fixed and does not depend on the record counts of the run.
        sMsg = sMsg & "This particular Anti-Cheat test is used to see if data from the future is used by getting a " & vbCrLf & _
            "snapshot of pattern data using (DP.NumRec) records then comparing against a snapshot of pattern " & vbCrLf & _
            "data using (oDP.NumRec-1) records.  This process is repeated by taking (1) record off the DP " & vbCrLf & _
            "until the pattern does not return any data to compare against.  The rule is that the number of " & vbCrLf & _
            "pattern occurrances returned with (499) records, for example, should always be less in number " & vbCrLf & _
            "then the number of pattern occurances returned using (500) records.  Futhermore all pattern " & vbCrLf & _
            "occurrances returned with (499) records should match those returned using (500) records up to " & vbCrLf & _
            "point that those patterns ending on bar (499) were cut off.  So if my number of occurrances " & vbCrLf & _
            "using (500) records is (6) and (2) of those end on bar (499) the number of occurrances I should " & vbCrLf & _
            "obtain over the same data set using (499) records is (4) and all (4) of those occurrances should " & vbCrLf & _
            "match the first (4) occurances found using (500) records." & vbCrLf
        sMsg = sMsg & vbCrLf
        ' The symbol named here matches the one passed to DumpData below.
        sMsg = sMsg & "The data that was used for this Anti-Cheat test has been dumped to symbol 'PAT-AC1'." & vbCrLf
        sMsg = sMsg & "You can use this data to test with if desired." & vbCrLf
        sMsg = sMsg & "========================================================================================" & vbCrLf
        ' The DP is dumped in its current state, already shortened to the record count that
        ' produced atResults.
        oTestOT.DumpData(oDP, "PAT-AC1")
        ' Logged after the dump, so the message that names 'PAT-AC1' appears once that data has
        ' been written.
        Log(sMsg)

    End Sub

    '----------------------------------------------------------------------------------------
    ' Procedure : OutputDetailedAntiCheat2Log
    ' DateTime  : 8/10/2003
    ' Purpose   : Output detailed log information
    '----------------------------------------------------------------------------------------
    '
    Private Sub OutputDetailedAntiCheat2Log(ByVal atResults() As ZenveLor.CPatternBase.TypePatternResult, ByVal atResultsCompare() As ZenveLor.CPatternBase.TypePatternResult, ByVal oTestOT As ZenveLor.IOTTesting, ByVal oDP As ZenveLor.IOTDP, ByVal sPatternName As String, ByVal fOpen As Single, ByVal fHigh As Single, ByVal fLow As Single, ByVal fClose As Single, ByVal fChangedOpen As Single, ByVal fChangedHigh As Single, ByVal fChangedLow As Single, ByVal fChangedClose As Single, ByVal nChangedIndex As Integer, ByVal nEndRec As Integer, ByVal bMissing As Boolean)
        ' Only the entry at nChangedIndex is printed from each array, not the whole sets.
        Dim sMsg As String
        sMsg = vbCrLf
        sMsg = sMsg & "========================================================================================" & vbCrLf
        sMsg = sMsg & "An Anti-Cheat error has occurred when testing the '" & sPatternName & "' pattern." & vbCrLf
        sMsg = sMsg & vbCrLf
        sMsg = sMsg & "Here are the the pattern results BEFORE prices were edited on the bar after the pattern break record:" & vbCrLf
        ' The caller passes nChangedIndex 0 when results are missing; the baseline always has at
        ' least one entry because empty baselines are skipped before any edit.
        sMsg = sMsg & "atResultsCompare(" & nChangedIndex & ") - Pattern:" & atResultsCompare(nChangedIndex).sPatternName & "; Key:" & atResultsCompare(nChangedIndex).sPatternKey & "; Description:" & atResultsCompare(nChangedIndex).sDescription & "; Type:" & atResultsCompare(nChangedIndex).nType & "; Strength:" & atResultsCompare(nChangedIndex).nStrength & "; Direction:" & atResultsCompare(nChangedIndex).nDirection & "; StartDate:" & atResultsCompare(nChangedIndex).dStartDate & "; FormDate:" & atResultsCompare(nChangedIndex).dFormDate & "; EndDate:" & atResultsCompare(nChangedIndex).dEndDate & vbCrLf
        sMsg = sMsg & vbCrLf
        ' When bMissing is True, atResults may be Nothing or too short, so it is not indexed.
        If Not bMissing Then
            sMsg = sMsg & "Here are the the pattern results AFTER prices were edited on the bar after the pattern break record:" & vbCrLf
            sMsg = sMsg & "atResults(" & nChangedIndex & ") - Pattern:" & atResults(nChangedIndex).sPatternName & "; Key:" & atResults(nChangedIndex).sPatternKey & "; Description:" & atResults(nChangedIndex).sDescription & "; Type:" & atResults(nChangedIndex).nType & "; Strength:" & atResults(nChangedIndex).nStrength & "; Direction:" & atResults(nChangedIndex).nDirection & "; StartDate:" & atResults(nChangedIndex).dStartDate & "; FormDate:" & atResults(nChangedIndex).dFormDate & "; EndDate:" & atResults(nChangedIndex).dEndDate & vbCrLf
        Else
            sMsg = sMsg & "There were no pattern results AFTER prices were edited on the bar after the pattern break record." & vbCrLf
        End If
        sMsg = sMsg & vbCrLf
        ' The before prices are the values saved ahead of both edits, so they are the record's
        ' original prices.
        sMsg = sMsg & "The prices of record (" & nEndRec & ") before being edited were: " & vbCrLf & "Open(" & fOpen & "); High(" & fHigh & "); Low(" & fLow & "); Close(" & fClose & ")" & vbCrLf
        sMsg = sMsg & vbCrLf
        ' The after prices are those of the edit that triggered the report, the first or the
        ' second.
        sMsg = sMsg & "The prices of record (" & nEndRec & ") after being edited were: " & vbCrLf & "Open(" & fChangedOpen & "); High(" & fChangedHigh & "); Low(" & fChangedLow & "); Close(" & fChangedClose & ")" & vbCrLf
        sMsg = sMsg & vbCrLf
        sMsg = sMsg & "Anti-Cheat Test Description:" & vbCrLf
        ' The description text is fixed and does not depend on which edit failed.
        sMsg = sMsg & "This particular Anti-Cheat test is used to see if data from the future is used by getting a " & vbCrLf & _
            "snapshot of pattern data and then testing each of the pattern occurrances obtained by editing " & vbCrLf & _
            "prices after their pattern break record.  The rule is that the individual pattern occurrances " & vbCrLf & _
            "should remain exactly the same even though price data was changed after the pattern " & vbCrLf & _
            "occurrances's break record.  For example this means a pattern occurance with a pattern break " & vbCrLf & _
            "record of (400) should not change or disappear if data after record (400) is modified." & vbCrLf
        sMsg = sMsg & vbCrLf
        ' The symbol named here matches the one passed to DumpData below.
        sMsg = sMsg & "The data that was used for this Anti-Cheat test has been dumped to symbol 'PAT-AC2'." & vbCrLf
        sMsg = sMsg & "You can use this data to test with if desired." & vbCrLf
        sMsg = sMsg & "========================================================================================" & vbCrLf
        ' The dump takes the DP with the edit still applied, since the caller has not restored the
        ' prices yet.
        oTestOT.DumpData(oDP, "PAT-AC2")
        ' Logged after the dump, so the message naming 'PAT-AC2' follows the data being written.
        Log(sMsg)

    End Sub


End Class
