Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

' The program has one main window and one of each global: the tests share one start and run in turn.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program started once for the tests, as My.Application starts it: its main window
''' (mdiMain) is shown, and its Load makes the launcher. The program folder is this test folder,
''' where the program's exe and libraries are built, laid out as the build lays out out/: Dlls\ is
''' this folder (with the libraries of out/Dlls this test does not reference), Plugins\ and the
''' other read-only folders are out's, and the folders the program writes (the databases, the
''' profiles, the made data) are fresh copies of out's, with the example profile as the build makes it.
''' </summary>
Friend Module Program
    Friend ReadOnly msDir As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
    Private ReadOnly msOut As String = Path.GetFullPath(Path.Combine(msDir, "..", "..", "..", "..", "out"))
    Private moMain As IxvoNix.mdiMain

    Private Sub Link(ByVal sTarget As String, ByVal sLink As String)
        If Directory.Exists(sLink) OrElse File.Exists(sLink) Then Exit Sub
        Using oLink As Process = Process.Start(New ProcessStartInfo("ln", "-s """ & sTarget & """ """ & sLink & """") With {.UseShellExecute = False})
            oLink.WaitForExit()
        End Using
    End Sub

    Friend Sub CopyFolder(ByVal sFrom As String, ByVal sTo As String)
        Directory.CreateDirectory(sTo)
        For Each sFile As String In Directory.GetFiles(sFrom)
            File.Copy(sFile, Path.Combine(sTo, Path.GetFileName(sFile)), True)
        Next
        For Each sSub As String In Directory.GetDirectories(sFrom)
            CopyFolder(sSub, Path.Combine(sTo, Path.GetFileName(sSub)))
        Next
    End Sub

    Private Sub LayOut()
        For Each sFile As String In Directory.GetFiles(Path.Combine(msOut, "Dlls"))
            Dim sTo As String = Path.Combine(msDir, Path.GetFileName(sFile))
            ' A data file the build made anew replaces the copy of an earlier run (an assembly in use is kept).
            If Not File.Exists(sTo) OrElse (Path.GetExtension(sFile) <> ".dll" AndAlso File.GetLastWriteTimeUtc(sFile) > File.GetLastWriteTimeUtc(sTo)) Then File.Copy(sFile, sTo, True)
        Next
        Link(msDir, Path.Combine(msDir, "Dlls"))
        For Each sFolder As String In {"Plugins", "SDK", "Bitmaps", "Textures"}
            If Directory.Exists(Path.Combine(msOut, sFolder)) Then Link(Path.Combine(msOut, sFolder), Path.Combine(msDir, sFolder))
        Next
        For Each sFolder As String In {"Database", "PROFILES", "Data", "Lists", "Brokerage", "Results", "VBA", "TradeScope", "EasySetups", Path.Combine("..", "OmniData"), "ChartTemplates"}
            If Directory.Exists(Path.Combine(msDir, sFolder)) Then Directory.Delete(Path.Combine(msDir, sFolder), True)
            If Directory.Exists(Path.Combine(msOut, sFolder)) Then CopyFolder(Path.Combine(msOut, sFolder), Path.Combine(msDir, sFolder))
        Next
        File.Copy(Path.Combine(msDir, "ExampleProfile.vtp"), Path.Combine(msDir, "PROFILES", "Default.vtp"), True)
        Directory.CreateDirectory(Path.Combine(msDir, "VBA", "Indicators"))
        ' A user's indicator script, there before the start.
        File.WriteAllText(Path.Combine(msDir, "VBA", "Indicators", "StartRange.txt"), "#Indicator" & vbCrLf & "Return High - Low" & vbCrLf)
        If File.Exists(Path.Combine(msOut, "Patterns.otd")) Then File.Copy(Path.Combine(msOut, "Patterns.otd"), Path.Combine(msDir, "Patterns.otd"), True)
        ' The settings start fresh, as on a new installation (the example profile opens).
        File.Delete(Path.Combine(msDir, "VelmeVik.otd"))
        File.Delete(Path.Combine(msDir, "VelmeVik.Log"))
    End Sub

    ''' <summary>The profile's symbols and the titles of the chart windows, the indicators offered, right after the start.</summary>
    Friend masStartSymbols() As String, masStartCharts() As String, masStartIndicators() As String

    ''' <summary>The running program's main window (started on first use).</summary>
    Friend Function Main() As IxvoNix.mdiMain
        If moMain Is Nothing Then
            LayOut()
            ' Errors are logged, not shown (a message box would wait for a user); the tests read the log.
            modOTError.SilentReport = True
            moMain = New IxvoNix.mdiMain
            moMain.Show()
            WaitFor(Function() moMain.Visible AndAlso Not goWorld Is Nothing)
            ' What the start showed, before other tests change the profile or close its charts.
            Dim atSymbols() As tSymbol = Nothing
            Dim nSymbols As Integer = goWorld.GetAllSymbols(atSymbols)
            masStartSymbols = If(atSymbols, New tSymbol() {}).Take(nSymbols).Select(Function(t) t.sSymbol).ToArray()
            masStartCharts = OpenForms(Of IxvoNix.frmDirectX)().Where(Function(f) Not TypeOf f Is IxvoNix.mdiMain AndAlso f.Visible).Select(Function(f) f.Text).ToArray()
            masStartIndicators = VTVotingEngine110.modSDK.gcolAllIndicators.Keys.Cast(Of String)().ToArray()
        End If
        Return moMain
    End Function

    ''' <summary>The object behind the main window's menus (goConverted), as the launcher made it.</summary>
    Friend Function Converted() As VTVelmeVikDLL110.CVTMain
        Dim oField As Reflection.FieldInfo = GetType(IxvoNix.mdiMain).Assembly.GetType("IxvoNix.modMain").GetField("goConverted")
        Return CType(oField.GetValue(Nothing), VTVelmeVikDLL110.CVTMain)
    End Function

    ''' <summary>The window events and timers run until the condition holds (10 s at most).</summary>
    Friend Function WaitFor(ByVal oCondition As Func(Of Boolean), Optional ByVal nSeconds As Integer = 10) As Boolean
        Dim dEnd As Date = Now.AddSeconds(nSeconds)
        Do
            Application.DoEvents()
            If oCondition() Then Return True
            Threading.Thread.Sleep(20)
        Loop While Now < dEnd
        Return oCondition()
    End Function

    ''' <summary>A command of mdiMain's menus or popups, by its name.</summary>
    Friend Function Item(ByVal sName As String) As ToolStripItem
        Dim oProperty As Reflection.PropertyInfo = GetType(IxvoNix.mdiMain).GetProperty(sName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
        Return CType(oProperty.GetValue(Program.Main()), ToolStripItem)
    End Function

    ''' <summary>The window's control of that name, at any depth.</summary>
    Friend Function Ctl(ByVal oForm As Form, ByVal sName As String) As Control
        Return oForm.Controls.Find(sName, True).Single()
    End Function

    ''' <summary>The control's controls, at any depth.</summary>
    Friend Function Controls(ByVal oParent As Control) As IEnumerable(Of Control)
        Return oParent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Controls(c)))
    End Function

    ''' <summary>
    ''' Closes the window, answering OK to a question its closing asks: the Trade Throttle's, in the
    ''' exchange's session where its orders fill, whether the choke goes on managing their positions.
    ''' </summary>
    Friend Sub CloseWindow(ByVal oWindow As Form)
        Dim oAnswer As Timer = WhenShown(Function(f) f IsNot oWindow AndAlso f.Modal, Sub(f) f.DialogResult = DialogResult.OK)
        oWindow.Close()
        oAnswer.Dispose()
    End Sub

    ''' <summary>The open windows of a type.</summary>
    Friend Function OpenForms(Of T As Form)() As List(Of T)
        Return Application.OpenForms.OfType(Of T)().ToList()
    End Function

    ''' <summary>
    ''' A menu command chosen while the window it opens is modal: the window found once shown (not
    ''' the main or a chart window) is handed to oSeen and closed. Returns the window seen (Nothing
    ''' when none showed).
    ''' </summary>
    Friend Function ChooseWithDialog(Of T As Form)(ByVal oItem As ToolStripItem, Optional ByVal oSeen As Action(Of T) = Nothing) As T
        Dim oFound As T = Nothing
        Dim oTimer As New Timer With {.Interval = 100}
        Dim nTicks As Integer
        AddHandler oTimer.Tick, Sub()
                                    nTicks += 1
                                    For Each oForm As T In OpenForms(Of T)()
                                        If oForm.Visible AndAlso Not TypeOf oForm Is IxvoNix.frmDirectX Then
                                            oTimer.Stop()
                                            oFound = oForm
                                            If Not oSeen Is Nothing Then oSeen(oForm)
                                            CloseWindow(oForm)
                                            Exit Sub
                                        End If
                                    Next
                                    If nTicks > 150 Then oTimer.Stop()
                                End Sub
        oTimer.Start()
        oItem.PerformClick()
        WaitFor(Function() Not oFound Is Nothing, 3)
        oTimer.Dispose()
        Return oFound
    End Function

    ''' <summary>The next visible window whose title fits (a dialog in its own message loop) is handed to fnFill.</summary>
    Friend Function WhenShown(ByVal fnFits As Func(Of Form, Boolean), ByVal fnFill As Action(Of Form), Optional ByVal bRepeat As Boolean = False) As Timer
        Dim oTimer As New Timer With {.Interval = 50}
        AddHandler oTimer.Tick, Sub()
                                    Dim oForm As Form = OpenForms(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso fnFits(f))
                                    If oForm Is Nothing Then Exit Sub
                                    If Not bRepeat Then oTimer.Dispose()
                                    fnFill(oForm)
                                End Sub
        oTimer.Start()
        Return oTimer
    End Function

    Friend Function ErrorLog() As String
        Dim sLog As String = Path.Combine(msDir, "VelmeVik.Log")
        Return If(File.Exists(sLog), File.ReadAllText(sLog), "")
    End Function

    ''' <summary>The errors the program logged (their "Error n: ..." lines).</summary>
    Friend Function LoggedErrors() As String
        Return String.Join(vbLf, ErrorLog().Split(ControlChars.Lf).Where(Function(s) Text.RegularExpressions.Regex.IsMatch(s, "Error -?\d+:")))
    End Function
End Module
