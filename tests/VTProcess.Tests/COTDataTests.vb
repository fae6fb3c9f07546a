Imports System.IO
Imports VTProcess110

''' <summary>
''' The COT reports of a commodity: Database\cot32.otd, which the process layer's start creates,
''' holds each commodity's weekly reports in a table named after it, listed in Symbols; the COT data
''' loads them oldest first.
''' </summary>
Public Class COTDataTests

    <Fact>
    Public Sub ACommoditysReportsAreReadOldestFirst()
        NewFolder()
        Dim sCOT As String = Path.Combine(msDir, "Database", "cot32.otd")
        Assert.True(File.Exists(sCOT), ErrorLog())
        Dim oDB As DAO.Database = modUtility.goDBEngine().OpenDatabase(sCOT)
        oDB.Execute("INSERT INTO Symbols (OTSymbol, Exchange, COTID) VALUES ('CL', 'NYMEX', 'CRUDE OIL')")
        oDB.Execute("CREATE TABLE CL ([Date] DATETIME, CommercialLong LONG, CommercialShort LONG, NonCommercialLong LONG, NonCommercialShort LONG, UnreportableLong LONG, UnreportableShort LONG)")
        oDB.Execute("INSERT INTO CL VALUES (#3/12/2024#, 500, 600, 300, 200, 40, 40)")
        oDB.Execute("INSERT INTO CL VALUES (#3/5/2024#, 510, 590, 290, 210, 45, 45)")
        oDB.Close()

#Disable Warning BC40000
        Dim oCOT As CCOTCommodityData = moGlobals.COTData.Item("CL", True)
#Enable Warning BC40000
        Assert.True(oCOT IsNot Nothing, ErrorLog())
        Assert.Equal("CRUDE OIL", oCOT.Description)
        Assert.Equal(2, oCOT.NumRecs)
        Assert.Equal({#3/5/2024#, #3/12/2024#}, {oCOT.Date(0), oCOT.Date(1)})
        Assert.Equal({510, 500}, {oCOT.CommercialLong(0), oCOT.CommercialLong(1)})
        Assert.Equal(200, oCOT.NonCommercialShort(1))
        Assert.Null(moGlobals.COTData.Item("ZZ", True))
    End Sub

End Class
