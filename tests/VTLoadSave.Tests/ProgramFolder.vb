Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex
Imports VTExchangeMgr110

' The providers keep the program folder and the trade period manager in module globals, as the
' program has one of each: tests run one at a time, on one folder.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A program folder of its own holding the databases the build ships (the exchanges and the empty
''' price store), and the trade period manager on it as the program's start makes it.
''' </summary>
Friend Module ProgramFolder
    Friend msDir As String

    Friend Function Shipped(ByVal sRelative As String) As String
        Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "out", sRelative))
    End Function

    Friend Sub Prepare()
        If msDir IsNot Nothing Then Return
        msDir = Path.Combine(Path.GetTempPath(), "loadsave-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(msDir, "Database"))
        For Each sFile As String In {"ExchangeInfo.otd", "SymData_Install.mdb"}
            File.Copy(Shipped(Path.Combine("Database", sFile)), Path.Combine(msDir, "Database", sFile))
        Next
        VelnoMex.modAppUtils.AppPath = msDir
        Dim oBusy As New CBusy
        Call New CBaseLib().InitError(msDir, "LoadSave.log", oBusy, oBusy)
        goGlobals = New CGlobals
        Dim oMgr As New CTradePeriodMgr
        oMgr.DefaultCountry = "US"
        oMgr.DefaultExchange = "NASDAQ"
        oMgr.InitializeADO(msDir & "\Database\ExchangeInfo.otd")
        goTradePeriodMgr = oMgr
    End Sub

    Friend Function NewDataFolder() As String
        Prepare()
        Dim sDir As String = Path.Combine(msDir, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        Return sDir
    End Function

    ''' <summary>
    ''' Runs each step (a window's name, then what to do with it) once that window shows on top: the
    ''' dialogs are modal, so the test's own call returns when they close.
    ''' </summary>
    Friend Sub WhenShown(ByVal ParamArray aoSteps() As Object)
        Dim nStep As Integer = 0
        Dim oTimer As New Timer() With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    If nStep >= aoSteps.Length Then oTimer.Stop() : Exit Sub
                                    If Application.OpenForms.Count = 0 Then Exit Sub
                                    Dim oForm As Form = Application.OpenForms(Application.OpenForms.Count - 1)
                                    If oForm.Visible AndAlso oForm.Name = CStr(aoSteps(nStep)) Then
                                        Dim oAction As [Delegate] = CType(aoSteps(nStep + 1), [Delegate])
                                        nStep += 2
                                        oForm.BeginInvoke(New Action(Sub() oAction.DynamicInvoke(oForm)))
                                    End If
                                End Sub
        oTimer.Start()
    End Sub

    Friend Function Control(Of T As System.Windows.Forms.Control)(ByVal oForm As Form, ByVal sName As String) As T
        Return CType(oForm.Controls.Find(sName, True)(0), T)
    End Function
End Module
