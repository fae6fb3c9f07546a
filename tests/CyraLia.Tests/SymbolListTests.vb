Imports CyraLia

''' <summary>
''' Edit > Symbol List (frmSymbolList): the form opens as the program opens it and initialises
''' (its Load handler is joined now): the data sources the process layer names, the countries and
''' the lists of the chosen source, and the profile's focus list.
''' </summary>
Public Class SymbolListTests

    <Fact>
    Public Sub SymbolListOpensWithTheDataSourcesAndLists()
        NewFolder()
        ' A list in the symbols database's list of lists (shipped empty).
        goGlobals.gdbSymbols.Execute("INSERT INTO Lists (DisplayName, TableName) VALUES ('Technology', 'FocusListTechnology')")
        goGlobals.gdbSymbols.Execute("CREATE TABLE FocusListTechnology (Symbol TEXT(20), Country TEXT(10), Exchange TEXT(50), SymbolType SHORT, Name TEXT(100), NVIndustry TEXT(100))")
        goGlobals.gdbSymbols.Execute("INSERT INTO FocusListTechnology VALUES ('IBM', 'US', 'NYSE', 1, 'International Business Machines', 'Computers')")
        goGlobals.gdbSymbols.Execute("INSERT INTO FocusListTechnology VALUES ('MSFT', 'US', 'NASDAQ', 1, 'Microsoft', 'Software')")
        Dim oLoadSave As INSLoadSave = MadeObject(Of INSLoadSave).Make("VendorName", "Dalriza", "DirectoryBased", False)
        goOTProcessCallback = MadeObject(Of IOTProcessCallback).Make("GetLoadSaveDataSources", New String() {"Dalriza"}, "GetLoadSave", oLoadSave)
        Dim asSources As New List(Of String), asLists As New List(Of String)
        Dim bLoaded As Boolean
        WhenShown(Of frmSymbolList)(Sub(f)
                                        bLoaded = True
                                        For Each o As Object In f.cmbDataSource.Items
                                            asSources.Add(CStr(o))
                                        Next
                                        For Each o As Object In f.cmbList.Items
                                            asLists.Add(CStr(o))
                                        Next
                                        f.Close()
                                    End Sub)
        Dim oForm As New frmSymbolList
        oForm.ShowForm()
        Assert.True(bLoaded)
        Assert.NotEmpty(asSources)
        Assert.Contains("Technology", asLists)
        Assert.Equal("", LoggedErrors())
    End Sub

    ''' <summary>
    ''' A future's contract dates: the first notice day a rule names, and the contract month that a
    ''' start late in a month moves to.
    ''' </summary>
    <Fact>
    Public Sub ContractDatesOfAFuture()
        NewFolder()
        Using oForm As New frmSymbolList
            ' 1 March 2024 is a Friday, and the day after February's last Friday.
            Assert.Equal(#3/1/2024#, oForm.CalcFND("1ST FRIDAY CURRENT", #3/15/2024#))
            Assert.Equal(#2/23/2024#, oForm.CalcFND("LAST FRIDAY CURRENT", #2/10/2024#))
            ' A start on 31 January moves to the February contract, not into March.
            Dim sContract As String = Nothing, dContract As Date = #1/31/2024#
            Assert.Equal("ESG4", oForm.FutureSym("ES", "GJMQVZ", sContract, dContract))
            Assert.Equal(#2/29/2024#, dContract)
        End Using
        Assert.Equal("", LoggedErrors())
    End Sub

End Class
