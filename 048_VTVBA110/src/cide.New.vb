Imports System.Collections.Generic
Imports VelnoMex

Partial Public Class CIDE

    ''' <summary>
    ''' The program's script IDE and compiler: it becomes goIDE, makes the (hidden) IDE window and
    ''' sends Trace output and the scripts' DebugMsg to its debug tab, which starts the script
    ''' language's run-time. The compile statistics stand in VBA\Temp.
    ''' </summary>
    Public Sub New()
        mcolVBCompilers = New SortedList(Of String, CVBCompiler)
        mcolNotify = New SortedList(Of Integer, IOTVBAScriptNotify)
        mcolCompileNotification = New System.Collections.Hashtable
        moHashNameLineTable = New Dictionary(Of String, SortedList(Of Integer, Integer))
        mcolProjectsCleanup = New Specialized.StringCollection
        mcolCompiledDlls = New HashSet(Of String)
        msStatsFile = modAppUtils.UserAppPath & VBA_DIRECTORY & VBA_TEMPDIRECTORY & "\VBAStats.ini"
        goIDE = Me
        mfrmIDE = New frmIDE
        moListener = New CListener(mfrmIDE)
        Trace.Listeners.Add(moListener)
        VTLanguage110._modMain._Initialize(moListener)
    End Sub

    ''' <summary>Stops sending Trace output to the IDE window.</summary>
    Private Sub _Terminate()
        Trace.Listeners.Remove(moListener)
    End Sub

    ''' <summary>
    ''' The errors of a build's error text, one per line that names its file ("FileName: x.txt;
    ''' Line: n; description"); other lines are left out.
    ''' </summary>
    Public Shared Function GetFailedFileVBAErrorMsg(ByVal sErrorString As String) As VBAErrorMsg()
        Dim colErrors As New List(Of VBAErrorMsg)

        If sErrorString Is Nothing Then Return colErrors.ToArray()
        For Each sLine As String In sErrorString.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim asItems() As String = sLine.Split(New String() {sERRORITEMSEP}, 3, StringSplitOptions.None)
            If asItems.Length < 3 OrElse Not asItems(0).Trim().StartsWith(sERRORFILENAME & sERRORVALUESEP) OrElse Not asItems(1).Trim().StartsWith(sERRORLINE & sERRORVALUESEP) Then Continue For

            Dim tError As New VBAErrorMsg
            tError.sName = asItems(0).Trim().Substring(sERRORFILENAME.Length + sERRORVALUESEP.Length).Trim()
            Integer.TryParse(asItems(1).Trim().Substring(sERRORLINE.Length + sERRORVALUESEP.Length).Trim(), tError.nLine)
            tError.sDescription = asItems(2).Trim()
            colErrors.Add(tError)
        Next
        Return colErrors.ToArray()
    End Function

    ''' <summary>
    ''' True when both name the same folder or file, whichever separators they are written with
    ''' (under Mono a folder listing joins with "/" what the code joins with "\").
    ''' </summary>
    Friend Shared Function IsSamePath(ByVal sPath1 As String, ByVal sPath2 As String) As Boolean
        Return String.Equals(IO.Path.GetFullPath(sPath1), IO.Path.GetFullPath(sPath2), StringComparison.OrdinalIgnoreCase)
    End Function

End Class
