' Reads and writes option symbols in a 21-character OSI layout and a slash-separated Dalriza
' layout, places expirations on the calendar, builds synthetic monthly chains around an
' underlying's close, searches for the underlying price at which a position reaches a target
' value, and prices options with Black-Scholes values, Greeks and implied volatility on a 360-day
' year. Calendar helpers feed the chain builders, which in turn feed GetGenericTradePlanSettings;
' the pricing functions share NormDist and two density constants. No module-level value is written
' after initialization. Most public methods log any exception accepted by modOTError's filter and
' then return their type's default, such as False, 0 or Nothing.
Option Explicit On

Imports System.Collections.Generic
Imports ZenveLor

Partial Public Module modOptionsUtils

    '=========================================================
    '   modOptionsUtils.bas
    '
    '   Description:
    '       Common module containing methods for working with
    '       options.
    '
    '=========================================================

    '*** These data elements are used to 'package' information
    '*** about an option for purposes of displaying and viewing
    '*** in charts.

    Public Structure tOptionData
        ''' <summary>
        ''' oContract is the option; the four price arrays start as Nothing and must be dimensioned
        ''' by whoever fills the structure.
        ''' </summary>
        Dim oContract As IOption
        Dim Close() As Single
        Dim Open() As Single
        Dim High() As Single
        Dim Low() As Single
    End Structure


    '************************************************************
    '*** Private constants used for option calculations
    '************************************************************
    Private Const ONEOVERTWOPI = 0.3989423F '*** 1/sqr(2*pi)
    ''' <summary>
    ''' Used in the gamma denominators of OptionCalculateGamma and OptionCalculateDeltaGammaTheta,
    ''' while vega and theta multiply by ONEOVERTWOPI instead of dividing by this value.
    ''' </summary>
    Private Const SQRT2Pi = 2.506628274631F

    '*** Array of month names
    Private masMonths() As String = New String() {"Jan", "Feb", "Mar", "Apr", "May", "Jun", _
                                                  "Jul", "Aug", "Sep", "Oct", "Nov", "Dec"}

    '*** Chain increments - as a % of stock price
    Private mafChainIncrement() As Single = New Single() {0.1F, 0.25F, 0.5F, 1.0F, 2.5F, 5.0F, 10.0F}


    ''' <summary>
    ''' These three values are computed once when the module initializes and are read only by
    ''' SeedCall: SQUARE_2PI scales dT1, SQUARE_32 bounds the argument of Acos, and DOUBLE_SQUARE_2
    ''' appears in the seed formula used when moneynessFactor is 1.4 or less.
    ''' </summary>
    Private SQUARE_2PI As Double = System.Math.Sqrt(6.283185307179586)
    Private SQUARE_32 As Double = System.Math.Sqrt(32)
    Private DOUBLE_SQUARE_2 As Double = 2 * System.Math.Sqrt(2)


#Region "Parsing option symbols into their components"

    ''' <summary>
    ''' Parses out the components of an option symbol in Dalriza format
    ''' and returns a boolean indicated success or failure
    ''' </summary>
    Public Function ParseOptionSymbol(ByVal sSymbol As String, _
                                        ByRef bCall As Boolean, _
                                        ByRef sUnderlyingSymbol As String, _
                                        ByRef dExpirationDate As Date, _
                                        ByRef fStrikePrice As Single) As Boolean

        ' A leading '.' is dropped before the length test. Exactly 21 characters with no '/' is
        ' treated as OSI, which matches BuildOptionSymbolOSI's output. Everything else goes to the
        ' Dalriza parser, which then decides success or failure.
        Dim sNativeErr As String = String.Empty


        ' A Nothing symbol fails at StartsWith with a NullReferenceException, which goes to the
        ' Catch filter below; if it is caught, the function returns False, like any other parse
        ' failure.
        Try

            '*** Normalize the symbol
            If sSymbol.StartsWith(".") Then sSymbol = sSymbol.Substring(1)

            '*** Try to figure out the symbol format by looking at
            '*** its length and contents
            If sSymbol.Length = 21 AndAlso sSymbol.IndexOf("/"c) < 0 Then
                ' The ByRef outputs are passed straight through, so whichever parser runs fills
                ' the caller's bCall, underlying, date and strike; this function adds no checks of
                ' its own on those values.
                Return ParseOptionSymbolOSI(sSymbol, bCall, sUnderlyingSymbol, dExpirationDate, fStrikePrice)
            End If

            '*** It's Dalriza format
            Return ParseOptionSymbolDalriza(sSymbol, bCall, sUnderlyingSymbol, dExpirationDate, fStrikePrice)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            ' A caught exception leaves the Boolean default as the result, so callers see it as a
            ' parse failure.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns True if the specified symbol is in Dalriza format otherwise false
    ''' </summary>
    ''' <param name="sSymbol"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsOptionSymbolDalrizaFormat(ByVal sSymbol As String) As Boolean
        Dim sNativeErr As String = String.Empty


        Try

            ' Literal False and Nothing passed to ByRef parameters become temporaries, so the
            ' parsed parts are thrown away and only the success flag comes back. Unlike
            ' ParseOptionSymbol, no leading '.' is dropped and no OSI length test is made first.
            Return ParseOptionSymbolDalriza(sSymbol, False, Nothing, Nothing, Nothing)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

#End Region

    ''' <summary>
    ''' This function returns true if the specified position has the same value
    ''' at the lowest strike and the highest strike
    ''' </summary>
    ''' <param name="colPositions"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function IsNeutralPosition(ByVal colPositions As List(Of CPositionInfo), ByVal oDP As ZenveLor.CNSDPBase) As Boolean
        Dim sNativeErr As String = String.Empty

        ' This tick value serves only as a marker meaning no option leg has been seen yet; the
        ' loop and the check after it compare against the same constant, so all three places must
        ' change together.
        Dim dtearliest As Date = New Date(621355968000000000)
        ' Zero marks an unset strike bound, so a leg struck at exactly 0 never counts as already
        ' holding the low or high bound.
        Dim fstrikehigh As Single
        Dim fstrikelow As Single


        Try

            '*** If there are no options then the position can't be neutral
            If colPositions Is Nothing Then Return False

            '*** First go thur the positions and see if we can find the
            '*** earliest expiration date and the highest and lowest strikes
            '*** for that date
            For nPositionInfoIndex As Integer = 0 To colPositions.Count - 1
                ' Only option legs move the date and strike bounds.
                If colPositions.Item(nPositionInfoIndex).SymbolType = enuSymbolType.enuSymbolTypeOption Then
                    ' The earliest expiration is taken over all option legs. The strike bounds
                    ' below are likewise the lowest and highest strikes across every option leg,
                    ' not only across those expiring on that earliest date.
                    If dtearliest = New Date(621355968000000000) OrElse colPositions.Item(nPositionInfoIndex).Contract.ExpirationDate < dtearliest Then
                        dtearliest = colPositions.Item(nPositionInfoIndex).Contract.ExpirationDate
                    End If

                    If fstrikelow = 0 OrElse colPositions.Item(nPositionInfoIndex).Contract.StrikePrice < fstrikelow Then
                        fstrikelow = colPositions.Item(nPositionInfoIndex).Contract.StrikePrice
                    End If

                    If fstrikehigh = 0 OrElse colPositions.Item(nPositionInfoIndex).Contract.StrikePrice > fstrikehigh Then
                        fstrikehigh = colPositions.Item(nPositionInfoIndex).Contract.StrikePrice
                    End If
                End If
            Next

            ' With no option legs the marker is still in place, and the position is reported as
            ' not neutral.
            If dtearliest = New Date(621355968000000000) Then Return False

            ' Widens the test prices beyond the strikes: strikes from 40 to 60 give test prices of
            ' 20 and 90, both well outside the strike range.
            fstrikelow = fstrikelow * 0.5
            fstrikehigh = fstrikehigh * 1.5

            '*** We now have the earliest expiration date, the high and the low strikes
            '*** So determine the value of the position at the earliest expiration date
            '*** when the market price is the lowest strike and the highest strike
            Dim fValaue1 As Single = CTradeStats.PositionValue(colPositions, oDP, dtearliest, dtearliest, fstrikelow)
            ' Both values are taken at the earliest expiration, with dtearliest passed for both
            ' date arguments of PositionValue.
            Dim fValaue2 As Single = CTradeStats.PositionValue(colPositions, oDP, dtearliest, dtearliest, fstrikehigh)

            ' The reference point is the entry value of the whole position list.
            Dim fValueNow As Single = CTradeStats.PositionValueAtEntry(colPositions)
            ' Neutral means both extreme prices leave the position on the same side of its entry
            ' value. With an entry value of 100, values 120 and 130 are both above, so the result
            ' is True; values 80 and 130 differ, so it is False. A value equal to the entry value
            ' counts as not above.
            If ((fValaue1 > fValueNow) <> (fValaue2 > fValueNow)) Then
                '*** Is not a neutral position
                Return False
            Else
                '*** Is a neutral position
                Return True
            End If
        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            ' A caught exception returns the default False, the same answer as a non-neutral
            ' position.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    ''' <summary>
    ''' Converts the option symbol from OSI Format to Dalriza Format
    ''' </summary>
    ''' <param name="sOSISymbol"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OptionSymbolOSIToDalriza(ByVal sOSISymbol As String) As String
        ' Any symbol ParseOptionSymbol accepts is rebuilt in Dalriza form, including Dalriza
        ' input. A symbol it rejects is returned unchanged, so callers cannot tell a failure from
        ' a no-op by looking at the result.
        Dim sNativeErr As String = String.Empty

        Dim bCall As Boolean
        Dim dExpirationDate As Date
        Dim fStrikePrice As Single
        Dim sUnderlyingSymbol As String

        Try

            ' A failed parse, including one whose exception ParseOptionSymbol caught, sends the
            ' input back untouched.
            If Not ParseOptionSymbol(sOSISymbol, bCall, sUnderlyingSymbol, dExpirationDate, fStrikePrice) Then
                Return sOSISymbol
            End If

            ' The output follows BuildOptionSymbolDalriza's layout: upper-cased underlying, '/',
            ' two-digit month, day and year offset, C or P, then the strike in its default text
            ' form.
            Return BuildOptionSymbolDalriza(bCall, sUnderlyingSymbol, dExpirationDate, fStrikePrice)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            ' If an exception is caught here, the function returns Nothing rather than the input
            ' symbol.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    ''' <summary>
    ''' Creates an option symbol in Dalriza format given the components.
    ''' </summary>
    Public Function BuildOptionSymbolDalriza(ByVal bCall As Boolean, ByVal sUnderlyingSymbol As String, ByVal dExpirationDate As Date, _
                                             ByVal fStrikePrice As Single) As String
        Dim sNativeErr As String = String.Empty
        Dim sRet As String

        Try

            ' String.Format ignores the S specifier because String has no custom formatting, so
            ' the underlying appears upper-cased and otherwise as given. The year is Year - 2000
            ' padded to two digits. The strike has no fixed width, so 50 and 47.5 print as 50 and
            ' 47.5 with the current culture's decimal separator. A Nothing underlying throws at
            ' ToUpper.
            sRet = String.Format("{0:S}/{1:00}{2:00}{3:00}{4}{5}", sUnderlyingSymbol.ToUpper, dExpirationDate.Month, _
                                 dExpirationDate.Day, dExpirationDate.Year - 2000, CStr(IIf(bCall, "C", "P")), fStrikePrice)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

        ' sRet stays Nothing when an exception is caught, so callers can receive Nothing.
        Return sRet

    End Function

    '**************************************************************************
    ' BuildOptionName
    '
    ' Creates an option "name" given the components
    '   as an example - Aug S&P $550 Call
    '**************************************************************************

    Public Function BuildOptionName(ByVal bCall As Boolean, ByVal sUnderlyingSymbol As String, ByVal dExpirationDate As Date, _
                                      ByVal fStrikePrice As Single) As String
        Dim sNativeErr As String = String.Empty

        Try

            ' Weekly status decides whether the third field shows the day or the year.
            Dim bWeekly As Boolean = IsWeeklyOptionFromExpirationDate(dExpirationDate)
            ' MMM gives the culture's abbreviated month name. The third field is the day of month
            ' for a weekly expiration and the four-digit year otherwise, because the 00 format
            ' only sets a minimum width. A weekly call on day 7 with symbol abc and strike 50
            ' gives "ABC <month> 07 50 Call". Under IsWeeklyOptionFromExpirationDate, every date
            ' except the third Saturday at midnight counts as weekly.
            Return String.Format("{0:S} {1:MMM} {2:00} {3} {4}", _
                                 sUnderlyingSymbol.ToUpper, _
                                 dExpirationDate, _
                                 CInt(IIf(bWeekly, dExpirationDate.Day, dExpirationDate.Year)), _
                                 fStrikePrice, _
                                 CStr(IIf(bCall, "Call", "Put")))

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            ' The caught case returns Nothing.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    '**************************************************************************
    ' BuildOptionSymbolOSI
    '
    ' Creates an option symbol in OSI format given the components
    ' OSI format = www###############
    ' Where
    '   www is the stock symbol padded on the right with blanks (6 characters)
    '   ### is the 2 digit year
    '   ### is the 2 digit month (01-12)
    '   ### is the 2 digit day of the month (01-31)
    '   c is C or P
    '   ### is the 8 digit strike given thousands digits (00091000 - $91.00)
    '**************************************************************************
    Public Function BuildOptionSymbolOSI(ByVal bCall As Boolean, ByVal sUnderlyingSymbol As String, ByVal dExpirationDate As Date, _
                                         ByVal fStrikePrice As Single) As String
        ' Builds six characters of underlying with '.' and '$' removed, then YYMMDD, then C or P,
        ' then the strike times 1000 in eight digits. That is 21 characters in all, the length
        ' ParseOptionSymbol takes as OSI. A strike of 47.5 becomes 00047500. Underlyings longer
        ' than six characters are not cut, so their symbols are longer and ParseOptionSymbol sends
        ' them to the Dalriza parser. Year - 2000 gives two digits only for years 2000 to 2099.
        Dim sNativeErr As String = String.Empty
        Dim sRet As String

        Try

            ' The eight-digit custom format rounds the scaled strike to a whole number: a strike
            ' of 12.3456 becomes 12345.6 and then 00012346. Strikes of 100000 or more produce more
            ' than eight digits and a longer symbol.
            sRet = String.Format("{0:S}{1:00}{2:00}{3:00}{4}{5:00000000}", _
                                 sUnderlyingSymbol.Replace(".", "").Replace("$", "").PadRight(6, " "c), _
                                 dExpirationDate.Year - 2000, _
                                 dExpirationDate.Month, _
                                 dExpirationDate.Day, _
                                 CStr(IIf(bCall, "C", "P")), _
                                 fStrikePrice * 1000)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

        ' Returns Nothing when an exception was caught, because sRet is never set on that path.
        Return sRet

    End Function

    '**************************************************************************
    ' DetermineOptionType
    '
    ' Determines the Option Type given the option's expiration date
    '**************************************************************************

    Public Function DetermineOptionType(ByVal dExpirationDate As Date) As enuOptionType
        Dim sNativeErr As String = String.Empty

        Try

            ' The tests run in order, so a date that is both a third Friday and the quarter's last
            ' trading day is reported as regular. Only the .Date parts are compared, so any time
            ' of day is ignored.
            If dExpirationDate.Date = MakeMonthThirdSaturday(dExpirationDate).Date _
                OrElse dExpirationDate.Date = MakeMonthThirdWeekday(dExpirationDate, DayOfWeek.Friday).Date Then
                Return enuOptionType.enuRegular

            ElseIf dExpirationDate.Date = MakeQuarterLastTradingDay(dExpirationDate).Date Then
                ' A quarter's last weekday reaches this branch only when it is not a third Friday;
                ' it can fall on any weekday from Monday to Friday.
                Return enuOptionType.enuQuarterly

            ElseIf dExpirationDate.DayOfWeek = DayOfWeek.Friday OrElse dExpirationDate.DayOfWeek = DayOfWeek.Thursday Then
                ' Any other Thursday or Friday is weekly.
                Return enuOptionType.enuWeekly

            ElseIf dExpirationDate.DayOfWeek = DayOfWeek.Wednesday Then
                ' A Wednesday that is not a quarter's last trading day is classed as regular.
                Return enuOptionType.enuRegular

            Else
                ' The remaining days end here, such as a Monday or Tuesday that is not a quarter's
                ' last weekday, or a Saturday other than the third.
                Return enuOptionType.enuUnknown

            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            ' A caught exception returns the zero value of enuOptionType.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try


    End Function

    '**************************************************************************
    ' MakeMonthThirdSaturday
    '
    ' Takes any date and translates it to the third saturday of the month
    ' This date is the stock option expiration day.
    ' If it is passed an expiration date it will return that date.
    '**************************************************************************

    Public Function MakeMonthThirdSaturday(ByVal dDate As Date) As Date
        Dim sNativeErr As String = String.Empty

        ' Only the year and month of dDate are used, so the 1st and the 30th of a month give the
        ' same Saturday. That is why callers compare the result with their date and move a month
        ' forward when it falls earlier.
        Try


            '*** Equities expire on the 3rd saturday of the month
            Return MakeMonthThirdWeekday(dDate, DayOfWeek.Saturday)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    ''' <summary>
    ''' Scans forward from the 1st of dDate's month, one day at a time until the first nWeekDay,
    ''' then a whole week at a time, stopping on the third match. The result always lies between day
    ''' 15 and day 21 and has no time part, whatever the time in dDate. For a month starting on a
    ''' Wednesday and nWeekDay Friday, the matches are the 3rd, 10th and 17th, so the 17th is
    ''' returned.
    ''' </summary>
    Public Function MakeMonthThirdWeekday(ByVal dDate As Date, ByVal nWeekDay As DayOfWeek) As Date
        Dim sNativeErr As String = String.Empty

        Try

            '*** Be defensive
            Dim nTries As Integer = 0
            Dim dTryDate As New Date(dDate.Year, dDate.Month, 1)
            While True
                If dTryDate.DayOfWeek = nWeekDay Then
                    nTries += 1
                    ' The exit comes before the next 7-day jump, so the returned date is the third
                    ' match rather than the fourth.
                    If nTries >= 3 Then Exit While
                    dTryDate = dTryDate.AddDays(7)
                Else
                    dTryDate = dTryDate.AddDays(1)
                End If
            End While

            Return dTryDate

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    '**************************************************************************
    ' MakeQuarterLastTradingDay
    '
    ' Takes any date and translates it to the quarter expiration day
    '**************************************************************************
    Public Function MakeQuarterLastTradingDay(ByVal dDate As Date) As Date
        Dim sNativeErr As String = String.Empty

        Try


            ' dRet keeps dDate's time of day, so the result carries that time too;
            ' DetermineOptionType compares only .Date.
            Dim dRet As Date = dDate

            ' Quarter index 0 to 3: months 1 to 3 give 0, 4 to 6 give 1, 7 to 9 give 2 and 10 to
            ' 12 give 3. The / operator yields a Double, hence the Floor.
            Dim nQuarterOld As Integer = CInt(Math.Floor((dDate.Month - 1) / 3)) 'determine the quarter we are in
            Dim nQuarterNew As Integer = nQuarterOld

            ' Steps one day at a time until the index changes, landing on the first day of the
            ' next quarter. From December the index goes from 3 to 0, which the inequality test
            ' still catches.
            While (nQuarterOld = nQuarterNew)
                dRet = dRet.AddDays(1)
                nQuarterNew = CInt(Math.Floor((dRet.Month - 1) / 3)) 'new quarter?
            End While

            ' The Do...Loop While body runs at least once, stepping back from the next quarter's
            ' first day into the current quarter, then keeps stepping back over Saturday and
            ' Sunday. If the quarter ends on a Sunday, the steps go to Sunday, then Saturday, then
            ' Friday, which is returned. Holidays are not considered.
            Do
                dRet = dRet.AddDays(-1)
            Loop While dRet.DayOfWeek = DayOfWeek.Saturday OrElse dRet.DayOfWeek = DayOfWeek.Sunday

            Return dRet

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    '=======================================================================================
    ' Features:  returns true if it is a Call code letter, otherwise false
    '=======================================================================================
    Public Function IsCallLetterCode(ByVal letter As Char) As Boolean
        Dim sNativeErr As String = String.Empty

        Try

            ' Case-insensitive membership in A to L, the same letters MonthCode gives calls for
            ' months 1 to 12. The put letters M to X and every other character return False.
            Return "ABCDEFGHIJKL".Contains(CStr(Char.ToUpper(letter)))

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try
    End Function

    '=======================================================================================
    ' Features:  returns the code letter corresponding to the expiration month
    '=======================================================================================
    Public Function MonthCode(ByVal [call] As Boolean, ByVal nCalendarMonth As Integer) As Char
        Dim sNativeErr As String = String.Empty

        Try

            If [call] Then
                ' Month 3 gives 'C' for a call and 'O' for a put. A month outside 1 to 12 indexes
                ' past the string and throws IndexOutOfRangeException; if that is caught, the Char
                ' default Chr(0) is returned.
                Return "ABCDEFGHIJKL"(nCalendarMonth - 1)
            Else
                Return "MNOPQRSTUVWX"(nCalendarMonth - 1)
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    '=======================================================================================
    ' Features:  retrieve the calendar month number corresponding to the expiration code character
    '=======================================================================================
    Public Function ExpirationMonth(ByVal [call] As Boolean, ByVal expireCode As Char) As Integer
        Dim sNativeErr As String = String.Empty

        Try

            ' Inverse of MonthCode: 'o' as a put code becomes 'O', IndexOf gives 2 and the result
            ' is 3. A letter missing from the chosen string gives IndexOf -1 and so 0, which is
            ' not a valid month.
            If [call] Then
                Return "ABCDEFGHIJKL".IndexOf(Char.ToUpper(expireCode)) + 1
            Else
                Return "MNOPQRSTUVWX".IndexOf(Char.ToUpper(expireCode)) + 1
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    '=======================================================================================
    ' Features:  given a month code, date information, retrieve actual option expiration date
    '   NOTE: ignores the possibility of two symbols having same expiration date
    '=======================================================================================
    Public Function ExpirationDate(ByVal [call] As Boolean, ByVal expireCode As Char, ByVal year As Integer) As Date
        Dim sNativeErr As String = String.Empty

        Try

            ' A month of 0 from an unknown code makes the Date constructor throw
            ' ArgumentOutOfRangeException. A valid code yields the third Saturday of that month in
            ' the given year.
            Dim tmpDate As Date = New Date(year, ExpirationMonth([call], expireCode), 1)
            Return MakeMonthThirdSaturday(tmpDate)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    ''' <summary>
    ''' Finds the first Friday of dExpDate's month and adds 15 days, which always lands on the third
    ''' Saturday. Only a dExpDate equal to that Saturday at midnight returns False. The comparison
    ''' includes time of day, so that Saturday with a time part, the third Friday and every other
    ''' date return True. If the first Friday is the 3rd, only the 18th at midnight is non-weekly.
    ''' </summary>
    Public Function IsWeeklyOptionFromExpirationDate(ByVal dExpDate As Date) As Boolean
        Dim bSNativeErr As String = String.Empty
        Dim oFirstFriday As Date

        Try
            oFirstFriday = New Date(dExpDate.Year, dExpDate.Month, 1)

            While oFirstFriday.DayOfWeek <> DayOfWeek.Friday
                oFirstFriday = oFirstFriday.AddDays(1)
            End While
            oFirstFriday = oFirstFriday.AddDays(15)

            Return dExpDate <> oFirstFriday

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), bSNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & bSNativeErr, False)
        End Try

    End Function

#Region "Historical option chain "

    ''' <summary>
    ''' Builds one synthetic contract: it picks a third-Saturday expiration relative to dDate and a
    ''' strike stepped from the stock price, then stores a new option in oContract.Contract. Returns
    ''' False when the strike comes out zero or negative.
    ''' </summary>
    Public Function BuildHistoricalContract(ByVal bCall As Boolean, _
                                            ByVal bITM As Boolean, _
                                            ByVal nOffsetToCurrentMonth As Integer, _
                                            ByVal nInTheMoney As Integer, _
                                            ByVal nMonthIncrement As Integer, _
                                            ByVal fStockPrice As Single, _
                                            ByVal dDate As Date, _
                                            ByVal sUnderlerSymbol As String, _
                                            ByRef oContract As IOptionContract) As Boolean

        Dim sNativeErr As String = String.Empty

        Try

            ' Dropping the time part makes the day differences below count whole days.
            dDate = dDate.Date

            'Move date to be for the month out from the current month
            Dim dExpDate As DateTime
            dExpDate = MakeMonthThirdSaturday(dDate)

            ' A date after this month's third Saturday rolls to next month's, giving the first
            ' third Saturday on or after dDate.
            If dExpDate < dDate Then
                dExpDate = MakeMonthThirdSaturday(dDate.AddMonths(1))
            End If

            ' Expirations nOffsetToCurrentMonth days away or closer are skipped one month at a
            ' time. With dDate three days before expiration and an offset of 5, 3 <= 5 moves to
            ' next month. A negative offset skips nothing.
            While (dExpDate - dDate).Days <= nOffsetToCurrentMonth
                dExpDate = MakeMonthThirdSaturday(dExpDate.AddMonths(1))
            End While

            Dim nOtmMonths As Integer = nMonthIncrement
            ' nMonthIncrement further months are then added. A value of 0 keeps the expiration
            ' found above, and a negative value moves it earlier.
            dExpDate = MakeMonthThirdSaturday(dExpDate.AddMonths(nOtmMonths))

            'Now that we have the expiration date figure out at what strike price
            'the contract should be build with
            Dim fStrikePrice As Single = CalculateStrike(bCall, bITM, fStockPrice, nInTheMoney)

            ' A stock price of 0 or less, or enough nInTheMoney steps to push the strike to zero
            ' or below, ends here.
            If fStrikePrice <= 0 Then
                'can't calculate the strike do to bad data just fail
                Return False
            End If

            'Build the new historical contract
            oContract.Contract = BuildHistoricalContract(bCall, fStrikePrice, dExpDate, sUnderlerSymbol)

            ' Only the Contract property of oContract is set, so the caller must pass an existing
            ' IOptionContract; a Nothing one throws NullReferenceException at the assignment
            ' above.
            Return True

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            ' A caught exception returns False, with oContract possibly unchanged.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    ''' <summary>
    ''' Private overload shared by the chain builders; the compiler picks it over the public one by
    ''' its four-argument signature.
    ''' </summary>
    Private Function BuildHistoricalContract(ByVal bCall As Boolean, _
                                             ByVal fStrike As Single, _
                                             ByVal dExpDate As Date, _
                                             ByVal sUnderlying As String) As IOption

        Dim oContract As IOption

        oContract = New COption

        With oContract
            .Call = bCall
            .ExpirationDate = dExpDate
            .StrikePrice = fStrike
            ' Unit is fixed at 100 for every synthetic contract.
            .Unit = 100
            ' The symbol is in OSI form, which ParseOptionSymbol reads back as OSI as long as the
            ' underlying is six characters or fewer once '.' and '$' are removed.
            .Symbol = modOptionsUtils.BuildOptionSymbolOSI(bCall, sUnderlying, dExpDate, fStrike)
            ' UnderlyingSymbol keeps the caller's text unchanged, while the symbol above has '.'
            ' and '$' stripped and padding added.
            .UnderlyingSymbol = sUnderlying
        End With

        Return oContract

    End Function

    ''' <summary>
    ''' Replaces both lists with new ones keyed by third-Saturday expiration, from the first one on
    ''' or after the date of record nRec up to a cut-off date. Each call key holds calls and each
    ''' put key holds puts, built from nITM and nOTM strike steps around the close of nRec. An
    ''' expiration whose strikes all come out non-positive gets no entry.
    ''' </summary>
    Public Sub BuildHistoricalOptionChain(ByVal oDp As CNSDPBase, _
                                          ByVal nRec As Integer, _
                                          ByVal nITM As Integer, _
                                          ByVal nOTM As Integer, _
                                          ByRef oCallList As SortedList(Of Date, IOption()), _
                                          ByRef oPutList As SortedList(Of Date, IOption()))

        Dim sNativeErr As String = String.Empty

        Try

            Dim dExpDate As Date
            Dim dMaxDate As DateTime
            ' AddHistoricalContractsToChain dimensions fresh arrays on every call, so each list
            ' entry keeps its own array even though these two variables are reused for every
            ' month.
            Dim oCallContracts() As IOption = Nothing
            Dim oPutContracts() As IOption = Nothing

            'start at the current date and get the first expiration date
            'of this historical chain
            oCallList = New SortedList(Of Date, IOption())
            oPutList = New SortedList(Of Date, IOption())
            dExpDate = MakeMonthThirdSaturday(oDp.Date(nRec))
            ' Same roll as in BuildHistoricalContract: an expiration earlier than the record date
            ' moves to next month's third Saturday. The comparison keeps the record's time of day,
            ' so a record on the third Saturday itself with a time after midnight also rolls.
            If dExpDate < oDp.Date(nRec) Then
                dExpDate = MakeMonthThirdSaturday(dExpDate.AddMonths(1))
            End If

            'Determine the end of when we will have options
            If goGlobals.Mode = enuMode.LAB_MODE OrElse goGlobals.Mode = enuMode.LAB_MODE Then
                'Six months from today's date
                dMaxDate = MakeMonthThirdSaturday(goGlobals.OT_Now.AddMonths(6))
            Else
                ' Outside lab mode the cut-off is the system clock, so only expirations up to
                ' today are built. In lab mode it is the third Saturday six months after
                ' goGlobals.OT_Now.
                dMaxDate = Now
            End If


            ' Comparing with .Date includes an expiration that falls on the cut-off day itself.
            While dExpDate <= dMaxDate.Date
                'Build a list of the contracts in the chain filtered by the moneyness
                'given.
                AddHistoricalContractsToChain(dExpDate, oDp.Symbol, nITM, nOTM, oDp.Close(nRec), oCallContracts, oPutContracts)

                'Add the contracts to the overall option chain which is just a collection of the same
                'contracts sorted by expiration date.
                If oCallContracts IsNot Nothing AndAlso oCallContracts.Length > 0 Then oCallList.Add(dExpDate, oCallContracts)
                ' SortedList.Add throws on a duplicate key, but each pass advances one month, so
                ' the keys never repeat.
                If oPutContracts IsNot Nothing AndAlso oPutContracts.Length > 0 Then oPutList.Add(dExpDate, oPutContracts)

                dExpDate = MakeMonthThirdSaturday(dExpDate.AddMonths(1))
            End While

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Sub

    ''' <summary>
    ''' Fills the call and put arrays for one expiration with strikes stepped from a base strike,
    ''' both in rising strike order, then trims them to the contracts actually built.
    ''' </summary>
    Private Sub AddHistoricalContractsToChain(ByVal dExpDate As Date, _
                                              ByVal sUnderlying As String, _
                                              ByVal nITM As Integer, _
                                              ByVal nOTM As Integer, _
                                              ByVal fStock As Single, _
                                              ByRef oCallContracts() As IOption, _
                                              ByRef oPutContracts() As IOption)

        Dim fStrikePrice As Single
        Dim nIdx As Integer
        Dim nCallIdx As Integer
        Dim nPutIdx As Integer
        ' An upper bound of nITM + nOTM gives nITM + nOTM + 1 slots, one for each pass of the
        ' loops below.
        ReDim oCallContracts((nITM + nOTM))
        ReDim oPutContracts((nITM + nOTM))

        'Determine what the base strike is
        Dim fStartBaseStrike As Single
        Dim fIncrement As Single
        ' Calls use the rounded-down base: a stock price of 47 gives increment 2.5 and base 45.
        CalculateBaseStrikeAndIncrement(fStock, True, True, fStartBaseStrike, fIncrement)

        ' nIdx = nITM gives the lowest strike first. With stock 47, nITM 2 and nOTM 2, the calls
        ' get 40, 42.5, 45, 47.5 and 50.
        For nIdx = nITM To -nOTM Step -1
            fStrikePrice = fStartBaseStrike - (fIncrement * nIdx)

            ' Non-positive strikes are skipped without filling a slot, so the filled part stays
            ' packed at the front.
            If fStrikePrice <= 0 Then Continue For

            'Add the call
            oCallContracts(nCallIdx) = BuildHistoricalContract(True, fStrikePrice, dExpDate, sUnderlying)
            nCallIdx += 1
        Next

        'Determine what the base strike is
        CalculateBaseStrikeAndIncrement(fStock, False, True, fStartBaseStrike, fIncrement)

        ' Puts use the rounded-up base, 47.5 for stock 47, so the same settings give puts at 42.5,
        ' 45, 47.5, 50 and 52.5. The put and call strike sets can differ by one step.
        For nIdx = 0 - nOTM To nITM
            fStrikePrice = fStartBaseStrike + (fIncrement * nIdx)

            If fStrikePrice <= 0 Then Continue For

            'Add the put
            oPutContracts(nPutIdx) = BuildHistoricalContract(False, fStrikePrice, dExpDate, sUnderlying)
            nPutIdx += 1
        Next

        ' Trims the unused slots. When no strike was built the count is 0, and ReDim Preserve to
        ' -1 leaves an empty array, which BuildHistoricalOptionChain does not add.
        If nCallIdx < oCallContracts.Length Then
            ReDim Preserve oCallContracts(nCallIdx - 1)
        End If

        If nPutIdx < oPutContracts.Length Then
            ReDim Preserve oPutContracts(nPutIdx - 1)
        End If

    End Sub

    ''' <summary>
    ''' Steps nInTheMoney increments from the base strike, downward for calls and upward for puts.
    ''' Stock 47, a call, bITM True and nInTheMoney 1 give 45 - 2.5 = 42.5. A non-positive stock
    ''' price gives base and increment 0 and so a strike of 0, which the public
    ''' BuildHistoricalContract rejects.
    ''' </summary>
    Private Function CalculateStrike(ByVal bCall As Boolean, ByVal bITM As Boolean, ByVal fStock As Single, ByVal nInTheMoney As Integer) As Single
        Dim fIncrement As Single
        Dim fBaseStrike As Single
        CalculateBaseStrikeAndIncrement(fStock, bCall, bITM, fBaseStrike, fIncrement)

        Dim fStrike As Single
        If bCall Then
            fStrike = fBaseStrike - (fIncrement * nInTheMoney)
        Else
            fStrike = fBaseStrike + (fIncrement * nInTheMoney)
        End If

        Return fStrike
    End Function

    ''' <summary>
    ''' Chooses a strike spacing near five percent of the stock price from mafChainIncrement, then
    ''' rounds the stock price to that spacing in the direction set by the call/put and ITM/OTM
    ''' flags. Both results come back through the ByRef parameters.
    ''' </summary>
    Public Sub CalculateBaseStrikeAndIncrement(ByVal fStock As Single, ByVal bCall As Boolean, ByVal bITM As Boolean, ByRef fBaseStrike As Single, ByRef fIncrement As Single)
        Dim sNativeErr As String = String.Empty

        Try

            Dim nIndexOfClosestIncrement As Integer = 0
            Dim nIdx As Integer
            Dim fValue As Single
            'using 5% of the option chain get the increment number
            Dim fFivePercent As Single
            'Initialize the difference of increments to a high differance
            Dim fIncrementDiff As Single = 99

            ' A non-positive price gives 0 for both outputs, which callers turn into a failure or
            ' skipped strikes.
            If fStock <= 0 Then
                fBaseStrike = 0
                fIncrement = 0
                Exit Sub
            End If

            ' Five percent of the price: 47 gives 2.35.
            fFivePercent = CSng(fStock * (5.0# / 100.0))
            For nIdx = 0 To mafChainIncrement.Length - 1
                ' The nearest table entry wins. For 2.35 the gaps are 2.25, 2.1, 1.85, 1.35, 0.15,
                ' 2.65 and 7.65, so 2.5 is chosen. Strict < keeps the smaller entry on a tie. The
                ' gap starts at 99, so when five percent is 109 or more no entry qualifies, and
                ' index 0, the 0.1 step, is kept.
                If Math.Abs(fFivePercent - mafChainIncrement(nIdx)) < fIncrementDiff Then
                    fIncrementDiff = Math.Abs(fFivePercent - mafChainIncrement(nIdx))
                    nIndexOfClosestIncrement = nIdx
                End If
            Next

            fIncrement = mafChainIncrement(nIndexOfClosestIncrement)
            ' For prices below the smallest step, five percent itself becomes the step: a price of
            ' 0.05 gives 0.0025.
            If nIndexOfClosestIncrement = 0 AndAlso fStock < fIncrement Then
                fIncrement = fFivePercent
            End If

            ' An exact multiple is its own base, whatever the call/put and ITM flags: 50 with step
            ' 2.5 gives 50. The test requires a floating-point remainder of exactly zero.
            If (fStock Mod fIncrement = 0) Then
                'Then this is the strike to use and not the next one up
                fBaseStrike = fStock
                Exit Sub
            End If

            ' In-the-money calls and out-of-the-money puts round down; in-the-money puts and
            ' out-of-the-money calls round up. For 47 and step 2.5, 47 / 2.5 = 18.8, so rounding
            ' down gives 45 and rounding up gives 47.5.
            If bITM Then
                If bCall Then
                    fBaseStrike = CSng((Math.Floor(fStock / fIncrement)) * fIncrement)
                Else
                    fBaseStrike = CSng((Math.Ceiling(fStock / fIncrement)) * fIncrement)
                End If
            Else
                If bCall Then
                    fBaseStrike = CSng((Math.Ceiling(fStock / fIncrement)) * fIncrement)
                Else
                    fBaseStrike = CSng((Math.Floor(fStock / fIncrement)) * fIncrement)
                End If
            End If

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Sub

    ''' <summary>
    ''' Follows BuildHistoricalContract's expiration rule, except that the offset skips at most one
    ''' month, and compares the result with the first expiration of an existing chain. Returns True
    ''' when that target precedes the chain's first date. Otherwise it walks the target back to the
    ''' chain start, adding one to nNewMonthIncrement for each month, and returns False.
    ''' </summary>
    Public Function NeedToBuildHistorialChain(ByVal dDate As Date, _
                                              ByVal nOffsetToCurrentMonth As Integer, _
                                              ByVal nMonthIncrement As Integer, _
                                              ByVal dFirstDateInChain As Date, _
                                              ByRef nNewMonthIncrement As Integer) As Boolean
        Dim sNativeErr As String = String.Empty

        Try

            Dim dExpDate As Date
            Dim nOtmMonths As Integer

            dDate = dDate.Date

            'Move date to be for the month out from the current month
            dExpDate = MakeMonthThirdSaturday(dDate)

            If dExpDate < dDate Then
                dExpDate = MakeMonthThirdSaturday(dDate.AddMonths(1))
            End If

            ' Within the offset, one extra month is added: a date three days before expiration
            ' with offset 5 and increment 2 moves 3 months ahead.
            If (dExpDate - dDate).Days <= nOffsetToCurrentMonth Then
                nOtmMonths = 1 + nMonthIncrement
            Else
                nOtmMonths = nMonthIncrement
            End If

            dExpDate = MakeMonthThirdSaturday(dExpDate.AddMonths(nOtmMonths))

            '-----------------------------------------------------
            'Do a while loop, adding a month to the increment
            'until the first expire date is reached
            '-----------------------------------------------------
            If dExpDate < dFirstDateInChain.Date Then Return True
            ' nNewMonthIncrement is ByRef and only incremented, so the caller's starting value is
            ' the base; a target three months after the chain's first date adds 3. The walk stops
            ' only on an exact match, so dFirstDateInChain must be a third Saturday.
            While dExpDate <> dFirstDateInChain.Date
                dExpDate = MakeMonthThirdSaturday(dExpDate.AddMonths(-1))
                nNewMonthIncrement += 1
            End While

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

#End Region

#Region " Old Position Screen Specific Code "
    ''' <summary>
    ''' Builds a short label from an OSI symbol only; a symbol that ParseOptionSymbolOSI rejects
    ''' yields an empty string.
    ''' </summary>
    Public Function OptionContractDescriptionShort(ByVal sContractSymbol As String, _
                                                   ByVal bIncludeUnderlyingSymbol As Boolean, _
                                                   ByVal bDisplayYear As Boolean) As String
        Dim sNativeErr As String = String.Empty

        Try

            Dim sDescription As String = ""
            Dim bCall As Boolean
            Dim bIsWeekly As Boolean
            Dim dExpDate As Date
            Dim fStrike As Single
            Dim sUnderlyingSymbol As String

            If ParseOptionSymbolOSI(sContractSymbol, bCall, sUnderlyingSymbol, dExpDate, fStrike) Then
                bIsWeekly = IsWeeklyOptionFromExpirationDate(dExpDate)
                ' The label is the underlying when requested, C or P, the strike, two spaces, then
                ' the expiration: "MMM dd" for weekly dates, otherwise the month abbreviation and
                ' two-digit year from GetOptionExpDateInMonthYear.
                sDescription = TIIf(bIncludeUnderlyingSymbol, sUnderlyingSymbol & " ", "") & TIIf(bCall, "C", "P") & _
                                    " " & fStrike.ToString & "  " & TIIf(bIsWeekly, dExpDate.ToString("MMM dd"), GetOptionExpDateInMonthYear(dExpDate))
                If bDisplayYear Then
                    ' The year is appended only for expirations in a later calendar year than
                    ' goGlobals.OT_Now.
                    If dExpDate.Year > goGlobals.OT_Now.Year Then
                        sDescription = sDescription & ", " & dExpDate.Year.ToString
                    End If
                End If
            End If

            Return sDescription

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function
#End Region

#Region " Functions used by the position screen and display analysis "

    ''' <summary>
    ''' Shorter overload: it passes a literal False for bDirection, so the direction result is
    ''' discarded, and hands the daily data on unchanged as oDP.
    ''' </summary>
    Public Function PositionValueToPrice(ByVal fTargetPositionValue As Single, _
                                         ByVal colPositions As List(Of CPositionInfo), _
                                         ByVal oDailyDP As CNSDPBase, _
                                         ByVal nDailyRec As Integer, _
                                         ByVal fPZero As Single, _
                                         ByVal bExact As Boolean, _
                                         ByRef fPrice As Single) As Boolean

        Dim sNativeErr As String = String.Empty

        Try

            Return PositionValueToPrice(fTargetPositionValue, colPositions, oDailyDP, nDailyRec, fPZero, bExact, fPrice, False)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    ''' <summary>
    ''' Given a target position value, returns the associated price on the underlier   
    ''' </summary>
    ''' <param name="fTargetPositionValue">desired position value</param>
    ''' <param name="colPositions">position list</param>
    ''' <param name="oDP">underlying stock dp</param>
    ''' <param name="nRec">record for which value is to be calculated</param>
    ''' <param name="fPZero">Current price</param>
    ''' <param name="bExact"></param>
    ''' <param name="fPrice"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' oDP should be set for historical data (for backtesting)
    ''' for charting, see other overload
    ''' </remarks>
    Public Function PositionValueToPrice(ByVal fTargetPositionValue As Single, _
                                         ByVal colPositions As List(Of CPositionInfo), _
                                         ByVal oDP As CNSDPBase, _
                                         ByVal nRec As Integer, _
                                         ByVal fPZero As Single, _
                                         ByVal bExact As Boolean, _
                                         ByRef fPrice As Single, _
                                         ByRef bDirection As Boolean) As Boolean
        Dim bRetVal As Boolean = False
        Dim sNativeErr As String = String.Empty

        Try

            ' Date.MinValue is the Date default, so V2 replaces it with the daily record's date.
            ' bHistorical True makes SelectPrice value positions through
            ' CTradeStats.PositionValue. The IV multiplier and commissions are 0, and the
            ' underlier price is oDP's close at nRec.
            bRetVal = PositionValueToPriceV2(fTargetPositionValue, Date.MinValue, colPositions, oDP, nRec, fPZero, bExact, True, 0, Date.MinValue, oDP.Close(nRec), 0, fPrice, bDirection)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

        Return bRetVal

    End Function

    ''' <summary>
    ''' Finds the underlying price at which the position value reaches fTargetPositionValue. It
    ''' first brackets the target with one price whose value is at or above it and one whose value
    ''' is at or below it, each as close to fPZero as found. The bracket search tries widening ATR
    ''' steps, then option strikes, then fixed percentages of fPZero. It then bisects between the
    ''' two prices. Returns False, with fPrice 0, when no bracket is found and the loose bExact
    ''' checks also fail.
    ''' </summary>
    Public Function PositionValueToPriceV2(ByVal fTargetPositionValue As Single, _
                                           ByVal dTargetDate As Date, _
                                           ByVal colPositions As List(Of CPositionInfo), _
                                           ByVal oDP As CNSDPBase, _
                                           ByVal nRec As Integer, _
                                           ByVal fPZero As Single, _
                                           ByVal bExact As Boolean, _
                                           ByVal bHistorical As Boolean, _
                                           ByVal fIVMultiplier As Single, _
                                           ByVal dMultiplierDate As Date, _
                                           ByVal fPriceUnderlier As Single, _
                                           ByVal fCommissions As Single, _
                                           ByRef fPrice As Single, _
                                           ByRef bDirection As Boolean) As Boolean

        Dim nUbound As Integer
        Dim fPriceUp As Single
        Dim fPriceCurrentUp As Single
        Dim fPriceCurrentDown As Single
        Dim fIncrementStep As Single = 0.1F
        Dim dPositionValuCurrent As Double
        Dim dPositionValueUp As Double
        Dim dPositionValueDown As Double
        Dim bHighFound As Boolean = False
        Dim bLowFound As Boolean = False
        Dim fTickSize As Single
        Dim fPriceOfHighValue As Single
        Dim fPriceOfLowValue As Single
        Dim dPositionValueOfHigh As Double
        Dim dPositionValueOfLow As Double
        Dim nRecDaily As Integer
        Dim oDPDaily As CNSDPBase
        Dim nIterations As Integer
        Dim sNativeErr As String = String.Empty

        Try

            ' A daily DP with compression 1 is used directly; any other DP is mapped to its daily
            ' counterpart and to the record with the same date.
            If oDP.Periodicity = enuPeriodicity.enuPeriodDaily AndAlso oDP.Compression = 1 Then
                oDPDaily = oDP
                nRecDaily = nRec
            Else
                'Make sure we have a daily DP
                oDPDaily = oDP.GetDP(enuDPConfirmation.enuDPConfirmationTimeFrame, enuPeriodicity.enuPeriodDaily, 1)
                nRecDaily = oDPDaily.FindRecordByDate(oDP.Date(nRec))
                ' No daily record for that date means no ATR, so the search stops with False.
                If nRecDaily < 0 Then
                    Return False
                End If
            End If

            ' The ATR sets the search step, so a zero ATR keeps every pass of the first search at
            ' fPZero itself.
            Dim fATR As Single = oDPDaily.ATR(nRecDaily)

            ' Nothing here equals Date.MinValue, so both PositionValueToPrice overloads always get
            ' the daily record's date.
            If dTargetDate = Nothing Then
                dTargetDate = oDPDaily.Date(nRecDaily)
            End If

            ' The offset grows by 0.1, 0.2, 0.4 ... ATR, giving 0.1, 0.3, 0.7, 1.5 and 3.1 ATR and
            ' so on. Each pass tests fPZero plus and minus the offset.
            Do
                fPriceUp += fATR * fIncrementStep
                fIncrementStep *= 2
                fPriceCurrentUp = fPZero + fPriceUp
                fPriceCurrentDown = fPZero - fPriceUp
                ' Down-side prices are floored at zero.
                If fPriceCurrentDown < 0 Then fPriceCurrentDown = 0
                ' With ATR 2 and fPZero 50 the offsets are 0.2, 0.6, 1.4, 3, 6.2, 12.6, 25.4 and
                ' 51, so the loop ends after the 8th pass, once the offset passes fPZero. The pass
                ' count stops it at 10 in any case.
                nIterations += 1

                dPositionValuCurrent = CTradeStats.PositionValueWithIV(colPositions, nRecDaily, fIVMultiplier, oDPDaily.Date(nRecDaily), _
                                                                       dTargetDate, dMultiplierDate, fPriceUnderlier, _
                                                                        fPriceCurrentUp, fCommissions)
                dPositionValueUp = CTradeStats.PositionValueWithIV(colPositions, nRecDaily, fIVMultiplier, oDPDaily.Date(nRecDaily), _
                                                                  dTargetDate, dMultiplierDate, fPriceUnderlier, _
                                                                  fPriceCurrentDown, fCommissions)
                SelectPrice(fTargetPositionValue, colPositions, oDPDaily, nRecDaily, dTargetDate, fPZero, _
                            fPriceCurrentUp, bHistorical, fIVMultiplier, dMultiplierDate, fPriceUnderlier, fCommissions, _
                            bHighFound, fPriceOfHighValue, dPositionValueOfHigh, _
                            bLowFound, fPriceOfLowValue, dPositionValueOfLow)
                SelectPrice(fTargetPositionValue, colPositions, oDPDaily, nRecDaily, dTargetDate, fPZero, _
                            fPriceCurrentDown, bHistorical, fIVMultiplier, dMultiplierDate, fPriceUnderlier, fCommissions, _
                            bHighFound, fPriceOfHighValue, dPositionValueOfHigh, _
                            bLowFound, fPriceOfLowValue, dPositionValueOfLow)

                ' Stops as soon as the target is bracketed on both sides.
                If bLowFound AndAlso bHighFound Then Exit Do

            Loop While fPriceUp < fPZero AndAlso nIterations < 10

            If bLowFound = False OrElse bHighFound = False Then
                '*** Exact search option was turned off, but the solution wasn't found within
                '*** 1 standard deviation (1 week of movement).  Do a linear search to see we can get
                '*** a solution greater than the 1 standard deviation price from fPrice0
                For nIndex As Integer = 0 To colPositions.Count - 1
                    If colPositions(nIndex).SymbolType = enuSymbolType.enuSymbolTypeOption Then
                        ' Each option leg's strike is tried as a candidate price.
                        fPriceCurrentUp = colPositions(nIndex).Contract.StrikePrice
                        dPositionValuCurrent = CTradeStats.PositionValueWithIV(colPositions, nRecDaily, fIVMultiplier, _
                                                                               oDPDaily.Date(nRecDaily), dTargetDate, dMultiplierDate, _
                                                                               fPriceUnderlier, fPriceCurrentUp, fCommissions)
                        SelectPrice(fTargetPositionValue, colPositions, oDPDaily, nRecDaily, dTargetDate, fPZero, _
                                    fPriceCurrentUp, bHistorical, fIVMultiplier, dMultiplierDate, fPriceUnderlier, fCommissions, _
                                    bHighFound, fPriceOfHighValue, dPositionValueOfHigh, _
                                    bLowFound, fPriceOfLowValue, dPositionValueOfLow)
                    End If
                Next nIndex
            End If

            If bLowFound = False OrElse bHighFound = False Then
                '*** Exact search option was turned off, but the solution wasn't found within
                '*** 1 standard deviation (1 week of movement).  Do a percentage search
                '*** where we look if the current price is exceeded by 10% in increments
                '*** of 10%
                For nIndex As Integer = 1 To 10 Step 1
                    ' Prices from fPZero × 1.1 up to × 2.0 and from × 0.9 down to × 0 are tried,
                    ' ten on each side.
                    fPriceCurrentUp = fPZero * (1 + (CSng(nIndex / 10)))
                    dPositionValuCurrent = CTradeStats.PositionValueWithIV(colPositions, nRecDaily, fIVMultiplier, _
                                                                           oDPDaily.Date(nRecDaily), dTargetDate, dMultiplierDate, _
                                                                           fPriceUnderlier, fPriceCurrentUp, fCommissions)
                    SelectPrice(fTargetPositionValue, colPositions, oDPDaily, nRecDaily, dTargetDate, fPZero, _
                                fPriceCurrentUp, bHistorical, fIVMultiplier, dMultiplierDate, fPriceUnderlier, fCommissions, _
                                bHighFound, fPriceOfHighValue, dPositionValueOfHigh, _
                                bLowFound, fPriceOfLowValue, dPositionValueOfLow)
                    fPriceCurrentUp = fPZero * (1 - (CSng(nIndex / 10)))
                    dPositionValuCurrent = CTradeStats.PositionValueWithIV(colPositions, nRecDaily, fIVMultiplier, _
                                                                           oDPDaily.Date(nRecDaily), dTargetDate, dMultiplierDate, _
                                                                           fPriceUnderlier, fPriceCurrentUp, fCommissions)
                    SelectPrice(fTargetPositionValue, colPositions, oDPDaily, nRecDaily, dTargetDate, fPZero, _
                                fPriceCurrentUp, bHistorical, fIVMultiplier, dMultiplierDate, fPriceUnderlier, fCommissions, _
                                bHighFound, fPriceOfHighValue, dPositionValueOfHigh, _
                                bLowFound, fPriceOfLowValue, dPositionValueOfLow)
                Next
            End If

            If bLowFound = False OrElse bHighFound = False Then
                ' With bExact False, the prices 2 × fPZero and 0 are accepted as answers if the
                ' position value there is within 0.1 percent of the target: a target of 1000
                ' accepts values strictly between 999 and 1001. A target of 0 skips both checks.
                If bExact = False Then
                    '*** Still haven't found it - do we check 2 before giving up?
                    dPositionValuCurrent = CTradeStats.PositionValueWithIV(colPositions, nRecDaily, fIVMultiplier, _
                                                                           oDPDaily.Date(nRecDaily), dTargetDate, dMultiplierDate, _
                                                                           fPriceUnderlier, 2 * fPZero, fCommissions)

                    '*** Since Exact Option is off, we can just check within
                    '*** a reasonable range of the target value.  Let's use
                    '*** a value that is within .1% of the target value.
                    If fTargetPositionValue <> 0 AndAlso Math.Abs(dPositionValuCurrent - fTargetPositionValue) / Math.Abs(fTargetPositionValue) < 0.001 Then
                        ' The direction check just after this compares with the value stored for
                        ' the low bracket, which is 0 when no low bracket was found; the price-0
                        ' case below does the same with the high bracket.
                        fPrice = 2 * fPZero
                        ' Compare the target with the last price to determine direction
                        bDirection = (dPositionValuCurrent > dPositionValueOfLow)
                        Return True
                    End If

                    dPositionValueUp = CTradeStats.PositionValueWithIV(colPositions, nRecDaily, fIVMultiplier, _
                                                                       oDPDaily.Date(nRecDaily), dTargetDate, dMultiplierDate, _
                                                                       fPriceUnderlier, 0, fCommissions)

                    '*** Since Exact Option is off, we can just check within
                    '*** a reasonable range of the target value.  Let's use
                    '*** a value that is within .1% of the target value.
                    If fTargetPositionValue <> 0 AndAlso Math.Abs(dPositionValueUp - fTargetPositionValue) / Math.Abs(fTargetPositionValue) < 0.001 Then
                        fPrice = 0
                        ' Compare the target with the last price to determine direction
                        bDirection = (dPositionValueUp < dPositionValueOfHigh)
                        Return True
                    End If

                End If
                ' Every fallback failed, so fPrice is reset and the search reports failure.
                fPrice = 0
                Return False
            End If


            ' The stopping width is half the tick size, or the ATR when no tick size is set.
            If oDPDaily.TickSize > 0 Then
                fTickSize = CSng(oDPDaily.TickSize / 2)
            Else
                fTickSize = fATR
            End If

            ' Bisection between the two bracket prices: the midpoint replaces the low-value price
            ' when its value is at or below the target, and replaces the high-value price
            ' otherwise. With brackets at 40 (low) and 60 (high), the first midpoint is 50; if its
            ' value is under the target, the next try is 55. At most 20 midpoints are tried, and
            ' fPrice is left at the last one.
            Do
                nUbound += 1
                fPrice = ((fPriceOfHighValue - fPriceOfLowValue) / 2) + fPriceOfLowValue
                ' Bisection values always come from PositionValueWithIV, even when bHistorical
                ' made SelectPrice use PositionValue for the brackets.
                dPositionValueDown = CTradeStats.PositionValueWithIV(colPositions, nRecDaily, fIVMultiplier, _
                                                                     oDPDaily.Date(nRecDaily), dTargetDate, dMultiplierDate, _
                                                                     fPriceUnderlier, fPrice, fCommissions)
                If fTargetPositionValue >= dPositionValueDown Then
                    fPriceOfLowValue = fPrice
                Else
                    fPriceOfHighValue = fPrice
                End If
                '*** Do while the difference in price gets above 1 tick (1/2 the bid-ask).  Or
                '*** until 20 iterations.
            Loop While Math.Abs(fPriceOfHighValue - fPriceOfLowValue) >= fTickSize AndAlso nUbound < 20

            ' Compare the target with the last price to determine direction
            bDirection = (fPriceOfHighValue > fPriceOfLowValue)

            ' bDirection, set just above, is True when the high-value price lies above the
            ' low-value price, that is, when the position gains value as the underlying rises
            ' across the bracket.
            Return True

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    ''' <summary>
    ''' Classifies one tested price against the target and keeps, for each side, the price closest
    ''' to fPZero. Example: with fPZero 50 and a high bracket at 58, a new price of 46 whose value
    ''' is at or above the target replaces it, because 4 &lt; 8.
    ''' </summary>
    Private Sub SelectPrice(ByVal fTargetPositionValue As Single, _
                           ByVal colPositions As List(Of CPositionInfo), _
                           ByVal oDP As CNSDPBase, _
                           ByVal nRec As Integer, _
                           ByVal dTargetDate As Date, _
                           ByVal fPZero As Single, _
                           ByVal fPrice As Single, _
                           ByVal bHistorical As Boolean, _
                           ByVal fIVMultiplier As Single, _
                           ByVal dMultiplierDate As Date, _
                           ByVal fPriceUnderlier As Single, _
                           ByVal fCommissions As Single, _
                           ByRef bHighFound As Boolean, _
                           ByRef fPriceOfHighValue As Single, _
                           ByRef dPositionValueHigh As Double, _
                           ByRef bLowFound As Boolean, _
                           ByRef fPriceOfLowValue As Single, _
                           ByRef dPositionValueLow As Double)

        Dim dPositionValueCurrent As Double

        ' bHistorical selects CTradeStats.PositionValue on oDP's dates; otherwise
        ' PositionValueWithIV is used with the IV multiplier, underlier price and commissions.
        If bHistorical Then
            dPositionValueCurrent = CTradeStats.PositionValue(colPositions, oDP, oDP.Date(nRec), dTargetDate, fPrice)
        Else
            dPositionValueCurrent = CTradeStats.PositionValueWithIV(colPositions, nRec, fIVMultiplier, _
                                                                    oDP.Date(nRec), dTargetDate, dMultiplierDate, fPriceUnderlier, fPrice, fCommissions)
        End If
        If dPositionValueCurrent >= fTargetPositionValue Then
            If bHighFound = False OrElse Math.Abs(fPrice - fPZero) < Math.Abs(fPriceOfHighValue - fPZero) Then
                fPriceOfHighValue = fPrice
                dPositionValueHigh = dPositionValueCurrent
                bHighFound = True
                ' Exit Sub keeps a price that has just become the high bracket from also being
                ' recorded as the low one when its value equals the target exactly. A price not
                ' taken as high can still be checked as low.
                Exit Sub
            End If
        End If
        If dPositionValueCurrent <= fTargetPositionValue Then
            If bLowFound = False OrElse Math.Abs(fPrice - fPZero) < Math.Abs(fPriceOfLowValue - fPZero) Then
                fPriceOfLowValue = fPrice
                dPositionValueLow = dPositionValueCurrent
                bLowFound = True
            End If
        End If

    End Sub

#End Region


#Region " Old Option Calculations "
#Region " Black & Scholes Option model Calculations "
    ''' <summary>
    ''' Both dates are truncated to midnight, so TotalDays is whole and CInt does no rounding. A
    ''' dExpiration before dStartDate gives a negative day count.
    ''' </summary>
    Public Function OptionCalculateParameterD1(ByVal bCall As Boolean, _
                                               ByVal fStockPrice As Single, _
                                               ByVal fStrikePrice As Single, _
                                               ByVal fInterestRate As Single, _
                                               ByVal fVolatility As Double, _
                                               ByVal dExpiration As Date, _
                                               ByVal dStartDate As Date, _
                                               ByRef d1 As Double) As Boolean
        Dim sNativeErr As String = String.Empty

        Try

            Dim nNumDaysToExp As Integer = CInt((dExpiration.Date - dStartDate.Date).TotalDays)

            Return OptionCalculateParameterD1(bCall, fStockPrice, fStrikePrice, fInterestRate, fVolatility, nNumDaysToExp, d1)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    ''' <summary>
    ''' Computes d1 of Black-Scholes, which is the same for calls and puts.
    ''' </summary>
    Public Function OptionCalculateParameterD1(ByVal bCall As Boolean, _
                                               ByVal fStockPrice As Single, _
                                               ByVal fStrikePrice As Single, _
                                               ByVal fInterestRate As Single, _
                                               ByVal fVolatility As Double, _
                                               ByVal nNumDaysToExp As Integer, _
                                               ByRef d1 As Double) As Boolean

        Dim sNativeErr As String = String.Empty


        Try

            Dim nInterval As Double

            ' A stock and strike of opposite sign, or a zero stock price with a non-zero strike,
            ' returns False. A zero strike gives an infinite ratio, which passes this test.
            If fStockPrice / fStrikePrice <= 0 Then
                Return False
            End If

            ' Years use a 360-day count: 90 days give 0.25.
            nInterval = nNumDaysToExp / 360.0 ' Normalize to Years

            ' With stock 100, strike 100, rate 0.05, volatility 0.2 and 90 days: ln(1) = 0, (0.05
            ' + 0.02) × 0.25 = 0.0175, and dividing by 0.2 × 0.5 = 0.1 gives d1 = 0.175. Zero days
            ' divide by zero, which in Double arithmetic gives an infinite or NaN d1 without an
            ' exception.
            d1 = (Math.Log(fStockPrice / fStrikePrice) _
                                 + (fInterestRate + 0.5 * fVolatility * fVolatility) * nInterval) _
                                 / (fVolatility * Math.Sqrt(nInterval))
            Return True

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    Public Function CalculateOptionValue(ByVal bCall As Boolean, _
                                         ByVal fStockPrice As Single, _
                                         ByVal fStrikePrice As Single, _
                                         ByVal fInterestRate As Single, _
                                         ByVal fVolatility As Double, _
                                         ByVal dStartDate As Date, _
                                         ByVal dExpirationDate As Date, _
                                         ByRef fOptionValue As Single) As Boolean
        Dim sNativeErr As String = String.Empty

        Try

            ' Whole-day count, as in the d1 overload.
            Dim nNumDaystoExp As Integer = CInt(dExpirationDate.Date.Subtract(dStartDate.Date).TotalDays)
            Return CalculateOptionValue(bCall, fStockPrice, fStrikePrice, fInterestRate, fVolatility, nNumDaystoExp, fOptionValue)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    Public Function CalculateOptionValue(ByVal bCall As Boolean, _
                                         ByVal fStockPrice As Single, _
                                         ByVal fStrikePrice As Single, _
                                         ByVal fInterestRate As Single, _
                                         ByVal fVolatility As Double, _
                                         ByVal nNumDaystoExp As Integer, _
                                         ByRef fOptionValue As Single) As Boolean
        Dim sNativeErr As String = String.Empty

        Try

            ' Days are divided by 360 as Single and passed on as years.
            Return CalculateOptionValueYearsToExp(bCall, fStockPrice, fStrikePrice, fInterestRate, fVolatility, nNumDaystoExp / 360.0F, fOptionValue)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    Public Function CalculateOptionValueDouble(ByVal bCall As Boolean, _
                                         ByVal fStockPrice As Double, _
                                         ByVal fStrikePrice As Double, _
                                         ByVal fInterestRate As Double, _
                                         ByVal fVolatility As Double, _
                                         ByVal nNumDaystoExp As Integer, _
                                         ByRef fOptionValue As Double) As Boolean
        Dim sNativeErr As String = String.Empty

        Try

            ' Double counterpart of the overload above, feeding
            ' CalculateOptionValueYearsToExpDouble.
            Return CalculateOptionValueYearsToExpDouble(bCall, fStockPrice, fStrikePrice, fInterestRate, fVolatility, nNumDaystoExp / 360.0F, fOptionValue)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    ''' <summary>
    ''' Black-Scholes value of a call or put. Zero years give raw intrinsic value, a non-positive
    ''' stock price gives 0, and every result is floored at 1e-7 before True is returned.
    ''' </summary>
    Public Function CalculateOptionValueYearsToExp(ByVal bCall As Boolean, _
                                                   ByVal fStockPrice As Single, _
                                                   ByVal fStrikePrice As Single, _
                                                   ByVal fInterestRate As Single, _
                                                   ByVal fVolatility As Double, _
                                                   ByVal fYearsToExp As Single, _
                                                   ByRef fOptionValue As Single) As Boolean
        Dim dNormDist1 As Double
        Dim dSqrtYearsToExp As Double
        Dim dDParam2 As Double
        Dim sNativeErr As String = String.Empty

        Try

            fOptionValue = 0

            ' At expiration the value is the signed difference: an out-of-the-money call with
            ' stock 45 and strike 50 gives -5, which the floor below lifts to 1e-7.
            If fYearsToExp = 0 Then
                fOptionValue = CSng(IIf(bCall, fStockPrice - fStrikePrice, fStrikePrice - fStockPrice))
            Else
                ' A stock price of 0 or less skips pricing and leaves 0, which is later floored to
                ' 1e-7.
                If fStockPrice > 0 Then
                    dNormDist1 = (Math.Log(fStockPrice / fStrikePrice) _
                                + (fInterestRate + 0.5 * fVolatility * fVolatility) * fYearsToExp) _
                                 / (fVolatility * Math.Sqrt(fYearsToExp))

                    dSqrtYearsToExp = Math.Sqrt(fYearsToExp)
                    ' A negative time to expiration makes the square root NaN, so the value is set
                    ' to 0 instead of computed.
                    If Not Double.IsNaN(dSqrtYearsToExp) Then
                        dDParam2 = dNormDist1 - (fVolatility * dSqrtYearsToExp)

                        Try
                            ' With stock 100, strike 100, rate 0.05, volatility 0.2 and 0.25
                            ' years: d1 = 0.175 and d2 = 0.075, N(d1) ≈ 0.5695 and N(d2) ≈ 0.5299,
                            ' so the call is 56.95 - 0.98758 × 52.99 ≈ 4.62.
                            If bCall Then
                                '/* Value for Call Option */
                                fOptionValue = CSng(fStockPrice * NormDist(dNormDist1) _
                                            - Math.Exp(-fInterestRate * fYearsToExp) * fStrikePrice * NormDist(dDParam2))
                            Else
                                '/* Value for Put Option */
                                fOptionValue = CSng(Math.Exp(-fInterestRate * fYearsToExp) * fStrikePrice * NormDist(-dDParam2) _
                                            - fStockPrice * NormDist(-dNormDist1))
                            End If

                        Catch ex As System.Exception
                            ' Any exception while pricing is caught here without logging and
                            ' reported as a failure with a value of 0.
                            fOptionValue = 0
                            Return False
                        End Try

                    Else
                        fOptionValue = 0
                    End If
                End If
            End If

            ' Keeps the result strictly positive, which also turns a negative intrinsic value into
            ' 1e-7.
            If fOptionValue < 1.0E-07 Then fOptionValue = 0.0000001

            Return True

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    ''' <summary>
    ''' Follows CalculateOptionValueYearsToExp step for step, with Double parameters.
    ''' </summary>
    Public Function CalculateOptionValueYearsToExpDouble(ByVal bCall As Boolean, _
                                                   ByVal fStockPrice As Double, _
                                                   ByVal fStrikePrice As Double, _
                                                   ByVal fInterestRate As Double, _
                                                   ByVal fVolatility As Double, _
                                                   ByVal fYearsToExp As Double, _
                                                   ByRef fOptionValue As Double) As Boolean
        Dim dNormDist1 As Double
        Dim dSqrtYearsToExp As Double
        Dim dDParam2 As Double
        Dim sNativeErr As String = String.Empty

        Try

            fOptionValue = 0

            If fYearsToExp = 0 Then
                fOptionValue = CDbl(IIf(bCall, fStockPrice - fStrikePrice, fStrikePrice - fStockPrice))
            Else
                If fStockPrice > 0 Then
                    dNormDist1 = (Math.Log(fStockPrice / fStrikePrice) _
                                + (fInterestRate + 0.5 * fVolatility * fVolatility) * fYearsToExp) _
                                 / (fVolatility * Math.Sqrt(fYearsToExp))

                    dSqrtYearsToExp = Math.Sqrt(fYearsToExp)
                    If Not Double.IsNaN(dSqrtYearsToExp) Then
                        dDParam2 = dNormDist1 - (fVolatility * dSqrtYearsToExp)

                        Try
                            If bCall Then
                                '/* Value for Call Option */
                                fOptionValue = CSng(fStockPrice * NormDist(dNormDist1) _
                                            - Math.Exp(-fInterestRate * fYearsToExp) * fStrikePrice * NormDist(dDParam2))
                            Else
                                '/* Value for Put Option */
                                fOptionValue = CSng(Math.Exp(-fInterestRate * fYearsToExp) * fStrikePrice * NormDist(-dDParam2) _
                                            - fStockPrice * NormDist(-dNormDist1))
                            End If

                        Catch ex As System.Exception
                            fOptionValue = 0
                            Return False
                        End Try

                    Else
                        fOptionValue = 0
                    End If
                End If
            End If

            If fOptionValue < 1.0E-07 Then fOptionValue = 0.0000001

            Return True

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function


    ''' <summary>
    ''' Intrinsic value clipped at zero: with stock 55 and strike 50 a call is worth 5 and a put 0.
    ''' Unlike the zero-years branch of CalculateOptionValueYearsToExp, there is no 1e-7 floor.
    ''' </summary>
    Public Function OptionValueatExpiration(ByVal bCall As Boolean, _
                                            ByVal fStockPrice As Single, _
                                            ByVal fStrikePrice As Single, _
                                            ByRef fOptionValue As Single) As Boolean

        Dim sNativeErr As String = String.Empty

        Try

            If bCall Then
                fOptionValue = Math.Max(fStockPrice - fStrikePrice, 0)
            Else
                fOptionValue = Math.Max(fStrikePrice - fStockPrice, 0)
            End If

            Return True

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    Public Function OptionCalculateDelta(ByVal bCall As Boolean, _
                                         ByVal fStockPrice As Single, _
                                         ByVal fStrikePrice As Single, _
                                         ByVal fInterestRate As Single, _
                                         ByVal fVolatility As Double, _
                                         ByVal dExpirationDate As Date, _
                                         ByVal dStartDate As Date, _
                                         ByRef dDelta As Double) As Boolean
        Dim sNativeErr As String = String.Empty

        Try

            Dim nNumDaysToExp As Integer = CInt(dExpirationDate.Date.Subtract(dStartDate.Date).TotalDays)
            Return OptionCalculateDelta(bCall, fStockPrice, fStrikePrice, fInterestRate, fVolatility, nNumDaysToExp, dDelta)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    Public Function OptionCalculateDelta(ByVal bCall As Boolean, _
                                         ByVal fStockPrice As Single, _
                                         ByVal fStrikePrice As Single, _
                                         ByVal fInterestRate As Single, _
                                         ByVal fVolatility As Double, _
                                         ByVal nNumDaysToExp As Integer, _
                                         ByRef dDelta As Double) As Boolean
        Dim dD1 As Double
        Dim sNativeErr As String = String.Empty

        Try

            ' When OptionCalculateParameterD1 fails, dDelta is left as the caller passed it and
            ' False is returned.
            If OptionCalculateParameterD1(bCall, fStockPrice, fStrikePrice, fInterestRate, fVolatility, nNumDaysToExp, dD1) = False Then
                Return False
            End If

            ' Call delta is N(d1); put delta is -N(-d1), which equals N(d1) - 1. With d1 = 0.175
            ' the call delta is about 0.569 and the put delta about -0.431.
            If bCall Then
                dDelta = (NormDist(dD1))
            Else
                dDelta = (-NormDist(-dD1))
            End If

            Return True

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    Public Function OptionCalculateVega(ByVal bCall As Boolean, _
                                        ByVal fStockPrice As Single, _
                                        ByVal fStrikePrice As Single, _
                                        ByVal fInterestRate As Single, _
                                        ByVal fVolatility As Double, _
                                        ByVal dExpirationDate As Date, _
                                        ByVal dStartDate As Date, _
                                        ByRef fVega As Single) As Boolean
        Dim sNativeErr As String = String.Empty

        Try

            Dim nNumDaysToExp As Integer = CInt(dExpirationDate.Date.Subtract(dStartDate.Date).TotalDays)
            Return OptionCalculateVega(bCall, fStockPrice, fStrikePrice, fInterestRate, fVolatility, nNumDaysToExp, fVega)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    Public Function OptionCalculateVega(ByVal bCall As Boolean, _
                                        ByVal fStockPrice As Single, _
                                        ByVal fStrikePrice As Single, _
                                        ByVal fInterestRate As Single, _
                                        ByVal fVolatility As Double, _
                                        ByVal nNumDaysToExp As Integer, _
                                        ByRef fVega As Single) As Boolean
        Dim nInterval As Double
        Dim dD1 As Double
        Dim sNativeErr As String = String.Empty

        Try

            ' Computed here for the √t term; OptionCalculateParameterD1 derives its own copy from
            ' the same day count.
            nInterval = nNumDaysToExp / 360.0
            If OptionCalculateParameterD1(bCall, fStockPrice, fStrikePrice, fInterestRate, fVolatility, nNumDaysToExp, dD1) = False Then
                Return False
            End If
            ' Vega is S × √t × the normal density at d1, per unit of volatility rather than per
            ' percentage point. With the example values (stock 100, 0.25 years, d1 0.175): 100 ×
            ' 0.5 × 0.9848 × 0.39894 ≈ 19.64, about 0.196 per volatility point.
            fVega = CSng(fStockPrice * Math.Sqrt(nInterval) * Math.Exp((-0.5 * dD1 * dD1)) * ONEOVERTWOPI)

            Return True

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    Public Function OptionCalculateTheta(ByVal bCall As Boolean, _
                                         ByVal fStockPrice As Single, _
                                         ByVal fStrikePrice As Single, _
                                         ByVal fInterestRate As Single, _
                                         ByVal fVolatility As Double, _
                                         ByVal dExpirationDate As Date, _
                                         ByVal dStartDate As Date, _
                                         ByRef fTheta As Single) As Boolean
        Dim sNativeErr As String = String.Empty

        Try

            Dim nNumDaysToExp As Integer = CInt(dExpirationDate.Date.Subtract(dStartDate.Date).TotalDays)
            Return OptionCalculateTheta(bCall, fStockPrice, fStrikePrice, fInterestRate, fVolatility, nNumDaysToExp, fTheta)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    Public Function OptionCalculateTheta(ByVal bCall As Boolean, _
                                         ByVal fStockPrice As Single, _
                                         ByVal fStrikePrice As Single, _
                                         ByVal fInterestRate As Single, _
                                         ByVal fVolatility As Double, _
                                         ByVal nNumDaysToExp As Integer, _
                                         ByRef fTheta As Single) As Boolean
        Dim nInterval As Double
        Dim dD1 As Double
        Dim dD2 As Double
        Dim sNativeErr As String = String.Empty

        Try

            nInterval = nNumDaysToExp / 360.0
            If OptionCalculateParameterD1(bCall, fStockPrice, fStrikePrice, fInterestRate, fVolatility, nNumDaysToExp, dD1) = False Then
                Return False
            End If
            dD2 = dD1 - (fVolatility * Math.Sqrt(nInterval))

            If bCall Then
                ' Annual theta is the decay term -S σ φ(d1) / (2√t), minus r K e^(-rt) N(d2) for
                ' calls or plus r K e^(-rt) N(-d2) for puts. For the call example (stock and
                ' strike 100, r 0.05, σ 0.2, 0.25 years) this is -7.858 - 2.617 ≈ -10.47.
                fTheta = CSng(((-0.5 * fStockPrice * fVolatility * Math.Exp(-0.5 * dD1 * dD1) * ONEOVERTWOPI) / Math.Sqrt(nInterval)) _
                    - fInterestRate * fStrikePrice * Math.Exp(-fInterestRate * nInterval) * NormDist(dD2))
            Else
                fTheta = CSng(((-0.5 * fStockPrice * fVolatility * Math.Exp(-0.5 * dD1 * dD1) * ONEOVERTWOPI) / Math.Sqrt(nInterval)) _
                    + fInterestRate * fStrikePrice * Math.Exp(-fInterestRate * nInterval) * NormDist(-dD2))
            End If
            ' Dividing by 360 gives a per-day value: -10.47 becomes about -0.0291.
            fTheta = fTheta / 360

            Return True

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    Public Function OptionCalculateDeltaGammaTheta(ByVal bCall As Boolean, _
                                                   ByVal fStockPrice As Single, _
                                                   ByVal fStrikePrice As Single, _
                                                   ByVal fInterestRate As Single, _
                                                   ByVal fVolatility As Double, _
                                                   ByVal dStartDate As Date, _
                                                   ByVal dEndDate As Date, _
                                                   ByRef fDelta As Single, _
                                                   ByRef fGamma As Single, _
                                                   ByRef fTheta As Single) As Boolean
        Dim sNativeErr As String = String.Empty

        Try

            ' TimeSpan.Days of two midnight dates equals the whole-day count that the other
            ' overloads get through CInt(TotalDays).
            Dim nNumDaysToExp As Integer = (dEndDate.Date - dStartDate.Date).Days
            Return OptionCalculateDeltaGammaTheta(bCall, fStockPrice, fStrikePrice, fInterestRate, fVolatility, nNumDaysToExp, fDelta, fGamma, fTheta)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    ''' <summary>
    ''' Computes delta, gamma and theta from one d1, with the same formulas as OptionCalculateDelta
    ''' and OptionCalculateTheta.
    ''' </summary>
    Public Function OptionCalculateDeltaGammaTheta(ByVal bCall As Boolean, _
                                                   ByVal fStockPrice As Single, _
                                                   ByVal fStrikePrice As Single, _
                                                   ByVal fInterestRate As Single, _
                                                   ByVal fVolatility As Double, _
                                                   ByVal nNumDaysToExp As Integer, _
                                                   ByRef fDelta As Single, _
                                                   ByRef fGamma As Single, _
                                                   ByRef fTheta As Single) As Boolean
        Dim nInterval As Single
        Dim dD1 As Double
        Dim dD2 As Double
        Dim sNativeErr As String = String.Empty

        Try

            nInterval = nNumDaysToExp / 360.0
            If OptionCalculateParameterD1(bCall, fStockPrice, fStrikePrice, fInterestRate, fVolatility, nNumDaysToExp, dD1) = False Then
                Return False
            End If
            dD2 = dD1 - (fVolatility * Math.Sqrt(nInterval))

            If bCall Then
                fDelta = CSng(NormDist(dD1))
                fTheta = CSng(((-0.5 * fStockPrice * fVolatility * Math.Exp(-0.5 * dD1 * dD1) * ONEOVERTWOPI) / Math.Sqrt(nInterval)) _
                    - fInterestRate * fStrikePrice * Math.Exp(-fInterestRate * nInterval) * NormDist(dD2))
            Else
                fDelta = CSng(-NormDist(-dD1))
                fTheta = CSng(((-0.5 * fStockPrice * fVolatility * Math.Exp(-0.5 * dD1 * dD1) * ONEOVERTWOPI) / Math.Sqrt(nInterval)) _
                    + fInterestRate * fStrikePrice * Math.Exp(-fInterestRate * nInterval) * NormDist(-dD2))
            End If
            ' Gamma is φ(d1) / (S σ √t), with SQRT2Pi turning exp(-d1²/2) into the density. For
            ' the example values: 0.98481 / (100 × 0.2 × 2.5066 × 0.5) ≈ 0.0393.
            fGamma = CSng(Math.Exp(-0.5 * dD1 * dD1) / (fStockPrice * fVolatility * SQRT2Pi * Math.Sqrt(nInterval)))

            fTheta = fTheta / 360

            Return True

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    ''' <summary>
    ''' Computes d1 itself instead of calling OptionCalculateParameterD1, so the stock-to-strike
    ''' ratio test there does not apply. A non-positive stock price or a negative day count returns
    ''' False and leaves fGamma unchanged.
    ''' </summary>
    Public Function OptionCalculateGamma(ByVal bCall As Boolean, _
                                         ByVal fStockPrice As Single, _
                                         ByVal fStrikePrice As Single, _
                                         ByVal fInterestRate As Single, _
                                         ByVal fVol As Double, _
                                         ByVal nNumDaysToExp As Integer, _
                                         ByRef fGamma As Single) As Boolean
        Dim fYears As Single
        Dim dD1 As Double
        Dim sNativeErr As String = String.Empty

        Try

            '*** If Gamma not possible - return 0
            If fStockPrice <= 0 Then Return False

            ' Years use the same 360-day count as the other Greeks.
            fYears = nNumDaysToExp / 360
            If fYears < 0 Then Return False

            dD1 = (Math.Log(fStockPrice / fStrikePrice) _
                    + (fInterestRate + 0.5 * fVol * fVol) * fYears) _
                 / (fVol * Math.Sqrt(fYears))

            fGamma = CSng(Math.Exp(-0.5 * dD1 * dD1) / (fStockPrice * fVol * SQRT2Pi * Math.Sqrt(fYears)))

            Return True

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    Public Function OptionCalculateGamma(ByVal bCall As Boolean, _
                                         ByVal fStockPrice As Single, _
                                         ByVal fStrikePrice As Single, _
                                         ByVal fInterestRate As Single, _
                                         ByVal fVol As Double, _
                                         ByVal dExpDate As Date, _
                                         ByVal dStartDate As Date, _
                                         ByRef fGamma As Single) As Boolean
        Dim sNativeErr As String = String.Empty

        Try

            Dim nNumDaysToExp As Integer = CInt((dExpDate.Date - dStartDate.Date).TotalDays)
            Return OptionCalculateGamma(bCall, fStockPrice, fStrikePrice, fInterestRate, fVol, nNumDaysToExp, fGamma)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    Public Function GetOptionExpDateInMonthYear(ByVal dExpDate As Date) As String
        Dim sNativeErr As String = String.Empty

        Try

            ' Month names come from the fixed masMonths table rather than the culture, and
            ' Substring(2) keeps the last two digits of a four-digit year, giving the month
            ' abbreviation, a space and two digits.
            Return masMonths(dExpDate.Month - 1) & " " & (dExpDate.Year.ToString.Substring(2))

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function
    '---
    '- ImpliedVolatility
    '----
    'Parameters:
    '   bCall               - boolean used to determine call or put
    '   fStrikePrice        - strike price of option 
    '   nNumDaysToExp       - number of days before expires
    '   fStockPrice         - stock price
    '   fIVA                - implied volatility constant A
    '   fIVB                - implied volatility constant B
    '   fIVC                - implied volatility constant C
    '   fIVD                - implied volatility constant D
    '   fIVE                - implied volatility constant E
    '   fIVAvg              - average implied Volatility
    'Returns:
    '   Single              - implied volatility of option
    'Used To: Calculate the stock's volatility
    Public Function ImpliedVolatility(ByVal bCall As Boolean, ByVal fStrikePrice As Single, _
                                      ByVal nNumDaysToExp As Integer, ByVal fStockPrice As Single, _
                                      ByVal fIVA As Single, ByVal fIVB As Single, ByVal fIVC As Single, _
                                      ByVal fIVD As Single, ByVal fIVE As Single, ByVal fIVAvg As Single) As Single
        Dim fYears As Single               'years
        Dim fLN As Double               'log value needed for natural log function
        Dim fIVfactorsSum As Double     'sum of factors for implied volatility
        Dim fImpliedVolatility As Double 'returned value

        Dim sNativeErr As String = String.Empty

        Try

            'Do a sanity check on the input for the number days to the expiration date.
            'Any number days over 360 the avarage implied volatility is returnd.  FFor
            'some stocks like CME having a very high implied volatility sometime during
            'the year the algorithm returns really high numbers from the most accurate
            'method for days to expiration of less than a year.
            If nNumDaysToExp > 360 Then Return fIVAvg

            ' Years use a 360-day count. The check above caps this at 1, so the blend weights
            ' below stay between 0 and 1 for non-negative day counts.
            fYears = nNumDaysToExp / 360

            fLN = Math.Log(fStockPrice / fStrikePrice)
            ' Log-moneyness is scaled by √t. Negating it for puts makes a positive value mean in
            ' the money for both sides: stock above strike for calls and below strike for puts.
            fLN = fLN / Math.Sqrt(fYears)
            If bCall = False Then
                fLN = -1 * fLN
            End If

            ' The fitted level is A·m² + B·m + C + D·t + E·m·t, where m is the scaled
            ' log-moneyness.
            fIVfactorsSum = fIVA * fLN * fLN
            fIVfactorsSum = fIVfactorsSum + (fIVB * fLN)
            fIVfactorsSum = fIVfactorsSum + fIVC
            fIVfactorsSum = fIVfactorsSum + (fIVD * fYears)
            fIVfactorsSum = fIVfactorsSum + (fIVE * fLN * fYears)

            ' The fit is capped at 1.5 × C and then floored at 0.01.
            If fIVfactorsSum > 1.5 * fIVC Then fIVfactorsSum = 1.5 * fIVC
            If fIVfactorsSum <= 0.0 Then fIVfactorsSum = 0.01

            'The implied volatility needs too be a bit closer to what
            'the luxury models are telling us.  Pricing models and implied
            'volatilities behave differently - the options chains really
            'need to converge but doing this adjustment would get us going
            'in the right direction.  We want short term a bit less than
            'the current IV and the longer term a bit more so - best overall
            'sense of what value might be coming up.

            fImpliedVolatility = fYears * fIVAvg
            ' Blends in the average IV with weight t: 90 days give t = 0.25, so an average of 0.30
            ' and a fit of 0.40 yield 0.075 + 0.30 = 0.375. At 360 days the result equals the
            ' average, matching the early return.
            fImpliedVolatility = fImpliedVolatility + ((1.0F - fYears) * fIVfactorsSum)

            Return CSng(fImpliedVolatility)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    '---
    '- ImpliedVolatility
    '----
    'Parameters:
    '   bCall               - boolean used to determine call or put
    '   fStrikePrice        - strike price of option 
    '   nNumDaysToExp       - number of days before expires
    '   fStockPrice         - stock price
    '   fIVA                - implied volatility constant A
    '   fIVB                - implied volatility constant B
    '   fIVC                - implied volatility constant C
    '   fIVD                - implied volatility constant D
    '   fIVE                - implied volatility constant E
    '   fIVAvg              - average implied Volatility
    'Returns:
    '   Double              - implied volatility of option
    Public Function ImpliedVolatilityDouble(ByVal bCall As Boolean, ByVal fStrikePrice As Double, _
                                            ByVal nNumDaysToExp As Integer, ByVal fStockPrice As Double, _
                                            ByVal fIVA As Double, ByVal fIVB As Double, ByVal fIVC As Double, _
                                            ByVal fIVD As Double, ByVal fIVE As Double, ByVal fIVAvg As Double) As Double
        Dim fYears As Double               'years
        Dim fLN As Double               'log value needed for natural log function
        Dim fIVfactorsSum As Double     'sum of factors for implied volatility
        Dim fImpliedVolatility As Double 'returned value

        Dim sNativeErr As String = String.Empty

        Try

            'Do a sanity check on the input for the number days to the expiration date.
            'Any number days over 360 the avarage implied volatility is returnd.  FFor
            'some stocks like CME having a very high implied volatility sometime during
            'the year the algorithm returns really high numbers from the most accurate
            'method for days to expiration of less than a year.
            If nNumDaysToExp > 360 Then Return fIVAvg

            ' Follows the Single version above step for step, with Double parameters and result.
            fYears = CSng(nNumDaysToExp / 360.0#)

            fLN = Math.Log(fStockPrice / fStrikePrice)
            fLN = fLN / Math.Sqrt(fYears)
            If bCall = False Then
                fLN = -1 * fLN
            End If

            fIVfactorsSum = fIVA * fLN * fLN
            fIVfactorsSum = fIVfactorsSum + (fIVB * fLN)
            fIVfactorsSum = fIVfactorsSum + fIVC
            fIVfactorsSum = fIVfactorsSum + (fIVD * fYears)
            fIVfactorsSum = fIVfactorsSum + (fIVE * fLN * fYears)

            If fIVfactorsSum > 1.5 * fIVC Then fIVfactorsSum = 1.5 * fIVC
            If fIVfactorsSum <= 0.0 Then fIVfactorsSum = 0.01


            'The implied volatility needs too be a bit closer to what
            'the luxury models are telling us.  Pricing models and implied
            'volatilities behave differently - the options chains really
            'need to converge but doing this adjustment would get us going
            'in the right direction.  We want short term a bit less than
            'the current IV and the longer term a bit more so - best overall
            'sense of what value might be coming up.

            fImpliedVolatility = fYears * fIVAvg
            fImpliedVolatility = fImpliedVolatility + ((1.0# - fYears) * fIVfactorsSum)

            Return fImpliedVolatility

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

#End Region

#Region " Private Utility Functions "
    '=======================================================================================
    ' Features:  compute the distribution function NORMDIST(z)
    '            using the algorithm given in Abramowitz and Stegun "Handbook of Mathematical
    '            Functions" section 26.2.17, p 932
    '=======================================================================================
    Private Function NormDist(ByVal dValue As Double) As Double
        ' Polynomial approximation of the standard normal CDF. For z ≥ 0 it returns 1 - φ(z)·P(t)
        ' with t = 1/(1 + p z). For negative z it uses N(z) = 1 - N(-z), which leaves φ(z)·P(t)
        ' with t built from |z|. At z = 0, t = 1, the coefficients sum to 1.25331, and times
        ' 0.39894 that gives 0.5, so N(0) = 0.5.
        Dim b1 As Double = 0.31938153
        Dim b2 As Double = -0.356563782
        Dim b3 As Double = 1.781477937
        Dim b4 As Double = -1.821255978
        Dim b5 As Double = 1.330274429
        Dim p As Double = 0.2316419
        ' c2 is the same density factor as ONEOVERTWOPI, written with more digits.
        Dim c2 As Double = 0.39894228
        Dim t As Double
        Dim dbl64Ret As Double

        If dValue >= 0 Then
            t = 1 / (1 + p * dValue)
            dbl64Ret = 1 - c2 * Math.Exp(-dValue * dValue / 2) * t * (t * (t * (t * (t * b5 + b4) + b3) + b2) + b1)
        Else
            t = 1 / (1 - p * dValue)
            dbl64Ret = c2 * Math.Exp(-dValue * dValue / 2) * t * (t * (t * (t * (t * b5 + b4) + b3) + b2) + b1)
        End If

        Return dbl64Ret

    End Function

#End Region
#End Region

#Region " Theoretical trade utilities "
    ''' <summary>
    ''' Works out, for an existing option, the plan settings that would rebuild it: how many
    ''' expirations out it is, whether it is in the money, how many strikes deep it is, and whether
    ''' it is weekly. It prefers the real chain and falls back to a historical one, building that
    ''' chain and loading it into oDP.OptionData when none exists.
    ''' </summary>
    Public Function GetGenericTradePlanSettings(ByVal oOption As IOption, ByVal oDP As CNSDPBase, ByVal nRec As Integer, _
                                                ByRef bITM As Boolean, ByRef nNumMonthOut As Integer, ByRef nITM As Integer, _
                                                ByRef bUseWeeklyOptions As Boolean) As Boolean

        Dim sNativeErr As String = String.Empty

        Try

            ' A missing DP, an empty DP or a missing option returns False before oDP.OptionData is
            ' touched.
            If oDP Is Nothing OrElse oDP.NumRec = 0 OrElse oOption Is Nothing Then Return False

            With oOption

                'Get a real option chain
                Dim oSortedChainList As SortedList(Of Date, IOptionContract())
                Dim bUsedRealChain As Boolean

                If .IsFromRealChain Then
                    oSortedChainList = oDP.OptionData.GetSortedChainGroupedByDate(.Call, oDP.Date(nRec))
                    ' The real chain is used only when it has an entry for the option's own
                    ' expiration.
                    If oSortedChainList IsNot Nothing AndAlso oSortedChainList.ContainsKey(.ExpirationDate) Then bUsedRealChain = True
                End If

                If .IsFromRealChain = False OrElse bUsedRealChain = False Then
                    oSortedChainList = oDP.OptionData.GetSortedHistChainGroupedByDate(.Call)
                    If oSortedChainList Is Nothing Then
                        Dim oCallList As SortedList(Of Date, IOption())
                        Dim oPutList As SortedList(Of Date, IOption())
                        ' Builds 10 strike steps on each side per expiration; the chain is loaded
                        ' and then sorted before it is read back below.
                        BuildHistoricalOptionChain(oDP, nRec, 10, 10, oCallList, oPutList)
                        oDP.OptionData.LoadHistChain(oCallList, oPutList)
                        oDP.OptionData.SortHistorical()
                        oSortedChainList = oDP.OptionData.GetSortedHistChainGroupedByDate(.Call)
                    End If
                End If

                If oSortedChainList Is Nothing Then Return False
                ' An expiration absent from the chosen chain ends the search.
                If oSortedChainList.ContainsKey(.ExpirationDate) = False Then Return False

                '*** Get all the options for the specified expiration date that matches the call/put type.
                Dim oChain As IOptionContract() = oSortedChainList.Item(.ExpirationDate)
                If oChain Is Nothing Then Return False

                '*** Get the month shown in the lead lag chart - this needs to be the same or the
                '*** trade values won't match up in the lead lag
                For nIndex As Integer = 0 To oChain.Length - 1
                    ' The strike match is exact Single equality, so a strike that differs by
                    ' rounding is not found and the function returns False at the end.
                    If oChain(nIndex).Contract.StrikePrice = oOption.StrikePrice Then
                        If .IsFromRealChain AndAlso oDP.OptionData IsNot Nothing AndAlso oDP.OptionData.GetSortedChainGroupedByDate(.Call, oDP.Date(nRec)) IsNot Nothing Then
                            ' With the real chain, the month count is the zero-based position of
                            ' the option's expiration among that chain's sorted dates.
                            nNumMonthOut = oDP.OptionData.GetSortedChainGroupedByDate(.Call, oDP.Date(nRec)).IndexOfKey(.ExpirationDate)
                        Else
                            Dim dCurrentExpirationDate As Date = modOptionsUtils.MakeMonthThirdSaturday(oDP.Date(nRec))
                            Dim nCurrentMonth As Integer = oDP.OptionData.GetSortedHistChainGroupedByDate(.Call).IndexOfKey(dCurrentExpirationDate)
                            ' With the historical chain, it is the position of the option's
                            ' expiration minus the position of the current month's third Saturday,
                            ' so keys at positions 1 and 3 give 2. If the current third Saturday
                            ' is not a key, IndexOfKey returns -1 and the count becomes position +
                            ' 1.
                            nNumMonthOut = oDP.OptionData.GetSortedHistChainGroupedByDate(.Call).IndexOfKey(.ExpirationDate) - nCurrentMonth
                        End If


                        If .Call Then
                            ' A strike equal to the close counts as in the money for both calls
                            ' and puts.
                            bITM = (.StrikePrice <= oDP.Close(nRec))
                        Else
                            bITM = (.StrikePrice >= oDP.Close(nRec))
                        End If

                        '*** Get the number of options ITM.
                        nITM = GetITMOffset(bITM, oChain, nIndex, oChain(nIndex).Contract, oDP, nRec)
                        ' nITM, set just above, comes from GetITMOffset on the same chain; the
                        ' weekly flag is read from the matched contract.
                        bUseWeeklyOptions = oChain(nIndex).Contract.IsWeekly
                        Return True
                    End If
                Next
            End With

            ' No contract with the option's strike gives False, and the ByRef outputs keep their
            ' incoming values.
            Return False

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    Public Function GetITMOffset(ByVal bITM As Boolean, ByVal oContracts() As IOptionContract, ByVal nCurContract As Integer, ByVal oOption As IOption, ByVal oDp As CNSDPBase, ByVal nRec As Integer) As Integer
        Dim sNativeErr As String = String.Empty

        Try

            ' Uses the close at nRec as the reference price.
            Return modOptionsUtils.GetITMOffset(bITM, oContracts, nCurContract, oOption, oDp.Close(nRec))

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    ''' <summary>
    ''' Counts the neighbours of nCurContract that lie on the same side of fLastPrie, stopping at
    ''' the first one that crosses it. When oContracts is in rising strike order, this is the number
    ''' of listed strikes between the contract and the price. In-the-money calls and
    ''' out-of-the-money puts walk upward, counting strikes at or below the price; in-the-money puts
    ''' and out-of-the-money calls walk downward, counting strikes at or above it.
    ''' </summary>
    Public Function GetITMOffset(ByVal bITM As Boolean, ByVal oContracts() As IOptionContract, ByVal nCurContract As Integer, ByVal oOption As IOption, ByVal fLastPrie As Single) As Integer
        Dim sNativeErr As String = String.Empty

        Try

            Dim nIdx As Integer
            Dim oContract As IOptionContract
            Dim nITMOffset As Integer

            If bITM Then
                If oOption.Call Then
                    For nIdx = nCurContract + 1 To oContracts.Length - 1
                        oContract = oContracts(nIdx)
                        ' Example: with strikes 40, 42.5, 45, 47.5 and 50, price 46 and an
                        ' in-the-money call at 40, the strikes 42.5 and 45 count and 47.5 stops
                        ' the walk, giving 2. That is the same step count CalculateStrike uses to
                        ' reach 40 from base 45.
                        If oContract.Contract.StrikePrice <= fLastPrie Then
                            nITMOffset += 1
                        Else
                            Exit For
                        End If
                    Next nIdx
                Else
                    For nIdx = nCurContract - 1 To 0 Step -1
                        oContract = oContracts(nIdx)
                        If oContract.Contract.StrikePrice >= fLastPrie Then
                            nITMOffset += 1
                        Else
                            Exit For
                        End If
                    Next nIdx
                End If
            Else
                If oOption.Call = False Then
                    For nIdx = nCurContract + 1 To oContracts.Length - 1
                        oContract = oContracts(nIdx)
                        If oContract.Contract.StrikePrice <= fLastPrie Then
                            nITMOffset += 1
                        Else
                            Exit For
                        End If
                    Next nIdx
                Else
                    For nIdx = nCurContract - 1 To 0 Step -1
                        oContract = oContracts(nIdx)
                        If oContract.Contract.StrikePrice >= fLastPrie Then
                            nITMOffset += 1
                        Else
                            Exit For
                        End If
                    Next nIdx
                End If
            End If

            ' A contract at the end of the array it walks toward, or one whose neighbour is
            ' already across the price, gives 0.
            Return nITMOffset


        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

#End Region

#Region " Utilities that do not go through the IV indexes "
#Region " Implied Volatility Calculations "
    ''' <summary>
    ''' Newton iteration on volatility, starting from seed, until the model price is within 0.01 of
    ''' optionValue. Each pass prices with CalculateOptionValueYearsToExp using yearsToExpiration,
    ''' but takes vega from the date overload of OptionCalculateVega using startDate and
    ''' expirationDate, so both time inputs should describe the same span. Returns 0 on a pricing
    ''' failure, a guess beyond ±100, or 50 passes; theoValue and vega keep the last computed
    ''' values.
    ''' </summary>
    Public Function ImpliedVolatility(ByVal seed As Double, ByVal [call] As Boolean, _
        ByVal optionValue As Double, _
        ByVal stockPrice As Double, _
        ByVal strikePrice As Double, _
        ByVal interestRate As Double, _
        ByVal startDate As Date, ByVal expirationDate As Date, _
        ByVal yearsToExpiration As Double, _
        ByRef theoValue As Single, ByRef vega As Single, _
        ByRef iterations As Integer) As Single
        Dim sNativeErr As String = String.Empty

        Dim fAccuracy As Single

        Try

            theoValue = 0.0#
            vega = 0.0#

            Dim dGuess As Double

            dGuess = seed
            iterations = 0

            ' First, guess.
            Do
                If CalculateOptionValueYearsToExp([call], stockPrice, strikePrice, interestRate, CSng(dGuess), yearsToExpiration, theoValue) = False Then
                    Return 0
                End If

                ' calculate Vega
                If OptionCalculateVega([call], stockPrice, strikePrice, interestRate, CSng(dGuess), expirationDate, startDate, vega) = False Then
                    Return 0
                End If

                ' Newton step: a market value of 5.00, a model value of 4.62 and a vega of 19.64
                ' move the guess by 0.38 / 19.64 ≈ 0.019, from 0.2 to about 0.219. A zero vega
                ' with a non-zero price gap makes the step infinite, and the bound check below
                ' turns that into a 0 result.
                dGuess += (optionValue - theoValue) / vega

                If Math.Abs(dGuess) > 100 Then
                    Return 0
                End If

                ' Make a guess 50 times before moving on
                If System.Threading.Interlocked.Increment(iterations) >= 50 Then
                    ' The pass count is checked before the convergence test, so the 50th pass
                    ' returns 0 even when it lands within 0.01.
                    Return 0
                End If

            Loop While Math.Abs(optionValue - theoValue) > 0.01

            ' The Double guess is narrowed to Single on return.
            ImpliedVolatility = dGuess

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function


    'Given a call's actual price, the price of the underlying security, 
    ' the call's strike price, the current risk free interest rate, and 
    ' the length of time until expiration (as fraction of one year),
    ' this function returns an initial value which is a reasonably close
    ' estimate of the actual implied volatility.

    Public Function SeedCall(ByVal callValue As Double, _
                                    ByVal stockPrice As Double, _
                                    ByVal strikePrice As Double, _
                                    ByVal interestRate As Double, _
                                    ByVal timeToExpiration As Double) _
    As Double
        ' Closed-form starting estimate of a call's implied volatility. It returns 0 when the call
        ' is worth less than the stock minus the discounted strike; otherwise it picks one of two
        ' formulas by moneynessFactor.
        Dim sNativeErr As String = String.Empty

        Dim correctedStrikePrice, rootTime, zeroValue As Double
        Dim moneynessFactor, strikeToStockRatio As Double
        Dim seed, dT1, dT2 As Double

        Try

            rootTime = System.Math.Sqrt(timeToExpiration)

            ' calculates the strike price corrected for interestRate (cost of money between
            ' now & maturity date)
            correctedStrikePrice = strikePrice * System.Math.E ^ (-interestRate * timeToExpiration)

            ' test for the zero value case.   That is, where call is worthless.
            If stockPrice - correctedStrikePrice > callValue Then
                ' The call's value is below its lower bound S - K', so no seed is produced.
                Return 0
            End If

            ' moneynessFactor measures (as a fraction of Price-of-Stock) how far
            ' from interest-Corrected-Striking-Price lies the Price-of-Stock.

            moneynessFactor = System.Math.Abs(correctedStrikePrice - stockPrice) * stockPrice / System.Math.Pow(callValue, 2)

            ' strikeToStockRatio quantifies degree to which call is Centered ATM
            strikeToStockRatio = correctedStrikePrice / stockPrice

            'Value of call intermediate variable
            dT1 = SQUARE_2PI / (1.0F + strikeToStockRatio) * ((2.0F * callValue) / stockPrice + strikeToStockRatio - 1.0F)

            ' quantifies the so-called shape factor used to select between alternative
            ' approximations for an option value.
            dT2 = CDbl(Math.Cos(1.0 / 3.0 * Math.Acos(Math.Min(1.0F, (3.0F * dT1) / SQUARE_32))))

            ' Select the appropriate seed formula according to type of option
            If moneynessFactor <= 1.4 Then  ' ATM or ITM calls
                ' This formula is chosen when moneynessFactor, |K' - S| × S / C² with K' the
                ' discounted strike, is 1.4 or less. S = K' = 100 gives 0 and uses this formula,
                ' while S = 100, K' = 90 and C = 12 give 6.94 and use the other one.
                seed = DOUBLE_SQUARE_2 / rootTime * dT2 - (1 / rootTime) * Math.Sqrt(8.0F * dT2 * dT2 - (6.0F * dT1) / DOUBLE_SQUARE_2)
            Else  ' "way out of the money"
                ' The square root's argument is clamped at 0, so the root is never taken of a
                ' negative value; the seed is then (dT1 + √zeroValue) / (2√T).
                zeroValue = dT1 * dT1 - 4.0F * (strikeToStockRatio - 1) * (strikeToStockRatio - 1) / (1.0F + strikeToStockRatio)
                'This can result in a negative number in the IBM Port
                If zeroValue < 0 Then zeroValue = 0.0
                seed = (dT1 + Math.Sqrt(zeroValue)) / (2.0F * rootTime)
            End If

            Return seed

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function

    ' Given a put's actual price, the price of the underlying security,
    ' the put's strike price, the current risk free interest rate, and 
    ' the length of time until expiration (as fraction of one year)
    ' this function computes an initial value which is a reasonably close
    ' estimate of the actual implied volatility.

    Public Function SeedPut(ByVal putValue As Double, _
                                    ByVal stockPrice As Double, _
                                    ByVal strikePrice As Double, _
                                    ByVal interestRate As Double, _
                                    ByVal timeToExpiration As Double) _
    As Double
        Dim correctedStrikePrice As Double
        Dim sNativeErr As String = String.Empty

        ' After the worthless test, the put seed is √(2/T) × |ln(S/K') + rT| with K' = K·e^(-rT).
        ' Stock 100, strike 100, r 0.05 and T 0.25 give ln(S/K') = 0.0125, plus 0.0125 makes
        ' 0.025, and times √8 that is about 0.0707. With r = 0 and S = K the seed is 0.
        Try

            ' correctedStrikePrice - strike price corrected for interestRate (cost 
            ' of money between now & maturity date)
            correctedStrikePrice = strikePrice * System.Math.E ^ (-interestRate * timeToExpiration)

            ' test for the zero value case.   That is, where put is worthless.
            If correctedStrikePrice - stockPrice > putValue Then
                ' The put's value is below its lower bound K' - S, so no seed is produced.
                Return 0
            End If

            'Classic seed formula for puts
            Return Math.Sqrt(2.0F / timeToExpiration) * Math.Abs(Math.Log(stockPrice / correctedStrikePrice) + interestRate * timeToExpiration)

        Catch ex As System.Exception When modOTError.FilterNativeException(System.Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErr)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeErr, False)
        End Try

    End Function
#End Region
#End Region

End Module
