Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Edit > Strategies (mdiMain's To Do list command): the To Do list runs the analysis of the example
''' profile's symbols, ACME and BOLT, with its strategy Example, and opens the strategy in the
''' strategy editor.
''' </summary>
Public Class StrategiesToDoListTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh copy of the example profile (its symbols ACME and BOLT, whatever other tests added to
    ''' the example) opened, with its strategy as the build lays it out.
    ''' </summary>
    Friend Shared Sub OpenExample()
        Program.Main()
        ' As a user starts the program (not the self-tests' automatic run, which other tests start).
        goGlobals.AutoTesting = False
        Directory.CreateDirectory(Path.Combine(msDir, "Strategies"))
        For Each sFile As String In Directory.GetFiles(Path.Combine(msDir, "Strategies"), "*.ots")
            File.Delete(sFile)
        Next
        File.Copy(Path.Combine(msDir, "ExampleStrategy.ots"), Path.Combine(msDir, "Strategies", "Example.ots"), True)
        Dim sProfile As String = "Example" & Now.Ticks
        File.Copy(Path.Combine(msDir, "ExampleProfile.vtp"), Path.Combine(msDir, "PROFILES", sProfile & ".vtp"))
        Converted().mnuFileOpenProfileClick(sProfile)
    End Sub

    ''' <summary>The example profile (PROFILES\Default.vtp) open again for the tests that follow.</summary>
    Friend Shared Sub BackToDefault()
        If modUtilityMain.goProfile.Name <> "Default" Then Converted().mnuFileOpenProfileClick("Default")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        BackToDefault()
    End Sub

    Private Shared moError As Exception

    ''' <summary>
    ''' While oRun runs, each window the program shows (modal, one in another) gets the action of its
    ''' name, once, from its own message loop. A modal window still open after 45 s (one no action
    ''' closes, a message box) is closed, so the test ends, and fails.
    ''' </summary>
    Friend Shared Sub WithWindows(ByVal colActions As Dictionary(Of String, Action(Of Form)), ByVal oRun As Action)
        Dim colDone As New HashSet(Of Form)
        Dim dEnd As Date = Now.AddSeconds(45)
        Dim oTimer As New Timer With {.Interval = 100}
        AddHandler oTimer.Tick, Sub()
                                    If Now > dEnd Then
                                        For Each oForm As Form In OpenForms(Of Form)().AsEnumerable().Reverse()
                                            If oForm.Visible AndAlso oForm.Modal Then
                                                If moError Is Nothing Then moError = New TimeoutException("Still open: " & oForm.Text)
                                                oForm.Close()
                                            End If
                                        Next
                                        Exit Sub
                                    End If
                                    For Each oForm As Form In OpenForms(Of Form)()
                                        If oForm.Visible AndAlso colActions.ContainsKey(oForm.GetType().Name) AndAlso colDone.Add(oForm) Then
                                            Dim oShown As Form = oForm
                                            oShown.BeginInvoke(New Action(Sub()
                                                                              Try
                                                                                  colActions(oShown.GetType().Name)(oShown)
                                                                              Catch ex As Exception
                                                                                  moError = ex
                                                                                  oShown.Close()
                                                                              End Try
                                                                          End Sub))
                                        End If
                                    Next
                                End Sub
        oTimer.Start()
        moError = Nothing
        oRun()
        oTimer.Dispose()
        ' The windows are done with (the program makes each anew): disposed here, not left to a finalizer.
        For Each oForm As Form In colDone
            If Not oForm.IsDisposed Then oForm.Dispose()
        Next
        Assert.Null(moError)
    End Sub

    Private Shared Sub Raise(ByVal oControl As Control, ByVal sEvent As String)
        GetType(Control).GetMethod("On" & sEvent, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oControl, {EventArgs.Empty})
    End Sub

    <Fact>
    Public Sub RunAnalysisForcedShowsTheSignalsOfEverySymbol()
        OpenExample()
        Dim sErrors As String = LoggedErrors()
        Dim sDate As String = Nothing
        WithWindows(New Dictionary(Of String, Action(Of Form)) From {
                        {"frmToDoList", Sub(oForm)
                                            CType(Ctl(oForm, "optForceForAll"), RadioButton).Checked = True
                                            CType(Ctl(oForm, "cmdAnalyze"), Button).PerformClick()
                                            sDate = Ctl(oForm, "lblAnalyzeDate").Text
                                            oForm.Close()
                                        End Sub}},
                    Sub() Item("mnuEditToDoList").PerformClick())
        goOTProcessCallback.ProcessCommands(False, True)
        Assert.Equal(goGlobals.OT_Now().ToShortDateString, sDate)
        ' Each symbol has its row of the strategy's daily signals and back-test in the focus list's table...
        Dim colTrades As New Dictionary(Of String, Integer)
        Dim rs As DAO.Recordset = goGlobals.gdbProfile.OpenRecordset("SELECT [Symbol], [BTNT] FROM [FocusList_Example_2_1]")
        Do While Not rs.EOF
            colTrades(CStr(rs.Fields("Symbol").Value)) = CInt(If(IsDBNull(rs.Fields("BTNT").Value), 0, rs.Fields("BTNT").Value))
            rs.MoveNext()
        Loop
        rs.Close()
        Assert.True(colTrades.ContainsKey("ACME") AndAlso colTrades("ACME") > 0 AndAlso colTrades.ContainsKey("BOLT") AndAlso colTrades("BOLT") > 0, String.Join(", ", colTrades.Select(Function(p) p.Key & " " & p.Value)))
        ' ...which the focus list shows in the strategy's column...
        Dim oGrid As DataGridView = CType(Ctl(Program.Main(), "FocusList"), DataGridView)
        Dim asShown() As String = Nothing
        ' (a changed symbol's row is drawn anew at the list's next timer tick)
        Assert.True(WaitFor(Function()
                                asShown = oGrid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) {"ACME", "BOLT"}.Contains(CStr(r.Cells("Symbol").Value))).Select(Function(r) CStr(r.Cells("Strategy_Example").Value)).ToArray()
                                Return asShown.Length = 2 AndAlso asShown.All(Function(s) Len(s) > 0)
                            End Function), String.Join(", ", asShown))
        ' ...and the chart of ACME draws the strategies' voted signals of its analysis.
        Dim oAnalyze As VTProcess110.CAnalyze = VTProcess110.modMain.goAnalyzeServer.GetReference("ACME", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, Nothing)
        Dim anSig() As Integer = Nothing, anRec() As Integer = Nothing, anAlign() As Short = Nothing, anWant() As Short = Nothing
        Assert.True(oAnalyze.SignalsPC(goVote.BestStrategy, enuPeriodicity.enuPeriodDaily, 1).VotedSignals(enuPeriodicity.enuPeriodDaily, 1, anSig, anRec, anAlign, anWant) > 0)
        VTProcess110.modMain.goAnalyzeServer.FreeReference(oAnalyze, Nothing)
        Assert.Equal(sErrors, LoggedErrors())
    End Sub

    ''' <summary>
    ''' A symbol added to the focus list (ZETA, ACME's bars in a file of its own) joins the symbols
    ''' database, so Forced for all analyses it with the others; added again (another group), or one the
    ''' database holds already (ACME), it is not doubled there.
    ''' </summary>
    <Fact>
    Public Sub ASymbolAddedIsAnalysedAndNotDoubled()
        OpenExample()
        Dim sErrors As String = LoggedErrors()
        File.Copy(Path.Combine(msDir, "Data", "ACME.csv"), Path.Combine(msDir, "Data", "ZETA.csv"), True)
        Dim bGroup, bExists As Boolean
        For Each sGroup As String In {"Made", "Twice"}
            For Each sSymbol As String In {"ZETA", "ACME"}
                goWorld.AddSymbol(sSymbol, "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, sSymbol, sSymbol, sGroup, 0, "CSV", "Data\" & sSymbol & ".csv", bGroup, bExists, True)
            Next
        Next
        WithWindows(New Dictionary(Of String, Action(Of Form)) From {
                        {"frmToDoList", Sub(oForm)
                                            CType(Ctl(oForm, "optForceForAll"), RadioButton).Checked = True
                                            CType(Ctl(oForm, "cmdAnalyze"), Button).PerformClick()
                                            oForm.Close()
                                        End Sub}},
                    Sub() Item("mnuEditToDoList").PerformClick())
        goOTProcessCallback.ProcessCommands(False, True)
        ' The rows of ACME and ZETA in a table (the symbol and a column's value).
        Dim fnRows As Func(Of DAO.Database, String, String, String()) = Function(oDB, sTable, sColumn)
                                                                            Dim colRows As New List(Of String)
                                                                            Dim rs As DAO.Recordset = oDB.OpenRecordset("SELECT [Symbol], [" & sColumn & "] FROM [" & sTable & "] ORDER BY [Symbol]")
                                                                            Do While Not rs.EOF
                                                                                If {"ACME", "ZETA"}.Contains(CStr(rs.Fields("Symbol").Value)) Then colRows.Add(rs.Fields("Symbol").Value & " " & rs.Fields(sColumn).Value)
                                                                                rs.MoveNext()
                                                                            Loop
                                                                            rs.Close()
                                                                            Return colRows.ToArray()
                                                                        End Function
        Assert.Equal(sErrors, LoggedErrors())
        ' ZETA's back-test in the strategy's table: ACME's trades, on the same bars...
        Dim asTrades() As String = fnRows(goGlobals.gdbProfile, "FocusList_Example_2_1", "BTNT").Distinct().ToArray()
        Assert.True(asTrades.Length = 2 AndAlso Val(Mid(asTrades(0), 6)) > 0 AndAlso asTrades(1) = "ZETA " & Mid(asTrades(0), 6), String.Join(", ", asTrades))
        ' ...and one row each of ZETA and ACME in the symbols' table and the stock list.
        Assert.Equal({"ACME 1", "ZETA 1"}, fnRows(goGlobals.gdbSymbols, "Stocks", "SymbolType"))
        Assert.Equal({"ACME 1", "ZETA 1"}, fnRows(goGlobals.gdbSymbols, "AllStocks", "Type"))
    End Sub

    ''' <summary>
    ''' Edit Strategy: the example strategy opens in the strategy editor, a second system enabled in
    ''' its systems block is saved with it (Yes/No values as Jet keeps them), and the editor shows it
    ''' when the strategy is opened again.
    ''' </summary>
    <Fact>
    Public Sub EditStrategySavesTheChangedBlock()
        OpenExample()
        Dim sErrors As String = LoggedErrors()
        Dim colActions As New Dictionary(Of String, Action(Of Form))
        colActions("frmToDoList") = Sub(oForm)
                                        CType(Ctl(oForm, "cmdEditStrategy"), Button).PerformClick()
                                        oForm.Close()
                                    End Sub
        colActions("frmStrategyMain") = Sub(oEditor)
                                            Raise(oEditor.Controls.Find("Systems", True)(0).Controls.Find("lblDescription", True)(0), "DoubleClick")
                                            CType(Ctl(oEditor, "cmdOK"), Button).PerformClick()
                                        End Sub
        colActions("frmBlockSystemTesting") = Sub(oDialog)
                                                  ' The system BOLC selected in the list, then Enable ticked.
                                                  Dim oSystems As Object = Ctl(oDialog, "tdbSystems")
                                                  For Each oRow As DataGridViewRow In CType(oSystems, DataGridView).Rows
                                                      If CStr(oRow.Cells(0).Value) = "BOLC" Then oSystems.Row = oRow.Index
                                                  Next
                                                  Raise(Ctl(oDialog, "chkEnable"), "Click")
                                                  oDialog.AcceptButton.PerformClick()
                                              End Sub
        WithWindows(colActions, Sub() Item("mnuEditToDoList").PerformClick())
        Dim oStrategy As DAO.Database = modUtility.goDBEngine().OpenDatabase(Path.Combine(msDir, "Strategies", "Example.ots"))
        Dim rs As DAO.Recordset = oStrategy.OpenRecordset("SELECT [Name] FROM [Systems_Systems] WHERE [Enabled] = True ORDER BY [Name]")
        Dim asEnabled As New List(Of String)
        Do While Not rs.EOF
            asEnabled.Add(CStr(rs.Fields("Name").Value))
            rs.MoveNext()
        Loop
        rs.Close()
        oStrategy.Close()
        Assert.Equal({"BOLC", "SAR"}, asEnabled.ToArray())

        Dim sShown As String = Nothing
        colActions("frmStrategyMain") = Sub(oEditor)
                                            sShown = oEditor.Controls.Find("Systems", True)(0).Controls.Find("lblDescription", True)(0).Text
                                            CType(Ctl(oEditor, "cmdCancel"), Button).PerformClick()
                                        End Sub
        WithWindows(colActions, Sub() Item("mnuEditToDoList").PerformClick())
        Assert.Equal("2 Systems", Trim(sShown).TrimEnd(ControlChars.Cr, ControlChars.Lf))
        Assert.Equal(sErrors, LoggedErrors())
    End Sub
End Class
