''' <summary>
''' Tracks, per event, the sources that have raised its processing priority.
''' </summary>
''' <remarks></remarks>
<ComClass("21CE84FB-ADBE-4CBC-8256-AE83A6E50534", "86535EEF-EF6D-486C-ABEB-5B0CAEA4668E")> _
Public Class CEventProcessingManager


#Region "Properties"



    'list of priority source
    Private Class EventPriority

        ''' <summary>
        ''' Uppercased names of the sources currently holding the event at high priority;
        ''' SetEventPriority stores each name at most once.
        ''' </summary>
        Public PrioritySources As New Specialized.StringCollection
    End Class
    'events
    Private moEventsPriority As Dictionary(Of Integer, EventPriority)
#End Region

#Region "Methods"

    ''' <summary>
    ''' Clears every event under the lock, so GetEventPriority afterwards returns Lowest for all of
    ''' them.
    ''' </summary>
    Public Sub Reset()

        Dim sSource As String = String.Empty
        Try

            ' Every method locks the dictionary itself, so no method's lookup-then-change sequence
            ' interleaves with another's.
            SyncLock moEventsPriority
                moEventsPriority.Clear()
            End SyncLock
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Drops the event and all its sources at once, unlike ResetEventPriority, which removes one
    ''' source; an unknown event is ignored.
    ''' </summary>
    Public Sub RemoveEvent(ByVal nEvent As Integer)
        Dim sSource As String = String.Empty
        Try

            SyncLock moEventsPriority
                If moEventsPriority.ContainsKey(nEvent) = True Then
                    moEventsPriority.Remove(nEvent)

                End If
            End SyncLock
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True when the source is newly recorded and False when it was already there; calls
    ''' from A, B, A give True, True, False with a count of 2.
    ''' </summary>
    Public Function SetEventPriority(ByVal sSource As String, ByVal nEvent As Integer) As Boolean
        Dim sFuncSource As String = String.Empty
        Try

            ' Uppercasing makes source names case-insensitive, so "grid" and "GRID" count as one
            ' source; sSource must not be Nothing.
            sSource = sSource.ToUpper()
            SyncLock moEventsPriority
                Dim hdl As EventPriority
                ' The first source for an event creates its entry, which is what makes
                ' GetEventPriority report Highest.
                If moEventsPriority.TryGetValue(nEvent, hdl) = False Then
                    hdl = New EventPriority
                    moEventsPriority.Add(nEvent, hdl)
                Else
                    If hdl.PrioritySources.Contains(sSource) = True Then
                        Return False
                    End If
                End If
                hdl.PrioritySources.Add(sSource)
                ZenveLor.modOTError.TraceVerbose("SetEventPriority from " & sSource & ": Count = " & hdl.PrioritySources.Count)
                Return True
            End SyncLock
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFuncSource)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFuncSource, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns True only when this call removed the event's last source and with it the event; with
    ''' sources A and B, resetting A gives False, then B gives True.
    ''' </summary>
    Public Function ResetEventPriority(ByVal sSource As String, ByVal nEvent As Integer) As Boolean
        Dim sFuncSource As String = String.Empty
        Try

            sSource = sSource.ToUpper()
            SyncLock moEventsPriority
                Dim hdl As EventPriority
                If moEventsPriority.TryGetValue(nEvent, hdl) = True Then
                    If hdl.PrioritySources.Contains(sSource) = True Then
                        hdl.PrioritySources.Remove(sSource)
                    End If
                    ' Checked whether or not the source was present, so an unknown source on an
                    ' event that still has other sources returns False.
                    If hdl.PrioritySources.Count = 0 Then
                        moEventsPriority.Remove(nEvent)
                        ZenveLor.modOTError.TraceVerbose("ResetEventPriority from " & sSource & ": Event removed, Total Events=" & moEventsPriority.Count)
                        Return True
                    End If
                    ZenveLor.modOTError.TraceVerbose("ResetEventPriority from " & sSource & ": Event kept with priority, Sources Count = " & hdl.PrioritySources.Count & ", Total Events=" & moEventsPriority.Count)
                    Return False
                End If
                ' For an event with no entry, the function leaves the lock without assigning a
                ' result and returns False.
                ZenveLor.modOTError.TraceVerbose("ResetEventPriority from " & sSource & ": Event not found !!!, Total Events=" & moEventsPriority.Count)
            End SyncLock
        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sFuncSource)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sFuncSource, False)
        End Try

    End Function

    Public Function GetEventPriority(ByVal nEvent As Integer) As ZenveLor.enuEventPriority
        Dim sSource As String = String.Empty
        Try

            SyncLock moEventsPriority
                If moEventsPriority.ContainsKey(nEvent) = False Then
                    Return ZenveLor.enuEventPriority.enuPriorityLowest
                End If
                ' Priority has only two values: any entry, whatever its source count, means
                ' Highest.
                Return ZenveLor.enuEventPriority.enuPriorityHighest
            End SyncLock

        Catch ex As Exception When ZenveLor.modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sSource)
            ZenveLor.modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sSource, False)
        End Try

    End Function
#End Region


End Class
