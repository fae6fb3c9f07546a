' Each test queues its window steps with WhenShown before the modal DoExchangeSettings call, which
' returns once the dialogs close. The steps pick the NYSE in Select Exchange and then act on
' frmEditExchange's session grid. moStepError is checked after the call because a failing step
' closes the windows rather than failing the test.
Imports System.Windows.Forms
Imports Xunit
Imports VTExchangeMgr110

''' <summary>Edit > Exchange Information: the sessions' grid shows their times as times.</summary>
Public Class SessionGridTests

    <Fact>
    Public Sub ExchangeEditorShowsTheSessionTimes()
        Dim oMgr As CTradePeriodMgr = NewManager()
        Dim asShown() As String = Nothing
        WhenShown("Select Exchange", Sub(f)
                                         f.lstExchanges.SelectedIndex = f.lstExchanges.FindStringExact("US - NYSE")
                                         f.cmdOK.PerformClick()
                                     End Sub,
                  "frmEditExchange", Sub(f)
                                         ' The form arrives as Object, so it is cast to reach
                                         ' Controls.Find, which searches nested containers too;
                                         ' row 0 is the first session listed.
                                         Dim oRow As DataGridViewRow = CType(CType(f, Form).Controls.Find("tdbSessions", True)(0), DataGridView).Rows(0)
                                         asShown = {CStr(oRow.Cells("Start Time").FormattedValue), CStr(oRow.Cells("End Time").FormattedValue)}
                                         f.cmdCancel.PerformClick()
                                     End Sub)
        oMgr.DoExchangeSettings(False)
        Assert.Null(moStepError)

        ' The column's "Short Time" format: the NYSE's regular session in its own time zone.
        Assert.Equal({"09:30", "16:00"}, asShown)
    End Sub

    ''' <summary>
    ''' Deleting the NYSE's Monday and then its Tuesday session, one after the other, leaves it
    ''' trading on Wednesday; after a delete, Edit opens the session selected in its place.
    ''' </summary>
    <Fact>
    Public Sub ExchangeEditorDeletesSessionsOneAfterTheOther()
        Dim oMgr As CTradePeriodMgr = NewManager()
        Dim sEdited As String = Nothing
        WhenShown("Select Exchange", Sub(f)
                                         f.lstExchanges.SelectedIndex = f.lstExchanges.FindStringExact("US - NYSE")
                                         f.cmdOK.PerformClick()
                                     End Sub,
                  "frmEditExchange", Sub(f)
                                         Dim oGrid As DataGridView = CType(CType(f, Form).Controls.Find("tdbSessions", True)(0), DataGridView)
                                         For i As Integer = 1 To 2
                                             ' The selection is cleared and row 0 selected again
                                             ' on each pass, so that Delete removes exactly one
                                             ' row: on the second pass, that is the row that moved
                                             ' up.
                                             oGrid.ClearSelection()
                                             oGrid.Rows(0).Selected = True
                                             f.cmdDelete.PerformClick()
                                             ' Edit runs only after the first delete and only if a
                                             ' current row is left, which opens the Edit Trading
                                             ' Session step.
                                             If i = 1 AndAlso oGrid.CurrentRow IsNot Nothing Then f.cmdEdit.PerformClick()
                                         Next
                                         f.cmdSave.PerformClick()
                                     End Sub,
                  "Edit Trading Session", Sub(f)
                                              sEdited = f.cboStartDay.Text
                                              f.cmdCancel.PerformClick()
                                          End Sub)
        oMgr.DoExchangeSettings(False)
        Assert.Null(moStepError)
        ' Tuesday shows that Edit opened the row that took the deleted Monday's place.
        Assert.Equal("Tuesday", sEdited)

        ' The manager is reopened, so the calendar is read from the saved sessions.
        oMgr = OpenManager()
        Assert.Equal(#7/10/2024 13:30#, oMgr.MakeTradeDate("US", "NYSE", #7/10/2024 15:00#, ZenveLor.enuPeriodicity.enuPeriodDaily, 1))
    End Sub

End Class
