' Drives the symbol list window from a 100 ms timer while mnuEditSymbolListClick runs. Each tick
' scans the visible forms and acts on each window type once: it types IBM in the symbol list
' window, fills the add-symbol dialog, and answers each message box with Yes or OK, recording its
' text. After the window closes, the test reads the symbols and the IBM focus-list row, reopens
' Default, and checks that one stock symbol was saved with the expected source.
Imports System.IO
Imports System.Windows.Forms
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Edit > Symbol List on a new profile: a symbol that no shipped list holds is typed and added
''' (the add-symbol dialog asks its name and type), and saved to the profile's focus list with the
''' window's real-time data source.
''' </summary>
Public Class SymbolListAddTests

    ''' <summary>
    ''' Single throws when no control or more than one has the name, so a missing or ambiguous
    ''' control fails the test.
    ''' </summary>
    Private Shared Function Ctl(Of T As Control)(ByVal oForm As Form, ByVal sName As String) As T
        Return CType(oForm.Controls.Find(sName, True).Single(), T)
    End Function

    <Fact>
    Public Sub ASymbolInNoListIsAddedThroughTheAddSymbolDialog()
        Program.Main()
        Dim sErrors As String = LoggedErrors()
        Converted().mnuFileNewClick(Path.Combine(msDir, "PROFILES", "Listed.vtp"))
        Dim asLists() As String = Nothing
        Dim colMessages As New List(Of String)
        ' Each window as it shows: the symbol list window, the add-symbol dialog, the message boxes
        ' (Save's question; the dialog takes the stock list's type).
        Dim oTimer As New Timer With {.Interval = 100}
        Dim bTyped, bFilled As Boolean
        Dim colSeen As New HashSet(Of Form)
        Dim oAddDialog As Form = Nothing
        AddHandler oTimer.Tick, Sub()
                                    For Each oForm As Form In OpenForms(Of Form)().Where(Function(f) f.Visible).ToList()
                                        Select Case oForm.GetType().FullName
                                            Case "CyraLia.frmSymbolList"
                                                ' A visible window is found again on every tick, so
                                                ' these flags make each action run once.
                                                If bTyped Then Continue For
                                                bTyped = True
                                                asLists = Ctl(Of ComboBox)(oForm, "cmbList").Items.Cast(Of Object)().Select(Function(o) CStr(o)).ToArray()
                                                Ctl(Of TextBox)(oForm, "txtAddSymbol").Text = "IBM"
                                                ' BeginInvoke posts the clicks to the form's message
                                                ' loop, so the tick handler returns before Add opens
                                                ' its modal dialog.
                                                oForm.BeginInvoke(Sub()
                                                                      Ctl(Of Button)(oForm, "cmdAddSymbol").PerformClick()
                                                                      Ctl(Of Button)(oForm, "cmdSave").PerformClick()
                                                                  End Sub)
                                            Case "CyraLia.frmSymbol"
                                                If bFilled Then Continue For
                                                bFilled = True
                                                oAddDialog = oForm
                                                Ctl(Of TextBox)(oForm, "txtName").Text = "IBM Corp"
                                                ' The first entry of the type list, which the
                                                ' assertion on nSymbolType expects to be Stock.
                                                Ctl(Of ComboBox)(oForm, "cmbSymbolType").SelectedIndex = 0
                                                oForm.BeginInvoke(Sub()
                                                                      Dim oOK As Button = Ctl(Of Button)(oForm, "cmdOK")
                                                                      ' If OK cannot yet be selected, clearing bFilled
                                                                      ' makes the next tick fill the dialog again and
                                                                      ' retry.
                                                                      If oOK.CanSelect Then oOK.PerformClick() Else bFilled = False
                                                                  End Sub)
                                            Case Else
                                                ' Only message boxes not handled yet; any other
                                                ' form, such as the main window, is skipped.
                                                If Not oForm.GetType().FullName.Contains("MessageBox") OrElse colSeen.Contains(oForm) Then Continue For
                                                colSeen.Add(oForm)
                                                ' The box's text is read from a non-public field by
                                                ' reflection, because it is not exposed publicly.
                                                Dim sText As String = CStr(oForm.GetType().GetField("msgbox_text", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(oForm))
                                                colMessages.Add(sText)
                                                ' Mnemonic ampersands are stripped before the
                                                ' caption is compared with Yes or OK.
                                                oForm.BeginInvoke(Sub() Controls(oForm).OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = "Yes" OrElse b.Text.Replace("&", "") = "OK").PerformClick())
                                        End Select
                                    Next
                                End Sub
        oTimer.Start()
        Try
            Converted().mnuEditSymbolListClick()
        Finally
            oTimer.Dispose()
            ' The symbol list window keeps its add-symbol dialog; it is disposed here (under Mono a
            ' form left to the finalizer hangs the test domain's unload).
            If oAddDialog IsNot Nothing Then oAddDialog.Dispose()
        End Try
        Dim atSymbols() As tSymbol = Nothing
        goWorld.GetAllSymbols(atSymbols)
        ' A missing IBM row gives an empty source, so the final assertion fails instead of
        ' throwing.
        Dim rs As DAO.Recordset = goGlobals.gdbProfile.OpenRecordset("SELECT [DataSource] FROM [FocusList] WHERE [Symbol] = 'IBM'")
        Dim sSource As String = If(rs.EOF, "", CStr(rs.Fields("DataSource").Value))
        ' Default is reopened before the assertions, so a failed check does not leave Listed open
        ' for later tests.
        Converted().mnuFileOpenProfileClick("Default")

        Assert.Contains("Stocks", asLists)
        Assert.Equal({"The profile has been modified. Do you want to save your changes?"}, colMessages)
        Assert.Equal(sErrors, LoggedErrors())
        ' The new profile's symbols must be exactly IBM; added once, not doubled.
        Assert.Equal({"IBM"}, atSymbols.Select(Function(t) t.sSymbol))
        Assert.Equal(enuSymbolType.enuSymbolTypeStock, atSymbols(0).nSymbolType)
        Assert.Equal("Dalriza", sSource)
    End Sub

End Class
