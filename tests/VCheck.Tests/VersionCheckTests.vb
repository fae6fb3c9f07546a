' Each test gets its own program folder in the temp directory, holding Database, Dlls and Logs
' folders, a copy of the VCheck assembly under a random product name, three framework libraries,
' and a vtcln.ini listing versions that deliberately differ from the files. The fixture also adds
' an App Paths key for the product under HKEY_LOCAL_MACHINE and points
' VelnoMex.modAppUtils.AppPath at the folder. Most tests then show frmMain and read vtclnlog.txt
' from the folder root. Showing the form is enough to run the check, since the first test reads
' the log straight after LoadedForm. Dispose removes the key and the folder, so each run leaves
' nothing behind.
Imports System.IO
Imports System.Net
Imports System.Threading
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The version checker's jobs on a program folder made for each test: its Database\vtcln.ini,
''' a product that the App Paths key names, and the program files to compare.
''' </summary>
Public Class VersionCheckTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for every test, so every test gets a fresh folder and product
    ''' name and never sees another test's files.
    ''' </summary>
    Private ReadOnly msDir As String
    Private ReadOnly msProduct As String

    Public Sub New()
        msDir = Path.Combine(Path.GetTempPath(), "vcheck-" & Guid.NewGuid().ToString("N"))
        ' A random 8-hex-digit name such as "Product1a2b3c4d.exe" keeps this run's App Paths key
        ' apart from other runs, because the registry is shared by the whole machine.
        msProduct = "Product" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".exe"
        Directory.CreateDirectory(Path.Combine(msDir, "Database"))
        Directory.CreateDirectory(Path.Combine(msDir, "Dlls"))
        Directory.CreateDirectory(Path.Combine(msDir, "Logs"))
        ' The product and two libraries with the versions their assemblies carry.
        File.Copy(GetType(VCheck.frmMain).Assembly.Location, Path.Combine(msDir, msProduct))
        File.Copy(GetType(Uri).Assembly.Location, Path.Combine(msDir, "Dlls", "System.dll"))
        File.Copy(GetType(System.Xml.XmlDocument).Assembly.Location, Path.Combine(msDir, "Dlls", "System.Xml.dll"))
        File.Copy(GetType(System.Linq.Enumerable).Assembly.Location, Path.Combine(msDir, "Dlls", "System.Core.dll"))
        File.WriteAllText(Path.Combine(msDir, "Database", "vtcln.ini"), String.Join(vbCrLf, New String() {
            "[GENERAL]", "PRODUCT=" & msProduct, "ProductName=VelmeVik", "ProjectINI=Database\VTWeb.INI",
            "[VTDIR]", msProduct & "=99.9.9.9", "Missing.exe=1.0.0.0",
            "[VTDIRDlls]", "System.dll=2.0.0.0", "System.Xml.dll=9.0.0.0", "System.Core.dll=4.0.0.1"}))
        ' The Path value points at the program folder, tying the product name in vtcln.ini to this
        ' folder.
        Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & msProduct)
            oKey.SetValue("Path", msDir)
        End Using
        VelnoMex.modAppUtils.AppPath = msDir
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Passing False means a key that is already gone raises no exception.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\" & msProduct, False)
        Try
            ' A file still held open in the folder raises IOException. The catch ignores it so
            ' that clean-up can't fail a test that has already passed.
            Directory.Delete(msDir, True)
        Catch ex As IOException
        End Try
    End Sub

    Private Function LoadedForm() As VCheck.frmMain
        Dim oForm As New VCheck.frmMain()
        ' Show raises the form's Load and DoEvents pumps the pending messages, so the check has
        ' written the log before the caller reads it.
        oForm.Show()
        Application.DoEvents()
        Return oForm
    End Function

    Private ReadOnly Property LogText() As String
        Get
            Return File.ReadAllText(Path.Combine(msDir, "vtclnlog.txt"))
        End Get
    End Property

    <Fact>
    Public Sub StartComparesTheListedVersionsAndListsProcesses()
        Dim oForm As VCheck.frmMain = LoadedForm()
        Try
            Dim sLog As String = LogText
            Assert.Contains("Version Check Log for VelmeVik", sLog)
            Assert.Matches("\*error\*\s+" & msProduct.Replace(".", "\.") & "\s+11\.0\.0\.0\s+99\.9\.9\.9", sLog)
            Assert.Matches("\*error\*\s+Missing\.exe\s+N/A", sLog)
            Assert.Matches("newer:\s+System\.dll\s+4\.", sLog)
            Assert.Matches("\*error\*\s+System\.Xml\.dll\s+4\.", sLog)
            ' Older only in the last part of the version.
            Assert.Matches("\*error\*\s+System\.Core\.dll\s+4\.0\.0\.0\s", sLog)
            Assert.Contains("Currently running processes", sLog)
            ' The process list should include a process named mono, such as the one that runs
            ' these tests.
            Assert.Contains("mono", sLog)
            ' All three buttons are expected to be enabled once the check has finished.
            Assert.True(oForm.cmdSend.Enabled AndAlso oForm.cmdView.Enabled AndAlso oForm.cmdDupes.Enabled)
        Finally
            oForm.Close()
        End Try
    End Sub

    <Fact>
    Public Sub UpdateIniTakesTheVersionsFound()
        Dim oForm As VCheck.frmMain = LoadedForm()
        Try
            ' Ctrl+Shift+S shows the hidden Update INI button.
            GetType(Control).GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oForm, New Object() {New KeyEventArgs(Keys.S Or Keys.Shift Or Keys.Control)})
            Application.DoEvents()
            Assert.True(oForm.cmdUpdateINI.Visible)
            oForm.cmdUpdateINI.PerformClick()
            Dim sIni As String = File.ReadAllText(Path.Combine(msDir, "Database", "vtcln.ini"))
            Assert.Contains(msProduct & "=11.0.0.0", sIni)
            ' A file that was not found keeps its listed version.
            Assert.Contains("Missing.exe=1.0.0.0", sIni)
        Finally
            oForm.Close()
        End Try
    End Sub

    <Fact>
    Public Sub DuplicateSearchLogsEveryPlaceOfANameFoundTwice()
        Dim oForm As VCheck.frmMain = LoadedForm()
        Try
            Dim sRoot As String = Path.Combine(msDir, "Search")
            Directory.CreateDirectory(Path.Combine(sRoot, "a"))
            Directory.CreateDirectory(Path.Combine(sRoot, "b"))
            ' Empty files are enough here, because the search goes by file name only.
            File.WriteAllText(Path.Combine(sRoot, "a", "dao360.dll"), "")
            File.WriteAllText(Path.Combine(sRoot, "b", "dao360.dll"), "")
            File.WriteAllText(Path.Combine(sRoot, "b", "msado15.dll"), "")

            ' The search looks under sRoot for the listed names. dao360.dll sits in both a and b,
            ' while msado15.dll sits only in b.
            VCheck.modFindFiles.FindFiles(New String() {"dao360.dll", "msado15.dll"}, sRoot, oForm)

            Dim sLog As String = LogText
            Assert.Contains("Duplicate: dao360.dll", sLog)
            Assert.Contains(Path.Combine(sRoot, "a", "dao360.dll"), sLog)
            Assert.Contains(Path.Combine(sRoot, "b", "dao360.dll"), sLog)
            ' A name found in only one place must not be logged as a duplicate.
            Assert.DoesNotContain("Duplicate: msado15.dll", sLog)
        Finally
            oForm.Close()
        End Try
    End Sub

    ''' <summary>View Log opens the log in Notepad (here its stand-in, found in the current folder).</summary>
    <Fact>
    Public Sub ViewLogOpensTheLogInNotepad()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "notepad"), Path.Combine(msDir, "notepad"))
        Dim sCurrent As String = Environment.CurrentDirectory
        ' The form launches "notepad", so making the program folder current lets the copy placed
        ' there be the one that runs. The old directory is restored in Finally.
        Environment.CurrentDirectory = msDir
        Dim oForm As VCheck.frmMain = LoadedForm()
        Try
            oForm.cmdView.PerformClick()
            Dim oViewer As Process = Nothing
            ' Polls up to 50 times at 100 ms, about 5 seconds in all, for a process whose command
            ' line mentions the log.
            For nTry As Integer = 1 To 50
                oViewer = Process.GetProcesses().FirstOrDefault(Function(p) CommandLine(p).Contains("vtclnlog.txt"))
                If oViewer IsNot Nothing Then Exit For
                Thread.Sleep(100)
            Next
            Assert.NotNull(oViewer)
            Assert.Contains("notepad", CommandLine(oViewer))
            ' The viewer is killed so that it does not outlive the test.
            oViewer.Kill()
        Finally
            oForm.Close()
            Environment.CurrentDirectory = sCurrent
        End Try
    End Sub

    Private Shared Function CommandLine(ByVal oProcess As Process) As String
        Try
            ' On Linux, /proc/<pid>/cmdline separates the arguments with NUL characters, and these
            ' become spaces. A process that has exited or can't be read gives "" and so never
            ' matches.
            Return File.ReadAllText("/proc/" & oProcess.Id & "/cmdline").Replace(ChrW(0), " ")
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>Send posts the log, headed by the customer number, to the log server the product INI names.</summary>
    <Fact>
    Public Sub SendPostsTheLogToTheLogServer()
        Dim oListener As New HttpListener()
        ' Random.Next(20000) returns 0 to 19999, which puts the port between 20000 and 39999.
        Dim nPort As Integer = 20000 + New Random().Next(20000)
        oListener.Prefixes.Add("http://localhost:" & nPort & "/")
        oListener.Start()
        Dim sBody As String = Nothing
        Dim sPath As String = Nothing
        Dim oServer As New Thread(Sub()
                                      ' The thread serves exactly one request. It records the path
                                      ' and the body, then answers "OK".
                                      Dim oContext As HttpListenerContext = oListener.GetContext()
                                      sPath = oContext.Request.Url.AbsolutePath
                                      sBody = New StreamReader(oContext.Request.InputStream).ReadToEnd()
                                      Dim abAnswer() As Byte = Text.Encoding.ASCII.GetBytes("OK")
                                      oContext.Response.OutputStream.Write(abAnswer, 0, abAnswer.Length)
                                      oContext.Response.Close()
                                  End Sub)
        oServer.Start()
        ' vtcln.ini names Database\VTWeb.INI as ProjectINI, which is how the checker finds this
        ' LogServer address.
        File.WriteAllText(Path.Combine(msDir, "Database", "VTWeb.INI"), "[WEB]" & vbCrLf & "LogServer=http://localhost:" & nPort & vbCrLf)

        Dim oForm As VCheck.frmMain = LoadedForm()
        Try
            ' The Send dialog is modal: it is filled in and submitted once it shows.
            Dim oTimer As New System.Windows.Forms.Timer() With {.Interval = 200}
            AddHandler oTimer.Tick, Sub()
                                        For Each oOpen As Form In Application.OpenForms
                                            If oOpen.Name = "frmSendLog" Then
                                                ' The timer is stopped first so that a later tick
                                                ' cannot submit the dialog a second time.
                                                oTimer.Stop()
                                                ' Going through Object uses late binding, which
                                                ' reaches the dialog's controls by name without its
                                                ' type.
                                                Dim oDialog As Object = oOpen
                                                oDialog.txtCustNum.Text = "12345"
                                                oDialog.cmdSubmit.PerformClick()
                                                Exit For
                                            End If
                                        Next
                                    End Sub
            oTimer.Start()
            oForm.cmdSend.PerformClick()
            ' The server thread ends only after it has handled one request, so a Join that times
            ' out after 20 seconds means nothing was posted.
            Assert.True(oServer.Join(20000))
            Assert.Equal("/bin_Logging/vchecklog.asp", sPath)
            Assert.StartsWith("[CustNum:12345]", sBody)
            Assert.Contains("Version Check Log for VelmeVik", sBody)
        Finally
            oForm.Close()
            oListener.Close()
        End Try
    End Sub

    ''' <summary>
    ''' The REG section: each key's default value is logged as an entry and, with the version of the
    ''' file it names, as a version.
    ''' </summary>
    <Fact>
    Public Sub RegistryKeysAreLoggedWithTheirValuesAndVersions()
        Dim sAppPaths As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\"
        Dim sProductPath As String = Path.Combine(msDir, msProduct)
        Using oKey As RegistryKey = Registry.LocalMachine.OpenSubKey(sAppPaths & msProduct, True)
            ' An empty value name sets the key's default value, which is the value the REG section
            ' logs.
            oKey.SetValue("", sProductPath)
        End Using
        File.AppendAllText(Path.Combine(msDir, "Database", "vtcln.ini"), vbCrLf & "[REG]" & vbCrLf &
                           "Product=HKEY_LOCAL_MACHINE\" & sAppPaths & msProduct & "\" & vbCrLf)
        Dim oForm As VCheck.frmMain = LoadedForm()
        Try
            Dim sLog As String = LogText
            Dim sKey As String = Text.RegularExpressions.Regex.Escape("HKEY_LOCAL_MACHINE\" & sAppPaths & msProduct & "\")
            Dim sValue As String = Text.RegularExpressions.Regex.Escape(sProductPath)
            ' (?m) makes ^ and $ match at each line, and \r? accepts both CRLF and LF. The value
            ' follows on the next line after two tabs.
            Assert.Matches("(?m)^" & sKey & "\r?\n\t\t" & sValue & "\r?$", sLog)
            ' The second entry pairs the value with the version of the file it names, here the
            ' product's 11.0.0.0.
            Assert.Matches("Registry key " & sKey & "\r?\n\t\t" & sValue & " = 11\.0\.0\.0", sLog)
        Finally
            oForm.Close()
        End Try
    End Sub

    ''' <summary>A log server that answers with an empty body ends the post, which then returns "".</summary>
    <Fact>
    Public Sub PostEndsWhenTheServerAnswersNothing()
        Dim oListener As New HttpListener()
        Dim nPort As Integer = 20000 + New Random().Next(20000)
        oListener.Prefixes.Add("http://localhost:" & nPort & "/")
        oListener.Start()
        ' The server closes the response without writing a body.
        Dim oServer As New Thread(Sub() oListener.GetContext().Response.Close())
        oServer.Start()
        Dim sResult As String = Nothing
        ' PostData runs on a background thread, so if it hangs it cannot keep the test process
        ' alive. The Join below bounds the wait at 20 seconds.
        Dim oPost As New Thread(Sub()
                                    Dim oInet As New VelnoMex.CInet(10, False)
                                    sResult = oInet.PostData("http://localhost:" & nPort & "/bin_Logging/vchecklog.asp", New Collections.Specialized.NameValueCollection From {{"LogFile", "[CustNum:12345]"}})
                                End Sub) With {.IsBackground = True}
        oPost.Start()
        Try
            Assert.True(oPost.Join(20000), "PostData still waits for the answer")
            Assert.Equal("", sResult)
        Finally
            oListener.Close()
        End Try
    End Sub

    ''' <summary>
    ''' CIni's copy of a section from another settings database, linked for the copy: a section the
    ''' source holds is copied and reported so; a section it lacks copies nothing and is reported as
    ''' a failure.
    ''' </summary>
    <Fact>
    Public Sub CopyFromAnotherDatabaseReportsASectionThatCopiesNothing()
        Dim sSource As String = Path.Combine(msDir, "Database", "Source.otd")
        Dim sDest As String = Path.Combine(msDir, "Database", "Dest.otd")
        Using oSource As New VelnoMex.CIni(sSource)
            ' The source database gets one section, Colors, with Back=Blue.
            oSource.SaveData("Colors", "Back", "Blue")
        End Using
        ' Opening and disposing a CIni is what creates the empty destination file for DAO to open.
        Using oDest As New VelnoMex.CIni(sDest)
        End Using
        Dim oDB As DAO.Database = New DAO.DBEngine().OpenDatabase(sDest)
        Try
            ' Copying Colors succeeds, while Fonts, which the source lacks, must return False.
            Assert.True(New VelnoMex.CIni().CopyTableDataFromExternalDB(oDB, "Ini", sSource, "Colors"))
            Assert.False(New VelnoMex.CIni().CopyTableDataFromExternalDB(oDB, "Ini", sSource, "Fonts"))
        Finally
            ' The DAO handle is closed before CIni opens the same file again to read the copied
            ' value.
            oDB.Close()
        End Try
        Using oDest As New VelnoMex.CIni(sDest)
            Assert.Equal("Blue", oDest.LoadData("Colors", "Back", ""))
        End Using
    End Sub
End Class
