Imports System.IO

' The methods keep their settings, the licence and the error log in module globals, as the
' program has one of each: tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A program folder of the test's own: Dlls\ (this test folder's builds, as out\Dlls), the
''' error log, the settings file (VelmeVik.otd) and the profile's, as the program's start sets
''' them up for the trade methods.
''' </summary>
Friend Module ThrottleFolder
    Friend msDir As String
    Friend ReadOnly msBin As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)

    Friend Sub NewFolder()
        msDir = Path.Combine(Path.GetTempPath(), "throttle-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(msDir)
        Using oLink As Process = Process.Start(New ProcessStartInfo("ln", "-s """ & msBin & """ """ & Path.Combine(msDir, "Dlls") & """") With {.UseShellExecute = False})
            oLink.WaitForExit()
        End Using
        modAppUtils.AppPath = msDir
        Dim oBusy As New CBusy
        Call New CBaseLib().InitError(msDir, "Throttle.log", oBusy, oBusy)
        ' Errors are logged, not shown (a message box would wait for a user); the tests read the log.
        modOTError.SilentReport = True
        modUtilityMain.goGlobals = New CGlobals
        modUtilityMain.goGlobals.Utility = New CUtility
        modUtilityMain.goGlobals.goIni = New CIni(Path.Combine(msDir, "VelmeVik.otd"), "Ini")
        modUtilityMain.goProfileIni = New CIni(Path.Combine(msDir, "Profile.otd"), "Ini")
        ' The exchanges' trade periods (the switching interval counts their bars).
        Directory.CreateDirectory(Path.Combine(msDir, "Database"))
        File.Copy(Path.GetFullPath(Path.Combine(msBin, "..", "..", "..", "..", "out", "Database", "ExchangeInfo.otd")), Path.Combine(msDir, "Database", "ExchangeInfo.otd"))
        Dim oTradePeriods As New VTExchangeMgr110.CTradePeriodMgr
        oTradePeriods.DefaultCountry = "US"
        oTradePeriods.DefaultExchange = "NASDAQ"
        oTradePeriods.InitializeADO(msDir & "\Database\ExchangeInfo.otd")
        modUtilityMain.goTradePeriodMgr = oTradePeriods
    End Sub

    Friend Function ErrorLog() As String
        Dim sLog As String = Path.Combine(msDir, "Throttle.log")
        Return If(File.Exists(sLog), File.ReadAllText(sLog), "")
    End Function

    ''' <summary>The errors the program logged (its "Error n: ..." lines).</summary>
    Friend Function LoggedErrors() As String
        Return String.Join(vbLf, ErrorLog().Split(ControlChars.Lf).Where(Function(s) Text.RegularExpressions.Regex.IsMatch(s, "Error -?\d+:")))
    End Function

    ''' <summary>A control of a form by its name (the forms keep their controls to themselves).</summary>
    Friend Function Ctl(Of T As Control)(ByVal oParent As Control, ByVal sName As String) As T
        Return CType(oParent.Controls.Find(sName, True)(0), T)
    End Function

    ''' <summary>The open form of type T (a method keeps its form to itself).</summary>
    Friend Function OpenForm(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().Last()
    End Function

    ''' <summary>Runs oAct on the first open form whose class name starts with sForm once it is shown (the modal dialogs and message boxes the code opens).</summary>
    Friend Sub WhenShown(ByVal sForm As String, ByVal oAct As Action(Of Form))
        Dim oTimer As New Timer With {.Interval = 50}
        Dim nTicks As Integer
        AddHandler oTimer.Tick, Sub()
                                    nTicks += 1
                                    For Each oForm As Form In Application.OpenForms
                                        If oForm.GetType().Name.StartsWith(sForm) AndAlso oForm.Visible Then
                                            oTimer.Stop()
                                            oTimer.Dispose()
                                            oAct(oForm)
                                            Exit Sub
                                        End If
                                    Next
                                    If nTicks > 200 Then oTimer.Stop()
                                End Sub
        oTimer.Start()
    End Sub
End Module
