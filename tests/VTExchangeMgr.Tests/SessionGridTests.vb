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
                                         Dim oRow As DataGridViewRow = CType(CType(f, Form).Controls.Find("tdbSessions", True)(0), DataGridView).Rows(0)
                                         asShown = {CStr(oRow.Cells("Start Time").FormattedValue), CStr(oRow.Cells("End Time").FormattedValue)}
                                         f.cmdCancel.PerformClick()
                                     End Sub)
        oMgr.DoExchangeSettings(False)
        Assert.Null(moStepError)

        ' The column's "Short Time" format: the NYSE's regular session in its own time zone.
        Assert.Equal({"09:30", "16:00"}, asShown)
    End Sub

End Class
