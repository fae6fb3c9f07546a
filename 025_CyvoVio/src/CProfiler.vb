' Times named events by keeping one running record per event in a shared sorted list, keyed by the
' event name joined to its parent name. StartProfiler creates or reuses a record and stamps its
' start with Timer (seconds since midnight). StopProfiler adds the elapsed span to the record's
' total and clears the stamp, and StopStartProfiler does a stop and a start in one call. A stop
' needs a matching earlier start for the same key, or it raises an error. The time spent inside
' these calls is added to a separate shared total, and PrintResults walks the records as a
' parent/child tree through PrintSublist.
Imports ZenveLor

Public Class CProfiler

#Region "Class Scoped Declares And Enums"
    ''' <summary>
    ''' One record per key: a dStartTime of 0 means the event is not running, nCount counts its
    ''' starts, and dTotalTime sums its finished spans in seconds.
    ''' </summary>
    Public Structure structProfile
        Dim nCount As Integer
        Dim dTotalTime As Double
        Dim dStartTime As Double
        Dim sEventName As String
        Dim sParentName As String
    End Structure

    ''' <summary>
    ''' Selects which of PrintResults' two passes run.
    ''' </summary>
    Public Enum enuShow
        Subtotaled
        Sequential
        Both
    End Enum
#End Region

#Region "Local declares"
    ''' <summary>
    ''' Keys are the plain concatenation of event and parent names, so "Load" under "Main" is stored
    ''' as "LoadMain", and any two pairs that join to the same text share one record.
    ''' </summary>
    Private Shared slResults As New SortedList
    ''' <summary>
    ''' Sums the seconds spent inside the start and stop calls themselves, kept apart from the event
    ''' totals.
    ''' </summary>
    Private Shared mdProfilerTime As Double = 0

#End Region

    Public Shared Sub ResetResults()
        Dim sErrDetails As String = String.Empty

        Try

            ' Replacing the list drops every running record, so a stop for an event started before
            ' the reset raises the "never Entered" error.
            slResults = New SortedList
            mdProfilerTime = 0
        Catch oException As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrDetails)
            LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDetails, False)
        End Try
    End Sub

    Public Shared Sub StartProfiler(ByVal sEventName As String, ByVal sParentName As String)
        Dim sErrDetails As String = String.Empty

        Try


            Dim dStartProfiler As Double = Timer

            '// Add if new, or update in SortedList
            Dim tProfile As New structProfile
            ' A repeated start keeps the running total but overwrites dStartTime, so if the event
            ' was still running, time since its earlier start is never counted.
            If slResults.Contains(sEventName & sParentName) Then

                tProfile = DirectCast(slResults.Item(sEventName & sParentName), structProfile)
                tProfile.nCount += 1
                tProfile.dStartTime = Timer
                ' structProfile is a value type, so the edited copy has to be written back or the
                ' list keeps the old values.
                slResults.Item(sEventName & sParentName) = tProfile

            Else

                tProfile.nCount = 1
                tProfile.dTotalTime = 0
                tProfile.dStartTime = Timer ' Start TIMER
                tProfile.sEventName = sEventName
                ' A Nothing parent marks a top-level record, whose key is then just the event
                ' name.
                tProfile.sParentName = sParentName

                slResults.Add((sEventName & sParentName), tProfile)

            End If

            mdProfilerTime += Timer - dStartProfiler

        Catch oException As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrDetails)
            LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDetails, False)
        End Try
    End Sub
    Public Shared Sub StopProfiler(ByVal sEventName As String, ByVal sParentName As String)
        Dim sErrDetails As String = String.Empty

        Try

            Dim dStopProfiler As Double = Timer

            Dim tProfile As New structProfile

            If slResults.Contains(sEventName & sParentName) Then

                tProfile = DirectCast(slResults.Item(sEventName & sParentName), structProfile)

                ' A zero stamp means the record was already stopped, so two stops in a row hit
                ' this branch.
                If tProfile.dStartTime = 0 Then
                    Err.Raise(vbObjectError + 514, "ExitEvent", "The exiting " & sEventName & " event does not have a start time.")
                Else
                    ' Adding a day before Mod handles a span across midnight: start 86399.5 and
                    ' stop 0.5 give (0.5 - 86399.5 + 86400) Mod 86400 = 1; start 100 and stop 103
                    ' give 3.
                    tProfile.dTotalTime = tProfile.dTotalTime + ((dStopProfiler - tProfile.dStartTime + 86400) Mod 86400)
                    tProfile.dStartTime = 0 ' reset the start time for this event
                    slResults.Item(sEventName & sParentName) = tProfile
                End If
            Else
                Err.Raise(vbObjectError + 513, "ExitEvent", "The " & sEventName & " event was Exited but never Entered.")
            End If

            mdProfilerTime += Timer - dStopProfiler

        Catch oException As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrDetails)
            LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDetails, False)
        End Try
    End Sub
    Public Shared Sub StopStartProfiler(ByVal sStopName As String, ByVal sEventName As String, ByVal sParentName As String)
        Dim sErrDetails As String = String.Empty

        Try

            ' One stamp serves as the stop time and as the overhead base, so the overhead also
            ' covers the following start.
            Dim dStopProfiler As Double = Timer

            Dim tProfile As New structProfile

            ' The stopped event is looked up under the same parent as the new one, so both must
            ' share that parent.
            If slResults.Contains(sStopName & sParentName) Then

                tProfile = DirectCast(slResults.Item(sStopName & sParentName), structProfile)

                If tProfile.dStartTime = 0 Then
                    Err.Raise(vbObjectError + 514, "ExitEvent", "The exiting " & sStopName & " event does not have a start time.")
                Else
                    ' Unlike StopProfiler, this takes the plain difference, so start 86399.5 and
                    ' stop 0.5 add -86399.
                    tProfile.dTotalTime = tProfile.dTotalTime + (dStopProfiler - tProfile.dStartTime)
                    tProfile.dStartTime = 0 ' reset the start time for this event
                    slResults.Item(sStopName & sParentName) = tProfile
                End If
            Else
                Err.Raise(vbObjectError + 513, "ExitEvent", "The " & sStopName & " event was Exited but never Entered.")
            End If


            '// Add if new, or update in SortedList
            If slResults.Contains(sEventName & sParentName) Then

                tProfile = DirectCast(slResults.Item(sEventName & sParentName), structProfile)
                tProfile.nCount += 1
                tProfile.dStartTime = Timer
                slResults.Item(sEventName & sParentName) = tProfile

            Else

                ' tProfile still holds the stopped record here; all five fields are set below, so
                ' none of its values carry over.
                tProfile.nCount = 1
                tProfile.dTotalTime = 0
                tProfile.dStartTime = Timer ' Start TIMER
                tProfile.sEventName = sEventName
                tProfile.sParentName = sParentName


                slResults.Add((sEventName & sParentName), tProfile)

            End If

            mdProfilerTime += Timer - dStopProfiler

        Catch oException As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrDetails)
            LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDetails, False)
        End Try
    End Sub

    Public Shared Sub PrintResults(ByVal nShow As enuShow)
        Dim sErrDetails As String = String.Empty

        Try

            Dim nCnt As Integer
            Dim sParentName As String
            Dim tProfile As structProfile
            Dim tProfileChild As structProfile

            '// Print Subtotaled Information
            If nShow = enuShow.Subtotaled OrElse nShow = enuShow.Both Then

                ' SortedList yields records in key order, so roots come out sorted by name.
                For nCnt = 0 To slResults.Count - 1

                    tProfileChild = DirectCast(slResults.GetByIndex(nCnt), structProfile)

                    If tProfileChild.sParentName Is Nothing Then
                        ' A root's key equals its event name, which is the parent name its
                        ' children stored.
                        sParentName = CStr(slResults.GetKey(nCnt))
                        PrintSublist(tProfileChild, sParentName, 1)
                    End If

                Next nCnt
                ' Leaves the method only for Subtotaled; Both goes on to the sequential walk.
                If nShow = enuShow.Subtotaled Then Exit Sub
            End If

            '// Print Sequential Information
            If nShow = enuShow.Sequential OrElse nShow = enuShow.Both Then

                For nCnt = 0 To slResults.Count - 1

                    tProfileChild = DirectCast(slResults.GetByIndex(nCnt), structProfile)


                    If tProfileChild.sParentName IsNot Nothing Then


                        ' Indexes by the parent name alone, which matches only a root parent's
                        ' key; a parent that has its own parent is stored under a longer key.
                        tProfile = DirectCast(slResults.Item(tProfileChild.sParentName), structProfile)

                    End If

                Next nCnt
            End If

        Catch oException As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sErrDetails)
            LogError(oException, Err.Number, Err.Description, oException.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErrDetails, False)

        End Try
    End Sub
    ''' <summary>
    ''' Recurses depth-first: each record naming sParentName as parent is counted, its share of the
    ''' parent's total is summed, and its own children are visited one level deeper.
    ''' </summary>
    Private Shared Sub PrintSublist(ByVal tParent As structProfile, ByVal sParentName As String, ByVal nLevel As Integer)
        Dim dPercent As Double
        Dim nCnt As Integer
        Dim nCntSub As Integer
        Dim sEventName As String
        Dim sIndent As String

        ' Takes nLevel spaces from a 20-space string, so level 3 gives three spaces and indent
        ' stops growing past 20.
        sIndent = Left("                    ", nLevel)

        For nCnt = 0 To slResults.Count - 1

            Dim tSub As structProfile = DirectCast(slResults.GetByIndex(nCnt), structProfile)

            If tSub.sParentName = sParentName Then
                nCntSub += 1
                sEventName = tSub.sEventName
                ' For a parent total of 4 s with children of 1 s and 2 s this sums 0.25 + 0.5 =
                ' 0.75; a zero parent total gives an infinite or NaN result under Double division.
                dPercent = dPercent + (tSub.dTotalTime / tParent.dTotalTime)
                ' Passes the child's event name, not its key, since that is what grandchildren
                ' stored as their parent.
                PrintSublist(tSub, sEventName, nLevel + 1)
            End If
        Next nCnt

    End Sub

End Class
