Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTExchangeMgr110
Imports VTPatternEngine110

' The pattern manager, the results database, the licence and the trade periods live in module
' globals, as the program has one of each: tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A program folder of its own for a test, laid out as the build lays the program out: the
''' pattern databases the build ships, the exchange database, the program icon, the error log,
''' the process status, the trade periods, a profile's results database and its settings file.
''' </summary>
Friend Module ProgramFolder
    Friend msDir As String
    Friend msSettings As String

    Private Function Shipped(ByVal ParamArray asPath() As String) As String
        Return Path.GetFullPath(Path.Combine({AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."}.Concat(asPath).ToArray()))
    End Function

    Friend Sub NewFolder()
        msDir = Path.Combine(Path.GetTempPath(), "patternengine-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(msDir, "Database"))
        Directory.CreateDirectory(Path.Combine(msDir, "Bitmaps"))
        File.Copy(Shipped("out", "Database", "Assistants.otd"), Path.Combine(msDir, "Database", "Assistants.otd"))
        File.Copy(Shipped("out", "Patterns.otd"), Path.Combine(msDir, "Patterns.otd"))
        File.Copy(Shipped("out", "Database", "ExchangeInfo.otd"), Path.Combine(msDir, "Database", "ExchangeInfo.otd"))
        File.Copy(Shipped("009_ZenveLor", "src", "Bitmaps", "VelmeVik.ico"), Path.Combine(msDir, "Bitmaps", "VelmeVik.ico"))
        modAppUtils.AppPath = msDir
        Dim oBusy As New CBusy
        Call New CBaseLib().InitError(msDir, "Patterns.log", oBusy, oBusy)
        goGlobals = New CGlobals
        goGlobals.Utility = New CUtility
        goGlobals.Utility.InitializeResults("Stocks")
        If goTradePeriodMgr IsNot Nothing Then goTradePeriodMgr.Terminate()
        Dim oTradePeriods As New CTradePeriodMgr
        oTradePeriods.DefaultCountry = "US"
        oTradePeriods.DefaultExchange = "NASDAQ"
        oTradePeriods.InitializeADO(msDir & "\Database\ExchangeInfo.otd")
        goTradePeriodMgr = oTradePeriods
        msSettings = Path.Combine(msDir, "Stocks.otp")
    End Sub

    ''' <summary>Settings of the profile, as the settings dialogs save them.</summary>
    Friend Sub SaveSetting(ByVal sSection As String, ByVal sItem As String, ByVal oValue As Object)
        Dim oIni As New CIni(msSettings, "Ini")
        oIni.SaveData(sSection, sItem, oValue)
        oIni.Dispose()
    End Sub

    ''' <summary>The pattern manager as the program starts it on the profile's settings.</summary>
    Friend Function StartManager() As CPatternManager
        Dim oMgr As New CPatternManager
        Assert.True(oMgr.Initialize())
        oMgr.LoadSettings(msSettings)
        oMgr.WaitLoadSettingsDeferred()
        Return oMgr
    End Function

    ''' <summary>
    ''' Runs oAction on the window named sForm once it shows (the dialogs are modal, so the test's
    ''' own call returns when it closes); what oAction threw is kept in moShownError.
    ''' </summary>
    Friend moShownError As Exception
    Friend Sub WhenShown(ByVal sForm As String, ByVal oAction As Action(Of Form))
        moShownError = Nothing
        Dim oTimer As New Timer() With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    For Each oForm As Form In Application.OpenForms
                                        If oForm.Visible AndAlso oForm.Name = sForm Then
                                            oTimer.Stop()
                                            oForm.BeginInvoke(New Action(Sub()
                                                                             Try
                                                                                 oAction(oForm)
                                                                             Catch ex As Exception
                                                                                 moShownError = ex
                                                                                 oForm.Close()
                                                                             End Try
                                                                         End Sub))
                                            Exit For
                                        End If
                                    Next
                                End Sub
        oTimer.Start()
    End Sub

    Friend Function Find(Of T As Control)(ByVal oForm As Form, ByVal sName As String) As T
        Return CType(oForm.Controls.Find(sName, True).Single(), T)
    End Function

    Friend Function ErrorLog() As String
        Dim sLog As String = Path.Combine(msDir, "Patterns.log")
        Return If(File.Exists(sLog), File.ReadAllText(sLog), "")
    End Function
End Module
