''' <summary>
''' Wraps late-bound calls on a caller-supplied object by forwarding each request to the object's
''' member of the same name and returning or passing back its results. Methods with array parameters
''' first assign empty typed arrays, so the object receives initialized arrays instead of Nothing
''' and then fills them by reference. The class keeps no state, and every member is Shared and takes
''' the target object on each call.
''' </summary>
Friend Class CLSTC2000Wrapper
    'Declare a function to call with a reference to the Array type
    'See http://support.microsoft.com/kb/189770/EN-US for a discussion
    '============================================================================
    '
    ' Name:   GetPrices
    ' Desc:   get daily, weekly, monthly, or intraday data for a stock
    '
    '============================================================================
    Friend Shared Sub GetPrices(ByVal lWordenNumber As Integer, ByRef afOpen As Array, ByRef afHigh As Array, ByRef afLow As Array, _
                                ByRef afClose As Array, ByRef alVolume As Array, ByRef alDate As Array, ByVal lNumRec As Integer, _
                                ByVal oStock As Object)
        ' The four price parameters all start out pointing to this one empty Single array, and
        ' volume and date share the empty Integer array below.
        Dim afZero() As Single = {}
        Dim alZero() As Integer = {}
        'Arrays need to be initialized before call (NULL=empty)
        afOpen = afZero
        afHigh = afZero
        afLow = afZero
        afClose = afZero
        alVolume = alZero
        alDate = alZero
        ' The call is resolved at run time through Object, so a missing member or a mismatched
        ' argument list fails only when this line executes.
        oStock.GetPrices(lWordenNumber, afOpen, afHigh, afLow, afClose, alVolume, alDate, lNumRec)
    End Sub
    Friend Shared ReadOnly Property TCEnabled(ByVal oStock As Object) As Boolean
        Get
            ' The late-bound result is converted to Boolean on return, so a value that cannot be
            ' converted raises an error here.
            Return oStock.TCEnabled
        End Get
    End Property
    Friend Shared Sub GetAllChartLists(ByRef aChartListNames As Array, ByRef aListType As Array, ByVal oStock As Object)
        ' Chart list names start as an empty String array and list types as an empty Integer
        ' array, following the same pre-initialization as GetPrices.
        Dim afZero() As String = {}
        Dim alZero() As Integer = {}
        aChartListNames = afZero
        aListType = alZero
        oStock.GetAllChartLists(aChartListNames, aListType)
    End Sub
    Friend Shared Function WordenNumFromSymbol(ByVal sSymbol As String, ByVal oStock As Object) As Integer
        ' The late-bound result is converted to Integer, just as the other lookup functions
        ' convert to their declared return types.
        Return oStock.WordenNumFromSymbol(sSymbol)
    End Function
    Friend Shared Function StockIsActive(ByVal lWordenNum As Integer, ByVal oStock As Object) As Boolean
        Return oStock.StockIsActive(lWordenNum)
    End Function
    Friend Shared Function CompanyName(ByVal lWordenNum As Integer, ByVal oStock As Object) As String
        Return oStock.CompanyName(lWordenNum)
    End Function
    Friend Shared Function Exchange(lWordenNum As Integer, oStock As Object) As Integer
        Return oStock.Exchange(lWordenNum)
    End Function
    Friend Shared Function Category(lWordenNum As Integer, oStock As Object) As Integer
        Return oStock.Category(lWordenNum)
    End Function
    Friend Shared Sub GetSymbolsForChartListEX(ByRef lListIndex As Integer, ByRef aSymbols As Array, ByRef aWordenNumbers As Array, ByRef aNames As Array, ByRef aStartDates As Array, _
                                               ByRef sEndDate As String, ByVal oStock As Object)

        ' Symbols and names start as empty String arrays, while the numbers and start dates start
        ' as empty Integer arrays.
        Dim afZero() As String = {}
        Dim alZero() As Integer = {}
        aSymbols = afZero
        aNames = afZero
        aWordenNumbers = alZero
        aStartDates = alZero
        ' The end date is reset before the call, so any value the caller passed in is discarded;
        ' lListIndex is also ByRef, so the object may change it.
        sEndDate = ""
        oStock.GetSymbolsForChartListEX(lListIndex, aSymbols, aWordenNumbers, aNames, aStartDates, sEndDate)
    End Sub
End Class
