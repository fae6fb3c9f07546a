' Writes timestamped, level-filtered trace lines to a single text file. InitializeTracing must run
' first: it builds the level switch, moves any existing file of that name into the Logs folder
' under AppPath, and attaches one text listener to a trace source. Each Trace method then checks
' the switch and writes straight to that listener, flushing after every line. Every method catches
' only the exceptions that modOTError.FilterNativeException accepts, and hands the stack trace
' plus the native details it supplies to modOTError.LogError.
Option Explicit On
Option Infer Off

Imports System
Imports System.IO
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports ZenveLor


Public Class CTracing


    Public Const LOCK_TIMEOUT As Integer = 10000

    ''' <summary>
    ''' Both fields stay Nothing until InitializeTracing runs; the other methods use them without a
    ''' check, so calling them earlier raises an exception that only the filter decides about.
    ''' </summary>
    Private gtsTracingSwitch As TraceSwitch
    Private gtsTracingSource As TraceSource

    Public Sub InitializeTracing(ByVal sName As String, ByVal sDescription As String, ByVal sFile As String)
        Dim sNativeInfo As String = String.Empty

        Try
            ' A second call returns here, keeping the first file and switch and ignoring the new
            ' arguments.
            If Not (gtsTracingSource Is Nothing) Then
                Exit Sub
            End If

            gtsTracingSwitch = New TraceSwitch(sName, sDescription)

            ' Moves the previous log aside so the new listener starts an empty file, e.g.
            ' Trace.log last written at 09:05:03 becomes Logs\Trace_<yyMMdd>_090503.txt; the Logs
            ' folder must already exist or File.Move throws.
            If File.Exists(sFile) Then
                File.Move(sFile, AppPath & "\Logs\" & System.IO.Path.GetFileNameWithoutExtension(sFile) & File.GetLastWriteTime(sFile).ToString("_yyMMdd_HHmmss") & ".txt")
            End If

            gtsTracingSource = New TraceSource(sName)
            ' Clearing removes the default listener so output goes only to the file, which the
            ' Trace methods then reach as listener index 0.
            gtsTracingSource.Listeners.Clear()
            gtsTracingSource.Listeners.Add(New TextWriterTraceListener(sFile, sName))

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Function TraceEnabled() As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            ' TraceSwitch levels are cumulative, so this is True for every level except Off.
            TraceEnabled = gtsTracingSwitch.TraceError OrElse gtsTracingSwitch.TraceWarning OrElse _
                     gtsTracingSwitch.TraceInfo OrElse gtsTracingSwitch.TraceVerbose

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Function TraceVerboseEnabled() As Boolean
        Dim sNativeInfo As String = String.Empty

        Try
            ' True only when the switch is at its highest level, Verbose.
            TraceVerboseEnabled = gtsTracingSwitch.TraceVerbose

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Function

    Public Sub TraceError(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Writes at any level above Off; e.g. with level Info, TraceError, TraceWarning and
            ' TraceInfo write but TraceVerbose does not.
            If gtsTracingSwitch.TraceError OrElse gtsTracingSwitch.TraceWarning _
                     OrElse gtsTracingSwitch.TraceInfo OrElse gtsTracingSwitch.TraceVerbose Then
                ' Writing to the listener directly bypasses the TraceSource's own filtering, so
                ' the switch test above is the only gate; the line reads as the current local
                ' time, a colon, then the formatted message.
                gtsTracingSource.Listeners(0).WriteLine(Date.Now.ToString + ": " + _
                    String.Format(sFormat, aoArg))
                ' Flushing per line keeps the file current if the process ends abruptly, at the
                ' cost of one disk write per call.
                gtsTracingSource.Listeners(0).Flush()
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Sub TraceWarning(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Skipped only when the level is Off or Error.
            If gtsTracingSwitch.TraceWarning OrElse gtsTracingSwitch.TraceInfo OrElse _
                gtsTracingSwitch.TraceVerbose Then
                gtsTracingSource.Listeners(0).WriteLine(Date.Now.ToString + ": " + _
                    String.Format(sFormat, aoArg))
                gtsTracingSource.Listeners(0).Flush()
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Sub TraceInfo(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Runs at Info or Verbose level.
            If gtsTracingSwitch.TraceInfo OrElse gtsTracingSwitch.TraceVerbose Then
                gtsTracingSource.Listeners(0).WriteLine(Date.Now.ToString + ": " + _
                    String.Format(sFormat, aoArg))
                gtsTracingSource.Listeners(0).Flush()
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

    Public Sub TraceVerbose(ByVal sFormat As String, ByVal ParamArray aoArg() As Object)
        Dim sNativeInfo As String = String.Empty

        Try
            ' Only the Verbose level enables this output.
            If gtsTracingSwitch.TraceVerbose Then
                gtsTracingSource.Listeners(0).WriteLine(Date.Now.ToString + ": " + _
                    String.Format(sFormat, aoArg))
                gtsTracingSource.Listeners(0).Flush()
            End If

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            Call modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try

    End Sub

End Class
