' Looks up switches written as /Name or /Name:value on the process command line and reports
' whether one is present or returns its value as a date, an integer or a string. Each public
' method gets the argument index from CommandLineSwitchInternal, reads the arguments again and
' keeps the text after the first colon. Parse errors raised inside a Try go to
' FilterNativeException.
Imports System.Runtime.InteropServices

Public Class CCommandLine

#Region "Public Methods"

  Public Shared Function CommandLineSwitchPresent(ByVal sSwitch As String) As Boolean
    Dim sErrContext As String = String.Empty

    Try
      ' CommandLineSwitchInternal never returns 0 because index 0 is skipped, so "> 0" means the
      ' same as "found".
      Return (CommandLineSwitchInternal(sSwitch) > 0)

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrContext)
      ' When the filter accepts the exception, it is logged and the function reaches its end
      ' without Return, so the caller gets False.
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrContext, False)
    End Try
  End Function

  Public Shared Function CommandLineDate(ByVal sSwitch As String, ByRef dDate As DateTime) As Boolean
    Dim sErrContext As String = String.Empty

    Try
      Dim sArgs() As String

      ' The 1900-01-01 default is set before the lookup, so a missing switch or a failed parse
      ' leaves dDate at this value.
      dDate = #1/1/1900#
      Dim i As Integer = CommandLineSwitchInternal(sSwitch)
      If (i < 0) Then Return False

      sArgs = Environment.GetCommandLineArgs
      ' Only the first colon separates name from value, so "/Start:2020-01-05 10:30" yields
      ' "2020-01-05 10:30" with its time colon intact. A switch given with no colon makes IndexOf
      ' return -1, and the whole argument, such as "/Start", is then parsed.
      dDate = DateTime.Parse(sArgs(i).Substring(sArgs(i).IndexOf(":") + 1))

      Return True

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrContext)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrContext, False)
    End Try
  End Function

  Public Shared Function CommandLineInteger(ByVal sSwitch As String, ByRef nVal As Integer) As Boolean
    Dim sErrContext As String = String.Empty

    Try
      Dim sArgs() As String

      Dim i As Integer = CommandLineSwitchInternal(sSwitch)
      If (i < 0) Then Return False

      sArgs = Environment.GetCommandLineArgs
      nVal = Int32.Parse(sArgs(i).Substring(sArgs(i).IndexOf(":") + 1))

      Return True

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrContext)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrContext, False)
    End Try
  End Function

  Public Shared Function CommandLineString(ByVal sSwitch As String, ByRef sVal As String) As Boolean
    Dim sErrContext As String = String.Empty

    Try
      Dim sArgs() As String

      Dim i As Integer = CommandLineSwitchInternal(sSwitch)
      If (i < 0) Then Return False

      sArgs = Environment.GetCommandLineArgs
      ' For "/AppExe:C:\Apps\X.exe" the cut is at the first colon and the value is
      ' "C:\Apps\X.exe", keeping the drive colon.
      sVal = (sArgs(i).Substring(sArgs(i).IndexOf(":") + 1))

      Return True

    Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrContext)
      LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrContext, False)
    End Try
  End Function

#End Region

#Region "Private Methods"

  Private Shared Function CommandLineSwitchInternal(ByVal sSwitch As String) As Integer
    Dim iSwitch As Integer
    Dim sArgs() As String = Environment.GetCommandLineArgs
    Dim sActual As String

    ' The loop starts at 1 because element 0 of GetCommandLineArgs is the program itself.
    For i As Integer = 1 To sArgs.Length - 1
      iSwitch = sArgs(i).IndexOf(":")
      ' A colon at position 0 or no colon at all counts as a plain switch, and the whole argument
      ' is used as its name after trailing spaces are trimmed.
      If (iSwitch > 0) Then
        sActual = sArgs(i).Substring(0, iSwitch)
      Else
        sActual = sArgs(i).TrimEnd()
      End If

      ' The comparison ignores case, so "/appexe:x" matches "/AppExe", and the first matching
      ' argument wins.
      If (String.Compare(sActual, sSwitch, True) = 0) Then
        Return i
      End If
    Next

    Return -1
  End Function

#End Region

End Class
