Imports System.IO

''' <summary>
''' Notes each start in RestartTarget.starts beside the program, then runs until it is closed.
''' </summary>
Module Program
    Sub Main()
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RestartTarget.starts"), Process.GetCurrentProcess().Id & Environment.NewLine)
        Threading.Thread.Sleep(120000)
    End Sub
End Module
