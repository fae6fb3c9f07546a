' Wraps one shared EventLog so the program can write informational, warning, error and custom
' entries from format strings. Initialize must run first: it builds the shared EventLog and
' registers the source when the log or the source is missing. Every write echoes the formatted
' text to the console before writing the entry, and a failure in either step goes to
' HandleLogException instead of the caller. Terminate removes the source registration. All state
' is Shared, so one source, log and machine serve the whole process.
Option Strict On
Option Explicit On

Imports ZenveLor.modOTError
Imports System
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Runtime.InteropServices

''' <summary>
''' Manages the log and provides application specific meanings for fields
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CEventLog
  ''' <summary>
  ''' Created once by Initialize; every Log routine writes through it, and HandleLogException clears
  ''' the log through it.
  ''' </summary>
  Private Shared moLog As EventLog
  Private Shared msSource As String
  Private Shared msLogName As String
  Private Shared msMachineName As String

  Public Shared Sub Initialize(sSource As String, sLogName As String, sMachineName As String)
    Dim sNativeInfo As String = String.Empty
    Try
      ' Only the first call takes effect; later calls return here even with different arguments,
      ' and because Terminate leaves moLog set, this still holds after Terminate.
      If moLog IsNot Nothing Then Exit Sub

      ' An empty machine name becomes ".", which EventLog takes as the local machine.
      If sMachineName.Length = 0 Then sMachineName = "."

      moLog = New EventLog(sLogName, sMachineName, sSource)
      msSource = sSource
      msLogName = sLogName
      msMachineName = sMachineName

      ' Registers the source against the log when either is missing; creating an event source
      ' normally needs administrative rights.
      If Not EventLog.Exists(msLogName, msMachineName) Or Not EventLog.SourceExists(msSource, msMachineName) Then
        EventLog.CreateEventSource(msSource, msLogName, msMachineName)
      End If

      Exit Sub
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Shared Sub Terminate()
    Dim sNativeInfo As String = String.Empty
    Try
      ' Removes only the source registration; the log and its entries stay.
      If EventLog.SourceExists(msSource, msMachineName) Then EventLog.DeleteEventSource(msSource, msMachineName)

      Exit Sub
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Shared Sub LogInfo(sFormat As String, ParamArray aoArg() As Object)
    Dim sNativeInfo As String = String.Empty
    Try
      Try
        ' The console echo uses the same format and arguments, so a bad format string fails here
        ' and no entry is attempted.
        Console.WriteLine(sFormat, aoArg)
        Dim sMsg As String
        sMsg = String.Format(sFormat, aoArg)
        ' Writes through moLog, so Initialize must have set the source, log and machine first.
        moLog.WriteEntry(sMsg, EventLogEntryType.Information)
      Catch e As Exception
        ' Write failures stop here and are not rethrown; if Initialize never ran, the null moLog
        ' error is absorbed and only the console line appears.
        HandleLogException(e)
      End Try
      ' The outer handler sees only exceptions thrown by HandleLogException itself, since the
      ' inner Catch takes everything else.
      Exit Sub
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Shared Sub LogWarning(sFormat As String, ParamArray aoArg() As Object)
    Dim sNativeInfo As String = String.Empty
    Try
      Try
        Console.WriteLine(sFormat, aoArg)
        Dim sMsg As String
        sMsg = String.Format(sFormat, aoArg)
        moLog.WriteEntry(sMsg, EventLogEntryType.Warning)
      Catch e As Exception
        HandleLogException(e)
      End Try
      Exit Sub
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  Public Shared Sub LogAppError(sFormat As String, nCategory As enuEventCategory, nEventID As Integer, ParamArray aoArg() As Object)
    Dim sNativeInfo As String = String.Empty
    Try
      Try
        Console.WriteLine(sFormat, aoArg)
        Dim sMsg As String
        sMsg = String.Format(sFormat, aoArg)
        ' WriteEntry takes the category as Short; a category outside that range throws and the
        ' entry is dropped through the inner handler.
        moLog.WriteEntry(sMsg, EventLogEntryType.Error, nEventID, CShort(nCategory))
      Catch e As Exception
        HandleLogException(e)
      End Try
      Exit Sub
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' Same as the overload above, and also attaches abyRawData as the entry's binary data.
  ''' </summary>
  Public Shared Sub LogAppError(sFormat As String, nCategory As enuEventCategory, nEventID As Integer, abyRawData() As Byte, ParamArray aoArg() As Object)
    Dim sNativeInfo As String = String.Empty
    Try
      Try
        Console.WriteLine(sFormat, aoArg)
        Dim sMsg As String
        sMsg = String.Format(sFormat, aoArg)
        moLog.WriteEntry(sMsg, EventLogEntryType.Error, nEventID, CShort(nCategory), abyRawData)
      Catch e As Exception
        HandleLogException(e)
      End Try
      Exit Sub
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub

  ''' <summary>
  ''' General form: the caller picks the entry type as well as category, event ID and raw data.
  ''' </summary>
  Public Shared Sub LogEntry(sFormat As String, nType As EventLogEntryType, nCategory As enuEventCategory, nEventID As Integer, _
                      abyRawData() As Byte, ParamArray aoArg() As Object)
    Dim sNativeInfo As String = String.Empty
    Try
      Try
        Console.WriteLine(sFormat, aoArg)
        Dim sMsg As String
        sMsg = String.Format(sFormat, aoArg)
        moLog.WriteEntry(sMsg, nType, nEventID, CShort(nCategory), abyRawData)
      Catch e As Exception
        HandleLogException(e)
      End Try
      Exit Sub
    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
    End Try
  End Sub
  Private Shared Sub HandleLogException(e As Exception)
    ' The failure is recognised by the end of its message text; on a full log the whole log is
    ' cleared, and the entry that failed is not written again.
    If e.Message.EndsWith("log file is full") Then
      moLog.Clear()
    End If
  End Sub

End Class
