' Writes small symbol files into the test folder and reads them with CSymbolImport, the way File >
' Import does, to check which symbols come out. FileExtentionIndex picks the import type from the
' file name, and that type is then passed to GetSymbols. The header test opens and closes the file
' around GetSymbols, while the plain test calls GetSymbols alone. GetSymbols returns a SortedList
' keyed by symbol and fills the second SortedList passed in, which is expected to stay empty here.
Imports System.IO
Imports CyraLia

''' <summary>
''' File > Import's reading of a symbol list (CSymbolImport): a .csv is a text list; with a header
''' its columns are read by name (symbol, country, exchange, type, group), one symbol a line and the
''' first of a repeated one kept; without one every field is a symbol.
''' </summary>
Public Class SymbolImportTests

    <Fact>
    Public Sub SymbolsOfAMadeCsvAreImportedByTheirColumns()
        NewFolder()
        Dim sFile As String = Path.Combine(msDir, "Import.csv")
        ' The data lines include a blank line and a second IBM line with another group; the type
        ' column holds the enum's integer value, not its name.
        File.WriteAllLines(sFile, {"Symbol,Country,Exchange,Type,Group",
                                   "IBM,US,NYSE," & CInt(enuSymbolType.enuSymbolTypeStock) & ",Computers",
                                   "MSFT,US,NASDAQ," & CInt(enuSymbolType.enuSymbolTypeStock) & ",Software",
                                   "",
                                   "IBM,US,NYSE," & CInt(enuSymbolType.enuSymbolTypeStock) & ",Duplicate",
                                   "ES,US,CME," & CInt(enuSymbolType.enuSymbolTypeFuture) & ",Indexes"})
        Dim oImport As New CSymbolImport
        Dim nType As enuImportType = oImport.FileExtentionIndex(sFile)
        Assert.Equal(enuImportType.enuImportTypeText, nType)
        Assert.True(oImport.OpenFile(sFile, nType), ErrorLog())
        Dim colBad As New SortedList(Of String, String)
        Dim colSymbols As SortedList(Of String, tSymbol) = oImport.GetSymbols(sFile, "", "", nType, colBad)
        oImport.CloseFile()

        Assert.True(colSymbols IsNot Nothing, ErrorLog())
        ' The blank line adds nothing and the repeated IBM is dropped; the Computers group checked
        ' below shows that the first IBM is the one kept.
        Assert.Equal(3, colSymbols.Count)
        ' The values are ordered by symbol, so the index-based asserts that follow do not depend
        ' on the list's keys.
        Dim atSymbols() As tSymbol = colSymbols.Values.OrderBy(Function(t) t.sSymbol).ToArray()
        Assert.Equal({"ES", "IBM", "MSFT"}, atSymbols.Select(Function(t) t.sSymbol).ToArray())
        Assert.Equal({"CME", "NYSE", "NASDAQ"}, atSymbols.Select(Function(t) t.sExchange).ToArray())
        Assert.Equal(enuSymbolType.enuSymbolTypeFuture, atSymbols(0).nSymbolType)
        Assert.Equal("Computers", atSymbols(1).sGroup)
        Assert.Empty(colBad)
        Assert.Equal("", LoggedErrors())
    End Sub

    <Fact>
    Public Sub AListWithoutHeaderIsReadAsSymbols()
        NewFolder()
        Dim sFile As String = Path.Combine(msDir, "Plain.txt")
        ' With no header, the line holding two names gives two trimmed symbols, the word symbol is
        ' not among the results, and the second AAPL is dropped, leaving three keys in sorted
        ' order.
        File.WriteAllLines(sFile, {"AAPL, MSFT", "IBM", "symbol", "AAPL"})
        Dim oImport As New CSymbolImport
        Dim nType As enuImportType = oImport.FileExtentionIndex(sFile)
        Assert.Equal(enuImportType.enuImportTypeText, nType)
        Dim colSymbols As SortedList(Of String, tSymbol) = oImport.GetSymbols(sFile, "", "", nType, New SortedList(Of String, String))
        Assert.Equal({"AAPL", "IBM", "MSFT"}, colSymbols.Keys.ToArray())
    End Sub

End Class
