Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTExchangeMgr110

''' <summary>Edit > Holiday Information and Edit > Exchange Information, driven through their windows.</summary>
Public Class DialogTests

    ''' <summary>
    ''' A holiday added for one exchange is listed, stored, and skipped by that exchange's calendar
    ''' once the program restarts; the other exchanges still trade that day.
    ''' </summary>
    <Fact>
    Public Sub HolidayEditorAddsAHolidayTheCalendarKeeps()
        Dim oMgr As CTradePeriodMgr = NewManager()
        Dim sDay As String = FormatDateTime(#7/8/2024#, DateFormat.ShortDate)
        Dim asShown As New List(Of String)
        WhenShown("frmExchangeHolidayEdit", Sub(f)
                                                f.lstExchanges.SelectedItem = "NYSE"
                                                f.cmdAdd.PerformClick()
                                            End Sub,
                  "frmAddHoliday", Sub(f)
                                       f.txtStartDate.Text = sDay
                                       f.cmdAddHoliday.PerformClick()
                                       f.cmdCancel.PerformClick()
                                   End Sub,
                  "frmExchangeHolidayEdit", Sub(f)
                                                For Each sItem As String In f.lstHolidays.Items
                                                    asShown.Add(sItem)
                                                Next
                                                f.cmdClose.PerformClick()
                                            End Sub,
                  "Exchange Manager", Sub(f) f.Close())
        oMgr.DoHolidaySettings()

        Assert.Equal({sDay}, asShown.ToArray())
        oMgr = OpenManager()
        Assert.Equal(#7/5/2024 13:30#, oMgr.MakeTradeDate("US", "NYSE", #7/8/2024 15:00#, enuPeriodicity.enuPeriodDaily, 1))
        Assert.Equal(#7/8/2024 13:30#, oMgr.MakeTradeDate("US", "NASDAQ", #7/8/2024 15:00#, enuPeriodicity.enuPeriodDaily, 1))
    End Sub
End Class
