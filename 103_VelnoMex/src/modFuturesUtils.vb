' Finds futures contract symbols and their expiration dates by evaluating text expiration rules,
' and classifies contract and currency-pair strings. CurrentFutureContract and NextFutureContract
' step forward from a date, asking FutureSymbol for a symbol and CalcDateByRule for its expiration
' until one expires late enough. CalcDateByRule splits a rule into uppercase tokens and passes
' three-token rules to CalcDateByRule3 and six-token rules to CalcDateByRule6. Any other shape,
' and most malformed tokens, yield the first day of the trade month rather than an error. Public
' functions log exceptions the error filter accepts and then return their result type's default
' value.
Option Strict On
Option Explicit On
Imports ZenveLor
Partial Public Module modFuturesUtils
    ''' <summary>
    ''' enuInvalid stays set when the day token names a weekday rather than a day type, which sends
    ''' the rule helpers into their nth-weekday search.
    ''' </summary>
    Private Enum enuDayType
        enuInvalid = -1
        enuCalendar = 1
        enuWeekday = 2
        enuBussiness = 3
    End Enum
    Private Const ALL_MONTHS As String = "FGHJKMNQUVXZ"

    ''' <summary>
    ''' Walks forward from dNowDate in 28-day steps, at most 12, and returns the first symbol whose
    ''' rule-derived expiration is on or after dNowDate, leaving that expiration in dExpirationDate.
    ''' A 28-day step never skips a calendar month, since no month is shorter, but it can visit the
    ''' same month twice: from Jan 1 the next step lands on Jan 29, and from Jan 31 it lands on Feb
    ''' 28.
    ''' </summary>
    Public Function CurrentFutureContract(ByVal sCommodity As String, ByVal sTradingMonths As String, ByVal sExpirationRule As String, ByVal dNowDate As Date, ByVal oTP As INSTradePeriodPC, ByRef dExpirationDate As Date) As String
        Const PROCEDURE_NAME As String = "CurrentFutureContract"
        Dim sTmp As String = String.Empty

        Try
            Dim nMonth As Integer
            Dim dCurDate As Date
            Dim sSymbol As String

            dCurDate = dNowDate
            For nMonth = 1 To 12
                sSymbol = FutureSymbol(sCommodity, sTradingMonths, dCurDate)
                dExpirationDate = CalcDateByRule(sExpirationRule, dCurDate, oTP)
                If dExpirationDate >= dNowDate Then Return sSymbol
                dCurDate = dCurDate.AddDays(28)
            Next nMonth
            ' Reached only if none of the 12 candidates expires on or after dNowDate.
            Throw New ApplicationException("Next future contract should never fail.")
        Catch ex As Exception When modOTError.FilterNativeException _
                                    (System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTmp)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & Constants.vbCrLf & Constants.vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & Constants.vbCrLf & sTmp, False)
        End Try
    End Function

    ''' <summary>
    ''' Same search as CurrentFutureContract, but a contract qualifies only if it expires at least 7
    ''' days after dNowDate. With dNowDate on the 10th and an expiration on the 15th, the 15th is
    ''' before the 17th, so the loop moves on to the next step.
    ''' </summary>
    Public Function NextFutureContract(ByVal sCommodity As String, ByVal sTradingMonths As String, ByVal sExpirationRule As String, ByVal dNowDate As Date, ByVal oTP As INSTradePeriodPC, ByRef dExpirationDate As Date) As String
        Const PROCEDURE_NAME As String = "NextFutureContract"
        Dim sTmp As String = String.Empty

        Try
            Dim nMonth As Integer
            Dim dCurDate As Date
            Dim sSymbol As String

            dCurDate = dNowDate
            For nMonth = 1 To 12
                sSymbol = FutureSymbol(sCommodity, sTradingMonths, dCurDate)
                dExpirationDate = CalcDateByRule(sExpirationRule, dCurDate, oTP)
                If dExpirationDate >= dNowDate.AddDays(7) Then Return sSymbol
                dCurDate = dCurDate.AddDays(28)
            Next nMonth
            Throw New ApplicationException("Next future contract should never fail.")
        Catch ex As Exception When modOTError.FilterNativeException _
                                    (System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTmp)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & Constants.vbCrLf & Constants.vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & Constants.vbCrLf & sTmp, False)
        End Try
    End Function
    ''' <summary>
    ''' A contract whose text ends in two dots counts as continuous; a Nothing argument throws
    ''' before any check is made.
    ''' </summary>
    Public Function IsContinuousContract(ByVal sContract As String) As Boolean
        Const PROCEDURE_NAME As String = "IsContinuousContract"
        Dim sTmp As String = String.Empty

        Try
            Return sContract.EndsWith("..")
        Catch ex As Exception When modOTError.FilterNativeException _
                                    (System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTmp)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & Constants.vbCrLf & Constants.vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & Constants.vbCrLf & sTmp, False)
        End Try
    End Function

    ''' <summary>
    ''' Drops the last two characters without checking that they are dots, so ES.. gives ES; a
    ''' string shorter than two characters makes Substring throw.
    ''' </summary>
    Public Function GetContinuousContractBase(ByVal sContract As String) As String
        Const PROCEDURE_NAME As String = "GetContinuousContractBase"
        Dim sTmp As String = String.Empty

        Try
            Return sContract.Substring(0, sContract.Length - 2)
        Catch ex As Exception When modOTError.FilterNativeException _
                                    (System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTmp)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & Constants.vbCrLf & Constants.vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & Constants.vbCrLf & sTmp, False)
        End Try
    End Function
    ''' <summary>
    ''' Always produces a date: rules that do not split into exactly three or six tokens fall back
    ''' to the first day of dTrade's month. The split is on single spaces, so a doubled space adds
    ''' an empty token. For example, 2 FR C gives three tokens, but with two spaces between 2 and FR
    ''' it gives four tokens and the fallback.
    ''' </summary>
    Public Function CalcDateByRule(ByVal sRule As String, ByVal dTrade As Date, ByVal oTP As INSTradePeriodPC) As Date
        ' **** limited support for expiration date rules to handle syntax rule x by day y period
        Const PROCEDURE_NAME As String = "CalcDateByRule"
        Dim sTmp As String = String.Empty

        Try
            ' working code always returns a date, no error checking for improper specifications so some of these rules
            ' may generate dates that can serve as test points. Don't want to generate errors in strangely constructed rules.
            sRule = sRule.Trim

            ' The tokens are uppercased here, so the helpers compare them with uppercase keywords;
            ' sRule itself is only trimmed.
            Dim asToken() As String = sRule.ToUpper.Split(" "c)
            If asToken.Length < 3 Then
                Return New Date(dTrade.Year, dTrade.Month, 1)
            End If

            Select Case asToken.Length
                Case 3
                    Return CalcDateByRule3(asToken, sRule, dTrade, oTP)
                Case 6
                    Return CalcDateByRule6(asToken, sRule, dTrade, oTP)
                Case Else
                    Return New Date(dTrade.Year, dTrade.Month, 1)
            End Select
        Catch ex As Exception When modOTError.FilterNativeException _
                                    (System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTmp)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & Constants.vbCrLf & Constants.vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & Constants.vbCrLf & sTmp, False)
        End Try
    End Function
    ''' <summary>
    ''' Evaluates rules of the form position, day kind, month, such as LAST FR C or 3 BD P. The
    ''' first token is FIRST (1), LAST (31) or the number in its leading digits, so 3RD reads as 3.
    ''' The first two letters of the second token choose calendar days (DA, CD), weekdays (WD),
    ''' business days (BD) or a named weekday. A third token starting with C selects the trade
    ''' month; any other letter selects the month before it.
    ''' </summary>
    Private Function CalcDateByRule3(ByVal asToken() As String, ByVal sRule As String, ByVal dTrade As Date, ByVal oTP As INSTradePeriodPC) As Date
        Dim nToken As Integer = 0
        Dim nMonth As Integer
        Dim nNth As Integer = 0
        Dim dNth As Date = CDate(Nothing) ' benchmark for seeking last
        Dim dTradeMonth As Date
        Dim nTradeMonth As Integer = 0 ' Month of trade date
        Dim nTradeYear As Integer = 0
        Dim nMonthPrior As Integer = 0
        Dim nYearPrior As Integer = 0
        Dim oDayType As enuDayType = enuDayType.enuInvalid ' type of day specified
        Dim dExpireDate As Date ' result of input data
        Dim eDay As DayOfWeek = DayOfWeek.Sunday ' which particular day of the week to look for
        Dim bSeekingLast As Boolean

        If asToken.Length < 3 Then
            Return New Date(dTrade.Year, dTrade.Month, 1)
        End If

        nTradeMonth = dTrade.Month
        nTradeYear = dTrade.Year
        ' The month before January is December of the previous year.
        If nTradeMonth = 1 Then
            nMonthPrior = 12
            nYearPrior = nTradeYear - 1
        Else
            nMonthPrior = nTradeMonth - 1
            nYearPrior = nTradeYear
        End If

        For nToken = 0 To 2
            If String.IsNullOrEmpty(asToken(nToken)) Then
                Return New Date(nTradeYear, nTradeMonth, 1)
            End If
        Next nToken

        If asToken(0) = "FIRST" Then
            nNth = 1
        ElseIf asToken(0) = "LAST" Then
            nNth = 31
        Else
            For nToken = 0 To asToken(0).Length - 1
                ' Character codes 48 through 57 are the ASCII digits 0 to 9, so the scan stops at
                ' the first non-digit.
                If Asc(asToken(0).Chars(nToken)) < 48 OrElse Asc(asToken(0).Chars(nToken)) > 57 Then
                    Exit For
                End If
            Next nToken
            If nToken = 0 Then
                'CalcDateByRule3 invalid day expression
                Return New Date(nTradeYear, nTradeMonth, 1)
            End If
            nNth = Integer.Parse(asToken(0).Substring(0, nToken))
        End If

        ' A one-character second token makes Substring throw, and CalcDateByRule's Catch handles
        ' it instead of the fallback date being returned.
        Select Case asToken(1).Substring(0, 2).ToUpper
            Case "DA", "CD" : oDayType = enuDayType.enuCalendar
            Case "WD" : oDayType = enuDayType.enuWeekday
            Case "BD" : oDayType = enuDayType.enuBussiness
            Case Else
                If asToken(1).Substring(0, 2).ToUpper = "MO" Then
                    eDay = DayOfWeek.Monday
                ElseIf asToken(1).Substring(0, 2).ToUpper = "TU" Then
                    eDay = DayOfWeek.Tuesday
                ElseIf asToken(1).Substring(0, 2).ToUpper = "WE" Then
                    eDay = DayOfWeek.Wednesday
                ElseIf asToken(1).Substring(0, 2).ToUpper = "TH" Then
                    eDay = DayOfWeek.Thursday
                ElseIf asToken(1).Substring(0, 2).ToUpper = "FR" Then
                    eDay = DayOfWeek.Friday
                ElseIf asToken(1).Substring(0, 2).ToUpper = "SA" Then
                    eDay = DayOfWeek.Saturday
                ElseIf asToken(1).Substring(0, 2).ToUpper = "SU" Then
                    eDay = DayOfWeek.Sunday
                Else
                    'CalcDateByRule3 invalid second token
                    Return New Date(nTradeYear, nTradeMonth, 1)
                End If
        End Select

        If asToken(2).Substring(0, 1).ToUpper = "C" Then ' assume C
            dTradeMonth = New Date(nTradeYear, nTradeMonth, 1)
        Else
            dTradeMonth = New Date(nYearPrior, nMonthPrior, 1)
        End If

        ' Day-count mode starts on day 1 and advances nNth - 1 days, stopping at month end. With a
        ' February 2023 trade date, LAST DA C steps onto March 1, backs up one day and gives
        ' February 28. A position of 0 or 1 leaves day 1.
        If oDayType <> enuDayType.enuInvalid Then
            nMonth = dTradeMonth.Month
            For nToken = 2 To nNth
                dTradeMonth = dTradeMonth.AddDays(1)
                If dTradeMonth.Month <> nMonth Then
                    dTradeMonth = dTradeMonth.AddDays(-1)
                    Exit For
                End If
            Next nToken
        Else ' mechanism for finding nth day of week
            ' Weekday mode counts occurrences of eDay from day 1 and stops at the nNth one. If the
            ' month has fewer, as with LAST (31) or a fifth Friday in a four-Friday month, the
            ' loop runs into the next month and dNth, the last match seen, is returned. For June
            ' 2024, LAST FR C returns June 28.
            nToken = 0
            nMonth = dTradeMonth.Month
            dNth = dTradeMonth ' benchmark for finding last nth
            bSeekingLast = True
            Do While dTradeMonth.Month = nMonth
                If dTradeMonth.DayOfWeek = eDay Then
                    nToken = nToken + 1
                    dNth = dTradeMonth
                    If nToken = nNth Then
                        bSeekingLast = False
                        Exit Do
                    End If
                End If
                dTradeMonth = dTradeMonth.AddDays(1)
            Loop
            ' After a search that did not finish, dTradeMonth is the first of the next month, so
            ' it always differs from a match found inside the month.
            If bSeekingLast AndAlso dNth <> dTradeMonth Then
                Return dNth
            End If

            ' An exact nth match is already the wanted date, so it is handled as a calendar day.
            oDayType = enuDayType.enuCalendar
        End If

        Select Case oDayType
            Case enuDayType.enuCalendar
                dExpireDate = dTradeMonth
            Case enuDayType.enuWeekday
                ' Weekday rules go through CUtility.MakeBusinessDate. Business-day rules ask the
                ' trade period for the trade date at 23:59 (1439 minutes) of the found day. The
                ' time part is removed before the date is returned.
                dExpireDate = CUtility.MakeBusinessDate(dTradeMonth, False)
            Case enuDayType.enuBussiness
                dExpireDate = oTP.MakeTradeDate(dTradeMonth.Date.AddMinutes(1439))
            Case Else
                dExpireDate = dTradeMonth
        End Select
        Return dExpireDate.Date
    End Function
    ''' <summary>
    ''' Evaluates six-token rules of the form count, offset kind, direction, position, day kind,
    ''' month, such as 3 DAYS PRIOR 15 DA C. The last three tokens locate an anchor day as in
    ''' CalcDateByRule3, and the first three move from it by the count, backward for PRIOR. For that
    ''' example, the anchor is the 15th of the trade month, the offset is -3 calendar days, and the
    ''' result is the 12th.
    ''' </summary>
    Private Function CalcDateByRule6(ByVal asToken() As String, ByVal sRule As String, ByVal dTrade As Date, ByVal oTP As INSTradePeriodPC) As Date
        ' No Error checking FOR improper specifications so some of these rules
        ' may generate dates that can serve as test points. Don't want to generate errors in strangely constructed rules.
        '
        ' 6 token rule
        Dim dExpirationCalendarDate As Date = CDate(Nothing)
        Dim dExpirationNthDay As Date = CDate(Nothing)

        Dim dReturnValue As Date = CDate(Nothing)
        Dim nToken As Integer
        Dim nTradeMonth As Integer = 0
        Dim nTradeYear As Integer = 0
        Dim nRelativePosition As Integer
        Dim nNumberOfDays As Integer
        Dim nDayOfWeek As Integer
        Dim nTradeMonthPrior As Integer = 0
        Dim nTradeYearPrior As Integer = 0
        Dim oDayType As enuDayType = enuDayType.enuInvalid
        Dim oExpirationCalendarDayType As enuDayType
        Dim eDay As DayOfWeek = DayOfWeek.Sunday
        Dim bSeekingLast As Boolean

        If asToken.Length < 6 Then
            Return New Date(dTrade.Year, dTrade.Month, 1)
        End If

        nTradeMonth = dTrade.Month
        nTradeYear = dTrade.Year
        If nTradeMonth = 1 Then
            nTradeMonthPrior = 12
            nTradeYearPrior = nTradeYear - 1
        Else
            nTradeMonthPrior = nTradeMonth - 1
            nTradeYearPrior = nTradeYear
        End If

        For nToken = 0 To 5
            If String.IsNullOrEmpty(asToken(nToken)) Then
                Return New Date(nTradeYear, nTradeMonth, 1)
            End If
        Next nToken

        ' The count is not validated: a non-numeric first token makes Integer.Parse throw
        ' FormatException, which CalcDateByRule's Catch handles.
        nNumberOfDays = Integer.Parse(asToken(0))

        ' 2nd token 1st character, limited set of expressions regarding day specification
        Select Case asToken(1).Chars(0)
            Case "C"c, "D"c : oExpirationCalendarDayType = enuDayType.enuCalendar
            Case "W"c : oExpirationCalendarDayType = enuDayType.enuWeekday
            Case "B"c : oExpirationCalendarDayType = enuDayType.enuBussiness
            Case Else
                Return New Date(nTradeYear, nTradeMonth, 1)
        End Select

        ' 3rd token, use to determine if going forward or backward from the nth day
        Select Case asToken(2)
            ' PRIOR negates the count so the later offset moves backward, AFTER keeps it as it is,
            ' and any other word gives the fallback date.
            Case "PRIOR" : nNumberOfDays = nNumberOfDays * -1
            Case "AFTER"
            Case Else
                Return New Date(nTradeYear, nTradeMonth, 1)
        End Select

        ' 4th token, FIRST, LAST or a number 1-31
        Select Case asToken(3)
            Case "FIRST" : nRelativePosition = 1
            Case "LAST" : nRelativePosition = 31
            Case Else
                ' Char.IsDigit ends the scan at the first non-digit, so 2ND reads as 2.
                For nToken = 0 To asToken(3).Length - 1
                    If Char.IsDigit(asToken(3).Chars(nToken)) = False Then
                        Exit For ' this is the first non numeric after one or more numerics
                    End If
                Next nToken
                If nToken = 0 Then ' must start with number 1..31
                    Return New Date(nTradeYear, nTradeMonth, 1)
                End If
                nRelativePosition = Integer.Parse(asToken(3).Substring(0, nToken))
        End Select

        ' Unlike the three-token helper, this uses one Select for both day kinds and weekday
        ' names, keyed on the first two letters.
        Select Case asToken(4).Substring(0, 2).ToUpper
            Case "DA", "CD" : oDayType = enuDayType.enuCalendar
            Case "WD" : oDayType = enuDayType.enuWeekday
            Case "BD" : oDayType = enuDayType.enuBussiness
            Case "MO" : eDay = DayOfWeek.Monday
            Case "TU" : eDay = DayOfWeek.Tuesday
            Case "WE" : eDay = DayOfWeek.Wednesday
            Case "TH" : eDay = DayOfWeek.Thursday
            Case "FR" : eDay = DayOfWeek.Friday
            Case "SA" : eDay = DayOfWeek.Saturday
            Case "SU" : eDay = DayOfWeek.Sunday
            Case Else
                Return New Date(nTradeYear, nTradeMonth, 1)
        End Select


        If asToken(5).Substring(0, 1).ToUpper = "C" Then ' assume C
            dExpirationNthDay = New Date(nTradeYear, nTradeMonth, 1)
        Else
            dExpirationNthDay = New Date(nTradeYearPrior, nTradeMonthPrior, 1)
        End If

        ' note still have issue of nth day of week which can be invalid for particular month
        If oDayType <> enuDayType.enuInvalid Then
            ' Stores the anchor's month number for the end-of-month check.
            nDayOfWeek = dExpirationNthDay.Month
            ' loop forward to find nth day, stop at the end of the month
            For nToken = 2 To nRelativePosition
                dExpirationNthDay = dExpirationNthDay.AddDays(1)
                If dExpirationNthDay.Month <> nDayOfWeek Then
                    ' went too far, step back into the month
                    dExpirationNthDay = dExpirationNthDay.AddDays(-1)
                    Exit For
                End If
            Next nToken
        Else
            ' nDayOfWeek counts matching weekdays and nTradeMonth is reused to hold the anchor
            ' month. When the nth weekday does not exist, the last one found becomes the anchor,
            ' as in CalcDateByRule3.
            nDayOfWeek = 0
            nTradeMonth = dExpirationNthDay.Month
            dExpirationCalendarDate = dExpirationNthDay ' benchmark for finding last nth
            bSeekingLast = True
            Do While dExpirationNthDay.Month = nTradeMonth
                If dExpirationNthDay.DayOfWeek = eDay Then
                    nDayOfWeek = nDayOfWeek + 1
                    dExpirationCalendarDate = dExpirationNthDay
                    If nDayOfWeek = nRelativePosition Then
                        bSeekingLast = False
                        Exit Do
                    End If
                End If
                dExpirationNthDay = dExpirationNthDay.AddDays(1)
            Loop
            If bSeekingLast AndAlso dExpirationCalendarDate <> dExpirationNthDay Then
                dExpirationNthDay = dExpirationCalendarDate
            End If
            oDayType = enuDayType.enuCalendar
        End If

        ' Calendar anchors get the time 23:59 (1439 minutes), while weekday and business anchors
        ' are converted through CUtility.MakeBusinessDate and the trade period. dReturnValue is
        ' the base for the weekday and business offsets below.
        Select Case oDayType
            Case enuDayType.enuCalendar
                dReturnValue = dExpirationNthDay.Date.AddMinutes(1439)
            Case enuDayType.enuWeekday
                dReturnValue = CUtility.MakeBusinessDate(dExpirationNthDay, False)
            Case enuDayType.enuBussiness
                dReturnValue = oTP.MakeTradeDate(dExpirationNthDay.Date.AddMinutes(1439))
            Case Else
        End Select

        Select Case oExpirationCalendarDayType
            Case enuDayType.enuCalendar
                ' Calendar offsets start from dExpirationNthDay itself, not from dReturnValue, so
                ' the weekday or business adjustment of the anchor is not applied before counting
                ' calendar days.
                dExpirationNthDay = dExpirationNthDay.AddDays(nNumberOfDays)
            Case enuDayType.enuWeekday
                ' For PRIOR rules the count is negative, so these calls receive a backward offset.
                dExpirationNthDay = CUtility.NextBusinessDate(dReturnValue, nNumberOfDays)
            Case enuDayType.enuBussiness
                dExpirationNthDay = oTP.DateBarsAfter(dReturnValue, nNumberOfDays)
            Case Else
        End Select
        ' Only the date part is returned, which drops the 23:59 time set above.
        Return dExpirationNthDay.Date
    End Function

    ''' <summary>
    ''' Reports where sGlobalCurrency appears in a six-letter pair, comparing case-insensitively.
    ''' For EURUSD, USD gives counter and EUR gives base, while GBPJPY with USD gives enuInvalid.
    ''' The counter position, characters 4 to 6, is tested first. Pairs shorter than six characters
    ''' report the currency as not present.
    ''' </summary>
    Public Function ForexGlobalCurrencyIndicator(ByVal sCrossRate As String, ByVal sGlobalCurrency As String) As enuGlobalCurrencyIndicator
        Const PROCEDURE_NAME As String = "ForexGlobalCurrencyIndicator"
        Dim sTmp As String = String.Empty

        Try
            If sCrossRate.Length < 6 Then
                Return enuGlobalCurrencyIndicator.enuGlobalCurrencyNotPresent
            ElseIf String.Compare(sCrossRate.Substring(3, 3), sGlobalCurrency, True) = 0 Then
                Return enuGlobalCurrencyIndicator.enuGlobalCurrencyCounter
            ElseIf String.Compare(sCrossRate.Substring(0, 3), sGlobalCurrency, True) = 0 Then
                Return enuGlobalCurrencyIndicator.enuGlobalCurrencyBase
            Else
                Return enuGlobalCurrencyIndicator.enuInvalid
            End If
        Catch ex As Exception When modOTError.FilterNativeException _
                                    (System.Runtime.InteropServices.Marshal.GetExceptionPointers, sTmp)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & Constants.vbCrLf & Constants.vbCrLf & _
                "NATIVE EXCEPTION INFO/STACK:" & Constants.vbCrLf & sTmp, False)
        End Try
    End Function
End Module
