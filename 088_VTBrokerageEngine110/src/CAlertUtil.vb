Option Strict Off
Option Explicit On

Imports ZenveLor
Imports ZenveLor.IAlertManager
Imports VelnoMex

Friend Class CAlertUtil

    ''' <summary>
    ''' Both AnyNewSignal and Signal map to "New Signal". Unlisted types give "?". The result is
    ''' passed through TL before it is returned.
    ''' </summary>
    Friend Shared Function AlertTypeName(ByVal nAlertType As enuAlertType) As String
        Dim sResult As String
        Select Case nAlertType
            Case enuAlertType.AnyNewSignal
                sResult = "New Signal"
            Case enuAlertType.AnyNewPattern
                sResult = "New Pattern"
            Case enuAlertType.FiftyTwoWeekHigh
                sResult = "52 Week High"
            Case enuAlertType.FiftyTwoWeekLow
                sResult = "52 Week Low"
            Case enuAlertType.Ask
                sResult = enuField.Ask.ToString
            Case enuAlertType.AskSize
                sResult = "Ask Size"
            Case enuAlertType.Bid
                sResult = enuField.Bid.ToString
            Case enuAlertType.BidSize
                sResult = "Bid Size"
            Case enuAlertType.High
                sResult = enuField.High.ToString
            Case enuAlertType.Last
                sResult = enuField.Last.ToString
            Case enuAlertType.Low
                sResult = enuField.Low.ToString
            Case enuAlertType.NetChange
                sResult = "Net Change"
            Case enuAlertType.NetPercentChange
                sResult = "Net Percent Change"
            Case enuAlertType.Open
                sResult = enuField.Open.ToString
            Case enuAlertType.OpenInterest
                sResult = "Open Interest"
            Case enuAlertType.PreviousClose
                sResult = "Previous Close"
            Case enuAlertType.TradeSize
                sResult = "Trade Size"
            Case enuAlertType.Volume
                sResult = enuField.Volume.ToString
            Case enuAlertType.Signal
                sResult = "New Signal"
            Case Else
                sResult = "?"
        End Select
        Return TL(sResult)
    End Function

    ''' <summary>
    ''' Only quote-field alerts are mapped. AnyNewPattern, AnyNewSignal, Signal and any other
    ''' unlisted type fall through and return the default enuField value (zero).
    ''' </summary>
    Friend Shared Function TranslateAlertToRTField(ByVal nAlert As enuAlertType) As enuField
        Select Case nAlert

            Case enuAlertType.FiftyTwoWeekHigh
                TranslateAlertToRTField = enuField.FiftyTwoWeekHigh

            Case enuAlertType.FiftyTwoWeekLow
                TranslateAlertToRTField = enuField.FiftyTwoWeekLow

            Case enuAlertType.Ask
                TranslateAlertToRTField = enuField.Ask

            Case enuAlertType.AskSize
                TranslateAlertToRTField = enuField.AskSize

            Case enuAlertType.Bid
                TranslateAlertToRTField = enuField.Bid

            Case enuAlertType.BidSize
                TranslateAlertToRTField = enuField.BidSize

            Case enuAlertType.High
                TranslateAlertToRTField = enuField.High

            Case enuAlertType.Last
                TranslateAlertToRTField = enuField.Last

            Case enuAlertType.Low
                TranslateAlertToRTField = enuField.Low

            Case enuAlertType.NetChange
                TranslateAlertToRTField = enuField.NetChange

            Case enuAlertType.NetPercentChange
                TranslateAlertToRTField = enuField.NetPercentChange

            Case enuAlertType.Open
                TranslateAlertToRTField = enuField.Open

            Case enuAlertType.OpenInterest
                TranslateAlertToRTField = enuField.OpenInterest

            Case enuAlertType.PreviousClose
                TranslateAlertToRTField = enuField.PreviousClose

            Case enuAlertType.TradeSize
                TranslateAlertToRTField = enuField.TradeSize

            Case enuAlertType.Volume
                TranslateAlertToRTField = enuField.Volume

        End Select
    End Function

    ''' <summary>
    ''' Builds the key as symbol-country-exchange-type, with the type as its number, e.g.
    ''' "IBM-US-NYSE-&lt;n&gt;". Case is kept, so "ibm" and "IBM" give different keys.
    ''' </summary>
    Friend Shared Function CollectionKey(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
        Return sSymbol & "-" & sCountry & "-" & sExchange & "-" & CStr(nSymbolType)
    End Function

    ''' <summary>
    ''' Extends the CollectionKey layout with periodicity and compression, so a signal key always
    ''' starts with its symbol's collection key.
    ''' </summary>
    Friend Shared Function SignalKey(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String
        Return sSymbol & "-" & sCountry & "-" & sExchange & "-" & CStr(nSymbolType) & "-" & CStr(nPeriodicity) & "-" & CStr(nCompression)
    End Function

    Friend Shared ReadOnly Property AllSymbols() As String
        Get
            Return "ALL Symbols"
        End Get
    End Property

    Friend Shared ReadOnly Property DefaultCountry() As String
        Get
            Return "US"
        End Get
    End Property

    Friend Shared ReadOnly Property DefaultExchange() As String
        Get
            Return "NYSE"
        End Get
    End Property

    Friend Shared ReadOnly Property DefaultSymbolType() As enuSymbolType
        Get
            Return enuSymbolType.Stock
        End Get
    End Property

    ''' <summary>
    ''' The array must hold at least six elements, indices 0 to 5. Element 0 is never returned. It
    ''' only sets the date a candidate must beat, and its strength is not checked.
    ''' </summary>
    Public Shared Function GetPattern(ByVal atPatternInfo() As TypePatternInfo, ByRef bNotFound As Boolean) As TypePatternInfo
        ' if more than one pattern has been recognized within one day, we take the one with somewhat demanded strenght
        Dim nMinPatternStrenght As Integer
        ' On Nothing input or no match, bNotFound stays True and the default TypePatternInfo is
        ' returned.
        Dim dNewestTime As Date
        Dim nIdxFound As Integer
        Dim i As Integer

        bNotFound = True
        If Not atPatternInfo Is Nothing Then
            ' initialize search with patterns timestamp
            dNewestTime = atPatternInfo(0).dDate

            ' search most recently occured pattern > demanded strenght
            nIdxFound = -1
            nMinPatternStrenght = goOTProcessCallback.GetPatternPower
            ' Scanning from 5 down with a strict ">" means that among equal dates the highest
            ' index wins.
            For i = 5 To 1 Step -1
                With atPatternInfo(i)
                    If .nStrength >= nMinPatternStrenght Then
                        If .dDate > dNewestTime Then
                            dNewestTime = .dDate
                            nIdxFound = i
                        End If
                    End If
                End With
            Next

            ' pattern found?
            If nIdxFound <> -1 Then
                bNotFound = False
                Return atPatternInfo(nIdxFound)
            End If
        End If
    End Function

    ''' <summary>
    ''' Scans from the last entry back, so among matches the entry with the highest SortedList key
    ''' wins. The symbol compare ignores case.
    ''' </summary>
    Public Shared Function GetTimeStampPatternChecked(ByVal sSymbol As String, ByVal colAlerts As SortedList, ByVal nPeriod As enuPeriodicity, ByVal nCompression As Short) As Date
        Dim oAlert As IAlert
        Dim i As Integer
        For i = colAlerts.Count - 1 To 0 Step -1
            oAlert = colAlerts.Values(i)
            With oAlert
                If StrComp(.Symbol, sSymbol, vbTextCompare) = 0 Then
                    If .Status = enuAlertStatus.Active Then
                        If .RTField = enuAlertType.AnyNewPattern Then
                            If .Periodicity = nPeriod Then
                                If .Compression = nCompression Then
                                    Return .DateHit
                                End If
                            End If
                        End If
                    End If
                End If
            End With
        Next i
        ' For a Date this is Date.MinValue, which is also the result for an empty collection.
        Return Nothing
    End Function
    ''' <summary>
    ''' Same match rules as GetTimeStampPatternChecked, in CNSCollection index order.
    ''' </summary>
    Public Shared Function GetTimeStampPatternCheckedVT(ByVal sSymbol As String, ByVal colAlerts As VelnoMex.CNSCollection, ByVal nPeriod As enuPeriodicity, ByVal nCompression As Short) As Date
        Dim oAlert As IAlert
        Dim i As Integer
        For i = colAlerts.Count - 1 To 0 Step -1
            oAlert = colAlerts(i)
            With oAlert
                If StrComp(.Symbol, sSymbol, vbTextCompare) = 0 Then
                    If .Status = enuAlertStatus.Active Then
                        If .RTField = enuAlertType.AnyNewPattern Then
                            If .Periodicity = nPeriod Then
                                If .Compression = nCompression Then
                                    Return .DateHit
                                End If
                            End If
                        End If
                    End If
                End If
            End With
        Next i
        Return Nothing
    End Function

End Class
