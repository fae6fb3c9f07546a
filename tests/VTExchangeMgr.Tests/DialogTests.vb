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
        Assert.Null(moStepError)

        Assert.Equal({sDay}, asShown.ToArray())
        oMgr = OpenManager()
        Assert.Equal(#7/5/2024 13:30#, oMgr.MakeTradeDate("US", "NYSE", #7/8/2024 15:00#, enuPeriodicity.enuPeriodDaily, 1))
        Assert.Equal(#7/8/2024 13:30#, oMgr.MakeTradeDate("US", "NASDAQ", #7/8/2024 15:00#, enuPeriodicity.enuPeriodDaily, 1))
    End Sub
    ''' <summary>
    ''' A holiday of all the country's exchanges that is removed in the editor no longer closes
    ''' them once the program restarts.
    ''' </summary>
    <Fact>
    Public Sub HolidayEditorRemovesAHoliday()
        Dim oMgr As CTradePeriodMgr = NewManager()
        WhenShown("frmExchangeHolidayEdit", Sub(f)
                                                f.lstHolidays.SelectedItem = FormatDateTime(#7/4/2024#, DateFormat.ShortDate)
                                                f.cmdRemove.PerformClick()
                                                f.cmdClose.PerformClick()
                                            End Sub,
                  "Exchange Manager", Sub(f) f.Close())
        oMgr.DoHolidaySettings()
        Assert.Null(moStepError)

        oMgr = OpenManager()
        Assert.Equal(#7/4/2024 13:30#, oMgr.MakeTradeDate("US", "NASDAQ", #7/4/2024 15:00#, enuPeriodicity.enuPeriodDaily, 1))
        Assert.Equal(#12/24/2024 14:30#, oMgr.MakeTradeDate("US", "NASDAQ", #12/25/2024 15:00#, enuPeriodicity.enuPeriodDaily, 1))
    End Sub

    ''' <summary>
    ''' Exchange Information with the symbols database's country: the country is chosen, then the
    ''' exchange; its new tick size is saved and its sessions written back as they were.
    ''' </summary>
    <Fact>
    Public Sub ExchangeEditorSavesTheExchange()
        Dim oMgr As CTradePeriodMgr = NewManager()
        Directory.CreateDirectory(Path.Combine(msDir, "Lists", "DE"))
        File.WriteAllText(Path.Combine(msDir, "Lists", "DE", "Symbols32.vtd"), "")
        WhenShown("frmSelectCountryDB", Sub(f)
                                            f.cmbCountries.SelectedItem = "DE"
                                            f.cmdOK.PerformClick()
                                        End Sub,
                  "Select Exchange", Sub(f)
                                         f.lstExchanges.SelectedIndex = f.lstExchanges.FindStringExact("US - NYSE")
                                         f.cmdOK.PerformClick()
                                     End Sub,
                  "frmEditExchange", Sub(f)
                                         f.txtTickSize.Text = "0.05"
                                         f.cmdSave.PerformClick()
                                     End Sub)
        oMgr.DoExchangeSettings(True)
        Assert.Null(moStepError)

        Assert.Equal("DE", oMgr.SymbolsDBCountry)
        oMgr = OpenManager()
        Dim oNYSE As INSTradePeriodPC = oMgr.GetReference("", "US", "NYSE", enuPeriodicity.enuPeriodDaily, 1)
        Assert.Equal(0.05, oNYSE.TickSize)
        Assert.Equal(0.01, oMgr.GetReference("", "US", "NASDAQ", enuPeriodicity.enuPeriodDaily, 1).TickSize)
        Assert.Equal(#7/3/2024 13:30#, oNYSE.MakeTradeDate(#7/4/2024 15:00#))
    End Sub

    ''' <summary>
    ''' A new exchange with one session, added in the session dialog, is stored and loaded at once:
    ''' its calendar has a bar on Mondays only, at the session's open (08:00 Eastern).
    ''' </summary>
    <Fact>
    Public Sub ExchangeEditorAddsAnExchange()
        Dim oMgr As CTradePeriodMgr = NewManager()
        WhenShown("Select Exchange", Sub(f) f.cmdCancel.PerformClick(),
                  "frmEditExchange", Sub(f)
                                         f.txtName.Text = "MONDAYS"
                                         f.cmdAdd.PerformClick()
                                     End Sub,
                  "frmSessionEdit", Sub(f)
                                        f.txtStartTime.Text = "08:00"
                                        f.txtEndTime.Text = "12:00"
                                        f.cmdSave.PerformClick()
                                    End Sub,
                  "frmEditExchange", Sub(f) f.cmdSave.PerformClick())
        oMgr.DoExchangeSettings(False)
        Assert.Null(moStepError)

        Assert.Contains("US|MONDAYS", oMgr.ExchangesCountriesList)
        Assert.Equal(#7/8/2024 12:00#, oMgr.MakeTradeDate("US", "MONDAYS", #7/10/2024 15:00#, enuPeriodicity.enuPeriodDaily, 1))
        Assert.Equal(#1/8/2024 13:00#, oMgr.MakeTradeDate("US", "MONDAYS", #1/12/2024 15:00#, enuPeriodicity.enuPeriodDaily, 1))
    End Sub
End Class
