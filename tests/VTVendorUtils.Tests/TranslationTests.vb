Imports System.IO
Imports Xunit
Imports ZenveLor
Imports VTVendorUtils110

''' <summary>
''' Symbols translated as 092, 054 and 091 translate them: through the shared CVendorsUtils, over
''' the Dlls\Vendors.otd that the build ships, for vendor 4 (DTN), whose forms the database holds.
''' </summary>
Public Class TranslationTests

    Private Const DTN As Integer = 4

    Private Shared Function Translation() As CVendorsUtils
        Dim sDir As String = Path.Combine(Path.GetTempPath(), "vendorutils-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        modOTError.InitError(sDir, "VendorUtils.log")
        Dim oUtils As CVendorsUtils = CVendorsUtils.GetInstance
        oUtils.InitDatabase(Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(TranslationTests).Assembly.Location), "..", "..", "..", "..", "out", "Dlls", "Vendors.otd")))
        Return oUtils
    End Function

    ''' <summary>
    ''' A future goes to the vendor's form (its base from SymbolTranslation, a two-digit year) with
    ''' the vendor given by ID, and back to the program's form with the vendor given by name.
    ''' </summary>
    <Fact>
    Public Sub FutureGoesToTheVendorsFormAndBack()
        Dim oUtils As CVendorsUtils = Translation()
        Dim sYear As String = (Now.Year Mod 10).ToString()
        Dim sVendor As String = oUtils.VendorSymbol(DTN, "", "ESH" & sYear, "US", "CME", enuSymbolType.enuSymbolTypeFuture)
        Assert.Equal("@ESH" & (Now.Year Mod 100).ToString("00"), sVendor)
        Assert.Equal("ESH" & sYear, oUtils.NirvSymbol(-1, "DTN", sVendor, "US", "CME", enuSymbolType.enuSymbolTypeFuture))
        ' A base with no translation row keeps its letters.
        Assert.Equal("ZBM" & (Now.Year Mod 100).ToString("00"), oUtils.VendorSymbol(DTN, "DTN", "ZBM" & sYear, "US", "CBOT", enuSymbolType.enuSymbolTypeFuture))
    End Sub

    ''' <summary>
    ''' A forex symbol is read into its parts, takes the vendor's default contributor and reference
    ''' currency on the way out, and drops the default contributor on the way back.
    ''' </summary>
    <Fact>
    Public Sub ForexSymbolIsParsedAndTranslated()
        Dim oUtils As CVendorsUtils = Translation()
        Dim sFirst As String = "", sSecond As String = "", sContributor As String = "", sSpot As String = ""
        Assert.True(oUtils.ParseForexSymbol("EURUSD@FXCM 1M", sFirst, sSecond, sContributor, sSpot))
        Assert.Equal({"EUR", "USD", "FXCM", "1M"}, {sFirst, sSecond, sContributor, sSpot})

        Assert.Equal("EURUSD.FXCM", oUtils.VendorSymbol(DTN, "DTN", "EURUSD", "", "", enuSymbolType.enuSymbolTypeForex))
        Assert.Equal("USDJPY.FXCM", oUtils.VendorSymbol(DTN, "DTN", "JPY", "", "", enuSymbolType.enuSymbolTypeForex))
        Assert.Equal("EURUSD", oUtils.NirvSymbol(DTN, "DTN", "EURUSD.FXCM", "", "", enuSymbolType.enuSymbolTypeForex))
    End Sub

    ''' <summary>The vendor's prefix for a country's stocks is put on once, and only for that country.</summary>
    <Fact>
    Public Sub CountrySpecificStockTakesTheVendorsPrefix()
        Dim oUtils As CVendorsUtils = Translation()
        Assert.Equal("C.RY", oUtils.VendorSymbol(DTN, "DTN", "RY", "CA", "TSX", enuSymbolType.enuSymbolTypeStock))
        Assert.Equal("C.RY", oUtils.VendorSymbol(DTN, "DTN", "C.RY", "CA", "TSX", enuSymbolType.enuSymbolTypeStock))
        Assert.Equal("IBM", oUtils.VendorSymbol(DTN, "DTN", "IBM", "US", "NYSE", enuSymbolType.enuSymbolTypeStock))
    End Sub

End Class
