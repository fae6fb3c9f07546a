Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

' The voting engine keeps its lists, the licence and the error log in module globals, as the
' program has one of each: tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A program folder of the test's own, laid out as the build lays the program out: Dlls\ (this
''' test folder's built-ins, the same builds as out\Dlls), Plugins\ with the made plug-in, the
''' program icon, the exchange database, and the error log.
''' </summary>
Friend Module ProgramFolder
    Friend msDir As String
    Friend ReadOnly msBin As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)

    Friend Function Shipped(ByVal ParamArray asPath() As String) As String
        Return Path.GetFullPath(Path.Combine({msBin, "..", "..", "..", ".."}.Concat(asPath).ToArray()))
    End Function

    ''' <summary>The made plug-in as its project builds it.</summary>
    Friend Function MadePlugin() As String
        Return Shipped("tests", "VTVotingEngine.MadePlugin", "bin", "Debug", "MadePlugin.dll")
    End Function

    Private mbResolver As Boolean

    ''' <summary>
    ''' The program finds the libraries of Dlls\ and Plugins\ through the probing path of its
    ''' App.config; the test runner has none, so a plug-in's own references (one plug-in file
    ''' naming another) are found there the same way.
    ''' </summary>
    Private Function Probe(ByVal sender As Object, ByVal e As ResolveEventArgs) As Reflection.Assembly
        Dim sName As String = New Reflection.AssemblyName(e.Name).Name
        For Each sFolder As String In New String() {"Dlls", "Plugins"}
            Dim sFile As String = Path.Combine(msDir, sFolder, sName & ".dll")
            If File.Exists(sFile) Then Return Reflection.Assembly.LoadFrom(sFile)
        Next
        ' The program's libraries this test does not build itself (other parts' Dlls\).
        Dim sShipped As String = Shipped("out", "Dlls", sName & ".dll")
        If File.Exists(sShipped) Then Return Reflection.Assembly.LoadFrom(sShipped)
        Return Nothing
    End Function

    Friend Sub NewFolder()
        If Not mbResolver Then
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf Probe
            mbResolver = True
        End If
        msDir = Path.Combine(Path.GetTempPath(), "votingengine-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(msDir, "Plugins"))
        Directory.CreateDirectory(Path.Combine(msDir, "Bitmaps"))
        Directory.CreateDirectory(Path.Combine(msDir, "Database"))
        Directory.CreateDirectory(Path.Combine(msDir, "Strategies"))
        Directory.CreateDirectory(Path.Combine(msDir, "VBA"))
        ' Dlls\ is this folder: the built-ins the test itself runs on.
        Using oLink As Process = Process.Start(New ProcessStartInfo("ln", "-s """ & msBin & """ """ & Path.Combine(msDir, "Dlls") & """") With {.UseShellExecute = False})
            oLink.WaitForExit()
        End Using
        File.Copy(Shipped("009_ZenveLor", "src", "Bitmaps", "VelmeVik.ico"), Path.Combine(msDir, "Bitmaps", "VelmeVik.ico"))
        File.Copy(Shipped("out", "Database", "ExchangeInfo.otd"), Path.Combine(msDir, "Database", "ExchangeInfo.otd"))
        Directory.CreateDirectory(Path.Combine(msDir, "Brokerage"))
        File.Copy(Shipped("out", "Brokerage", "Brokerage.otd"), Path.Combine(msDir, "Brokerage", "Brokerage.otd"))
        modAppUtils.AppPath = msDir
        Dim oBusy As New CBusy
        Call New CBaseLib().InitError(msDir, "VotingEngine.log", oBusy, oBusy)
        modUtilityMain.goGlobals = New CGlobals
        modUtilityMain.goGlobals.Utility = New CUtility
        If modUtilityMain.goTradePeriodMgr Is Nothing Then
            Dim oTradePeriods As New VTExchangeMgr110.CTradePeriodMgr
            oTradePeriods.DefaultCountry = "US"
            oTradePeriods.DefaultExchange = "NASDAQ"
            oTradePeriods.InitializeADO(msDir & "\Database\ExchangeInfo.otd")
            modUtilityMain.goTradePeriodMgr = oTradePeriods
        End If
    End Sub

    ''' <summary>
    ''' Acts on the window named sForm once the program shows it (its dialogs are modal: the
    ''' action runs inside their message loop) and keeps what the action raised for the test.
    ''' </summary>
    Friend Sub WhenShown(ByVal sForm As String, ByVal oAction As Action(Of Form))
        Dim oTimer As New Timer() With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    For Each oForm As Form In Application.OpenForms
                                        If oForm.Visible AndAlso oForm.Name = sForm Then
                                            oTimer.Stop()
                                            Try
                                                oAction(oForm)
                                            Catch ex As Exception
                                                moShownError = ex
                                                oForm.Close()
                                            End Try
                                            Exit Sub
                                        End If
                                    Next
                                End Sub
        oTimer.Start()
    End Sub

    Friend moShownError As Exception

    Friend Function ErrorLog() As String
        Dim sLog As String = Path.Combine(msDir, "VotingEngine.log")
        Return If(File.Exists(sLog), File.ReadAllText(sLog), "")
    End Function
End Module
