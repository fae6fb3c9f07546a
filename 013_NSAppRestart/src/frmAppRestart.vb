' Restarts the program named by the /AppExe switch. When the form is first shown, it waits, closes
' each running copy of that program, starts it again and closes itself. ProcessesByName finds the
' running copies. Problems are appended through Log to NSAppRestart.log beside this program, and
' that log is deleted at the start of each run. A failure before the restart shows a message box
' and is logged, and the outer Finally closes the form in every case.
Imports System
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading

Public Class frmAppRestart

  Private Sub frmAppRestart_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
    Dim sErrContext As String = String.Empty

    Try
      Dim sAppFullPath As String = String.Empty
      ' "N/A" stays in the error caption and message if the failure comes before the path is read.
      Dim sAppFileName As String = "N/A"
      Dim sSuccess As Boolean
      Dim procs() As Diagnostics.Process
      Dim res As Boolean
      Dim ex As System.Exception

      Try
        If File.Exists(Application.StartupPath & "\NSAppRestart.log") Then File.Delete(Application.StartupPath & "\NSAppRestart.log")

        sSuccess = CCommandLine.CommandLineString("/AppExe", sAppFullPath)
        If Not (sSuccess) Then Throw New Exception("Application to restart not specified in the command line.")

        sAppFileName = Path.GetFileNameWithoutExtension(sAppFullPath)
        Me.Text = "Restart " & sAppFileName

        Me.lblRestartApp.Text = "Restarting " & sAppFileName & "..."
        ' DoEvents lets the new title and label paint before the blocking sleep and waits below.
        Application.DoEvents()

        If Not File.Exists(sAppFullPath) Then Throw New Exception("Can't find " & sAppFullPath)

        'wait before closing the application
        Threading.Thread.Sleep(5000)

        'close app at sAppFullPath
        procs = ProcessesByName(sAppFileName)
        For Each proc As System.Diagnostics.Process In procs
          Try
            ' A copy that is not responding skips the polite close and is killed in the Finally.
            If proc.Responding Then
              res = proc.CloseMainWindow()
              If res Then
                ' The wait goes only up to 10 seconds; a copy still running afterwards is killed
                ' below.
                proc.WaitForExit(10000)
              End If
            End If
          Catch ex
            Log(ex.ToString)
          Finally
            Try
              ' This runs even after a failed close, so every matched copy is gone before the
              ' restart.
              If Not (proc.HasExited) Then proc.Kill()
            Catch ex
              Log(ex.ToString)
            End Try
          End Try
        Next

        'restart app
        Shell(ControlChars.Quote & sAppFullPath & ControlChars.Quote, AppWinStyle.NormalFocus)

        ' Exit Sub inside Try still runs the Finally, so the form also closes after a successful
        ' restart.
        Exit Sub

      Catch ex
        MessageBox.Show("Failed to restart " & sAppFileName & ": " & ex.Message, sAppFileName & " Restart Error")
        Log(ex.ToString)

        Exit Sub
      Finally
        Me.Close()
      End Try

    Catch exNative As Exception When FilterNativeException(Marshal.GetExceptionPointers, sErrContext)
      LogError(exNative, Err.Number, Err.Description, exNative.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sErrContext, True)
    End Try
  End Sub

  ''' <summary>
  ''' The processes of the program named sAppFileName. Under Mono a managed program's process is
  ''' named after the runtime, so those whose command line runs sAppFileName.exe are added.
  ''' </summary>
  Private Shared Function ProcessesByName(ByVal sAppFileName As String) As Diagnostics.Process()
    ' The list starts with the processes whose name matches. Matches found through /proc below are
    ' added to it, so one process can appear twice.
    Dim colProcs As New List(Of Diagnostics.Process)(Process.GetProcessesByName(sAppFileName))

    For Each proc As Diagnostics.Process In Process.GetProcesses()
      Try
        ' /proc/<id>/cmdline holds the arguments separated by NUL characters.
        For Each sArg As String In File.ReadAllText("/proc/" & proc.Id & "/cmdline").Split(ControlChars.NullChar)
          If sArg.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then
            If String.Compare(Path.GetFileNameWithoutExtension(sArg), sAppFileName, True) = 0 Then colProcs.Add(proc)
            ' Only the first argument ending in .exe is checked, which is the managed program the
            ' runtime was asked to run.
            Exit For
          End If
        Next
      Catch ex As IOException
        ' No command line to read (not Linux, or the process has ended).
      End Try
    Next

    Return colProcs.ToArray()
  End Function

  Private Sub Log(ByVal sEntry As String)
    ' The log is opened in append mode, so each entry adds a timestamped, tab-separated line to
    ' the file for this run.
    Using ioLog As New StreamWriter(Application.StartupPath & "\NSAppRestart.log", True)
      ioLog.WriteLine(Date.Now.ToString & ControlChars.Tab & sEntry)
    End Using
  End Sub

End Class
