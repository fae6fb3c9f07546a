Imports System.IO
Imports VTProcess110
Imports VTGraphs110

''' <summary>
''' The drawings of the charts (CGraphicalObjects): each chart key (symbol, country, exchange and
''' type) keeps one blob of its charts' drawings, told to the other charts of that key and stored
''' in the GraphicalObjects table (GraphicalObjects.sql), from where a later session reads it back.
''' </summary>
Public Class GraphicalObjectsTests

    ''' <summary>A chart as the charting part is one to the drawings' store: it packs its drawings
    ''' into one blob (CPersistenceGO) and hears of the others' changes.</summary>
    Private Class CChartDrawings
        Implements IOTGraphNotify
        Public ReadOnly Added As New List(Of IOTGraph)
        Public Blob As Byte()
        Public Property Tag As Integer Implements IOTGraphNotify.Tag
        Public Sub NotifyGraphAdded(ByVal oGraph As IOTGraph) Implements IOTGraphNotify.NotifyGraphAdded
            Added.Add(oGraph)
        End Sub
        Public Sub NotifyGraphDeleted(ByVal oGraph As IOTGraph) Implements IOTGraphNotify.NotifyGraphDeleted
        End Sub
        Public Sub NotifyGraphChanged(ByVal oGraph As IOTGraph) Implements IOTGraphNotify.NotifyGraphChanged
        End Sub
        Public Function GraphData() As Byte() Implements IOTGraphNotify.GraphData
            Return Blob
        End Function
    End Class

    Private Shared Function DrawingsDatabase() As DAO.Database
        Dim oDB As DAO.Database = modUtility.goDBEngine().CreateDatabase(Path.Combine(msDir, "Drawings.otd"), DAO.LanguageConstants.dbLangGeneral)
        Dim sScript As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "004_VTProcess110", "src", "GraphicalObjects.sql")
        oDB.Execute(String.Join(" ", File.ReadAllLines(sScript).Where(Function(s) Not s.StartsWith("--"))).Trim().TrimEnd(";"c))
        Return oDB
    End Function

    <Fact>
    Public Sub DrawingIsKeptPerChartKeyAndReadBack()
        NewFolder()
        Dim oDB As DAO.Database = DrawingsDatabase()
        moGlobals.goGraphicalObjects = New CGraphicalObjects
        modMain.goGraphicalObjects.Initialize(oDB)

        ' A trend line with an alert, tagged 7, drawn on one of two charts of IBM.
        Dim oLine As New CDrawTrendline
        oLine.SetProperties(enuTrendlineProp.enuLinePropAlert, True)
        oLine.SetTag(7)
        Dim abyLine() As Byte = oLine.GetSettings()
        Dim oPacker As New CPersistenceGO
        oPacker.AddSBlob2BBlob(abyLine, abyLine.Length, "Price")
        Dim oChart1 As New CChartDrawings With {.Blob = oPacker.BBlob}
        Dim oChart2 As New CChartDrawings
        With modMain.goGraphicalObjects
            .Subscribe("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, oChart1)
            .Subscribe("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, oChart2)
            .AddGraph("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, oLine, oChart1)
            .Unsubscribe("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, oChart2)
            .Unsubscribe("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock, oChart1)
            .Terminate()
        End With
        ' The other chart of the key is told of the new line, the drawing one is not.
        Assert.Equal({CType(oLine, IOTGraph)}, oChart2.Added.ToArray())
        Assert.Empty(oChart1.Added)

        ' A later session reads the key's drawings from the database; another key has none.
        Dim oStore As New CGraphicalObjects
        oStore.Initialize(oDB)
        Assert.Null(oStore.LoadGO("MSFT", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock))
        Dim oReader As New CPersistenceGO
        oReader.BBlob = oStore.LoadGO("IBM", "US", "NASDAQ", enuSymbolType.enuSymbolTypeStock)
        oReader.EnumBegin("")
        Dim nType As enuGraphType, sArea As String = Nothing, abyRecord() As Byte = Nothing
        Assert.True(oReader.EnumNextSBlob(nType, sArea, abyRecord), ErrorLog())
        Assert.Equal(oLine.Type, nType)
        Assert.Equal("Price", sArea)
        Dim oCopy As New CDrawTrendline
        oCopy.SetSettings(abyRecord)
        Assert.Equal(7, CInt(oCopy.GetTag()))
        Assert.True(CBool(oCopy.GetProperties(enuTrendlineProp.enuLinePropAlert)))
        Assert.False(oReader.EnumNextSBlob(nType, sArea, abyRecord))
    End Sub

End Class
