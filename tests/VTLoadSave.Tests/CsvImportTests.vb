' Drives the CSV loader end to end from a fresh text file of bars. MadeFile writes that file and
' clears the saved import settings. The first test answers the import forms through
' ProgramFolder.WhenShown before Initialize is called, then loads with empty symbol arguments. The
' second hands the file path straight to LoadData without any form. Both read the bars back
' through INSLoadSave and check dates, prices and volume, and the first also checks the symbol
' info kept from the dialog.
Imports System.IO
Imports System.Windows.Forms
Imports Xunit
Imports ZenveLor
Imports VelnoMex
Imports VTLoadSave110

''' <summary>
''' Text files of bars (CLSCSV): the import dialog names the file, the symbol and its period; the
''' file's header names the columns; the bars come back sorted, one a date, converted from the
''' file's time zone (Eastern unless chosen) to the program's (UTC).
''' </summary>
Public Class CsvImportTests

    ''' <summary>
    ''' Returns the full path of the written file, with the lines written as given, one per line,
    ''' header first.
    ''' </summary>
    Private Shared Function MadeFile(ByVal ParamArray asLines() As String) As String
        Dim sFile As String = Path.Combine(ProgramFolder.NewDataFolder(), "TEST.CSV")
        File.WriteAllLines(sFile, asLines)
        ' The import settings start from their defaults.
        File.Delete(Path.Combine(ProgramFolder.msDir, "VelmeVik.vtd"))
        Return sFile
    End Function

    ''' <summary>The fields' separator is chosen in the advanced dialog.</summary>
    <Fact>
    Public Sub TheImportDialogsImportTheChosenFile()
        Dim sFile As String = MadeFile("Date|Open|High|Low|Close|Volume",
                                       "20240102|10.5|11.25|10|11|1500",
                                       "20240103|11|12|10.75|11.5|2500")
        Dim oCSV As New CLSCSV
        ' The handlers are given in the order the forms are expected. The main form opens the
        ' advanced one, which sets "|" as the separator and closes, and then the main form gets
        ' the symbol, the file and Daily before OK.
        ProgramFolder.WhenShown("frmFileImportData", Sub(oForm As Form) Control(Of Button)(oForm, "cmdAdvanced").PerformClick(),
                                "frmFileImportDataAdvanced", Sub(oForm As Form)
                                                                 Control(Of ComboBox)(oForm, "cmbSeparator").SelectedItem = "|"
                                                                 Control(Of Button)(oForm, "cmdOK").PerformClick()
                                                             End Sub,
                                "frmFileImportData", Sub(oForm As Form)
                                                         Control(Of TextBox)(oForm, "txtSymbol").Text = "TEST"
                                                         Control(Of TextBox)(oForm, "txtFileName").Text = sFile
                                                         Control(Of ComboBox)(oForm, "cmbPeriodicity").SelectedItem = "Daily"
                                                         Control(Of Button)(oForm, "cmdOk").PerformClick()
                                                     End Sub)
        Assert.True(oCSV.Initialize(goTradePeriodMgr, Nothing, True))

        Dim oLoadSave As INSLoadSave = oCSV
        Dim adDate() As Date = Nothing, afO(), afH(), afL(), afC(), afV(), afOI() As Single
        ' Symbol, country, exchange and path are left empty, so what is loaded comes from the
        ' dialog's choices. The result is the bar count, 2.
        Assert.Equal(2, oLoadSave.LoadData("", "", "", enuSymbolType.enuSymbolTypeStock, "", enuProfileMode.enuRT, 0, Now, enuPeriodicity.enuPeriodDaily, 1,
                                           adDate, afO, afH, afL, afC, afV, afOI, Nothing, Nothing))
        ' Midnight in Eastern winter time is five hours behind UTC, so each bar's date reads 5:00.
        Assert.Equal({#1/2/2024 5:00#, #1/3/2024 5:00#}, adDate)
        Assert.Equal({10.5F, 11}, afO)
        Assert.Equal({11.25F, 12}, afH)
        Assert.Equal({10.0F, 10.75F}, afL)
        Assert.Equal({11.0F, 11.5F}, afC)
        Assert.Equal({1500.0F, 2500}, afV)
        Assert.Equal(sFile, oLoadSave.FullPath("", "", "", enuSymbolType.enuSymbolTypeStock, "", enuPeriodicity.enuPeriodDaily, 1))

        Dim sSymbol As String = "", sCountry As String = "", sExchange As String = "", nType As enuSymbolType, nPeriod As enuPeriodicity, nCompression As Short
        oCSV.GetSymbolInfo(sSymbol, sCountry, sExchange, nType, nPeriod, nCompression)
        Assert.Equal({"TEST", "US", "NASDAQ"}, {sSymbol, sCountry, sExchange})
        Assert.Equal(enuSymbolType.enuSymbolTypeStock, nType)
        Assert.Equal(enuPeriodicity.enuPeriodDaily, nPeriod)
        Assert.Equal(1S, nCompression)
    End Sub

    ''' <summary>
    ''' A file read without the dialog (a symbol added from a file): its columns found by the header
    ''' in any order, its bars sorted, a repeated date kept once.
    ''' </summary>
    <Fact>
    Public Sub AFileReadWithoutTheDialogComesBackSortedOneBarADate()
        ' The columns come in a different order from the first test, with an OpenInt column added,
        ' the dates out of order and one date twice. Four lines give three bars.
        Dim sFile As String = MadeFile("Date,Close,High,Low,Open,OpenInt,Volume",
                                       "20240105,5,6,4,4.5,7,500",
                                       "20240104,4,5,3,3.5,6,400",
                                       "20240104,4.25,5,3,3.5,6,400",
                                       "20240103,3,4,2,2.5,5,300")
        Dim oLoadSave As INSLoadSave = New CLSCSV
        Dim adDate() As Date = Nothing, afO(), afH(), afL(), afC(), afV(), afOI() As Single
        ' Here the file path comes as the fifth argument instead of from a dialog.
        Assert.Equal(3, oLoadSave.LoadData("AAPL", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, sFile, enuProfileMode.enuRT, 0, Now, enuPeriodicity.enuPeriodDaily, 1,
                                           adDate, afO, afH, afL, afC, afV, afOI, Nothing, Nothing))
        Assert.Equal({#1/3/2024 5:00#, #1/4/2024 5:00#, #1/5/2024 5:00#}, adDate)
        Assert.Equal({2.5F, 3.5F, 4.5F}, afO)
        Assert.Equal({4.0F, 5, 6}, afH)
        Assert.Equal({2.0F, 3, 4}, afL)
        Assert.Equal({3.0F, 5}, {afC(0), afC(2)})
        ' Either close of the repeated date is accepted, since the test fixes only that one of
        ' them survives.
        Assert.Contains(afC(1), {4.0F, 4.25F})
        Assert.Equal({300.0F, 400, 500}, afV)
        Assert.Equal({5.0F, 6, 7}, afOI)
    End Sub

End Class
