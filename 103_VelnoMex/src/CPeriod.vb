' Models a chart timeframe as a periodicity, a compression count, a base periodicity and
' compression, and a pipe-separated parameter string for calculated chart types, and converts it
' to and from text. GetDescription renders these values in one of several formats, while
' GetTimeframe reads text back by rendering candidate periods in the same format and comparing the
' results, so the two must change together. The Description-style properties pair them over the
' instance fields. Calculated timeframes pack either their base timeframe or their price unit and
' value into the Short compression with bit shifts, and DecodeCompression unpacks them. Further
' helpers order periods by approximate daily length, build and read column field prefixes, and
' interpret loosely written period names, with most public members wrapping their body in a Try
' whose filter calls FilterNativeException and whose handler passes the details to LogError.
Imports ZenveLor
Imports ZenveLor.modLocalize
Imports System.Runtime.InteropServices

<ComClass("6861CF73-A2EE-4219-980D-689118935F89", "BFF77039-D4A9-4A62-99E0-85860F272A45")> _
Partial Public Class CPeriod
    Implements IComparer
    Implements IComparer(Of CPeriod)
    Implements IComparable
    Implements IPeriod

    ''' <summary>
    ''' Stores the five defining values exactly as passed, with no check that they fit together.
    ''' Every later description, comparison, key and field prefix of the instance is built from
    ''' these fields. The parameter string only matters for periodicities that HasParameters
    ''' accepts, and for those GetDescription later raises an ApplicationException if the stored
    ''' string is Nothing or empty. For a calculated period the compression is expected in the
    ''' packed form produced by CodeCompression, because the description code decodes it.
    ''' </summary>
    Public Sub Initialize( _
        ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nBasePeriodicity As enuPeriodicity, ByVal nBaseCompression As Short, ByVal sParameters As String)
        Dim sProcName As String = String.Empty
        Try
            mnPeriodicity = nPeriodicity
            mnCompression = nCompression
            mnBasePeriodicity = nBasePeriodicity
            mnBaseCompression = nBaseCompression
            msParameters = sParameters

            If HasParameters(nPeriodicity) Then
                If msParameters IsNot Nothing AndAlso msParameters.Length = 0 Then
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Sub

    ''' <summary>
    ''' Non-generic comparer entry point, which Compare1 and CompareTo also go through. Both
    ''' arguments must be CPeriod instances, otherwise an ArgumentException is raised that carries
    ''' both values' text. Only periodicity and compression take part in the ordering, so two
    ''' periods that differ solely in base timeframe or parameters compare as equal, and sorting a
    ''' list will not separate them.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim sProcName As String = String.Empty
        Try
            If Not (TypeOf x Is CPeriod) Or Not (TypeOf y Is CPeriod) Then
                Throw New ArgumentException("Invalid object type (!=CPeriod).", x.ToString & "; " & y.ToString)
            End If
            Dim oX As CPeriod = DirectCast(x, CPeriod)
            Dim oY As CPeriod = DirectCast(y, CPeriod)
            Return ComparePC(oX.Periodicity, oX.Compression, _
                             oY.Periodicity, oY.Compression)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Orders two periodicity and compression pairs roughly by bar length and returns a signed
    ''' value whose sign is the result. If the enum value of either side is at or below the minutes
    ''' value, compression is not considered: periods are grouped by IsCalculated, with calculated
    ''' ones sorting after plain ones, and within a group they are ordered by the difference of
    ''' their enum values. Larger periodicities are converted into an estimated number of daily bars
    ''' through the trade calendars and compared by that number.
    ''' </summary>
    Private Function ComparePC(ByVal nPeriodicityX As enuPeriodicity, ByVal nCompressionX As Short, ByVal nPeriodicityY As enuPeriodicity, ByVal nCompressionY As Short) As Integer
        ' Fixed reference date. Only its position in the trade calendar matters: it is used to
        ' measure how many daily trade bars one weekly bar spans.
        Dim tmpStartDate As DateTime = #11/22/2009#

        If nPeriodicityX = nPeriodicityY Then
            ' Within one periodicity only the count matters, so 5 minutes against 15 minutes gives
            ' 5 - 15 = -10, a negative value that means x sorts first.
            Return nCompressionX - nCompressionY
        End If

        ' Compression does not count in this branch. For example, 60 minutes against daily is
        ' decided by the enum values alone, because neither side is calculated.
        If nPeriodicityX <= enuPeriodicity.enuPeriodMinutes OrElse nPeriodicityY <= enuPeriodicity.enuPeriodMinutes Then
            If IsCalculated(nPeriodicityX) = IsCalculated(nPeriodicityY) Then
                Return nPeriodicityX - nPeriodicityY
            ElseIf IsCalculated(nPeriodicityX) Then
                Return 1    ' x is after y
            Else
                Return -1    ' x is before y
            End If
        Else

            Dim ndailyTicksX, ndailyTicksY As Integer
            ' goTradePeriodMgr is indexed by periodicity and compression to fetch the trade
            ' calendars for single daily and single weekly bars. Together they turn the reference
            ' date into a count of daily bars per week.
            Dim tmpTFCalD As INSTradePeriodPC = goTradePeriodMgr(enuPeriodicity.enuPeriodDaily, 1)
            Dim tmpTFCalW As INSTradePeriodPC = goTradePeriodMgr(enuPeriodicity.enuPeriodWeekly, 1)
            ' Steps back one weekly trade date from the reference date's weekly trade date, then
            ' counts the daily bars between the two dates. Math.Abs keeps the count positive in
            ' whichever direction NumTradeBarsBetween measures.
            Dim tmpDbefore As Date = tmpTFCalW.PrevTradeDate(tmpTFCalW.MakeTradeDate(tmpStartDate))
            Dim ndailyTicks As Integer = Math.Abs(tmpTFCalD.NumTradeBarsBetween(tmpTFCalW.MakeTradeDate(tmpStartDate), tmpDbefore))


            ' Converts each side into daily bars. Daily uses its compression directly, weekly
            ' multiplies the weekly count by compression, monthly uses 4.4 weeks, quarterly 13
            ' weeks and yearly 52 weeks. With 5 daily bars per week, 2 weeks gives 10 and 1 month
            ' gives Round(22.0) = 22. Any periodicity not listed here leaves its count at 0.
            If nPeriodicityX = enuPeriodicity.enuPeriodDaily Then
                ndailyTicksX = nCompressionX
            ElseIf nPeriodicityX = enuPeriodicity.enuPeriodWeekly Then
                ndailyTicksX = ndailyTicks * nCompressionX
            ElseIf nPeriodicityX = enuPeriodicity.enuPeriodMonthly Then
                ' Math.Round is applied to the per-month count before it is multiplied by
                ' compression. With 6 daily bars per week, one month is Round(26.4) = 26 and three
                ' months are 78, not Round(79.2) = 79.
                ndailyTicksX = CInt(Math.Round(ndailyTicks * 4.4) * nCompressionX)
            ElseIf nPeriodicityX = enuPeriodicity.enuPeriodQuarterly Then
                ndailyTicksX = ndailyTicks * 13 * nCompressionX
            ElseIf nPeriodicityX = enuPeriodicity.enuPeriodYearly Then
                ndailyTicksX = ndailyTicks * 52 * nCompressionX
            End If

            ' Same conversion for the y side. Both chains have to stay identical, otherwise
            ' Compare(a, b) and Compare(b, a) stop being opposites.
            If nPeriodicityY = enuPeriodicity.enuPeriodDaily Then
                ndailyTicksY = nCompressionY
            ElseIf nPeriodicityY = enuPeriodicity.enuPeriodWeekly Then
                ndailyTicksY = ndailyTicks * nCompressionY
            ElseIf nPeriodicityY = enuPeriodicity.enuPeriodMonthly Then
                ndailyTicksY = CInt(Math.Round(ndailyTicks * 4.4) * nCompressionY)
            ElseIf nPeriodicityY = enuPeriodicity.enuPeriodQuarterly Then
                ndailyTicksY = ndailyTicks * 13 * nCompressionY
            ElseIf nPeriodicityY = enuPeriodicity.enuPeriodYearly Then
                ndailyTicksY = ndailyTicks * 52 * nCompressionY
            End If


            ' If the daily counts are equal, the enum difference decides, so the order stays fixed
            ' when, for example, 13 weeks and 1 quarter both reach 13 times the weekly count.
            If ndailyTicksX > ndailyTicksY Then
                Return 1
            ElseIf ndailyTicksX = ndailyTicksY Then
                Return nPeriodicityX - nPeriodicityY
            Else
                Return -1
            End If
        End If
    End Function

    ''' <summary>
    ''' Typed IComparer(Of CPeriod) entry. It forwards to the object-based Compare, so the same type
    ''' check and ordering rules apply.
    ''' </summary>
    Public Function Compare1(ByVal x As CPeriod, ByVal y As CPeriod) As Integer Implements IComparer(Of CPeriod).Compare
        Dim sProcName As String = String.Empty
        Try
            Return Compare(x, y)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Compares this instance, as x, against obj. A positive result means this period sorts after
    ''' obj. An obj that is not a CPeriod fails the type check in Compare.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Dim sProcName As String = String.Empty
        Try
            Return Compare(Me, obj)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Convenience overload. It reads all five defining values from an existing period and renders
    ''' them in the requested format through the full overload.
    ''' </summary>
    Public Shared Function GetDescription(ByVal oPeriod As CPeriod, ByVal nFormat As enuCPeriodDescription) As String
        Dim sProcName As String = String.Empty
        Try
            Return GetDescription(oPeriod.Periodicity, oPeriod.Compression, oPeriod.BasePeriodicity, oPeriod.BaseCompression, oPeriod.Parameters, nFormat)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function
    ''' <summary>
    ''' Describes a period as its own base with an empty parameter string. GetDescription uses it
    ''' for the base part of compound text, and GetTimeframe uses it to build match candidates.
    ''' Because the parameters are empty, calling it for a periodicity that HasParameters accepts
    ''' raises the no-parameters exception.
    ''' </summary>
    Private Shared Function GetDescription(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nFormat As enuCPeriodDescription) As String
        Return GetDescription(nPeriodicity, nCompression, nPeriodicity, nCompression, "", nFormat)
    End Function
    ''' <summary>
    ''' Like the overload above, but it carries a parameter string. This lets GetTimeframe
    ''' regenerate the text of Volume, Range, Renko and Point&amp;Figure periods from the parameters
    ''' that ParseTimeframe extracted, and compare that text with the input.
    ''' </summary>
    Private Shared Function GetDescription(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal sParams As String, ByVal nFormat As enuCPeriodDescription) As String
        Return GetDescription(nPeriodicity, nCompression, nPeriodicity, nCompression, sParams, nFormat)
    End Function
    ''' <summary>
    '''  Get a descriptive name for a period. 
    ''' </summary>
    ''' <param name="nPeriodicity">The <see cref="enuPeriodicity">periodicity</see> of the period.</param>
    ''' <param name="nCompression">The compression factor of the period.</param>
    ''' <param name="sParameters">The parameters of the period. Required for calculated periodicities, otherwise ignored.</param>
    ''' <param name="nFormat">The descriptive format to use.</param>
    ''' <returns>A descriptive name for the passed period.</returns>
    Public Shared Function GetDescription( _
            ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, _
            ByVal nBasePeriodicity As enuPeriodicity, ByVal nBaseCompression As Short, _
            ByVal sParameters As String, _
           ByVal nFormat As enuCPeriodDescription _
    ) As String
        ' Works in two stages. First the parameter string becomes a unit suffix (sParamUD) and an
        ' update marker (sParamDescr). Then a template is chosen by format and by periodicity.
        ' Calculated periods whose base differs from themselves append the base, described
        ' recursively, plus the marker. For example, Range with value 10, a percent unit, updating
        ' on ticks and a 5-minute base gives "RANGE - 10%/5 MINUTES:T" in the regular format.
        ' Time-based periods use singular text when compression is 1 or less.
        Dim sProcName As String = String.Empty
        Try
            Dim sParamDescr As String, _
                sParamUD As String = String.Empty, _
                nPriceUnit As enuPriceUnit = enuPriceUnit.enuPriceUnitNone, _
                fParamValue As Single, _
                bParamUpdateOnTicks As Boolean, _
                nParamAVGPeriods As Integer, fParamR As Single, _
                sRes As String

            ' ParsePeriodParams fills the unit, the value, the averaging period count, the R value
            ' and the update flag from the string. With no string, a periodicity that
            ' HasParameters accepts throws below; any other periodicity continues with the value
            ' set to NaN.
            If Not (sParameters Is Nothing) AndAlso sParameters.Length > 0 Then
                Call ParsePeriodParams(sParameters, nPriceUnit, fParamValue, nParamAVGPeriods, fParamR, bParamUpdateOnTicks)
            Else
                If HasParameters(nPeriodicity) Then
                    ' The enum name without its "enuPeriod" prefix names the periodicity in the
                    ' message, so enuPeriodRange appears as "Range".
                    Throw New ApplicationException("No parameters passed in for " & nPeriodicity.ToString().Substring("enuPeriod".Length))
                End If
                fParamValue = Single.NaN
            End If

            ' The unit suffix is built only for periodicities that carry parameters. Without a
            ' unit, the suffix reads as shares for Volume and points otherwise. A percent unit
            ' gives "%". Any other unit is shown as an average over nParamAVGPeriods: with 14
            ' periods in a short format, Range gets "A(14)" and Volume gets "AV(14)", while long
            ' formats give "Atr(14)" and "AvgVol(14)".
            If HasParameters(nPeriodicity) Then
                If nPriceUnit = enuPriceUnit.enuPriceUnitNone Then
                    If nFormat = enuCPeriodDescription.enuShort OrElse nFormat = enuCPeriodDescription.enuShortTL OrElse _
                       nFormat = enuCPeriodDescription.enuXShort OrElse nFormat = enuCPeriodDescription.enuXShortTL Then
                        sParamUD = TIIf(nPeriodicity = enuPeriodicity.enuPeriodVolume, "S", "P")
                    Else
                        sParamUD = TIIf(nPeriodicity = enuPeriodicity.enuPeriodVolume, "Shares", "Pt")
                    End If
                ElseIf nPriceUnit = enuPriceUnit.enuPriceUnitPercent Then
                    sParamUD = "%"
                Else
                    If nFormat = enuCPeriodDescription.enuShort OrElse nFormat = enuCPeriodDescription.enuShortTL OrElse _
                       nFormat = enuCPeriodDescription.enuXShort OrElse nFormat = enuCPeriodDescription.enuXShortTL Then
                        sParamUD = TIIf(nPeriodicity = enuPeriodicity.enuPeriodVolume, "AV(", "A(") & _
                                   nParamAVGPeriods.ToString & ")"
                    Else
                        sParamUD = TIIf(nPeriodicity = enuPeriodicity.enuPeriodVolume, "AvgVol(", "Atr(") & _
                                   nParamAVGPeriods.ToString & ")"
                    End If
                End If
                ' A nonzero R value follows a semicolon, for example ";R1.5". ParseTimeframe reads
                ' it back by skipping the semicolon and one letter, so this layout must stay as it
                ' is for descriptions to parse back.
                If fParamR <> 0 Then
                    sParamUD &= ";R" & Format$(fParamR)
                End If

                ' "T" when the update-on-ticks flag is set, "B" otherwise. ParseTimeframe maps a
                ' trailing "T" back to True and any other marker to False.
                sParamDescr = TIIf(bParamUpdateOnTicks, "T", "B")
            End If

            ' Every format branch covers the same set of periodicities. A new periodicity or a
            ' change of wording has to be made in each branch, and the text must still parse back
            ' through GetTimeframe, which recognizes text only by regenerating it in the same
            ' format.
            Select Case nFormat
                Case enuCPeriodDescription.enuRegular
                    Select Case nPeriodicity
                        Case enuPeriodicity.enuPeriodThreeLineBreak
                            ' In the regular format, a three-line break period that is its own
                            ' base prints only its name. Unlike the other formats, it does not
                            ' decode its compression into a base first.
                            If nBasePeriodicity <> nPeriodicity Then
                                sRes = "3LINE BREAK - " & GetDescription(nBasePeriodicity, nBaseCompression, nFormat)
                            Else
                                sRes = "3LINE BREAK"
                            End If

                        ' Volume, Range, Renko and Point&Figure share one layout: the value, then
                        ' the unit in upper case, then, for a distinct base, a slash, the base
                        ' description, a colon and the T/B marker. ParseTimeframe splits text on
                        ' exactly these "/" and ":" separators.
                        Case enuPeriodicity.enuPeriodVolume
                            If nBasePeriodicity <> nPeriodicity Then
                                sRes = "VOLUME - " & Format$(fParamValue) & sParamUD.ToUpper & "/" & GetDescription(nBasePeriodicity, nBaseCompression, nFormat) & ":" & sParamDescr
                            Else
                                sRes = "VOLUME - " & Format$(fParamValue) & sParamUD.ToUpper
                            End If

                        Case enuPeriodicity.enuPeriodRange
                            If nBasePeriodicity <> nPeriodicity Then
                                sRes = "RANGE - " & Format$(fParamValue) & sParamUD.ToUpper & "/" & GetDescription(nBasePeriodicity, nBaseCompression, nFormat) & ":" & sParamDescr
                            Else
                                sRes = "RANGE - " & Format$(fParamValue) & sParamUD.ToUpper
                            End If

                        Case enuPeriodicity.enuPeriodRenko
                            If nBasePeriodicity <> nPeriodicity Then
                                sRes = "RENKO - " & Format$(fParamValue) & sParamUD.ToUpper & "/" & GetDescription(nBasePeriodicity, nBaseCompression, nFormat) & ":" & sParamDescr
                            Else
                                sRes = "RENKO - " & Format$(fParamValue) & sParamUD.ToUpper
                            End If

                        Case enuPeriodicity.enuPeriodHeikinAshi
                            If nBasePeriodicity <> nPeriodicity Then
                                sRes = "HEIKINASHI - " & GetDescription(nBasePeriodicity, nBaseCompression, nFormat)
                            Else
                                sRes = "HEIKINASHI"
                            End If

                        Case enuPeriodicity.enuPeriodPointAndFigure
                            If nBasePeriodicity <> nPeriodicity Then
                                sRes = "POINT&FIGURE - " & Format$(fParamValue) & sParamUD.ToUpper & "/" & GetDescription(nBasePeriodicity, nBaseCompression, nFormat) & ":" & sParamDescr
                            Else
                                sRes = "POINT&FIGURE - " & Format$(fParamValue) & sParamUD.ToUpper
                            End If

                        Case enuPeriodicity.enuPeriodTicks
                            ' A compression of 1 or less, including 0, prints the singular text,
                            ' so 0 ticks and 1 tick both read "TICK".
                            sRes = TIIf(nCompression <= 1, "TICK", (Format$(nCompression) & " TICKS"))
                        Case enuPeriodicity.enuPeriodMinutes
                            sRes = TIIf(nCompression <= 1, "1 MINUTE", (Format$(nCompression) & " MINUTES"))
                        Case enuPeriodicity.enuPeriodDaily
                            sRes = TIIf(nCompression <= 1, "DAILY", (Format$(nCompression) & " DAYS"))
                        Case enuPeriodicity.enuPeriodWeekly
                            sRes = TIIf(nCompression <= 1, "WEEKLY", (Format$(nCompression) & " WEEKS"))
                        Case enuPeriodicity.enuPeriodMonthly
                            sRes = TIIf(nCompression <= 1, "MONTHLY", (Format$(nCompression) & " MONTHS"))
                        Case enuPeriodicity.enuPeriodQuarterly
                            sRes = TIIf(nCompression <= 1, "QUARTERLY", (Format$(nCompression) & " QUARTERS"))
                        Case enuPeriodicity.enuPeriodYearly
                            sRes = TIIf(nCompression <= 1, "YEARLY", (Format$(nCompression) & " YEARS"))
                        ' "ALL" ignores compression, which is why TestPC accepts any compression
                        ' read back for it.
                        Case enuPeriodicity.enuPeriodAll
                            sRes = "ALL"
                        Case Else
                            sRes = "UNKNOWN"
                    End Select
                ' The TL formats pass templates with %1 to %4 placeholders, plus their arguments,
                ' to TL instead of concatenating strings. The order of the placeholders in each
                ' template must match the order of the arguments that follow it.
                Case enuCPeriodDescription.enuRegularTL
                    Select Case nPeriodicity
                        Case enuPeriodicity.enuPeriodThreeLineBreak
                            ' When a three-line break period is its own base, its compression
                            ' holds a base timeframe packed by CodeCompression. DecodeCompression
                            ' unpacks it so that the text names that base; for example,
                            ' compression 8197 yields base periodicity value 2 with compression 5.
                            If nBasePeriodicity = nPeriodicity Then
                                Call DecodeCompression(nCompression, nBasePeriodicity, nBaseCompression)
                                sRes = "3LINE BREAK - " & GetDescription(nBasePeriodicity, nBaseCompression, nFormat)
                            Else
                                sRes = TL("3LINE BREAK - %1", GetDescription(nBasePeriodicity, nBaseCompression, nFormat))
                            End If

                        Case enuPeriodicity.enuPeriodVolume
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("VOLUME - %1%2", Format$(fParamValue), sParamUD.ToUpper)
                            Else
                                sRes = TL("VOLUME - %1%2/%3:%4", Format$(fParamValue), sParamUD.ToUpper, GetDescription(nBasePeriodicity, nBaseCompression, nFormat), sParamDescr)
                            End If

                        Case enuPeriodicity.enuPeriodRange
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("RANGE - %1%2", Format$(fParamValue), sParamUD.ToUpper)
                            Else
                                sRes = TL("RANGE - %1%2/%3:%4", Format$(fParamValue), sParamUD.ToUpper, GetDescription(nBasePeriodicity, nBaseCompression, nFormat), sParamDescr)
                            End If

                        Case enuPeriodicity.enuPeriodRenko
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("RENKO - %1%2", Format$(fParamValue), sParamUD.ToUpper)
                            Else
                                sRes = TL("RENKO - %1%2/%3:%4", Format$(fParamValue), sParamUD.ToUpper, GetDescription(nBasePeriodicity, nBaseCompression, nFormat), sParamDescr)
                            End If

                        Case enuPeriodicity.enuPeriodHeikinAshi
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("HEIKINASHI")
                            Else
                                sRes = TL("HEIKINASHI - %1", GetDescription(nBasePeriodicity, nBaseCompression, nFormat))
                            End If

                        Case enuPeriodicity.enuPeriodPointAndFigure
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("POINT&FIGURE - %1%2", Format$(fParamValue), sParamUD.ToUpper)
                            Else
                                sRes = TL("POINT&FIGURE - %1%2/%3:%4", Format$(fParamValue), sParamUD.ToUpper, GetDescription(nBasePeriodicity, nBaseCompression, nFormat), sParamDescr)
                            End If

                        Case enuPeriodicity.enuPeriodTicks
                            ' Here the compression goes to TL as the raw Short, while the
                            ' untranslated branches format it with Format$ first.
                            sRes = TIIf(nCompression <= 1, TL("TICK"), (TL("%1 TICKS", nCompression)))
                        Case enuPeriodicity.enuPeriodMinutes
                            sRes = TIIf(nCompression <= 1, TL("1 MINUTE"), (TL("%1 MINUTES", nCompression)))
                        Case enuPeriodicity.enuPeriodDaily
                            sRes = TIIf(nCompression <= 1, TL("DAILY"), (TL("%1 DAYS", nCompression)))
                        Case enuPeriodicity.enuPeriodWeekly
                            sRes = TIIf(nCompression <= 1, TL("WEEKLY"), (TL("%1 WEEKS", nCompression)))
                        Case enuPeriodicity.enuPeriodMonthly
                            sRes = TIIf(nCompression <= 1, TL("MONTHLY"), (TL("%1 MONTHS", nCompression)))
                        Case enuPeriodicity.enuPeriodQuarterly
                            sRes = TIIf(nCompression <= 1, TL("QUARTERLY"), (TL("%1 QUARTERS", nCompression)))
                        Case enuPeriodicity.enuPeriodYearly
                            sRes = TIIf(nCompression <= 1, TL("YEARLY"), (TL("%1 YEARS", nCompression)))
                        Case enuPeriodicity.enuPeriodAll
                            sRes = TL("ALL")
                        Case Else
                            sRes = "UNKNOWN"
                    End Select
                ' Mixed-case format. Unlike the regular format, it always appends a base to
                ' three-line break, decoding the compression first when the period is its own
                ' base. The unit suffix keeps its own case here, such as "Pt" or "Shares", instead
                ' of being upper-cased.
                Case enuCPeriodDescription.enuNiceCase
                    Select Case nPeriodicity
                        Case enuPeriodicity.enuPeriodThreeLineBreak
                            If nBasePeriodicity = nPeriodicity Then
                                Call DecodeCompression(nCompression, nBasePeriodicity, nBaseCompression)
                                sRes = "3Line Break - " & GetDescription(nBasePeriodicity, nBaseCompression, nFormat)
                            Else
                                sRes = "3Line Break - " & GetDescription(nBasePeriodicity, nBaseCompression, nFormat)
                            End If

                        Case enuPeriodicity.enuPeriodVolume
                            If nBasePeriodicity <> nPeriodicity Then
                                sRes = "Volume - " & Format$(fParamValue) & sParamUD & "/" & GetDescription(nBasePeriodicity, nBaseCompression, nFormat) & ":" & sParamDescr
                            Else
                                sRes = "Volume - " & Format$(fParamValue) & sParamUD
                            End If

                        Case enuPeriodicity.enuPeriodRange
                            If nBasePeriodicity <> nPeriodicity Then
                                sRes = "Range - " & Format$(fParamValue) & sParamUD & "/" & GetDescription(nBasePeriodicity, nBaseCompression, nFormat) & ":" & sParamDescr
                            Else
                                sRes = "Range - " & Format$(fParamValue) & sParamUD
                            End If

                        Case enuPeriodicity.enuPeriodRenko
                            If nBasePeriodicity <> nPeriodicity Then
                                sRes = "Renko - " & Format$(fParamValue) & sParamUD & "/" & GetDescription(nBasePeriodicity, nBaseCompression, nFormat) & ":" & sParamDescr
                            Else
                                sRes = "Renko - " & Format$(fParamValue) & sParamUD
                            End If

                        Case enuPeriodicity.enuPeriodHeikinAshi
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = "HeikinAshi"
                            Else
                                sRes = "HeikinAshi - " & GetDescription(nBasePeriodicity, nBaseCompression, nFormat)
                            End If

                        Case enuPeriodicity.enuPeriodPointAndFigure
                            If nBasePeriodicity <> nPeriodicity Then
                                sRes = "Point&Figure - " & Format$(fParamValue) & sParamUD & "/" & GetDescription(nBasePeriodicity, nBaseCompression, nFormat) & ":" & sParamDescr
                            Else
                                sRes = "Point&Figure - " & Format$(fParamValue) & sParamUD
                            End If

                        Case enuPeriodicity.enuPeriodTicks
                            sRes = TIIf(nCompression <= 1, "Tick", (Format$(nCompression) & " Ticks"))
                        Case enuPeriodicity.enuPeriodMinutes
                            sRes = TIIf(nCompression <= 1, "1 Minute", (Format$(nCompression) & " Minutes"))
                        Case enuPeriodicity.enuPeriodDaily
                            sRes = TIIf(nCompression <= 1, "Daily", (Format$(nCompression) & " Days"))
                        Case enuPeriodicity.enuPeriodWeekly
                            sRes = TIIf(nCompression <= 1, "Weekly", (Format$(nCompression) & " Weeks"))
                        Case enuPeriodicity.enuPeriodMonthly
                            sRes = TIIf(nCompression <= 1, "Monthly", (Format$(nCompression) & " Months"))
                        Case enuPeriodicity.enuPeriodQuarterly
                            sRes = TIIf(nCompression <= 1, "Quarterly", (Format$(nCompression) & " Quarters"))
                        Case enuPeriodicity.enuPeriodYearly
                            sRes = TIIf(nCompression <= 1, "Yearly", (Format$(nCompression) & " Years"))
                        Case enuPeriodicity.enuPeriodAll
                            sRes = "All"
                        Case Else
                            ' This is the only format whose fallback reads "Unknown".
                            ' GetTimeframe's probe with -100 compares against each format's own
                            ' fallback text.
                            sRes = "Unknown"
                    End Select
                Case enuCPeriodDescription.enuNiceCaseTL
                    Select Case nPeriodicity
                        Case enuPeriodicity.enuPeriodThreeLineBreak
                            If nBasePeriodicity = nPeriodicity Then
                                Call DecodeCompression(nCompression, nBasePeriodicity, nBaseCompression)
                                sRes = TL("3Line Break - %1", GetDescription(nBasePeriodicity, nBaseCompression, nFormat))
                            Else
                                sRes = TL("3Line Break - %1", GetDescription(nBasePeriodicity, nBaseCompression, nFormat))
                            End If

                        Case enuPeriodicity.enuPeriodVolume
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("Volume - %1%2", Format$(fParamValue), sParamUD)
                            Else
                                sRes = TL("Volume - %1%2/%3:%4", Format$(fParamValue), sParamUD, GetDescription(nBasePeriodicity, nBaseCompression, nFormat), sParamDescr)
                            End If

                        Case enuPeriodicity.enuPeriodRange
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("Range - %1%2", Format$(fParamValue), sParamUD)
                            Else
                                sRes = TL("Range - %1%2/%3:%4", Format$(fParamValue), sParamUD, GetDescription(nBasePeriodicity, nBaseCompression, nFormat), sParamDescr)
                            End If

                        Case enuPeriodicity.enuPeriodRenko
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("Renko - %1%2", Format$(fParamValue), sParamUD)
                            Else
                                sRes = TL("Renko - %1%2/%3:%4", Format$(fParamValue), sParamUD, GetDescription(nBasePeriodicity, nBaseCompression, nFormat), sParamDescr)
                            End If

                        Case enuPeriodicity.enuPeriodHeikinAshi
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("HeikinAshi")
                            Else
                                sRes = TL("HeikinAshi - %1", GetDescription(nBasePeriodicity, nBaseCompression, nFormat))
                            End If

                        Case enuPeriodicity.enuPeriodPointAndFigure
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("Point&Figure - %1%2", Format$(fParamValue), sParamUD)
                            Else
                                sRes = TL("Point&Figure - %1%2/%3:%4", Format$(fParamValue), sParamUD, GetDescription(nBasePeriodicity, nBaseCompression, nFormat), sParamDescr)
                            End If

                        Case enuPeriodicity.enuPeriodTicks
                            sRes = TIIf(nCompression <= 1, TL("Tick"), (TL("%1 Ticks", nCompression)))
                        Case enuPeriodicity.enuPeriodMinutes
                            sRes = TIIf(nCompression <= 1, TL("1 Minute"), (TL("%1 Minutes", nCompression)))
                        Case enuPeriodicity.enuPeriodDaily
                            sRes = TIIf(nCompression <= 1, TL("Daily"), (TL("%1 Days", nCompression)))
                        Case enuPeriodicity.enuPeriodWeekly
                            sRes = TIIf(nCompression <= 1, TL("Weekly"), (TL("%1 Weeks", nCompression)))
                        Case enuPeriodicity.enuPeriodMonthly
                            sRes = TIIf(nCompression <= 1, TL("Monthly"), (TL("%1 Months", nCompression)))
                        Case enuPeriodicity.enuPeriodQuarterly
                            sRes = TIIf(nCompression <= 1, TL("Quarterly"), (TL("%1 Quarters", nCompression)))
                        Case enuPeriodicity.enuPeriodYearly
                            sRes = TIIf(nCompression <= 1, TL("Yearly"), (TL("%1 Years", nCompression)))
                        Case enuPeriodicity.enuPeriodAll
                            sRes = TL("All")
                        Case Else
                            sRes = "UNKNOWN"
                    End Select
                ' Short format with abbreviated names. In the untranslated branch it separates
                ' value and base with a comma instead of a slash, and it uses the short units P,
                ' S, %, A(n) or AV(n).
                Case enuCPeriodDescription.enuShort
                    Select Case nPeriodicity
                        Case enuPeriodicity.enuPeriodThreeLineBreak
                            If nBasePeriodicity = nPeriodicity Then
                                Call DecodeCompression(nCompression, nBasePeriodicity, nBaseCompression)
                                sRes = "3LPB - " & GetDescription(nBasePeriodicity, nBaseCompression, nFormat)
                            Else
                                sRes = "3LPB" & " - " & GetDescription(nBasePeriodicity, nBaseCompression, nFormat)
                            End If

                        Case enuPeriodicity.enuPeriodVolume
                            If nBasePeriodicity <> nPeriodicity Then
                                sRes = "VOL - " & Format$(fParamValue) & sParamUD.ToUpper & "," & GetDescription(nBasePeriodicity, nBaseCompression, nFormat) & ":" & sParamDescr
                            Else
                                sRes = "VOL - " & Format$(fParamValue) & sParamUD.ToUpper
                            End If

                        Case enuPeriodicity.enuPeriodRange
                            If nBasePeriodicity <> nPeriodicity Then
                                sRes = "RN - " & Format$(fParamValue) & sParamUD.ToUpper & "," & GetDescription(nBasePeriodicity, nBaseCompression, nFormat) & ":" & sParamDescr
                            Else
                                sRes = "RN - " & Format$(fParamValue) & sParamUD.ToUpper
                            End If

                        Case enuPeriodicity.enuPeriodRenko
                            If nBasePeriodicity <> nPeriodicity Then
                                sRes = "RK - " & Format$(fParamValue) & sParamUD.ToUpper & "," & GetDescription(nBasePeriodicity, nBaseCompression, nFormat) & ":" & sParamDescr
                            Else
                                sRes = "RK - " & Format$(fParamValue) & sParamUD.ToUpper
                            End If

                        Case enuPeriodicity.enuPeriodHeikinAshi
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = "HA"
                            Else
                                sRes = "HA - " & GetDescription(nBasePeriodicity, nBaseCompression, nFormat)
                            End If

                        Case enuPeriodicity.enuPeriodPointAndFigure
                            If nBasePeriodicity <> nPeriodicity Then
                                sRes = "P&F - " & Format$(fParamValue) & sParamUD.ToUpper & "," & GetDescription(nBasePeriodicity, nBaseCompression, nFormat) & ":" & sParamDescr
                            Else
                                sRes = "P&F - " & Format$(fParamValue) & sParamUD.ToUpper
                            End If

                        Case enuPeriodicity.enuPeriodTicks
                            sRes = TIIf(nCompression <= 1, "T", (Format$(nCompression) & " T"))
                        Case enuPeriodicity.enuPeriodMinutes
                            sRes = TIIf(nCompression <= 1, "1 M", (Format$(nCompression) & " M"))
                        Case enuPeriodicity.enuPeriodDaily
                            ' Daily is the only period here with distinct singular and plural
                            ' words ("DAY", "n DAYS"). The others repeat the same abbreviation,
                            ' such as "WK" and "n WK".
                            sRes = TIIf(nCompression <= 1, "DAY", (Format$(nCompression) & " DAYS"))
                        Case enuPeriodicity.enuPeriodWeekly
                            sRes = TIIf(nCompression <= 1, "WK", (Format$(nCompression) & " WK"))
                        Case enuPeriodicity.enuPeriodMonthly
                            sRes = TIIf(nCompression <= 1, "MN", (Format$(nCompression) & " MN"))
                        Case enuPeriodicity.enuPeriodQuarterly
                            sRes = TIIf(nCompression <= 1, "QT", (Format$(nCompression) & " QT"))
                        Case enuPeriodicity.enuPeriodYearly
                            sRes = TIIf(nCompression <= 1, "YR", (Format$(nCompression) & " YR"))
                        Case enuPeriodicity.enuPeriodAll
                            sRes = "ALL"
                        Case Else
                            sRes = "UNKNOWN"
                    End Select
                Case enuCPeriodDescription.enuShortTL
                    Select Case nPeriodicity
                        Case enuPeriodicity.enuPeriodThreeLineBreak
                            If nBasePeriodicity = nPeriodicity Then
                                Call DecodeCompression(nCompression, nBasePeriodicity, nBaseCompression)
                                sRes = TL("3LPB - %1", GetDescription(nBasePeriodicity, nBaseCompression, nFormat))
                            Else
                                sRes = TL("3LPB - %1", GetDescription(nBasePeriodicity, nBaseCompression, nFormat))
                            End If

                        Case enuPeriodicity.enuPeriodVolume
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("VOL - %1%2", Format$(fParamValue), sParamUD.ToUpper)
                            Else
                                sRes = TL("VOL - %1%2/%3:%4", Format$(fParamValue), sParamUD.ToUpper, GetDescription(nBasePeriodicity, nBaseCompression, nFormat), sParamDescr)
                            End If

                        Case enuPeriodicity.enuPeriodRange
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("RN - %1%2", Format$(fParamValue), sParamUD.ToUpper)
                            Else
                                sRes = TL("RN - %1%2/%3:%4", Format$(fParamValue), sParamUD.ToUpper, GetDescription(nBasePeriodicity, nBaseCompression, nFormat), sParamDescr)
                            End If

                        Case enuPeriodicity.enuPeriodRenko
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("RK - %1%2", Format$(fParamValue), sParamUD.ToUpper)
                            Else
                                sRes = TL("RK - %1%2/%3:%4", Format$(fParamValue), sParamUD.ToUpper, GetDescription(nBasePeriodicity, nBaseCompression, nFormat), sParamDescr)
                            End If

                        Case enuPeriodicity.enuPeriodHeikinAshi
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("HA")
                            Else
                                sRes = TL("HA - %1", GetDescription(nBasePeriodicity, nBaseCompression, nFormat))
                            End If

                        Case enuPeriodicity.enuPeriodPointAndFigure
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("P&F - %1%2", Format$(fParamValue), sParamUD.ToUpper)
                            Else
                                sRes = TL("P&F - %1%2/%3:%4", Format$(fParamValue), sParamUD.ToUpper, GetDescription(nBasePeriodicity, nBaseCompression, nFormat), sParamDescr)
                            End If

                        Case enuPeriodicity.enuPeriodTicks
                            sRes = TIIf(nCompression <= 1, TL("T"), (TL("%1 T", nCompression)))
                        Case enuPeriodicity.enuPeriodMinutes
                            sRes = TIIf(nCompression <= 1, TL("1 M"), (TL("%1 M", nCompression)))
                        Case enuPeriodicity.enuPeriodDaily
                            sRes = TIIf(nCompression <= 1, TL("DAY"), (TL("%1 DAYS", nCompression)))
                        Case enuPeriodicity.enuPeriodWeekly
                            sRes = TIIf(nCompression <= 1, TL("WK"), (TL("%1 WK", nCompression)))
                        Case enuPeriodicity.enuPeriodMonthly
                            sRes = TIIf(nCompression <= 1, TL("MN"), (TL("%1 MN", nCompression)))
                        Case enuPeriodicity.enuPeriodQuarterly
                            sRes = TIIf(nCompression <= 1, TL("QT"), (TL("%1 QT", nCompression)))
                        Case enuPeriodicity.enuPeriodYearly
                            sRes = TIIf(nCompression <= 1, TL("YR"), (TL("%1 YR", nCompression)))
                        Case enuPeriodicity.enuPeriodAll
                            sRes = TL("ALL")
                        Case Else
                            sRes = "UNKNOWN"
                    End Select
                ' Extra-short format. It uses one- or two-letter names such as D, W, Q, Y and A,
                ' and drops the spaces around the dash for three-line break.
                Case enuCPeriodDescription.enuXShort
                    Select Case nPeriodicity
                        Case enuPeriodicity.enuPeriodThreeLineBreak
                            If nBasePeriodicity = nPeriodicity Then
                                Call DecodeCompression(nCompression, nBasePeriodicity, nBaseCompression)
                                sRes = "3LPB-" & GetDescription(nBasePeriodicity, nBaseCompression, nFormat)
                            Else
                                sRes = "3LPB" & "-" & GetDescription(nBasePeriodicity, nBaseCompression, nFormat)
                            End If

                        Case enuPeriodicity.enuPeriodVolume
                            If nBasePeriodicity <> nPeriodicity Then
                                sRes = "V - " & Format$(fParamValue) & sParamUD.ToUpper & "/" & GetDescription(nBasePeriodicity, nBaseCompression, nFormat) & ":" & sParamDescr
                            Else
                                sRes = "V - " & Format$(fParamValue) & sParamUD.ToUpper
                            End If

                        Case enuPeriodicity.enuPeriodRange
                            If nBasePeriodicity <> nPeriodicity Then
                                sRes = "RN - " & Format$(fParamValue) & sParamUD.ToUpper & "/" & GetDescription(nBasePeriodicity, nBaseCompression, nFormat) & ":" & sParamDescr
                            Else
                                sRes = "RN - " & Format$(fParamValue) & sParamUD.ToUpper
                            End If

                        Case enuPeriodicity.enuPeriodRenko
                            If nBasePeriodicity <> nPeriodicity Then
                                sRes = "RK - " & Format$(fParamValue) & sParamUD.ToUpper & "/" & GetDescription(nBasePeriodicity, nBaseCompression, nFormat) & ":" & sParamDescr
                            Else
                                sRes = "RK - " & Format$(fParamValue) & sParamUD.ToUpper
                            End If

                        Case enuPeriodicity.enuPeriodHeikinAshi
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = "HA"
                            Else
                                sRes = "HA - " & GetDescription(nBasePeriodicity, nBaseCompression, nFormat)
                            End If

                        Case enuPeriodicity.enuPeriodPointAndFigure
                            If nBasePeriodicity <> nPeriodicity Then
                                sRes = "PF - " & Format$(fParamValue) & sParamUD.ToUpper & "/" & GetDescription(nBasePeriodicity, nBaseCompression, nFormat) & ":" & sParamDescr
                            Else
                                sRes = "PF - " & Format$(fParamValue) & sParamUD.ToUpper
                            End If

                        Case enuPeriodicity.enuPeriodTicks
                            sRes = TIIf(nCompression <= 1, "T", (Format$(nCompression) & " T"))
                        Case enuPeriodicity.enuPeriodMinutes
                            sRes = TIIf(nCompression <= 1, "1 M", (Format$(nCompression) & " M"))
                        Case enuPeriodicity.enuPeriodDaily
                            sRes = TIIf(nCompression <= 1, "D", (Format$(nCompression) & " D"))
                        Case enuPeriodicity.enuPeriodWeekly
                            sRes = TIIf(nCompression <= 1, "W", (Format$(nCompression) & " W"))
                        Case enuPeriodicity.enuPeriodMonthly
                            sRes = TIIf(nCompression <= 1, "MN", (Format$(nCompression) & " MN"))
                        Case enuPeriodicity.enuPeriodQuarterly
                            sRes = TIIf(nCompression <= 1, "Q", (Format$(nCompression) & " Q"))
                        Case enuPeriodicity.enuPeriodYearly
                            sRes = TIIf(nCompression <= 1, "Y", (Format$(nCompression) & " Y"))
                        Case enuPeriodicity.enuPeriodAll
                            sRes = "A"
                        Case Else
                            sRes = "UNKNOWN"
                    End Select
                Case enuCPeriodDescription.enuXShortTL
                    Select Case nPeriodicity
                        Case enuPeriodicity.enuPeriodThreeLineBreak
                            If nBasePeriodicity = nPeriodicity Then
                                Call DecodeCompression(nCompression, nBasePeriodicity, nBaseCompression)
                                sRes = TL("3LPB-%1", GetDescription(nBasePeriodicity, nBaseCompression, nFormat))
                            Else
                                sRes = TL("3LPB-%1", GetDescription(nBasePeriodicity, nBaseCompression, nFormat))
                            End If

                        Case enuPeriodicity.enuPeriodVolume
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("V - %1%2", Format$(fParamValue), sParamUD.ToUpper)
                            Else
                                sRes = TL("V - %1%2/%3:%4", Format$(fParamValue), sParamUD.ToUpper, GetDescription(nBasePeriodicity, nBaseCompression, nFormat), sParamDescr)
                            End If

                        Case enuPeriodicity.enuPeriodRange
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("RN - %1%2", Format$(fParamValue), sParamUD.ToUpper)
                            Else
                                sRes = TL("RN - %1%2/%3:%4", Format$(fParamValue), sParamUD.ToUpper, GetDescription(nBasePeriodicity, nBaseCompression, nFormat), sParamDescr)
                            End If

                        Case enuPeriodicity.enuPeriodRenko
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("RK - %1%2", Format$(fParamValue), sParamUD.ToUpper)
                            Else
                                sRes = TL("RK - %1%2/%3:%4", Format$(fParamValue), sParamUD.ToUpper, GetDescription(nBasePeriodicity, nBaseCompression, nFormat), sParamDescr)
                            End If

                        Case enuPeriodicity.enuPeriodHeikinAshi
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("HA")
                            Else
                                sRes = TL("HA - %1", GetDescription(nBasePeriodicity, nBaseCompression, nFormat))
                            End If

                        Case enuPeriodicity.enuPeriodPointAndFigure
                            If nBasePeriodicity = nPeriodicity Then
                                sRes = TL("PF - %1%2", Format$(fParamValue), sParamUD.ToUpper)
                            Else
                                sRes = TL("PF - %1%2/%3:%4", Format$(fParamValue), sParamUD.ToUpper, GetDescription(nBasePeriodicity, nBaseCompression, nFormat), sParamDescr)
                            End If

                        Case enuPeriodicity.enuPeriodTicks
                            sRes = TIIf(nCompression <= 1, TL("T"), (TL("%1 T", nCompression)))
                        Case enuPeriodicity.enuPeriodMinutes
                            sRes = TIIf(nCompression <= 1, TL("1 M"), (TL("%1 M", nCompression)))
                        Case enuPeriodicity.enuPeriodDaily
                            sRes = TIIf(nCompression <= 1, TL("D"), (TL("%1 D", nCompression)))
                        Case enuPeriodicity.enuPeriodWeekly
                            sRes = TIIf(nCompression <= 1, TL("W"), (TL("%1 W", nCompression)))
                        Case enuPeriodicity.enuPeriodMonthly
                            sRes = TIIf(nCompression <= 1, TL("MN"), (TL("%1 MN", nCompression)))
                        Case enuPeriodicity.enuPeriodQuarterly
                            sRes = TIIf(nCompression <= 1, TL("Q"), (TL("%1 Q", nCompression)))
                        Case enuPeriodicity.enuPeriodYearly
                            sRes = TIIf(nCompression <= 1, TL("Y"), (TL("%1 Y", nCompression)))
                        Case enuPeriodicity.enuPeriodAll
                            sRes = TL("A")
                        Case Else
                            sRes = "UNKNOWN"
                    End Select
                ' A format value outside the known set yields "UNKNOWN" before any periodicity is
                ' considered.
                Case Else
                    sRes = "UNKNOWN"
            End Select

            Return sRes
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Get the timeframe from a textual description.
    ''' </summary>
    ''' <param name="sDescription">The textual description.</param>
    ''' <param name="nFormat">The format of the passed description.</param>
    ''' <param name="nPeriodicity">The periodicity of the period.</param>
    ''' <param name="nCompression">The compression factor of the period.</param>
    ''' <param name="nBasePeriodicity">The periodicity of the base timeframe of the period.</param>
    ''' <param name="nBaseCompression">The compression factor of the base timeframe of the period.</param>
    ''' <param name="sParameters">The parameters of the period.</param>
    Public Shared Sub GetTimeframe( _
        ByVal sDescription As String, _
        ByVal nFormat As enuCPeriodDescription, _
        ByRef nPeriodicity As enuPeriodicity, _
        ByRef nCompression As Short, _
        ByRef nBasePeriodicity As enuPeriodicity, _
        ByRef nBaseCompression As Short, _
        ByRef sParameters As String _
    )
        ' Inverse of GetDescription for one format. The outputs start as Invalid with compression
        ' 1, ParseTimeframe splits the text, and a leading number becomes the candidate
        ' compression. Each periodicity is then rendered with that compression and compared
        ' case-insensitively, time-based ones against the whole text and calculated ones against
        ' the main part, and the first match wins. For a compound match, the method calls itself
        ' on the base text and packs the base, or the parsed unit and value, into compression.
        Dim sProcName As String = String.Empty
        Dim fParamValue As Single,
            nParamType As enuPriceUnit,
            sMainDescription As String, sBaseDescription As String
        Try
            ' The reset comes before the exit on empty text, so a Nothing or blank description
            ' leaves Invalid with compression 1.
            nPeriodicity = enuPeriodicity.enuPeriodInvalid
            nCompression = 1

            If sDescription Is Nothing OrElse sDescription.Trim.Length = 0 Then Exit Sub
            ' Double spaces become single spaces, so text typed with extra spacing can still match
            ' GetDescription's single-spaced output.
            sDescription = sDescription.Replace("  ", " ")

            ' check if the main timeframe description has parameters and try parsing out params
            Call ParseTimeframe(sDescription, sMainDescription, sBaseDescription, _
                                sParameters, nParamType, fParamValue)

            ' Each longer numeric prefix overwrites the shorter one, so the longest numeric prefix
            ' of up to five characters wins: "15 MINUTES" yields 15, while "DAILY" keeps 1. A
            ' five-digit prefix above the Short range makes CShort throw an overflow.
            If IsNumeric(Left$(sDescription, 1)) Then _
                nCompression = CShort(Left$(sDescription, 1))
            If IsNumeric(Left$(sDescription, 2)) Then _
                nCompression = CShort(Left$(sDescription, 2))
            If IsNumeric(Left$(sDescription, 3)) Then _
                nCompression = CShort(Left$(sDescription, 3))
            If IsNumeric(Left$(sDescription, 4)) Then _
                nCompression = CShort(Left$(sDescription, 4))
            If IsNumeric(Left$(sDescription, 5)) Then _
                nCompression = CShort(Left$(sDescription, 5))
            ' Zero or negative numbers fall back to 1, which matches GetDescription's singular
            ' text for a compression of 1 or less.
            If nCompression <= 0 Then nCompression = 1

            ' bTmp is never changed, so each test is simply whether the regenerated description
            ' equals the input text. StrComp with CompareMethod.Text ignores case, which is why
            ' TestPC can feed lower-cased text.
            Dim bTmp As Boolean = True
            If bTmp = (StrComp(GetDescription(enuPeriodicity.enuPeriodMinutes, nCompression, nFormat), sDescription, CompareMethod.Text) = 0) Then
                nPeriodicity = enuPeriodicity.enuPeriodMinutes
            ElseIf bTmp = (StrComp(GetDescription(enuPeriodicity.enuPeriodDaily, nCompression, nFormat), sDescription, CompareMethod.Text) = 0) Then
                nPeriodicity = enuPeriodicity.enuPeriodDaily
            ElseIf bTmp = (StrComp(GetDescription(enuPeriodicity.enuPeriodWeekly, nCompression, nFormat), sDescription, CompareMethod.Text) = 0) Then
                nPeriodicity = enuPeriodicity.enuPeriodWeekly
            ElseIf bTmp = (StrComp(GetDescription(enuPeriodicity.enuPeriodMonthly, nCompression, nFormat), sDescription, CompareMethod.Text) = 0) Then
                nPeriodicity = enuPeriodicity.enuPeriodMonthly
            ElseIf bTmp = (StrComp(GetDescription(enuPeriodicity.enuPeriodQuarterly, nCompression, nFormat), sDescription, CompareMethod.Text) = 0) Then
                nPeriodicity = enuPeriodicity.enuPeriodQuarterly
            ElseIf bTmp = (StrComp(GetDescription(enuPeriodicity.enuPeriodYearly, nCompression, nFormat), sDescription, CompareMethod.Text) = 0) Then
                nPeriodicity = enuPeriodicity.enuPeriodYearly
            ElseIf bTmp = (StrComp(GetDescription(enuPeriodicity.enuPeriodTicks, nCompression, nFormat), sDescription, CompareMethod.Text) = 0) Then
                ' Ticks get a one-minute base here. The closing IsTimeBased check does not include
                ' ticks, so this is the only place where their base is set.
                nPeriodicity = enuPeriodicity.enuPeriodTicks
                nBasePeriodicity = enuPeriodicity.enuPeriodMinutes
                nBaseCompression = 1

            ElseIf bTmp = (StrComp(GetDescription(enuPeriodicity.enuPeriodThreeLineBreak, nCompression, nFormat), sMainDescription, CompareMethod.Text) = 0) Then
                ' Three-line break and Heikin Ashi are matched against the main part only, because
                ' their text may carry a base after the dash.
                nPeriodicity = enuPeriodicity.enuPeriodThreeLineBreak
                ' Text without a dash has no base part (ParseTimeframe returns the whole text as
                ' the base): the period is its own base, as GetDescription wrote it.
                If sBaseDescription = sDescription Then
                    nBasePeriodicity = nPeriodicity
                    nBaseCompression = nCompression
                Else
                    ' The recursive call gets Nothing for its base and parameter outputs, so only
                    ' the base text's own periodicity and compression come back; its base and
                    ' parameters are dropped.
                    GetTimeframe(sBaseDescription, nFormat, nBasePeriodicity, nBaseCompression, Nothing, Nothing, Nothing)

                    ' Packs the parsed base into compression. A base with periodicity value 2 and
                    ' compression 5 gives (2 << 12) + 5 = 8197, which DecodeCompression splits
                    ' again when the period is described.
                    nCompression = CodeCompression(nBasePeriodicity, nBaseCompression)
                End If

            ElseIf bTmp = (StrComp(GetDescription(enuPeriodicity.enuPeriodHeikinAshi, nCompression, nFormat), sMainDescription, CompareMethod.Text) = 0) Then
                nPeriodicity = enuPeriodicity.enuPeriodHeikinAshi
                If sBaseDescription = sDescription Then
                    nBasePeriodicity = nPeriodicity
                    nBaseCompression = nCompression
                Else
                    GetTimeframe(sBaseDescription, nFormat, nBasePeriodicity, nBaseCompression, Nothing, Nothing, Nothing)

                    nCompression = CodeCompression(nBasePeriodicity, nBaseCompression)
                End If

            ElseIf bTmp = (StrComp( _
                        GetDescription(enuPeriodicity.enuPeriodVolume, nCompression, sParameters, nFormat), _
                        sMainDescription, CompareMethod.Text) = 0) Then
                ' Matched with the parameter string that ParseTimeframe built, so the value and
                ' unit in the text must regenerate exactly. Volume without a price unit stores
                ' compression 1; with a unit, compression packs the unit and value through the
                ' price-unit overload of CodeCompression.
                nPeriodicity = enuPeriodicity.enuPeriodVolume
                If nParamType = enuPriceUnit.enuPriceUnitNone Then
                    nCompression = 1
                Else
                    nCompression = CodeCompression(nParamType, fParamValue)
                End If
                GetTimeframe(sBaseDescription, nFormat, nBasePeriodicity, nBaseCompression, Nothing, Nothing, Nothing)

            ElseIf bTmp = (StrComp( _
                        GetDescription(enuPeriodicity.enuPeriodRange, nCompression, sParameters, nFormat), _
                        sMainDescription, CompareMethod.Text) = 0) Then
                nPeriodicity = enuPeriodicity.enuPeriodRange
                ' The unit and value are packed as (unit << 13) plus the value in tenths; a unit
                ' value of 1 with 2.5 gives 8192 + 25 = 8217.
                nCompression = CodeCompression(nParamType, fParamValue)
                GetTimeframe(sBaseDescription, nFormat, nBasePeriodicity, nBaseCompression, Nothing, Nothing, Nothing)

            ElseIf bTmp = (StrComp( _
                        GetDescription(enuPeriodicity.enuPeriodRenko, nCompression, sParameters, nFormat), _
                        sMainDescription, CompareMethod.Text) = 0) Then
                nPeriodicity = enuPeriodicity.enuPeriodRenko
                nCompression = CodeCompression(nParamType, fParamValue)
                GetTimeframe(sBaseDescription, nFormat, nBasePeriodicity, nBaseCompression, Nothing, Nothing, Nothing)

            ElseIf bTmp = (StrComp( _
                        GetDescription(enuPeriodicity.enuPeriodPointAndFigure, nCompression, sParameters, nFormat), _
                        sMainDescription, CompareMethod.Text) = 0) Then
                nPeriodicity = enuPeriodicity.enuPeriodPointAndFigure
                nCompression = CodeCompression(nParamType, fParamValue)
                GetTimeframe(sBaseDescription, nFormat, nBasePeriodicity, nBaseCompression, Nothing, Nothing, Nothing)

            ElseIf bTmp = (StrComp(GetDescription(enuPeriodicity.enuPeriodAll, nCompression, nFormat), _
                                  sDescription, CompareMethod.Text) = 0) Then
                ' "ALL" and the unknown probe are compared with the whole text. -100 is cast to a
                ' periodicity that no Select Case in GetDescription lists, so its fallback text
                ' maps an "UNKNOWN" description explicitly to Invalid.
                nPeriodicity = enuPeriodicity.enuPeriodAll
            ElseIf bTmp = (StrComp(GetDescription(-100, nCompression, nFormat), _
                                  sDescription, CompareMethod.Text) = 0) Then
                nPeriodicity = enuPeriodicity.enuPeriodInvalid
            End If

            ' Plain time-based periods are their own base. Heikin Ashi is excluded because
            ' IsCalculated also lists it, so the base set for it above is kept.
            If IsTimeBased(nPeriodicity) And Not IsCalculated(nPeriodicity) Then
                nBasePeriodicity = nPeriodicity
                nBaseCompression = nCompression
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Sub

    ''' <summary>
    ''' The timeframe is an Intraday one.
    ''' </summary>
    Public ReadOnly Property Intraday() As Boolean Implements IPeriod.Intraday
        Get
            ' True only for minutes and ticks, decided by IsIntradayPeriodicity from the stored
            ' periodicity; compression plays no part.
            Dim sProcName As String = String.Empty
            Try
                Return IsIntradayPeriodicity(mnPeriodicity)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns <c>True</c> if period is a regular timeframe, not calculated at all.
    ''' </summary>
    Public ReadOnly Property TimeBased() As Boolean Implements IPeriod.TimeBased
        Get
            ' Delegates to IsTimeBased. Heikin Ashi reports True here even though Calculated also
            ' reports True for it, while ticks report False.
            Dim sProcName As String = String.Empty
            Try
                Return IsTimeBased(mnPeriodicity)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    '''  Checks if the opetimeframe has calculated bars besides the base data. Such periodicities are not
    '''  considered being base periodicities.
    ''' </summary>
    ''' <returns><c>True</c> if period is considered to be a calculated, altered timeframe.</returns>
    Public ReadOnly Property Calculated() As Boolean Implements IPeriod.Calculated
        Get
            ' Delegates to IsCalculated. ComparePC uses the same test to sort calculated periods
            ' after plain ones in the lower range.
            Dim sProcName As String = String.Empty
            Try
                Return IsCalculated(mnPeriodicity)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Returns <c>True</c> for intraday type base periods.
    ''' </summary>
    ''' <param name="nPeriodicity">The full period containing the periodicity/compression specs.</param>
    Public Shared Function IsIntradayPeriodicity(ByVal nPeriodicity As enuPeriodicity) As Boolean
        ' Only minutes and ticks count. FieldPrefix uses this to always write the compression for
        ' them, so 1 minute becomes "m1_" while 1 day stays "d_".
        Dim sProcName As String = String.Empty
        Try
            Return nPeriodicity = enuPeriodicity.enuPeriodMinutes OrElse _
                   nPeriodicity = enuPeriodicity.enuPeriodTicks
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns <c>True</c> if period is not calculated, i.e. only base data.
    ''' </summary>
    ''' <param name="nPeriodicity">The period to test.</param>
    ''' <returns><c>True</c> if period ist just base data.</returns>
    ''' <remarks>
    ''' Such periods are time based, denote end of session
    ''' or span at least one base interval.
    ''' </remarks>
    Public Shared Function IsTimeBased(ByVal nPeriodicity As enuPeriodicity) As Boolean
        ' Lists minutes through yearly plus Heikin Ashi; ticks and the other calculated kinds are
        ' excluded. GetTimeframe combines this test with IsCalculated to decide which parsed
        ' periods become their own base.
        Dim sProcName As String = String.Empty
        Try
            Return nPeriodicity = enuPeriodicity.enuPeriodMinutes OrElse _
                   nPeriodicity = enuPeriodicity.enuPeriodDaily OrElse _
                   nPeriodicity = enuPeriodicity.enuPeriodWeekly OrElse _
                   nPeriodicity = enuPeriodicity.enuPeriodMonthly OrElse _
                   nPeriodicity = enuPeriodicity.enuPeriodQuarterly OrElse _
                   nPeriodicity = enuPeriodicity.enuPeriodYearly OrElse _
                   nPeriodicity = enuPeriodicity.enuPeriodHeikinAshi
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Checks if the passed periodicity can be converted into base data periodicity.
    ''' </summary>
    ''' <param name="nPeriodicity">The periodicity to check.</param>
    ''' <returns><c>true</c> if periodicity can be converted, <c>false</c> otherwise.</returns>
    ''' <seealso cref="IsTimeBased" />
    Public Shared Function IsCalculated(ByVal nPeriodicity As enuPeriodicity) As Boolean
        Dim sProcName As String = String.Empty
        Try
            ' The seven calculated kinds. Heikin Ashi is the only one that IsTimeBased also
            ' accepts, and the only one IsNonTimeBased leaves out.
            Return nPeriodicity = enuPeriodicity.enuPeriodThreeLineBreak OrElse _
                   nPeriodicity = enuPeriodicity.enuPeriodKagi OrElse _
                    nPeriodicity = enuPeriodicity.enuPeriodRenko OrElse _
                    nPeriodicity = enuPeriodicity.enuPeriodPointAndFigure OrElse _
                    nPeriodicity = enuPeriodicity.enuPeriodVolume OrElse _
                    nPeriodicity = enuPeriodicity.enuPeriodRange OrElse _
                    nPeriodicity = enuPeriodicity.enuPeriodHeikinAshi
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function


    ''' <summary>
    '''  Check if the passed periodicity has parameters.
    ''' </summary>
    ''' <param name="nPeriodicity">The periodicity to check.</param>
    ''' <returns><c>true</c> if periodicity has parameters, <c>false</c> otherwise.</returns>
    Public Shared Function HasParameters(ByVal nPeriodicity As enuPeriodicity) As Boolean
        Dim sProcName As String = String.Empty
        Try
            ' These five periodicities carry a parameter string. GetDescription throws for them
            ' when the string is missing, and otherwise appends their value and unit to the text.
            Return nPeriodicity = enuPeriodicity.enuPeriodKagi OrElse _
                        nPeriodicity = enuPeriodicity.enuPeriodPointAndFigure OrElse _
                        nPeriodicity = enuPeriodicity.enuPeriodRange OrElse _
                        nPeriodicity = enuPeriodicity.enuPeriodVolume OrElse _
                        nPeriodicity = enuPeriodicity.enuPeriodRenko
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Checks if the opetimeframe has calculated bars besides the base data. Such periodicities are not
    '''  considered being base periodicities.
    ''' </summary>
    ''' <param name="nPeriodicity">The periodicity to check.</param>
    ''' <returns><c>True</c> if period is considered to be a calculated, altered timeframe.</returns>
    ''' <seealso cref="IsTimeBased" />
    Public Shared Function IsNonTimeBased(ByVal nPeriodicity As enuPeriodicity) As Boolean
        Dim sProcName As String = String.Empty
        Try
            ' Ticks plus the calculated kinds except Heikin Ashi. SetPCFromFuzzyDescription caps
            ' compression at 1000 only for periodicities outside this list.
            Return nPeriodicity = enuPeriodicity.enuPeriodTicks OrElse _
                    nPeriodicity = enuPeriodicity.enuPeriodVolume OrElse _
                    nPeriodicity = enuPeriodicity.enuPeriodRange OrElse _
                    nPeriodicity = enuPeriodicity.enuPeriodKagi OrElse _
                    nPeriodicity = enuPeriodicity.enuPeriodRenko OrElse _
                    nPeriodicity = enuPeriodicity.enuPeriodPointAndFigure OrElse _
                    nPeriodicity = enuPeriodicity.enuPeriodThreeLineBreak
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns a new instance built from this one by the CPeriod(CPeriod) constructor.
    ''' </summary>
    Public Function Clone() As CPeriod
        Dim sProcName As String = String.Empty
        Try
            Return New CPeriod(Me)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>True if strategy analysis is requested for this period.</summary>
    Public Property AnalyzeStrategies() As Boolean
        Get
            Dim sProcName As String = String.Empty
            Try
                ' Reads the strategy flag on its own. Analyze combines it with the pattern flag.
                Return mbAnalyzeStrategies
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
        Set(ByVal bAnalyzeStrategies As Boolean)
            mbAnalyzeStrategies = bAnalyzeStrategies
        End Set
    End Property

    ''' <summary>True if pattern analysis is requested for this period.</summary>
    Public Property AnalyzePatterns() As Boolean
        Get
            Dim sProcName As String = String.Empty
            Try
                ' Reads the pattern flag on its own. Analyze combines it with the strategy flag.
                Return mbAnalyzePatterns
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
        Set(ByVal bAnalyzePatterns As Boolean)
            mbAnalyzePatterns = bAnalyzePatterns
        End Set
    End Property

    ''' <summary>True if either strategy of pattern analysis is requested for this period.</summary>
    Public Property Analyze() As Boolean
        Get
            Dim sProcName As String = String.Empty
            Try
                ' Reads as the OR of both flags, so it is True when either analysis is requested.
                Return mbAnalyzeStrategies Or mbAnalyzePatterns
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
        Set(ByVal bAnalyze As Boolean)
            ' Setting it overwrites both flags, so assigning False also clears a strategy or
            ' pattern flag that was set separately.
            mbAnalyzeStrategies = bAnalyze
            mbAnalyzePatterns = bAnalyze
        End Set
    End Property

    Public Property LastBars() As Integer
        Get
            Dim sProcName As String = String.Empty
            Try
                Return mnLastBars
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
        Set(ByVal nLastBars As Integer)
            ' Stored as given, with no range check.
            mnLastBars = nLastBars
        End Set
    End Property

    Public Property MinRecs() As Integer
        Get
            Dim sProcName As String = String.Empty
            Try
                Return mnMinRecs
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
        Set(ByVal nMinRecs As Integer)
            ' Stored as given, with no range check.
            mnMinRecs = nMinRecs
        End Set
    End Property

    ''' <summary>
    ''' The base periodicity of this period.
    ''' </summary>
    Public ReadOnly Property Periodicity() As enuPeriodicity
        Get
            Dim sProcName As String = String.Empty
            Try
                ' Returns the period's own periodicity, not the base one that BasePeriodicity
                ' returns.
                Return mnPeriodicity
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The multiplier of the periodicity.
    ''' </summary>
    Public ReadOnly Property Compression() As Short
        Get
            Dim sProcName As String = String.Empty
            Try
                ' For calculated periods this can be a packed code from CodeCompression rather
                ' than a bar count; DecodeCompression recovers its parts.
                Return mnCompression
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' If available, the periodicity of the base timeframe.
    ''' </summary>
    Public ReadOnly Property BasePeriodicity() As enuPeriodicity
        Get
            Dim sProcName As String = String.Empty
            Try
                ' Equals the period's own periodicity when it is its own base, as GetTimeframe and
                ' the fuzzy setters arrange for plain time-based periods.
                Return mnBasePeriodicity
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' If available, the compression of the base timeframe.
    ''' </summary>
    Public ReadOnly Property BaseCompression() As Short
        Get
            Dim sProcName As String = String.Empty
            Try
                Return mnBaseCompression
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
    End Property

    Private ReadOnly Property IPeriod_Periodicity() As enuPeriodicity Implements IPeriod.Periodicity
        Get
            ' These explicit IPeriod members return the same fields as the public properties, but
            ' without the Try wrapper.
            Return mnPeriodicity
        End Get
    End Property

    Private ReadOnly Property IPeriod_Compression() As Short Implements IPeriod.Compression
        Get
            Return mnCompression
        End Get
    End Property

    Private ReadOnly Property IPeriod_BasePeriodicity() As enuPeriodicity Implements IPeriod.BasePeriodicity
        Get
            Return mnBasePeriodicity
        End Get
    End Property

    Private ReadOnly Property IPeriod_BaseCompression() As Short Implements IPeriod.BaseCompression
        Get
            Return mnBaseCompression
        End Get
    End Property

    ''' <summary>
    ''' If available, the parameters of the periodicity.
    ''' </summary>
    Public ReadOnly Property Parameters() As String Implements IPeriod.Parameters
        Get
            Dim sProcName As String = String.Empty
            Try
                ' Pipe-separated values in the layout written by BuildPeriodParamsString, as set
                ' through Initialize or by a description setter.
                Return msParameters
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Get or set the timeframe setting from NICE, readable plain text specification.
    ''' </summary>
    Public Property Description() As String Implements IPeriod.Description
        Get
            Dim sProcName As String = String.Empty
            Try
                ' Renders the regular format. The setter below parses that same format back into
                ' all five fields through GetTimeframe, so reading and then writing the text
                ' restores the period whenever parsing finds a match.
                Return GetDescription(mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression, msParameters, enuCPeriodDescription.enuRegular)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
        Set(ByVal sDescription As String)
            ' The fields are passed ByRef, so GetTimeframe overwrites periodicity and compression
            ' even when nothing matches; periodicity then ends as Invalid.
            GetTimeframe(sDescription, enuCPeriodDescription.enuRegular, mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression, msParameters)
        End Set
    End Property

    ''' <summary>
    ''' Get or set the timeframe setting from NICE, beautified plain text specification.
    ''' </summary>
    Public Property DescriptionNiceCase() As String
        Get
            Dim sProcName As String = String.Empty
            Try
                Return GetDescription(mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression, msParameters, enuCPeriodDescription.enuNiceCase)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
        Set(ByVal sDescription As String)
            ' Parses nice-case text. Matching ignores case, so the casing of the input text does
            ' not matter.
            GetTimeframe(sDescription, enuCPeriodDescription.enuNiceCase, mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression, msParameters)
        End Set
    End Property

    ''' <summary>
    ''' Get or set the timeframe setting from NICE, beautified plain text specification.
    ''' </summary>
    Public Property DescriptionNiceCaseTL() As String
        Get
            Dim sProcName As String = String.Empty
            Try
                Return GetDescription(mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression, msParameters, enuCPeriodDescription.enuNiceCaseTL)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
        Set(ByVal sDescription As String)
            ' Translated text parses back only when TL produces the same string while GetTimeframe
            ' regenerates its candidates.
            GetTimeframe(sDescription, enuCPeriodDescription.enuNiceCaseTL, mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression, msParameters)
        End Set
    End Property

    ''' <summary>
    ''' Get or set the timeframe setting from NICE, readable plain text specification.
    ''' </summary>
    Public Property DescriptionTL() As String Implements IPeriod.DescriptionTL
        Get
            Dim sProcName As String = String.Empty
            Try
                Return GetDescription(mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression, msParameters, enuCPeriodDescription.enuRegularTL)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
        Set(ByVal sDescription As String)
            ' Parses text in the regular translated format; like the other setters, it writes all
            ' five fields ByRef.
            GetTimeframe(sDescription, enuCPeriodDescription.enuRegularTL, mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression, msParameters)
        End Set
    End Property

    ''' <summary>
    ''' Get or set the timeframe setting from NICE, short textual description.
    ''' </summary>
    Public Property ShortDescription() As String Implements IPeriod.ShortDescription
        Get
            Dim sProcName As String = String.Empty
            Try
                Return GetDescription(mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression, msParameters, enuCPeriodDescription.enuShort)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
        Set(ByVal sDescription As String)
            ' Parses short-format text. Calculated periods must use the comma layout that the
            ' untranslated short branch writes, since that is what GetTimeframe regenerates for
            ' comparison.
            GetTimeframe(sDescription, enuCPeriodDescription.enuShort, mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression, msParameters)
        End Set
    End Property

    ''' <summary>
    ''' Get or set the timeframe setting from NICE, short textual description.
    ''' </summary>
    Public Property ShortDescriptionTL() As String Implements IPeriod.ShortDescriptionTL
        Get
            Dim sProcName As String = String.Empty
            Try
                Return GetDescription(mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression, msParameters, enuCPeriodDescription.enuShortTL)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
        Set(ByVal sDescription As String)
            ' Parses translated short-format text through the same generate-and-compare matching.
            GetTimeframe(sDescription, enuCPeriodDescription.enuShortTL, mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression, msParameters)
        End Set
    End Property

    ''' <summary>
    ''' Get or set the timeframe setting from NICE, extremley short textual description.
    ''' </summary>
    Public Property XShortDescription() As String Implements IPeriod.XShortDescription
        Get
            Dim sProcName As String = String.Empty
            Try
                Return GetDescription(mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression, msParameters, enuCPeriodDescription.enuXShort)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
        Set(ByVal sDescription As String)
            ' Parses extra-short text such as "5 M" or "D" in the format's own one- or two-letter
            ' wording.
            GetTimeframe(sDescription, enuCPeriodDescription.enuXShort, mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression, msParameters)
        End Set
    End Property

    ''' <summary>
    ''' Get or set the timeframe setting from NICE, extremley short textual description.
    ''' </summary>
    Public Property XShortDescriptionTL() As String Implements IPeriod.XShortDescriptionTL
        Get
            Dim sProcName As String = String.Empty
            Try
                Return GetDescription(mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression, msParameters, enuCPeriodDescription.enuXShortTL)
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
                Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                                  "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                                  sProcName, False)
            End Try
        End Get
        Set(ByVal sDescription As String)
            ' Parses translated extra-short text through the same generate-and-compare matching.
            GetTimeframe(sDescription, enuCPeriodDescription.enuXShortTL, mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression, msParameters)
        End Set
    End Property

    Public Overrides Function ToString() As String
        Dim sProcName As String = String.Empty
        Try
            ' Uses the translated short format, so the text shown for a period depends on TL.
            Return ShortDescriptionTL
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' May set the period from a specified view-like description.
    ''' </summary>
    ''' <param name="sDescription">The fuzzy description.</param>
    ''' <remarks>
    ''' <para>This is mainly for correct period handling when setting
    ''' from a view or template. In such cases, we don't want the missing
    ''' compression factor per period to result in a different base timeframe of a set.
    ''' </para>
    ''' </remarks>
    Public Sub SetPCFromFuzzyDescription(ByVal sDescription As String)
        ' Runs the fuzzy parser first, then clamps the compression it produced: 0 or less becomes
        ' 1, a value above 1000 becomes 1000 for periodicities outside IsNonTimeBased, and any
        ' periodicity other than minutes gets 1. For example, "1500M" reads as 1500 minutes and is
        ' capped to 1000. Only periodicity and compression are written back, so the base fields
        ' keep what SetPCFromFuzzyDescriptionUnSafe set.
        Dim sProcName As String = String.Empty
        Try
            Dim nPeriodicity As enuPeriodicity, nCompression As Short

            Call SetPCFromFuzzyDescriptionUnSafe(sDescription)

            nPeriodicity = mnPeriodicity
            nCompression = mnCompression

            ' fix things
            If nCompression <= 0 Then nCompression = 1
            If Not IsNonTimeBased(nPeriodicity) AndAlso nCompression > 1000 Then nCompression = 1000
            If nPeriodicity <> enuPeriodicity.enuPeriodMinutes Then nCompression = 1

            mnPeriodicity = nPeriodicity
            mnCompression = nCompression
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Sub

    ''' <summary>
    ''' May set the period from a specified view-like description.
    ''' </summary>
    ''' <param name="sDescription">The fuzzy description.</param>
    ''' <remarks>
    ''' <para>This is mainly for correct period handling when setting
    ''' from a view or template. In such cases, we don't want the missing
    ''' compression factor per period to result in a different base timeframe of a set.
    ''' </para>
    ''' </remarks>
    Public Sub SetPCFromFuzzyDescriptionUnSafe(ByVal sDescription As String)
        ' Guesses the periodicity from marker letters near the start of the text, then reads a
        ' leading number as the compression. The tests run in a fixed order and only the first hit
        ' sets the periodicity, so D, W, MN, MO, Q and Y must come before the bare M, T, V and R
        ' checks. Those markers count only within the first four or five characters, while the
        ' chart-type names that follow may appear anywhere. "1 MN" is monthly because MN is found
        ' at position 3 before the M test runs.
        Dim sProcName As String = String.Empty
        Dim nCompression As Short
        Try
            Dim nPeriodicity As enuPeriodicity = enuPeriodicity.enuPeriodInvalid,
                nPos As Integer

            ' parse and extract our values
            nPos = InStr(sDescription, "D", CompareMethod.Text)
            ' InStr is 1-based and returns 0 when the marker is absent, so a range of 1 to 4 means
            ' the marker sits within the first four characters, as the "D" in "5 D" does.
            If nPos >= 1 And nPos <= 4 Then nPeriodicity = enuPeriodicity.enuPeriodDaily
            ' "ND" will not work, but this is not a problem in our case...
            nPos = InStr(sDescription, "W", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 AndAlso nPos <= 4 Then nPeriodicity = enuPeriodicity.enuPeriodWeekly
            nPos = InStr(sDescription, "MN", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 AndAlso nPos <= 4 Then nPeriodicity = enuPeriodicity.enuPeriodMonthly
            nPos = InStr(sDescription, "MO", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 AndAlso nPos <= 4 Then nPeriodicity = enuPeriodicity.enuPeriodMonthly
            nPos = InStr(sDescription, "Q", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 AndAlso nPos <= 4 Then nPeriodicity = enuPeriodicity.enuPeriodQuarterly
            nPos = InStr(sDescription, "Y", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 AndAlso nPos <= 4 Then nPeriodicity = enuPeriodicity.enuPeriodYearly
            nPos = InStr(sDescription, "M", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 AndAlso nPos <= 5 Then nPeriodicity = enuPeriodicity.enuPeriodMinutes
            nPos = InStr(sDescription, "T", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 AndAlso nPos <= 5 Then nPeriodicity = enuPeriodicity.enuPeriodTicks
            nPos = InStr(sDescription, "V", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 AndAlso nPos <= 5 Then nPeriodicity = enuPeriodicity.enuPeriodVolume
            nPos = InStr(sDescription, "R", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 AndAlso nPos <= 5 Then nPeriodicity = enuPeriodicity.enuPeriodRange

            nPos = InStr(sDescription, "3L", CompareMethod.Text)
            ' Three-line break must start within the first three characters, as "3LPB" does.
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 AndAlso nPos <= 3 Then nPeriodicity = enuPeriodicity.enuPeriodThreeLineBreak
            nPos = InStr(sDescription, "RK", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 Then nPeriodicity = enuPeriodicity.enuPeriodRenko
            nPos = InStr(sDescription, "RENKO", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 Then nPeriodicity = enuPeriodicity.enuPeriodRenko
            nPos = InStr(sDescription, "HA", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 Then nPeriodicity = enuPeriodicity.enuPeriodHeikinAshi
            nPos = InStr(sDescription, "HeikinAshi", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 Then nPeriodicity = enuPeriodicity.enuPeriodHeikinAshi
            nPos = InStr(sDescription, "Point&Figure", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 Then nPeriodicity = enuPeriodicity.enuPeriodPointAndFigure
            nPos = InStr(sDescription, "P&F", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 Then nPeriodicity = enuPeriodicity.enuPeriodPointAndFigure
            nPos = InStr(sDescription, "PF", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 Then nPeriodicity = enuPeriodicity.enuPeriodPointAndFigure
            nPos = InStr(sDescription, "KG", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 Then nPeriodicity = enuPeriodicity.enuPeriodKagi
            nPos = InStr(sDescription, "KAGI", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 Then nPeriodicity = enuPeriodicity.enuPeriodKagi

            nPos = InStr(sDescription, "PF", CompareMethod.Text)
            If nPeriodicity = enuPeriodicity.enuPeriodInvalid AndAlso nPos >= 1 Then nPeriodicity = enuPeriodicity.enuPeriodPointAndFigure

            ' Same longest-numeric-prefix rule as GetTimeframe: "15 M" gives 15. Without a number
            ' the compression stays 0 and is raised to 1 below.
            If IsNumeric(Left$(sDescription, 1)) Then nCompression = CShort(Left$(sDescription, 1))
            If IsNumeric(Left$(sDescription, 2)) Then nCompression = CShort(Left$(sDescription, 2))
            If IsNumeric(Left$(sDescription, 3)) Then nCompression = CShort(Left$(sDescription, 3))
            If IsNumeric(Left$(sDescription, 4)) Then nCompression = CShort(Left$(sDescription, 4))
            If IsNumeric(Left$(sDescription, 5)) Then nCompression = CShort(Left$(sDescription, 5))
            If nCompression <= 0 Then nCompression = 1

            ' fix things
            If nPeriodicity <> enuPeriodicity.enuPeriodMinutes Then nCompression = 1

            ' Every periodicity except minutes ends up with compression 1, so "3 D" becomes daily
            ' with compression 1. The period is then made its own base as well.
            mnPeriodicity = nPeriodicity
            mnCompression = nCompression

            ' fix base timeframe
            mnBasePeriodicity = nPeriodicity
            mnBaseCompression = nCompression
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Sub

    Public Function Key() As String
        Dim sProcName As String = String.Empty
        Try
            ' Built from all five fields, so periods that are equal under Compare can still have
            ' different keys.
            Return MakeKey(mnPeriodicity, mnCompression, mnBasePeriodicity, mnBaseCompression, msParameters)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    Public Function MakeKey(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short, ByVal nBasePeriodicity As enuPeriodicity, ByVal nBaseCompression As Short, ByVal sParameters As String) As String
        Dim sProcName As String = String.Empty
        Try
            ' Joins the fields with underscores: periodicity and compression padded to three
            ' digits, the base values unpadded, then the parameter string, or nothing for Nothing.
            ' Periodicity value 5, compression 15, base 5 and 15 with no parameters give
            ' "005_015_5_15_". Packed compressions such as 8197 exceed the padding and print in
            ' full.
            Return Format$(CInt(nPeriodicity), "000") & "_" & _
                    Format$(CInt(nCompression), "000") & "_" & _
                    Format$(CInt(nBasePeriodicity), "0") & "_" & _
                    Format$(CInt(nBaseCompression), "0") & "_" & _
                    TIIf(sParameters Is Nothing, "", sParameters)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Return a prefix for the field/column label for the passed timeframe.
    ''' </summary>
    ''' <param name="nPeriodicity">The base timeframe to consider.</param>
    ''' <param name="nCompression">The compression factor to consider.</param>
    ''' <returns>The column label prefix.</returns>
    ''' <remarks>Deprecated; use CPeriod.FieldPrefix() instead.</remarks>
    Public Function FieldPrefixVB60(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String
        Dim sProcName As String = String.Empty
        Try
            ' Instance wrapper over the shared FieldPrefix. A ComClass exposes only instance
            ' members to COM clients.
            Return FieldPrefix(nPeriodicity, nCompression)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Return a prefix for the field/column label for the passed timeframe.
    ''' </summary>
    ''' <returns>The column label prefix.</returns>
    Public Function FieldPrefix() As String
        Dim sProcName As String = String.Empty
        Try
            ' Prefix for this instance's own periodicity and compression.
            Return FieldPrefix(mnPeriodicity, mnCompression)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Return a prefix for the field/column label for the passed timeframe.
    ''' </summary>
    ''' <param name="nPeriodicity">The base timeframe to consider.</param>
    ''' <param name="nCompression">The compression factor to consider.</param>
    ''' <returns>The column label prefix.</returns>
    Public Shared Function FieldPrefix(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As String
        Dim sProcName As String = String.Empty
        Try
            Dim sPrefix As String = ""
            ' One lower-case letter per periodicity, then the compression when it is above 1 or
            ' the period is intraday, then an underscore. Weekly 3 gives "w3_", daily 1 gives "d_"
            ' and minutes 1 gives "m1_". DeductPrefix reverses this. A periodicity not listed,
            ' such as Kagi, gets no letter, so compression 1 yields just "_".
            Select Case nPeriodicity
                Case enuPeriodicity.enuPeriodYearly
                    sPrefix = "y"
                Case enuPeriodicity.enuPeriodQuarterly
                    sPrefix = "q"
                Case enuPeriodicity.enuPeriodMonthly
                    ' "m" already marks minutes, so monthly uses "o"; DeductPrefix maps the
                    ' letters back the same way.
                    sPrefix = "o"
                Case enuPeriodicity.enuPeriodWeekly
                    sPrefix = "w"
                Case enuPeriodicity.enuPeriodDaily
                    sPrefix = "d"
                Case enuPeriodicity.enuPeriodMinutes
                    sPrefix = "m"
                Case enuPeriodicity.enuPeriodTicks
                    sPrefix = "t"
                Case enuPeriodicity.enuPeriodVolume
                    sPrefix = "s"
                Case enuPeriodicity.enuPeriodRange
                    sPrefix = "r"
                Case enuPeriodicity.enuPeriodThreeLineBreak
                    sPrefix = "p"
                Case enuPeriodicity.enuPeriodRenko
                    sPrefix = "e"
                Case enuPeriodicity.enuPeriodPointAndFigure
                    sPrefix = "x"
                Case enuPeriodicity.enuPeriodHeikinAshi
                    sPrefix = "h"
            End Select
            ' Format$ writes the compression unpadded, which is why DeductPrefix accepts one to
            ' three digits.
            If nCompression > 1 OrElse IsIntradayPeriodicity(nPeriodicity) Then
                sPrefix &= Format$(nCompression)
            End If
            sPrefix &= "_"
            Return sPrefix
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Deduce the prefixes from a column/field label.
    ''' </summary>
    ''' <param name="sFieldName">The column/field name to analyze.</param>
    ''' <param name="nPeriodicity">The timeframe's <see cref="enuPeriodicity">periodicity</see>.</param>
    ''' <param name="nCompression">The timeframe's compression.</param>
    ''' <param name="sCleanFieldName">Tne field name after stripping off all prefixes.</param>
    ''' <returns><c>True</c> if a prefix could be found, <c>False</c> otherwise.</returns>
    ''' <remarks>Deprecated; use CPeriod.DeductPrefix() instead.</remarks>
    Public Function DeductPrefixVB60(ByVal sFieldName As String, ByRef nPeriodicity As enuPeriodicity, ByRef nCompression As Short, ByRef sCleanFieldName As String) As Boolean
        Dim sProcName As String = String.Empty
        Try
            ' Instance wrapper over the shared DeductPrefix, for COM clients.
            Return DeductPrefix(sFieldName, nPeriodicity, nCompression, sCleanFieldName)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Deduce the prefixes from a column/field label.
    ''' </summary>
    ''' <param name="sFieldName">The column/field name to analyze.</param>
    ''' <param name="nPeriodicity">The timeframe's <see cref="enuPeriodicity">periodicity</see>.</param>
    ''' <param name="nCompression">The timeframe's compression.</param>
    ''' <param name="sCleanFieldName">Tne field name after stripping off all prefixes.</param>
    ''' <returns><c>True</c> if a prefix could be found, <c>False</c> otherwise.</returns>
    Public Shared Function DeductPrefix(ByVal sFieldName As String, ByRef nPeriodicity As enuPeriodicity, ByRef nCompression As Short, ByRef sCleanFieldName As String) As Boolean
        Dim sProcName As String = String.Empty
        Try
            ' Reads a prefix written by FieldPrefix: the first letter selects the periodicity, up
            ' to three digits after it give the compression, and the prefix counts only if an
            ' underscore follows. "m15_Close" gives minutes, 15 and "Close"; "d_Close" gives
            ' daily, 1 and "Close". Names shorter than three characters return False with the
            ' clean name set, leaving periodicity and compression untouched.
            If Len(sFieldName) < 3 Then
                ' no prefix -> clean name = column description
                sCleanFieldName = sFieldName
                Return False
            End If

            Dim nLen As Integer, bPre As Boolean = False
            Dim sChar As String = LCase$(Left$(sFieldName, 1))

            nCompression = 1

            Select Case sChar
                Case "y"
                    nPeriodicity = enuPeriodicity.enuPeriodYearly
                    bPre = True
                Case "q"
                    nPeriodicity = enuPeriodicity.enuPeriodQuarterly
                    bPre = True
                Case "o"
                    nPeriodicity = enuPeriodicity.enuPeriodMonthly
                    bPre = True
                Case "w"
                    nPeriodicity = enuPeriodicity.enuPeriodWeekly
                    bPre = True
                Case "d"
                    nPeriodicity = enuPeriodicity.enuPeriodDaily
                    bPre = True
                Case "m"
                    nPeriodicity = enuPeriodicity.enuPeriodMinutes
                    bPre = True
                Case "t"
                    nPeriodicity = enuPeriodicity.enuPeriodTicks
                    bPre = True
                Case "s"
                    nPeriodicity = enuPeriodicity.enuPeriodVolume
                    bPre = True
                Case "r"
                    nPeriodicity = enuPeriodicity.enuPeriodRange
                    bPre = True
                Case "p"
                    nPeriodicity = enuPeriodicity.enuPeriodThreeLineBreak
                    bPre = True
                Case "e"
                    nPeriodicity = enuPeriodicity.enuPeriodRenko
                    bPre = True
                Case "x"
                    nPeriodicity = enuPeriodicity.enuPeriodPointAndFigure
                    bPre = True
                Case "h"
                    nPeriodicity = enuPeriodicity.enuPeriodHeikinAshi
                    bPre = True
            End Select

            ' Tries three digits, then two, then one. IsNumeric rejects digits followed by an
            ' underscore or a letter, so "m15_" fails the three-character test and is read by the
            ' two-character one. The clean name is whatever follows the prefix length assumed in
            ' each branch.
            If IsNumeric(Mid$(sFieldName, 2, 3)) Then
                nCompression = CShort(Mid$(sFieldName, 2, 3))
                nLen = Len(sFieldName) - 5
                If nLen > 0 Then
                    sCleanFieldName = Right$(sFieldName, nLen)
                    bPre = Mid$(sFieldName, 5, 1) = "_"
                End If
            ElseIf IsNumeric(Mid$(sFieldName, 2, 2)) Then
                nCompression = CShort(Mid$(sFieldName, 2, 2))
                nLen = Len(sFieldName) - 4
                If nLen > 0 Then
                    sCleanFieldName = Right$(sFieldName, nLen)
                    bPre = Mid$(sFieldName, 4, 1) = "_"
                End If
            ElseIf IsNumeric(Mid$(sFieldName, 2, 1)) Then
                nCompression = CShort(Mid$(sFieldName, 2, 1))
                nLen = Len(sFieldName) - 3
                If nLen > 0 Then
                    sCleanFieldName = Right$(sFieldName, nLen)
                    bPre = Mid$(sFieldName, 3, 1) = "_"
                End If
            Else
                nCompression = 1
                nLen = Len(sFieldName) - 2
                If nLen > 0 Then
                    sCleanFieldName = Right$(sFieldName, nLen)
                    bPre = Mid$(sFieldName, 2, 1) = "_"
                End If
            End If

            ' Without a valid prefix, the outputs become ticks with compression 0 and the whole
            ' name, and the result is False.
            If Not bPre Then
                nPeriodicity = enuPeriodicity.enuPeriodTicks
                nCompression = 0
                sCleanFieldName = sFieldName
            End If
            Return bPre
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    Public Shared Function BuildPeriodParamsString(ByVal fValue As Single, ByVal nUnit As enuPriceUnit, ByVal nATRPeriods As Integer, ByVal fUserParam1 As Single, ByVal bUpdateOnTicks As Boolean) As String
        Dim sProcName As String = String.Empty
        Try
            ' Writes the five parameters in the order value | unit | averaging periods | user
            ' parameter | update flag. Numbers are formatted by NumericToUS and the flag is
            ' written as 1 or 0. ParsePeriodParams reads fields by position, so a new field can
            ' only be appended at the end without shifting the existing ones.
            Return NumericToUS(fValue) & _
                   "|" & CStr(nUnit) & _
                   "|" & NumericToUS(nATRPeriods) & _
                   "|" & NumericToUS(fUserParam1) & _
                   "|" & NumericToUS(TIIf(bUpdateOnTicks, 1, 0))
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Codes compression (in case of calculated timeframes).
    ''' </summary>
    ''' <param name="nParamUnit">The price unit.</param>
    ''' <param name="fParamValue">The Parameter value.</param>
    ''' <returns>The compound code to be used in the compression field
    ''' of <see cref="CPeriod">PeriodCls</see>.</returns>
    Public Shared Function CodeCompression(ByVal nParamUnit As enuPriceUnit, ByVal fParamValue As Single) As Short
        Dim sProcName As String = String.Empty
        Try
            ' Packs the price unit at bit 13 and above and the parameter value in tenths below it:
            ' a unit value of 1 with 2.5 gives (1 << 13) + 25 = 8217. On decoding, the 13 low bits
            ' are read as signed, so values up to 409.5 come back unchanged.
            Return (nParamUnit << 13) + CShort(fParamValue / 0.1)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Codes compression from a base timeframe specification for compound timeframes VB6 version.
    ''' </summary>
    ''' <param name="nBasePeriodicity">the base timeframes periodicity.</param>
    ''' <param name="nBaseCompression">The base timeframes compression.</param>
    ''' <returns>The code ot be use in the compression field.</returns>
    Public Function CodeCompressionFromBaseTimeframeVB6(ByVal nBasePeriodicity As enuPeriodicity, ByVal nBaseCompression As Short) As Short
        Dim sProcName As String = String.Empty
        Try
            ' Instance wrapper for COM callers over the base-timeframe overload of
            ' CodeCompression.
            Return CodeCompression(nBasePeriodicity, nBaseCompression)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Codes compression from a base timeframe specification for compound timeframes.
    ''' </summary>
    ''' <param name="nBasePeriodicity">the base timeframes periodicity (formerly <c>cpTimeFrame</c>.</param>
    ''' <param name="nBaseCompression">The base timeframes number of base periods (formerly <c>nBasePeriodCount</c>.</param>
    ''' <returns>The code ot be use in the compression field.</returns>
    Public Shared Function CodeCompression(ByVal nBasePeriodicity As enuPeriodicity, ByVal nBaseCompression As Short) As Short
        Dim sProcName As String = String.Empty
        Try
            ' Packs the base periodicity at bit 12 and above and its compression in the low 12
            ' bits: periodicity value 2 with compression 5 gives (2 << 12) + 5 = 8197.
            ' DecodeCompression recovers both as long as the compression stays within the signed
            ' 12-bit range, up to 2047.
            Return (nBasePeriodicity << 12) + nBaseCompression
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Decode compression (in case of calculated timeframes).
    ''' </summary>
    ''' <param name="nCompression">The compound compression code.</param>
    ''' <param name="nParamUnit">The price unit.</param>
    ''' <param name="fParamValue">The Parameter value.</param>
    ''' <returns><c>True</c> if successfully retrieved parameters, <c>False</c> otherwise.</returns>
    Public Shared Function DecodeCompression(ByVal nCompression As Short, ByRef nParamUnit As enuPriceUnit, ByRef fParamValue As Single) As Boolean
        Dim sProcName As String = String.Empty
        Try
            ' An arithmetic shift right by 13 leaves the unit. Shifting the Short left by 3 drops
            ' those bits, and shifting back restores the tenths with their sign, so 8217 gives
            ' unit 1 and 25 * 0.1 = 2.5.
            nParamUnit = CType(nCompression >> 13, enuPriceUnit)
            fParamValue = CShort((nCompression << 3) >> 3) * 0.1
            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Decode compression to get compound base timeframe specification.
    ''' </summary>
    ''' <param name="nCompression">the compression code.</param>
    ''' <param name="nBasePeriodicity">the base timeframes periodicity.</param>
    ''' <param name="nBaseCompression">The base timeframes number of base periods.</param>
    ''' <returns><c>True</c> if base timeframes were successfully retrieved.</returns>
    Public Shared Function DecodeCompression(ByVal nCompression As Short, ByRef nBasePeriodicity As enuPeriodicity, ByRef nBaseCompression As Short) As Boolean
        Dim sProcName As String = String.Empty
        Try
            ' Same scheme with the split at bit 12: 8197 >> 12 gives 2, and (8197 << 4) >> 4 on
            ' the Short gives 5.
            nBasePeriodicity = CType(nCompression >> 12, enuPeriodicity)
            nBaseCompression = CShort((nCompression << 4) >> 4)
            Return True
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Parse the parameters out of a parameter string.
    ''' </summary>
    ''' <param name="sParams">The string of building parameters.</param>
    ''' <param name="nParamType">The type of the first parameter.</param>
    ''' <param name="fParamValue">The value of the first parameter.</param>
    ''' <param name="nATRPeriods">The number of periods to be used in average calculations.</param>
    ''' <param name="fUserParam1"><u>Eventually</u> available user parameter of the chart type.</param>
    ''' <param name="bUpdateOnTicks">Indictaes if an intermediate, incomplete bar should be used as a preview on the next incoming bar.</param>
    Public Shared Sub ParsePeriodParams( _
            ByVal sParams As String, _
            ByRef nParamType As enuPriceUnit, ByRef fParamValue As Single, _
            ByRef nATRPeriods As Integer, ByRef fUserParam1 As Single, _
            ByRef bUpdateOnTicks As Boolean _
        )
        Dim sProcName As String = String.Empty
        Try
            Dim ss() As String

            ' Splits on "|" and reads fields by position. Missing trailing fields keep the
            ' defaults set first: no unit, zero periods and user value, and update on ticks. Unit
            ' and averaging periods are read only when at least three fields exist, so "2.5|1"
            ' reads just the value. An empty string after trimming raises an ApplicationException.
            sParams = sParams.Trim

            If sParams Is Nothing OrElse sParams = String.Empty Then
                Throw New ApplicationException("No parameters specified for calculated period.")
            End If

            ss = sParams.Split(CChar("|"))

            ' StringToDecimalUS and StringToIntegerUS are the readers paired with the NumericToUS
            ' output of BuildPeriodParamsString.
            fParamValue = CSng(StringToDecimalUS(ss(0)))
            nParamType = enuPriceUnit.enuPriceUnitNone
            nATRPeriods = 0
            fUserParam1 = 0
            bUpdateOnTicks = True
            If ss.Length >= 3 Then
                nParamType = CType(StringToIntegerUS(ss(1)), enuPriceUnit)
                nATRPeriods = StringToIntegerUS(ss(2))
                If ss.Length >= 4 Then
                    fUserParam1 = CSng(StringToDecimalUS(ss(3)))
                    If ss.Length >= 5 Then _
                        bUpdateOnTicks = StringToIntegerUS(ss(4)) <> 0
                End If
            End If
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Sub

#Region "Semi deprecated Methods"
    ''' <summary>
    ''' Checks if the opetimeframe has calculated bars besides the base data. Such periodicities are not
    '''  considered being base periodicities.
    ''' </summary>
    ''' <param name="nPeriodicity">The periodicity to check.</param>
    ''' <returns><c>True</c> if period is considered to be a calculated, altered timeframe.</returns>
    ''' <remarks>
    ''' Deprecated. Use CPeriod class directly and set for all periods only once in each function call instead.
    ''' If you call this more than a few times, you'd better use this code directly.
    ''' </remarks>
    <Obsolete("Use static period of CPeriod directly. This method is only used from VB60!")> _
    Public Function IsNonTimeBasedVB60(ByVal nPeriodicity As enuPeriodicity) As Boolean
        Dim sProcName As String = String.Empty
        Try
            ' Instance forwarder to the shared IsNonTimeBased, for COM callers.
            Return IsNonTimeBased(nPeriodicity)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    '''  Checks if the period has calculated bars.
    ''' </summary>
    ''' <param name="nPeriodicity">The periodicity to check.</param>
    ''' <returns><c>True</c> if period is a calculated, altered timeframe.</returns>
    ''' <remarks>
    ''' Deprecated. Use CPeriod class directly and set for all periods only once in each function call instead.
    ''' If you call this more than a few times, you'd better use this code directly.
    ''' </remarks>
    <Obsolete("Use static period of CPeriod directly. This method is only used from VB60!")> _
    Public Function IsCalculatedVB60(ByVal nPeriodicity As enuPeriodicity) As Boolean
        Dim sProcName As String = String.Empty
        Try
            ' Instance forwarder to the shared IsCalculated, for COM callers.
            Return IsCalculated(nPeriodicity)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns <c>True</c> for intraday type base periods.
    ''' </summary>
    ''' <param name="nPeriodicity">The full period containing the periodicity/compression specs.</param>
    ''' <returns><c>true</c> if period is intraday, <c>false</c> otherwise.</returns>
    ''' <remarks>Deprecated.</remarks>
    <Obsolete("Use static period of CPeriod directly. This method is only used from VB60!")> _
    Public Function IsIntradayPeriodicityVB60(ByVal nPeriodicity As enuPeriodicity) As Boolean
        Dim sProcName As String = String.Empty
        Try
            ' Instance forwarder to the shared IsIntradayPeriodicity, for COM callers.
            Return IsIntradayPeriodicity(nPeriodicity)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Function

#End Region

#Region "Test"
    Public Sub Test(ByRef nNumTests As Integer, ByRef nNumFailed As Integer)
        Dim sProcName As String = String.Empty
        Try
            ' Runs the round-trip check for twelve periodicities and adds to the caller's running
            ' counters without resetting them.
            Call TestPC(enuPeriodicity.enuPeriodInvalid, nNumTests, nNumFailed)
            Call TestPC(enuPeriodicity.enuPeriodTicks, nNumTests, nNumFailed)
            Call TestPC(enuPeriodicity.enuPeriodVolume, nNumTests, nNumFailed)
            Call TestPC(enuPeriodicity.enuPeriodRange, nNumTests, nNumFailed)
            Call TestPC(enuPeriodicity.enuPeriodThreeLineBreak, nNumTests, nNumFailed)
            Call TestPC(enuPeriodicity.enuPeriodMinutes, nNumTests, nNumFailed)
            Call TestPC(enuPeriodicity.enuPeriodDaily, nNumTests, nNumFailed)
            Call TestPC(enuPeriodicity.enuPeriodWeekly, nNumTests, nNumFailed)
            Call TestPC(enuPeriodicity.enuPeriodMonthly, nNumTests, nNumFailed)
            Call TestPC(enuPeriodicity.enuPeriodQuarterly, nNumTests, nNumFailed)
            Call TestPC(enuPeriodicity.enuPeriodYearly, nNumTests, nNumFailed)
            Call TestPC(enuPeriodicity.enuPeriodAll, nNumTests, nNumFailed)
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers, sProcName)
            Call LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & _
                                                              "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & _
                                                              sProcName, False)
        End Try
    End Sub
    Private Shared Sub TestPC(ByVal nPeriodicity As enuPeriodicity, ByRef nNumTests As Integer, ByRef nNumFailed As Integer)
        Dim i As Short, enText As enuCPeriodDescription

        ' For every format value from enuRegular to 7 and compressions 1 to 15, describes the
        ' period, then parses it back. A combination fails when the periodicity differs or, except
        ' for Invalid and All, the compression differs. nNumTests grows once per periodicity,
        ' while nNumFailed can grow once per combination.
        nNumTests += 1
        For enText = enuCPeriodDescription.enuRegular To CType(7, enuCPeriodDescription)
            For i = 1 To 15
                Dim sDescription As String = GetDescription(nPeriodicity, i, enText)
                Dim nPCtmp As enuPeriodicity = enuPeriodicity.enuPeriodInvalid, nCMPtmp As Short = -5
                ' Passing lower-cased text checks that parsing ignores case; the base and
                ' parameter outputs are discarded.
                GetTimeframe(LCase$(sDescription), enText, nPCtmp, nCMPtmp, Nothing, Nothing, Nothing)
                If Not (nPeriodicity = nPCtmp And (i = nCMPtmp _
                                                   Or nPeriodicity = enuPeriodicity.enuPeriodInvalid _
                                                   Or nPeriodicity = enuPeriodicity.enuPeriodAll)) Then
                    nNumFailed += 1
                End If
            Next i
        Next enText
    End Sub

    Private Shared Function LimitCompression(ByVal nPeriodicity As enuPeriodicity, ByVal nCompression As Short) As Short
        ' VB Select Case does not fall through, so the empty cases return the compression
        ' unchanged. Only weekly resets a value above 15 to 1, and periodicities not listed, such
        ' as monthly or yearly, always get 1. So weekly 20 gives 1 while daily 20 stays 20.
        Select Case nPeriodicity
            Case enuPeriodicity.enuPeriodTicks
            Case enuPeriodicity.enuPeriodMinutes
            Case enuPeriodicity.enuPeriodVolume
            Case enuPeriodicity.enuPeriodRange
            Case enuPeriodicity.enuPeriodThreeLineBreak
            Case enuPeriodicity.enuPeriodRenko
            Case enuPeriodicity.enuPeriodKagi
            Case enuPeriodicity.enuPeriodPointAndFigure
            Case enuPeriodicity.enuPeriodHeikinAshi
            Case enuPeriodicity.enuPeriodDaily
            Case enuPeriodicity.enuPeriodWeekly
                If nCompression > 15 Then nCompression = 1
            Case Else
                nCompression = 1
        End Select
        Return nCompression
    End Function
#End Region

#Region "Helper Methods"
    ''' <summary>
    ''' Parses a full textual description and extracts any Parameters and Base Datas.
    ''' </summary>
    ''' <param name="sDescription">The input description to parse.</param>
    ''' <param name="sMainDescription">The extracted main description.</param>
    ''' <param name="sBaseDescription">The extraced base description.</param>
    ''' <param name="sParameters">The found Parameters.</param>
    ''' <param name="nParamUnit">The price/PV unit.</param>
    ''' <param name="fParamValue">The calculative value.</param>
    Private Shared Sub ParseTimeframe(ByVal sDescription As String, _
                                      ByRef sMainDescription As String, _
                                      ByRef sBaseDescription As String, _
                                      ByRef sParameters As String, _
                                      ByRef nParamUnit As enuPriceUnit, _
                                      ByRef fParamValue As Single)
        ' Splits description text into a main part, a base part and a parameter string. With a
        ' dash and a slash, the text after the dash is split on "/" and ":" into value plus unit,
        ' base, and the T/B marker. With a dash only, main and base are the text before and after
        ' it. Without a dash, both are the whole text and no parameters are written. The results
        ' feed GetTimeframe's comparisons, so this layout must follow GetDescription's.
        Dim sDesc As String, nPos As Integer, nPos1 As Integer, nPos2 As Integer
        ' Averaging period count used when the text names no ATR count; it is written into the
        ' parameters for any parsed value.
        Dim nATRPeriods As Integer = 14
        ' Next are User/Custom parameters...
        Dim fR As Single
        ' Last is whether or not running bars are used
        Dim bUseChanging As Boolean = True

        ' Two cases:
        '   1.) Main description needs parsing
        '   2.) Main description can simply be passed on, but base should be checked for parameters
        nPos = sDescription.IndexOf("-")
        Dim arr As String()
        Dim mainDescr As String
        ' nPos > 0 means a dash at the very start of the text is not treated as a separator.
        If nPos > 0 Then
            If sDescription.Contains("/") Then
                '   1.) Main description needs parsing
                arr = sDescription.Substring(nPos + 1).Trim.Split("/:".ToCharArray)
                mainDescr = arr(0)
                sMainDescription = sDescription.Substring(0, nPos).Trim & " - " & mainDescr
                If arr.Length > 1 Then
                    sBaseDescription = arr(1)
                    If arr.Length > 2 Then
                        ' Only an exact "T" (trimmed, in any case) keeps update on ticks; any
                        ' other marker clears it, and a missing marker leaves the default True.
                        bUseChanging = arr(2).Trim.ToUpper = "T"
                    End If
                Else
                    ' With no base part after the value, the base text becomes the placeholder
                    ' "NA".
                    sBaseDescription = "NA"
                End If

                nPos = 0
                ' Collects the number up to the first "%", letter or whitespace, so "10%" yields
                ' "10" and stops at the percent sign.
                While nPos < mainDescr.Length AndAlso mainDescr(nPos) <> "%"c _
                        AndAlso Not Char.IsLetter(mainDescr(nPos)) _
                        AndAlso Not Char.IsWhiteSpace(mainDescr(nPos))
                    sDesc &= mainDescr(nPos)
                    nPos += 1
                End While

                If nPos < mainDescr.Length Then
                    Select Case mainDescr(nPos)
                        ' P or S, marking points or shares, are both stored as no unit.
                        Case "P"c, "p"c, "S"c, "s"c
                            nParamUnit = enuPriceUnit.enuPriceUnitNone
                            nPos += 1
                        ' ATR-style units read the period count between the parentheses, so
                        ' "A(14)" gives 14. nPos moves to the closing parenthesis so that the
                        ' search for R starts after it.
                        Case "A"c, "a"c
                            nParamUnit = enuPriceUnit.enuPriceUnitATR
                            nPos1 = mainDescr.IndexOf("(", nPos + 1)
                            nPos2 = mainDescr.IndexOf(")", nPos1 + 1)
                            nATRPeriods = CInt(mainDescr.Substring(nPos1 + 1, nPos2 - nPos1 - 1))
                            nPos = nPos2
                        Case "%"c
                            nParamUnit = enuPriceUnit.enuPriceUnitPercent
                            nPos += 1
                        Case Else
                            nParamUnit = enuPriceUnit.enuPriceUnitNone
                            nPos += 1
                    End Select
                Else
                    ' Reaching the end without a unit character discards the number, so a bare
                    ' "10" after the dash produces no parameters.
                    sDesc = String.Empty
                End If

                If sDesc IsNot Nothing AndAlso sDesc.Length > 0 AndAlso IsNumeric(sDesc) Then
                    fParamValue = CSng(sDesc)


                    ' An R value after ";" is optional. One letter after the semicolon is skipped,
                    ' so "2A(14);R1.5" gives an R of 1.5.
                    nPos1 = mainDescr.IndexOf(";", nPos)
                    If nPos1 >= nPos Then
                        ' extract R
                        ' remove ';' and possibly 'R'
                        nPos1 += 1
                        If Char.IsLetter(mainDescr(nPos1)) Then nPos1 += 1
                        fR = CSng(mainDescr.Substring(nPos1))
                    Else
                        fR = 0
                    End If

                    ' The averaging count keeps its default of 14 for units other than ATR, and
                    ' the T/B marker becomes the update flag.
                    sParameters = BuildPeriodParamsString(fParamValue, nParamUnit, nATRPeriods, fR, bUseChanging)
                Else
                    ' clear
                    sParameters = ""
                End If
            Else
                ' 2.) Main description can simply be passed on, but base should be checked for parameters
                sMainDescription = sDescription.Substring(0, nPos).Trim
                ' "HEIKINASHI - DAILY" gives main "HEIKINASHI" and base "DAILY".
                sBaseDescription = sDescription.Substring(nPos + 1).Trim
                nPos = 0
                nParamUnit = enuPriceUnit.enuPriceUnitNone
                ' The value scan covers the whole text: a leading non-digit is skipped and, when
                ' it is "A" or "%", it sets the unit. Other characters up to the next letter or
                ' space form the value. For "HEIKINASHI - DAILY" the scan stops at once and the
                ' parameters are cleared.
                If Not Char.IsDigit(sDescription(0)) Then
                    nPos += 1
                    Select Case sDescription(0)
                        Case "A"c, "a"c
                            nParamUnit = enuPriceUnit.enuPriceUnitATR
                        Case "%"c
                            nParamUnit = enuPriceUnit.enuPriceUnitPercent
                    End Select
                End If
                ' Extract parameter value
                While nPos < sDescription.Length AndAlso Not Char.IsLetter(sDescription(nPos)) _
                        AndAlso Not Char.IsWhiteSpace(sDescription(nPos))
                    sDesc &= sDescription(nPos)
                    nPos += 1
                End While
                If sDesc IsNot Nothing AndAlso sDesc.Length > 0 AndAlso IsNumeric(sDesc) Then
                    fParamValue = CSng(sDesc)

                    ' Parameters built on this path have no averaging periods and no R value, and
                    ' they always update on ticks.
                    sParameters = BuildPeriodParamsString(fParamValue, nParamUnit, 0, 0, True)
                Else
                    sParameters = ""
                End If
            End If
        Else
            sMainDescription = sDescription
            sBaseDescription = sDescription
            mainDescr = ""
        End If
    End Sub

#End Region

End Class
