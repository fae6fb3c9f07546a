Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex
Imports VTExchangeMgr110

' The trade period manager keeps its database and time zones in module globals, as the program
' has one of it: tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A program folder of its own, holding the exchange database the build ships, and the trade
''' period manager on it as the program's start makes it (goTradePeriodMgr, defaults US NASDAQ).
''' </summary>
Friend Module ExchangeFolder
    Friend msDir As String
    ''' <summary>What a step of WhenShown threw.</summary>
    Friend moStepError As Exception

    Friend Function ShippedDatabase() As String
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out", "Database", "ExchangeInfo.otd"))
    End Function

    Friend Function NewFolder() As String
        msDir = Path.Combine(Path.GetTempPath(), "exchangemgr-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(msDir, "Database"))
        File.Copy(ShippedDatabase(), Path.Combine(msDir, "Database", "ExchangeInfo.otd"))
        VelnoMex.modAppUtils.AppPath = msDir
        Dim oBusy As New CBusy
        Call New CBaseLib().InitError(msDir, "ExchangeMgr.log", oBusy, oBusy)
        goGlobals = New CGlobals
        Return msDir
    End Function

    Friend Function NewManager() As CTradePeriodMgr
        NewFolder()
        Return OpenManager()
    End Function

    ''' <summary>A manager on the folder's database, as after a restart.</summary>
    Friend Function OpenManager() As CTradePeriodMgr
        If goTradePeriodMgr IsNot Nothing Then goTradePeriodMgr.Terminate()
        Dim oMgr As New CTradePeriodMgr
        oMgr.DefaultCountry = "US"
        oMgr.DefaultExchange = "NASDAQ"
        oMgr.InitializeADO(msDir & "\Database\ExchangeInfo.otd")
        goTradePeriodMgr = oMgr
        Return oMgr
    End Function

    Friend Function ErrorLog() As String
        Dim sLog As String = Path.Combine(msDir, "ExchangeMgr.log")
        Return If(File.Exists(sLog), File.ReadAllText(sLog), "")
    End Function

    ''' <summary>
    ''' Runs each step (a window's name or title, then what to do with it) once that window shows:
    ''' the dialogs are modal, so the test's own call returns when they close.
    ''' </summary>
    Friend Sub WhenShown(ByVal ParamArray aoSteps() As Object)
        Dim nStep As Integer = 0
        moStepError = Nothing
        Dim oTimer As New Timer() With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    If nStep >= aoSteps.Length Then oTimer.Stop() : Exit Sub
                                    For Each oForm As Form In Application.OpenForms
                                        If oForm.Visible AndAlso (oForm.Name = CStr(aoSteps(nStep)) OrElse oForm.Text = CStr(aoSteps(nStep))) Then
                                            Dim oAction As Object = aoSteps(nStep + 1)
                                            nStep += 2
                                            ' Posted, so that a dialog the step opens doesn't hold up the timer. A step
                                            ' that fails closes the windows, and the test's call returns.
                                            oForm.BeginInvoke(New Action(Sub()
                                                                             Try
                                                                                 oAction.Invoke(oForm)
                                                                             Catch ex As Exception
                                                                                 moStepError = ex
                                                                                 For Each oOpen As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                                                                     oOpen.Close()
                                                                                 Next
                                                                             End Try
                                                                         End Sub))
                                            Exit For
                                        End If
                                    Next
                                End Sub
        oTimer.Start()
    End Sub
End Module
