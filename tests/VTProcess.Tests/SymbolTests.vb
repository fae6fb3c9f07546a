Imports VTProcess110

''' <summary>
''' A symbol of the symbols database (Lists\US\Symbols32.vtd): CSymbol finds a stock in its type's
''' table, by its symbol or by its full key, and reads its fields; one the database does not list
''' has none.
''' </summary>
Public Class SymbolTests

    <Fact>
    Public Sub AListedStockIsFoundWithItsFields()
        NewFolder()
        goGlobals.gdbSymbols.Execute("INSERT INTO Stocks (Symbol, Country, Exchange, SymbolType, Name) VALUES ('IBM', 'US', 'NYSE', 1, 'International Business Machines')")
        Dim oSymbol As New CSymbol
        Dim tSymbol As New tSymbol With {.sSymbol = "IBM", .sCountry = "US", .sExchange = "NYSE", .nSymbolType = enuSymbolType.enuSymbolTypeStock}
        oSymbol.Initialize(tSymbol, "SymbolTests")
        Assert.True(CType(oSymbol, INSSymbol).FieldExists("Name", enuFieldType.enuFieldTypeString), ErrorLog())
        Assert.Equal("International Business Machines", CType(oSymbol, INSSymbol).GetString("Name"))
        ' As the analysis initializes its symbol (INSSymbol.Initialize, by the full key).
        Dim oByKey As INSSymbol = New CSymbol
        oByKey.Initialize("IBM", "US", "NYSE", enuSymbolType.enuSymbolTypeStock, "SymbolTests")
        Assert.Equal("International Business Machines", oByKey.GetString("Name"))

        Dim oOther As New CSymbol
        Dim tOther As New tSymbol With {.sSymbol = "MSFT", .sCountry = "US", .sExchange = "NASDAQ", .nSymbolType = enuSymbolType.enuSymbolTypeStock}
        oOther.Initialize(tOther, "SymbolTests")
        Assert.False(CType(oOther, INSSymbol).FieldExists("Name", enuFieldType.enuFieldTypeString))
    End Sub

End Class
