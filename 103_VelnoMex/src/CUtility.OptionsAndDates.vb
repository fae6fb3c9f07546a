' Holds CUtility members for timeframe and group state, business dates, option symbols, SQL text,
' price series, spreads and voted-signal comparison; most are independent helpers, and the shared
' ones need no instance. The timeframe members read moTimeFrames and moGroups and hand out copies
' or flattened arrays, while ClearTimeframesAndGroups only empties msRemovedGroups and
' msRemovedTimeFrames. The option-symbol members delegate to modOptionsUtils, and
' ConvertSQLToANSI92 delegates to its shared counterpart. Every method runs its work inside a Try
' whose filter calls FilterNativeException, after which LogError records the managed and native
' stacks. When the filter accepts an exception, the member returns its type's default: Nothing,
' False, 0 or the default Date. Option Compare Text makes the string comparisons in this file
' case-insensitive, including those done by InStr and Replace.
Option Compare Text

Imports ZenveLor.modSignals
Imports ZenveLor.modUtilsMath
Imports ZenveLor.modTrading
Imports ZenveLor.modUtilities
Imports ZenveLor.modUtilCode
Imports ZenveLor.modMSDF
Imports ZenveLor.recNSAutoRegCfgParams
Imports ZenveLor.recNSTechIndCfg
Imports ZenveLor.recNSTradeACfg
Imports ZenveLor.CNSDPBase
Imports ZenveLor

Imports System.Net.Mail

Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Runtime.InteropServices.Marshal

Imports VT.WSP.WealthLab

Partial Public Class CUtility

#Region "TimeFrame and Groups Collection"

    ''' <summary>
    ''' Returns a new SortedList built from moTimeFrames, so callers can add or remove entries
    ''' without touching the stored collection; the entries still refer to the same CPeriod objects.
    ''' When moTimeFrames is Nothing the result is an empty list rather than Nothing.
    ''' </summary>
    Public ReadOnly Property GetTimeFrames() As IDictionary(Of String, CPeriod)
        Get
            Dim sProcName As String = "GetTimeFrames"
            Dim sNativeException As String = String.Empty

            Try
                Dim oTimeFrames = New SortedList(Of String, CPeriod)
                ' The SortedList copy constructor orders the entries by their string keys, which
                ' is the order LoadPCs relies on when it indexes Values.
                If moTimeFrames IsNot Nothing Then oTimeFrames = New SortedList(Of String, CPeriod)(moTimeFrames)
                Return oTimeFrames

            Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns a fresh list holding moGroups' items, or an empty list when moGroups is Nothing, so
    ''' callers never get the stored list itself.
    ''' </summary>
    Public ReadOnly Property GetGroups() As List(Of String)
        Get
            Dim sProcName As String = "GetGroups"
            Dim sNativeException As String = String.Empty

            Try
                Dim oGroups = New List(Of String)
                If moGroups IsNot Nothing Then oGroups.AddRange(moGroups)

                Return oGroups

            Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Only resets the removed-item arrays; moTimeFrames and moGroups keep their contents.
    ''' </summary>
    Public Sub ClearTimeframesAndGroups()
        Dim sProcName As String = "ClearTimeframesAndGroups"
        Dim sNativeException As String = String.Empty

        Try
            ' ReDim to -1 leaves a zero-length array rather than Nothing, so later code can read
            ' Length or loop over it without a null check.
            ReDim msRemovedGroups(-1)
            ReDim msRemovedTimeFrames(-1)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Flattens moTimeFrames into two parallel arrays, with periodicity and compression at the same
    ''' index. For example, two stored timeframes give arrays of length 2, with element i taken from
    ''' Values(i) in key order. Returns False and leaves the caller's arrays untouched when there
    ''' are no timeframes.
    ''' </summary>
    Public Function LoadPCs(ByRef anPeriod() As enuPeriodicity, ByRef anCompression() As Short) As Boolean
        Dim sProcName As String = "LoadPCs"
        Dim sNativeException As String = String.Empty

        Try
            Dim lCount As Integer

            lCount = moTimeFrames.Count
            If lCount <= 0 Then
                Return False
            End If

            ReDim anPeriod(0 To lCount - 1)
            ReDim anCompression(0 To lCount - 1)

            ' lCount is reused as the loop index; Values(i) follows the sorted-key order, so the
            ' positions match GetTimeFrames and the other LoadPCs overload.
            For lCount = 0 To moTimeFrames.Count - 1
                anPeriod(lCount) = moTimeFrames.Values(lCount).Periodicity
                anCompression(lCount) = moTimeFrames.Values(lCount).Compression
            Next lCount

            Return True

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
        End Try

    End Function
    ''' <summary>
    ''' Fills aoPeriods with a new CPeriod per stored timeframe, in key order, so callers can change
    ''' the returned periods without altering the stored ones. Returns False when no timeframes are
    ''' stored.
    ''' </summary>
    Public Function LoadPCs(ByRef aoPeriods() As CPeriod) As Boolean
        Dim sProcName As String = "LoadPCs"
        Dim sNativeException As String = String.Empty

        Try
            Dim lCount As Integer
            Dim oPeriod As CPeriod
            lCount = moTimeFrames.Count
            If lCount <= 0 Then
                Return False
            End If

            ReDim aoPeriods(0 To lCount - 1)

            For lCount = 0 To moTimeFrames.Count - 1
                oPeriod = moTimeFrames.Values(lCount)
                aoPeriods(lCount) = New CPeriod(oPeriod)
                ' The two analysis flags are set from the source after construction, so they match
                ' the stored period whatever the copy constructor does with them.
                aoPeriods(lCount).AnalyzeStrategies = oPeriod.AnalyzeStrategies
                aoPeriods(lCount).AnalyzePatterns = oPeriod.AnalyzePatterns
            Next lCount

            Return True

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
        End Try

    End Function
    
    ''' <summary>
    ''' Computes the change from the previous close to the close at lRec, with lRec = -1 meaning the
    ''' last record. Both outputs are zeroed first, so on every False return they read 0. Example: a
    ''' close of 52.5 and a previous close of 50 give fNet = 2.5 and fNetPct = Round(100 * 2.5 / 50,
    ''' 2) = 5.
    ''' </summary>
    Public Shared Function CalculateNetChange(ByVal oDP As CNSDPBase, _
                                              ByVal lRec As Integer, _
                                              ByRef fNet As Double, _
                                              ByRef fNetPct As Double) As Boolean

        Dim sProcName As String = "CalculateNetChange"
        Dim sNativeException As String = String.Empty

        Try
            Dim oDPD As CNSDPBase
            Dim fClose As Single, fPrevClose As Single
            
            fNet = 0
            fNetPct = 0

            If lRec = -1 Then lRec = oDP.NumRec - 1
            ' This check runs after the -1 substitution, so an empty series (NumRec 0 becomes -1)
            ' is rejected too. Records 0 and 1 are always refused.
            If lRec <= 1 Then
                'error is handled outside
                Return False
            End If
            'get the daily array
            If oDP.Periodicity <> enuPeriodicity.enuPeriodDaily Then
                ' For intraday or other non-daily series, the previous close comes from the daily
                ' series, fetched through GetDP. That daily series must hold at least two records,
                ' and the bar's date must be found past its second record.
                oDPD = oDP.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, enuPeriodicity.enuPeriodDaily, 1)
                If oDPD Is Nothing OrElse oDPD.NumRec < 2 Then
                    'error is handled outside
                    Return False
                End If
                If oDPD.FindRecordByDate(oDP.Date(lRec)) <= 1 Then
                    'error is handled outside
                    Return False
                End If
            Else
                oDPD = oDP
            End If
            'get the last close
            fClose = oDP.Close(lRec)
            fPrevClose = oDPD.Close(lRec - 1)
            'it is highly unlikely that both are 0, but just in case
            If fPrevClose = 0 Or fClose = 0 Then
                'error is handled outside
                Return False
            End If

            fNet = fClose - fPrevClose
            ' The Single prices widen to Double. Math.Round with two digits uses the default
            ' to-even rounding of midpoints.
            fNetPct = Math.Round(100 * (fClose - fPrevClose) / (fPrevClose), 2)

            Return True

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
        End Try
    End Function
    
    ''' <summary>
    ''' Moves nNumDays weekdays away from dDate, forward when the count is positive and backward
    ''' when it is negative, counting only Monday to Friday; holidays are not considered. Example:
    ''' Friday with +1 steps over Saturday and Sunday without counting them and returns Monday. A
    ''' count of 0 returns dDate unchanged, even on a weekend, and AddDays keeps the time of day.
    ''' </summary>
    Public Shared Function NextBusinessDate(ByVal dDate As Date, _
                                            ByVal nNumDays As Integer) As Date
        Dim sProcName As String = "NextBusinessDate"
        Dim sNativeException As String = String.Empty

        Try
            Dim dTempDate As Date
            Dim nIncr As Integer

            dTempDate = dDate
            ' IIf returns Object, which converts to Integer here. Zero counts as forward, but the
            ' loop then does not run at all.
            nIncr = IIf(nNumDays >= 0, 1, -1)
            nNumDays = Math.Abs(nNumDays)
            Do While nNumDays > 0
                dTempDate = dTempDate.AddDays(nIncr)
                Select Case dTempDate.DayOfWeek
                    Case DayOfWeek.Saturday, DayOfWeek.Sunday
                        'nothing -- weekend
                    Case Else
                        'business day
                        nNumDays -= 1
                End Select
            Loop

            'return
            Return dTempDate

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
        End Try
    End Function
    
    ''' <summary>
    ''' Returns dDate unchanged when it is a weekday; otherwise it rolls it to the nearest weekday,
    ''' forward when bNext is True and backward when it is False. Example: Sunday with bNext False
    ''' goes to Saturday and then Friday; Saturday with bNext True goes to Sunday and then Monday.
    ''' </summary>
    Public Shared Function MakeBusinessDate(ByVal dDate As Date, _
                                            ByVal bNext As Boolean) As Date
        Dim sProcName As String = "MakeBusinessDate"
        Dim sNativeException As String = String.Empty

        Try
            Dim dTempDate As Date
            Dim nIncr As Integer

            dTempDate = dDate
            nIncr = IIf(bNext, 1, -1)
            Do
                Select Case dTempDate.DayOfWeek
                    Case DayOfWeek.Saturday, DayOfWeek.Sunday
                        dTempDate = dTempDate.AddDays(nIncr)
                    Case Else
                        Return dTempDate
                End Select
            Loop

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
        End Try

    End Function

#Region "Options-related functions"
    ''' <summary>
    ''' Instance pass-through to modOptionsUtils; the parsed parts come back through the ByRef
    ''' arguments, and the Boolean result tells whether parsing succeeded.
    ''' </summary>
    Public Function ParseOptionSymbol(ByVal sSymbol As String, ByRef bCall As Boolean, ByRef sUnderlyingSymbol As String, ByRef dExpirationDate As Date, ByRef fStrikePrice As Single) As Boolean
        Dim sProcName As String = "ParseOptionSymbol"
        Dim sNativeException As String = String.Empty

        Try
            Return modOptionsUtils.ParseOptionSymbol(sSymbol, bCall, sUnderlyingSymbol, dExpirationDate, fStrikePrice)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
        End Try
    End Function
    Public Function IsOptionSymbolDalrizaFormat(ByVal sSymbol As String) As Boolean
        Dim sProcName As String = "IsOptionSymbolDalrizaFormat"
        Dim sNativeException As String = String.Empty

        Try
            Return modOptionsUtils.IsOptionSymbolDalrizaFormat(sSymbol)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
        End Try
    End Function
    Public Function BuildOptionSymbolDalriza(ByVal bCall As Boolean, ByVal sUnderlyingSymbol As String, ByVal dExpirationDate As Date, ByVal fStrikePrice As Single) As String
        Dim sProcName As String = "BuildOptionSymbolDalriza"
        Dim sNativeException As String = String.Empty

        Try
            Return modOptionsUtils.BuildOptionSymbolDalriza(bCall, sUnderlyingSymbol, dExpirationDate, fStrikePrice)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
        End Try
    End Function
    ''' <summary>
    ''' Converts a symbol to the Dalriza format by parsing it into call/put, underlying, expiry and
    ''' strike, then rebuilding it. A symbol that does not parse comes back unchanged, so any symbol
    ''' can be passed safely.
    ''' </summary>
    Public Function BuildOptionSymbolDalrizaFromOSI(ByVal sSymbol As String) As String
        Dim sProcName As String = "BuildOptionSymbolDalrizaFromOSI"
        Dim sNativeException As String = String.Empty

        Try
            Dim bCall As Boolean
            Dim dExpirationDate As Date
            Dim fStrikePrice As Single
            Dim sUnderlyingSymbol As String

            If Not modOptionsUtils.ParseOptionSymbol(sSymbol, bCall, sUnderlyingSymbol, dExpirationDate, fStrikePrice) Then
                Return sSymbol
            Else
                Return modOptionsUtils.BuildOptionSymbolDalriza(bCall, sUnderlyingSymbol, dExpirationDate, fStrikePrice)
            End If

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
        End Try
    End Function
    Public Function BuildOptionSymbolOSI(ByVal bCall As Boolean, ByVal sUnderlyingSymbol As String, ByVal dExpirationDate As Date, ByVal fStrikePrice As Single) As String
        Dim sProcName As String = "BuildOptionSymbolOSI"
        Dim sNativeException As String = String.Empty

        Try
            Return modOptionsUtils.BuildOptionSymbolOSI(bCall, sUnderlyingSymbol, dExpirationDate, fStrikePrice)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
        End Try
    End Function
    Public Function BuildOptionName(ByVal bCall As Boolean, ByVal sUnderlyingSymbol As String, ByVal dExpirationDate As Date, ByVal fStrikePrice As Single) As String
        Dim sProcName As String = "BuildOptionName"
        Dim sNativeException As String = String.Empty

        Try
            Return modOptionsUtils.BuildOptionName(bCall, sUnderlyingSymbol, dExpirationDate, fStrikePrice)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
        End Try
    End Function
    ''' <summary>
    ''' Builds a short label of the form "[underlying ]C|P strike month-year". The underlying prefix
    ''' depends on bIncludeUnderlyingSymbol and the letter on bCall. Only the OSI parser is tried
    ''' here, so a symbol it rejects yields an empty string. The strike uses Single.ToString, so a
    ''' strike of 145.5 prints as 145.5 with the current culture's decimal separator.
    ''' </summary>
    Public Function OptionContractDescriptionShort(ByVal sContractSymbol As String, ByVal bIncludeUnderlyingSymbol As Boolean) As String
        Dim sProcName As String = "OptionContractDescriptionShort"
        Dim sNativeException As String = String.Empty

        Try
            Dim sDescription As String
            Dim bCall As Boolean
            Dim dExpirationDate As Date
            Dim fStrikePrice As Single
            Dim sUnderlyingSymbol As String
            sDescription = ""

            If modOptionsUtils.ParseOptionSymbolOSI(sContractSymbol, bCall, sUnderlyingSymbol, dExpirationDate, fStrikePrice) Then
                sDescription = modUtility.TIIf(bIncludeUnderlyingSymbol, sUnderlyingSymbol & " ", "") & (modUtility.TIIf(bCall, "C", "P")) & _
                        " " & (fStrikePrice.ToString) & " " & modOptionsUtils.GetOptionExpDateInMonthYear(dExpirationDate)
            End If

            Return sDescription

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
        End Try
    End Function

#End Region

#Region "SQL ISO Date Support"

    ''' <summary>
    ''' Instance entry point; sSQL is rewritten in place through the ByRef argument.
    ''' </summary>
    Public Sub ConvertSQLToANSI92(ByRef sSQL As String)
        Dim sProcName As String = "ConvertSQLToANSI92"
        Dim sNativeException As String = String.Empty

        Try
            ConvertSQLToANSI92Shared(sSQL)

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
        End Try
    End Sub

    'no DB is required for this function - works only with ANSI SQL-92 BI
    Public Shared Sub ConvertSQLToANSI92Shared(ByRef sSQL As String)
        ' Rewrites the text of each LIKE pattern literal so that every * between its opening and
        ' closing quotes becomes %. Example: [Sym] LIKE 'A*B*' becomes [Sym] LIKE 'A%B%'. A *
        ' outside a LIKE literal is left alone.
        Dim sProcName As String = "ConvertSQLToANSI92Shared"
        Dim sNativeException As String = String.Empty

        Try
            Dim lEnd As Integer
            Dim lStart As Integer
            Dim lWildCardPos As Integer

            lStart = 1
            lEnd = 1
            lWildCardPos = 1

            'add the space before the '' section in case users do not put the space there
            sSQL = Replace(sSQL, " LIKE'", " LIKE '")
            ' A bracketed column written directly against LIKE gets spaces added, so every literal
            ' ends up matching the " LIKE '" search below. Because of Option Compare Text,
            ' lower-case "like" matches as well.
            sSQL = Replace(sSQL, "]LIKE'", "] LIKE '")
            'now, add the space where we expect the space  - note that the space before LIKE isn't required - it will work either way
            sSQL = Replace(sSQL, "]LIKE '", "] LIKE '")
            lStart = InStr(sSQL, " LIKE '")
            Do While lStart > 0
                ' " LIKE '" is seven characters, so adding 6 to its 1-based start lands on the
                ' opening quote; the closing quote is searched for from the next character.
                lStart = lStart + 6 'move beyond the LIKE portion
                lEnd = InStr(lStart + 1, sSQL, "'")
                ' A literal without a closing quote makes InStr return 0, which ends the whole
                ' conversion and leaves any later literals unconverted.
                If lEnd < 0 OrElse lEnd <= lStart Then
                    Exit Sub
                End If
                'within this range, need to replace the * with %
                lWildCardPos = InStr(lStart + 1, sSQL, "*")
                Do While lWildCardPos > 0 AndAlso lWildCardPos <= lEnd
                    ' InStr positions are 1-based while String.Remove and Insert are 0-based,
                    ' hence the -1. The swap keeps the length unchanged, so lEnd still points at
                    ' the closing quote.
                    sSQL = sSQL.Remove(lWildCardPos - 1, 1)
                    sSQL = sSQL.Insert(lWildCardPos - 1, "%")

                    lWildCardPos = InStr(lStart + 1, sSQL, "*")
                Loop

                ' The next search starts at the closing quote of the literal just handled, so each
                ' literal is visited once.
                lStart = InStr(lEnd, sSQL, " LIKE '")
            Loop

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
        End Try
    End Sub

#End Region

#Region "Correlation Statistics"
    ''' <summary>
    ''' Computes standard-deviation arrays for two series through oIndicatorLib.indStdDev, with each
    ''' output sized nCorrPeriods. A start record above 0 limits the count to nCorrPeriods;
    ''' otherwise the whole input array length is passed. The ByRef outputs are assigned only when
    ''' both calls succeed, so a False return leaves the caller's arrays as they were.
    ''' </summary>
    Public Shared Function STDDEV(afDataX() As Single, afDataY() As Single, nCorrPeriods As Integer, nStartRec1 As Integer, nStartRec2 As Integer, ByRef afStdDev1() As Single, ByRef afStdDev2() As Single, oIndicatorLib As CIndicatorLibBase) As Boolean
        Dim sProcName As String = "STDDEV"
        Dim sNativeException As String = String.Empty

        Try
            Dim afStdDevX(0 To nCorrPeriods - 1) As Single
            Dim afStdDevY(0 To nCorrPeriods - 1) As Single
            Dim nCount As Integer

            If nStartRec1 > 0 Then
                nCount = nCorrPeriods
            Else
                nCount = afDataX.Length
            End If
            If Not oIndicatorLib.indStdDev(nStartRec1, nCount, afDataX, nCorrPeriods, afStdDevX) Then
                Return False
            End If


            If nStartRec2 > 0 Then
                nCount = nCorrPeriods
            Else
                nCount = afDataY.Length
            End If
            If Not oIndicatorLib.indStdDev(nStartRec2, nCount, afDataY, nCorrPeriods, afStdDevY) Then
                Return False
            End If

            afStdDev1 = afStdDevX
            afStdDev2 = afStdDevY

            Return True

        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)
        End Try
    End Function

#End Region

#Region "Spread Functions"
    ''' <summary>
    ''' Combines two prices into one spread value. In pair-trader mode nOperation is ignored, and
    ''' the value is the sum of each price times its weight and price factor. Otherwise the price
    ''' factors are unused and the weighted prices are combined by nOperation. Example:
    ''' SubtractionAB with prices 100 and 40 and weights 1 and 2 gives 100 - 80 = 20.
    ''' </summary>
    Public Shared Function CalculateSpreadValue(fPrice1 As Single, fPrice2 As Single, fWt1 As Single, fWt2 As Single, nOperation As ZenveLor.enuSpreadOperation, fPriceFactor1 As Single, fPriceFactor2 As Single, bPairTrader As Boolean) As Single

        Dim sProcName As String = "CalculateSpreadValue"
        Dim sNativeException As String = String.Empty
        Dim fValue As Single

        Try

            If bPairTrader Then
                fValue = fPrice1 * fWt1 * fPriceFactor1 + fPrice2 * fWt2 * fPriceFactor2
            Else
                Select Case nOperation
                    Case enuSpreadOperation.Addition
                        fValue = fPrice1 * fWt1 + fPrice2 * fWt2
                    Case enuSpreadOperation.SubtractionAB
                        fValue = fPrice1 * fWt1 - fPrice2 * fWt2
                    Case enuSpreadOperation.SubtractionBA
                        fValue = fPrice2 * fWt2 - fPrice1 * fWt1
                    Case enuSpreadOperation.Multiplication
                        fValue = fPrice1 * fWt1 * fPrice2 * fWt2
                    Case enuSpreadOperation.DivisionAB
                        ' Single division by a zero weighted price returns Infinity or NaN rather
                        ' than raising an exception.
                        fValue = fPrice1 * fWt1 / (fPrice2 * fWt2)
                    Case enuSpreadOperation.DivisionBA
                        fValue = fPrice2 * fWt2 / (fPrice1 * fWt1)
                End Select
            End If

            ' An nOperation value matched by no Case leaves fValue at its initial 0.
            Return fValue
        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)

        End Try

    End Function

    ''' <summary>
    ''' Returns the closes from the start date's record through the end date's record, inclusive.
    ''' Example: lStart 10 and lEnd 14 give a five-element array copied from indices 10 to 14.
    ''' </summary>
    Public Shared Function GetDataSetByDateRange(oDp As CNSDPBase, dStartDate As Date, dEndDate As Date, ByRef afData() As Single) As Boolean
        Dim sProcName As String = "GetDataSetByDateRange"
        Dim sNativeException As String = String.Empty

        Try

            Dim bOK As Boolean = True
            Dim lStart As Integer
            Dim lEnd As Integer

            'get the rec# for the start date
            lStart = oDp.FindRecordByDate(dStartDate)
            If lStart < 0 Then
                bOK = False
            End If
            'get the rec# for the end date
            lEnd = oDp.FindRecordByDate(dEndDate)
            'return the data set
            If lStart = 0 AndAlso lEnd = oDp.NumRec - 1 Then
                ' When the range spans the whole series, ArrClose is handed back directly instead
                ' of being copied element by element.
                afData = oDp.ArrClose
            Else
                ReDim afData(0 To lEnd - lStart)
                Array.Copy(oDp.ArrClose, lStart, afData, 0, lEnd - lStart + 1)
            End If

            Return bOK
        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)

        End Try

    End Function
#End Region

#Region "Compare Signals"
    ''' <summary>
    ''' Compares the voted signals of two sources for one periodicity and compression. A count
    ''' mismatch is reported first, then record numbers and signal codes are compared index by
    ''' index. Each difference is appended to sDiffs, which is not cleared, so repeated calls
    ''' accumulate. The return value is True when any difference was found, and False when the two
    ''' sets match.
    ''' </summary>
    Public Function CompareVotedSignals(oSig1 As INSVotingSignals,
                                        oSig2 As INSVotingSignals,
                                        nPeriodicity As enuPeriodicity,
                                        nCompression As Short,
                                        ByRef sDiffs As String) As Boolean
        Dim sProcName As String = "CompareVotedSignals"
        Dim sNativeException As String = String.Empty

        Try
            Dim bError As Boolean = False
            Dim nNumSig1 As Integer
            Dim nNumSig2 As Integer
            Dim i As Integer
            Dim alRec1() As Integer
            Dim alRec2() As Integer
            Dim anSig1() As Integer
            Dim anSig2() As Integer

            nNumSig1 = oSig1.VotedSignals(nPeriodicity, nCompression, anSig1, alRec1, Nothing, Nothing)
            nNumSig2 = oSig2.VotedSignals(nPeriodicity, nCompression, anSig2, alRec2, Nothing, Nothing)
            If nNumSig1 <> nNumSig2 Then
                sDiffs &= String.Format("NumSig1={0}, NumSig2={1}", nNumSig1, nNumSig2) & vbNewLine
                bError = True
            End If
            ' Math.Min bounds the loop by the shorter set, since the count mismatch is already
            ' reported. When either count is 0 the loop does not run, so the arrays are never
            ' indexed.
            For i = 0 To Math.Min(nNumSig1, nNumSig2) - 1
                If alRec1(i) <> alRec2(i) Then
                    ' The index is padded to four digits, giving lines such as "0003: Rec1=120,
                    ' Rec2=121".
                    sDiffs &= String.Format("{0:0000}: Rec1={1}, Rec2={2}", i, alRec1(i), alRec2(i)) & vbNewLine
                    bError = True
                End If
                If anSig1(i) <> anSig2(i) Then
                    ' The signal line shows both record numbers next to the names SigName returns
                    ' for the two codes, so the bars can still be located when the records also
                    ' differ.
                    sDiffs &= String.Format("{0:0000}: {1} - Sig1={2}, {3} - Sig2={4}", i, alRec1(i), modSignals.SigName(anSig1(i), False), alRec2(i), modSignals.SigName(anSig2(i), False)) & vbNewLine
                    bError = True
                End If
            Next

            Return bError
        Catch ex As Exception When FilterNativeException(GetExceptionPointers, sNativeException)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbNewLine & vbNewLine & "NATIVE EXCEPTION INFO/STACK:" & vbNewLine & sNativeException, False)

        End Try

    End Function
#End Region

End Class
