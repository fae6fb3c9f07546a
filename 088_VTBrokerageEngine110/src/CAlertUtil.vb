' Supplies shared helpers for the alert code: display labels for alert types, a mapping from
' real-time alert types to quote fields, hyphen-joined lookup keys, default symbol settings, and
' two kinds of search. GetPattern picks the newest strong enough pattern from a pattern array,
' using the strength threshold read from goOTProcessCallback. The GetTimeStampPatternChecked pair
' scan alert collections for the hit time of a matching active pattern alert. The class holds no
' state, so its members can be called in any order.
Option Strict Off
Option Explicit On

Imports ZenveLor
Imports enuAlertType = ZenveLor.IAlertManager.enuAlertType
Imports enuAlertStatus = ZenveLor.IAlertManager.enuAlertStatus
Imports VelnoMex

Friend Class CAlertUtil

    ''' <summary>
    ''' Maps an alert type to a label with one Select Case and passes the label through TL before
    ''' returning it; any type not listed becomes "?" before that call.
    ''' </summary>
    Friend Shared Function AlertTypeName(ByVal nAlertType As enuAlertType) As String
        Dim sResult As String
        Select Case nAlertType
            Case enuAlertType.ALERT_NewSignalAnySymbol
                sResult = "New Signal"
            Case enuAlertType.ALERT_NewPatternAnySymbol
                sResult = "New Pattern"
            Case enuAlertType.ALERT_rt52WeekHigh
                sResult = "52 Week High"
            Case enuAlertType.ALERT_rt52WeekLow
                sResult = "52 Week Low"
            Case enuAlertType.ALERT_rtAsk
                ' Enum ToString yields the member name, so these cases produce names such as
                ' enuFieldAsk rather than a spaced phrase like the literal cases.
                sResult = enuField.enuFieldAsk.ToString
            Case enuAlertType.ALERT_rtAskSize
                sResult = "Ask Size"
            Case enuAlertType.ALERT_rtBid
                sResult = enuField.enuFieldBid.ToString
            Case enuAlertType.ALERT_rtBidSize
                sResult = "Bid Size"
            Case enuAlertType.ALERT_rtHigh
                sResult = enuField.enuFieldHigh.ToString
            Case enuAlertType.ALERT_rtLast
                sResult = enuField.enuFieldLast.ToString
            Case enuAlertType.ALERT_rtLow
                sResult = enuField.enuFieldLow.ToString
            Case enuAlertType.ALERT_rtNet
                sResult = "Net Change"
            Case enuAlertType.ALERT_rtNetPct
                sResult = "Net Percent Change"
            Case enuAlertType.ALERT_rtOpen
                sResult = enuField.enuFieldOpen.ToString
            Case enuAlertType.ALERT_rtOpenInt
                sResult = "Open Interest"
            Case enuAlertType.ALERT_rtPrevClose
                sResult = "Previous Close"
            Case enuAlertType.ALERT_rtTradeSize
                sResult = "Trade Size"
            Case enuAlertType.ALERT_rtVolume
                sResult = enuField.enuFieldVolume.ToString
            ' Shares its label with ALERT_NewSignalAnySymbol, so the two types cannot be told
            ' apart by this text.
            Case enuAlertType.ALERT_NewSignal
                sResult = "New Signal"
            Case Else
                sResult = "?"
        End Select
        Return TL(sResult)
    End Function

    ''' <summary>
    ''' Only the real-time alert types are mapped. Any other type, such as ALERT_NewSignal or
    ''' ALERT_NewPatternAnySymbol, matches no case and assigns nothing, so the function returns the
    ''' default enuField value, zero.
    ''' </summary>
    Friend Shared Function TranslateAlertToRTField(ByVal nAlert As enuAlertType) As enuField
        Select Case nAlert

            Case enuAlertType.ALERT_rt52WeekHigh
                TranslateAlertToRTField = enuField.enuField52WeekHigh

            Case enuAlertType.ALERT_rt52WeekLow
                TranslateAlertToRTField = enuField.enuField52WeekLow

            Case enuAlertType.ALERT_rtAsk
                TranslateAlertToRTField = enuField.enuFieldAsk

            Case enuAlertType.ALERT_rtAskSize
                TranslateAlertToRTField = enuField.enuFieldAskSize

            Case enuAlertType.ALERT_rtBid
                TranslateAlertToRTField = enuField.enuFieldBid

            Case enuAlertType.ALERT_rtBidSize
                TranslateAlertToRTField = enuField.enuFieldBidSize

            Case enuAlertType.ALERT_rtHigh
                TranslateAlertToRTField = enuField.enuFieldHigh

            Case enuAlertType.ALERT_rtLast
                TranslateAlertToRTField = enuField.enuFieldLast

            Case enuAlertType.ALERT_rtLow
                TranslateAlertToRTField = enuField.enuFieldLow

            Case enuAlertType.ALERT_rtNet
                TranslateAlertToRTField = enuField.enuFieldNet

            Case enuAlertType.ALERT_rtNetPct
                TranslateAlertToRTField = enuField.enuFieldNetPct

            Case enuAlertType.ALERT_rtOpen
                TranslateAlertToRTField = enuField.enuFieldOpen

            Case enuAlertType.ALERT_rtOpenInt
                TranslateAlertToRTField = enuField.enuFieldOpenInt

            Case enuAlertType.ALERT_rtPrevClose
                TranslateAlertToRTField = enuField.enuFieldPrevClose

            Case enuAlertType.ALERT_rtTradeSize
                TranslateAlertToRTField = enuField.enuFieldTradeSize

            Case enuAlertType.ALERT_rtVolume
                TranslateAlertToRTField = enuField.enuFieldVolume

        End Select
    End Function

    ''' <summary>
    ''' Joins the parts with hyphens and writes the symbol type as its number, so IBM, US, NYSE and
    ''' a type whose value is n give "IBM-US-NYSE-n"; equal parts always give the same key.
    ''' </summary>
    Friend Shared Function CollectionKey(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As String
        Return sSymbol & "-" & sCountry & "-" & sExchange & "-" & CStr(nSymbolType)
    End Function

    ''' <summary>
    ''' Appends periodicity and compression to the same four parts CollectionKey uses, so a signal
    ''' key always starts with its symbol's collection key followed by a hyphen.
    ''' </summary>
    Friend Shared Function SignalKey(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String
        Return sSymbol & "-" & sCountry & "-" & sExchange & "-" & CStr(nSymbolType) & "-" & CStr(nPeriodicity) & "-" & CStr(nCompression)
    End Function

    Friend Shared ReadOnly Property AllSymbols() As String
        Get
            Return "ALL Symbols"
        End Get
    End Property

    ''' <summary>
    ''' These defaults return constants, so passing them to CollectionKey with symbol IBM yields
    ''' "IBM-US-NYSE-" followed by the stock type's number.
    ''' </summary>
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
            Return enuSymbolType.enuSymbolTypeStock
        End Get
    End Property

    ''' <summary>
    ''' Returns the entry at positions 1 to 5 whose strength reaches GetPatternPower and whose date
    ''' is the latest among such candidates. bNotFound stays True, and the default TypePatternInfo
    ''' is returned, when the array is Nothing or no entry qualifies. The array needs at least six
    ''' elements, because positions 0 and 5 are read directly.
    ''' </summary>
    Public Shared Function GetPattern(ByVal atPatternInfo() As TypePatternInfo, ByRef bNotFound As Boolean) As TypePatternInfo
        ' if more than one pattern has been recognized within one day, we take the one with somewhat demanded strenght
        Dim nMinPatternStrenght As Integer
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
            ' Walks from 5 down to 1 and replaces the choice only on a strictly later date, so on
            ' a tie the higher index wins: if entries 5 and 3 share the newest date, 5 is taken
            ' first and 3 fails the > test.
            For i = 5 To 1 Step -1
                With atPatternInfo(i)
                    If .nStrength >= nMinPatternStrenght Then
                        ' Entry 0 only seeds the comparison date, whatever its strength, so a
                        ' candidate must be newer than entry 0 to be chosen.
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
    ''' Returns DateHit of the matching alert nearest the end of the list. A match has the same
    ''' symbol ignoring case, active status, RTField equal to ALERT_NewPatternAnySymbol, and the
    ''' given periodicity and compression. SortedList orders values by key, so the highest matching
    ''' key wins.
    ''' </summary>
    Public Shared Function GetTimeStampPatternChecked(ByVal sSymbol As String, ByVal colAlerts As SortedList, ByVal nPeriod As enuPeriodicity, ByVal nCompression As Short) As Date
        Dim oAlert As IAlert
        Dim i As Integer
        For i = colAlerts.Count - 1 To 0 Step -1
            oAlert = colAlerts.Values(i)
            With oAlert
                If StrComp(.Symbol, sSymbol, vbTextCompare) = 0 Then
                    If .Status = enuAlertStatus.Alert_Active Then
                        If .RTField = enuAlertType.ALERT_NewPatternAnySymbol Then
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
        ' Nothing converts to the default Date, midnight on 1/1/0001, which callers get when
        ' nothing matches or the list is empty.
        Return Nothing
    End Function
    ''' <summary>
    ''' Runs the same search over a CNSCollection, read by position from Count - 1 down to 0; the
    ''' two versions must be kept in step when the match rules change.
    ''' </summary>
    Public Shared Function GetTimeStampPatternCheckedVT(ByVal sSymbol As String, ByVal colAlerts As VelnoMex.CNSCollection, ByVal nPeriod As enuPeriodicity, ByVal nCompression As Short) As Date
        Dim oAlert As IAlert
        Dim i As Integer
        For i = colAlerts.Count - 1 To 0 Step -1
            oAlert = colAlerts.Item(i)
            With oAlert
                If StrComp(.Symbol, sSymbol, vbTextCompare) = 0 Then
                    If .Status = enuAlertStatus.Alert_Active Then
                        If .RTField = enuAlertType.ALERT_NewPatternAnySymbol Then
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
