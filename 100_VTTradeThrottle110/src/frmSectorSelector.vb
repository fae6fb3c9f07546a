' Validates the ten sector panels of a throttle settings form. It overrides the base form's
' ValidateCustomData, so the caller gets a Boolean result plus a reason in the ByRef message.
' Sectors are checked in order, each in the same sequence. First, the allocation box chosen by the
' Max % of Equity option must hold a non-negative number, and a value above zero marks the sector
' active. An active sector then needs an ETF list matching its selection mode, an indicator
' formula that CPrivoTraMethodBase.ParseIndicatorFormula accepts, an optional positive Max ETFs
' count, and settings its own throttle control's ValidateData accepts. The first failure returns
' False at once; exceptions that pass the FilterNativeException filter are logged with native
' details and also return False.
Imports VelnoMex
Imports ZenveLor.modOTError
Imports ZenveLor.modVTGlobals
Imports ZenveLor.modGlobals
Imports VTProcess110.modDataBase
Imports VTProcess110.modVTControls
Imports VTProcess110.modAPIFunctions
Imports VTProcess110.cOptStrategyRuleBase
Imports VTTradePlanEngine110.modConfig

Imports C1.Win.C1TrueDBGrid
Imports VelnoMex.modStatus
Imports VelnoMex.modCustomThrottles
Imports VelnoMex.modFileAccess
Imports ZenveLor.modLegacyFunctions
Imports VTProcess110.cOptionsTrade
Imports VTProcess110.cStockQuote
Imports VTProcess110
Imports System.Data.SqlClient
Imports ZenveLor.Interfaces
Imports VTProcess110.modDeltaVals
Imports ZenveLor
Imports VTTradePlanEngine110
Imports SyvaNo
Imports SyvaNo.Options
Imports System.Runtime.InteropServices

Partial Public Class frmSectorSelector
    Inherits VelnoMex.frmThrottleBase

    'validate custom data
    Public Overrides Function ValidateCustomData(ByRef sErrorMsg As String) As Boolean

        ' FilterNativeException fills this inside the Catch filter. It stays empty unless that
        ' filter writes to it.
        Dim sNativeError As String = String.Empty
        ' Validation failures leave through Exit Function and never reach the Catch; only a thrown
        ' exception can. Even then it is caught only if FilterNativeException returns True in the
        ' When clause. If the filter returns False, the exception is not caught here and reaches
        ' the caller of ValidateCustomData, with sErrorMsg left as it was when the exception was
        ' thrown.
        Try
            ' Its False start value is never read, because Sector 1's allocation block below
            ' either exits or assigns it before the first If bIsGroupActive.
            Dim bIsGroupActive As Boolean = False

            ' Cleared so text left from an earlier call does not carry over. Every failure below
            ' overwrites it with a new message.
            sErrorMsg = ""

            'validate Sector 1
            If optGroup1_MaxEquity.Checked Then
                ' An empty box fails IsNumeric, so even an unused sector must hold a number here.
                ' To turn a sector off, enter 0 rather than clearing the field.
                If Not IsNumeric(txtGroup1_MaxBP.Text) Then
                    ' Reached when the Max % of Equity option is chosen and the box holds text
                    ' such as "abc" or nothing at all. The % of Available Equity box is not looked
                    ' at in this branch, so its contents play no part in this sector's result.
                    sErrorMsg = "Sector 1: Max % of Equity needs to be a numeric value!"
                    ' Assigning to the function name sets the return value, and Exit Function
                    ' returns it at once. Every failure below follows this pattern, so the first
                    ' problem found ends the check and later fields and sectors are never
                    ' examined.
                    ValidateCustomData = False
                    ' Leaving the Try through Exit Function is ordinary control flow, so the Catch
                    ' block and its LogError call do not run. Validation failures are returned to
                    ' the caller but are not logged.
                    Exit Function
                ElseIf CSng(txtGroup1_MaxBP.Text) < 0 Then
                    ' Only values strictly below zero end up here. For example, "-0.5" fails. "-0"
                    ' converts to negative zero, which is not less than 0, so it passes this test
                    ' and the sector counts as inactive, just as with "0".
                    sErrorMsg = "Sector 1: Max % of Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    ' Zero is accepted and marks the sector as unused, so every remaining check
                    ' for this sector is skipped. An unused sector may therefore have empty ETF
                    ' lists, no indicator and throttle settings that are never validated.
                    bIsGroupActive = (CSng(txtGroup1_MaxBP.Text) > 0)
                End If
            Else
                ' This follows the same rules as the Max % of Equity box: blank or non-numeric
                ' text fails, a negative value fails, and zero marks the sector unused.
                If Not IsNumeric(txtGroup1_HedgeAllocation.Text) Then
                    ' The Else branch runs whenever the Max % of Equity option is unchecked, so
                    ' this box is validated in every other option state, whether or not its own
                    ' option is checked. Text such as "abc" or an empty box produces this message.
                    sErrorMsg = "Sector 1: % of Available Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup1_HedgeAllocation.Text) < 0 Then
                    ' For example, "-10" stops here. As in the other branch, the Max % of Equity
                    ' box is not examined, so its contents have no effect on Sector 1's result.
                    sErrorMsg = "Sector 1: % of Available Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    ' Any value above zero makes the sector active, even a tiny one. For example,
                    ' "0.01" activates the sector and "0" does not.
                    bIsGroupActive = (CSng(txtGroup1_HedgeAllocation.Text) > 0)
                End If
            End If
            ' bIsGroupActive is shared by all ten sectors. Each sector's allocation block either
            ' exits or reassigns it, so no sector inherits the previous sector's active state.
            If bIsGroupActive Then
                ' Simple mode needs no ETF list, which is why this branch is empty. If none of the
                ' three selection options is checked, no list is required either.
                If optGroup1_MS_Simple.Checked Then
                ElseIf optGroup1_MS_MultiPairs.Checked Then
                    ' Because of Trim, a box holding only spaces counts as empty. Only
                    ' non-emptiness is checked here; the symbols themselves are not split, parsed
                    ' or looked up.
                    If txtGroup1_MS_MultiPairs.Text.Trim.Length = 0 Then
                        ' Reached only when Multi Pairs is the checked option and its box is blank
                        ' or whitespace. The Multi ETFs box is ignored in this case, so it may be
                        ' empty without causing a failure.
                        sErrorMsg = "Sector 1: Please enter ETF symbols for 'Multi Pairs'."
                        ValidateCustomData = False
                        Exit Function
                    End If

                ElseIf optGroup1_MS_MultiETFs.Checked Then
                    ' The options are tested in the order Simple, Multi Pairs, Multi ETFs, so this
                    ' box is required only when neither of the first two is checked. The Multi
                    ' Pairs box is then ignored.
                    If txtGroup1_MS_MultiETFs.Text.Trim.Length = 0 Then
                        sErrorMsg = "Sector 1: Please enter ETF symbols for 'Multi ETFs'."
                        ValidateCustomData = False
                        Exit Function
                    End If
                End If

                ' The indicator is required for every active sector whatever selection mode is
                ' chosen. Whitespace-only text counts as missing.
                If txtGroup1_MS_ETFSelector.Text.Trim.Length = 0 Then
                    ' This check comes after the ETF list check. A sector missing both its Multi
                    ' Pairs symbols and its indicator therefore reports the missing symbols first.
                    sErrorMsg = "Sector 1: Please specify an Indicator."
                    ValidateCustomData = False
                    Exit Function
                Else
                    'there is indicator present. Validate this indicator
                    Dim sIndFormula As String
                    ' Declared inside this Else block, so they exist only for Sector 1's check.
                    ' The other sectors pass Nothing directly rather than declaring receivers.
                    Dim sIndicatorName As String = Nothing
                    Dim arParams As List(Of Single) = Nothing


                    'NOTE: It is more efficient to do this check before sending this formula to tradestation
                    'Ssome formulas may have errors in them (for example parentheses mismatch or illegal characters.
                    'Formulas with errors can greatly impact the time it takes TS to load a chart or a report.
                    'Do this simple check before saving the formula, to avoid this issue.

                    sIndFormula = txtGroup1_MS_ETFSelector.Text

                    ' On failure, ParseIndicatorFormula writes its own reason into sErrorMsg, and
                    ' the next line puts a prefix in front of it. sIndicatorName and arParams are
                    ' only receivers; the parsed values are not used afterwards, so this call
                    ' serves purely as a check.
                    If Not CPrivoTraMethodBase.ParseIndicatorFormula(sIndFormula, sIndicatorName, arParams, sErrorMsg) Then

                        ' This prefix names the field rather than the sector. The parser's own
                        ' text follows it.
                        sErrorMsg = "Symbol Selection Indicator - " & sErrorMsg
                        ' At this point the message reads "Symbol Selection Indicator - " followed
                        ' by the parser's own text. Unlike Sectors 2 to 10, it carries no "Sector
                        ' 1: " prefix.
                        ValidateCustomData = False
                        Exit Function
                    End If

                    ' The ETF limit is optional: a blank or whitespace-only box skips both checks
                    ' below. Any other entry must be numeric and must round to at least 1.
                    If txtGroup1_MS_MaxETFs.Text.Trim.Length > 0 Then
                        ' Trim is applied both here and before CInt, so " 3 " is treated as "3".
                        ' IsNumeric accepts fractions, so "2.7" passes this test and CInt below
                        ' turns it into 3; whole numbers are not required.
                        If Not IsNumeric(txtGroup1_MS_MaxETFs.Text.Trim) Then
                            ' Text such as "five" or "3x" fails here, while a blank box never gets
                            ' this far because of the length test above.
                            sErrorMsg = "Sector 1: Please enter a valid number for Max ETFS to Select."
                            ValidateCustomData = False
                            Exit Function
                        Else
                            ' CInt rounds rather than truncates, using banker's rounding: "2.5"
                            ' gives 2, "0.5" gives 0 and is rejected, and "0.6" gives 1 and is
                            ' accepted. A number beyond Integer range, such as "3000000000",
                            ' passes IsNumeric but makes CInt throw an OverflowException. That
                            ' input leaves through the exception handling, which reports the
                            ' exception's message.
                            If CInt(txtGroup1_MS_MaxETFs.Text.Trim) <= 0 Then
                                ' Values that round to zero or less reach this message, for
                                ' example "0", "-4" or "0.5".
                                sErrorMsg = "Sector 1: Please enter a Postive number for Max ETFS to Select."
                                ValidateCustomData = False
                                Exit Function
                            End If
                        End If
                    End If
                End If
                ' The sector's throttle control writes its own reason into sErrorMsg on failure.
                ' The sector number is then prefixed so the user knows which of the ten panels to
                ' fix. This check runs last, so allocation, selection and indicator errors for the
                ' sector are reported before throttle errors.
                If Not ctlThrottleSettingsGroup1.ValidateData(sErrorMsg) Then
                    ' ValidateData is handed the same ByRef variable, so whatever reason the
                    ' control writes becomes the tail of this message, after "Sector 1: ".
                    sErrorMsg = "Sector 1: " & sErrorMsg
                    ValidateCustomData = False
                    Exit Function
                End If
            End If

            'validate Sector 2
            If optGroup2_MaxEquity.Checked Then
                ' Sectors 2 to 10 repeat these rules with their own controls. They are checked in
                ' order from 1 to 10, and the first failure ends the whole check, so the message
                ' always names the lowest-numbered sector that failed.
                If Not IsNumeric(txtGroup2_MaxBP.Text) Then
                    ' Everything from here on runs only after Sector 1 either passed all its
                    ' checks or was found inactive with a zero allocation. For example, "ten" in
                    ' this box stops the method here, and Sectors 3 to 10 are left unchecked.
                    sErrorMsg = "Sector 2: Max % of Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup2_MaxBP.Text) < 0 Then
                    ' Sector 2 uses the same boundary as Sector 1: "-0.01" fails here, and "0"
                    ' passes on to the Else.
                    sErrorMsg = "Sector 2: Max % of Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    ' Reassigned on every path that continues, so Sector 1's state has no effect
                    ' on this sector.
                    bIsGroupActive = (CSng(txtGroup2_MaxBP.Text) > 0)
                End If
            Else
                ' With % of Available Equity in use, an empty box fails here even when the sector
                ' is meant to be unused, because only a typed 0 marks it inactive.
                If Not IsNumeric(txtGroup2_HedgeAllocation.Text) Then
                    sErrorMsg = "Sector 2: % of Available Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup2_HedgeAllocation.Text) < 0 Then
                    ' The hedge box obeys the same boundary, so "-1" stops here for Sector 2.
                    sErrorMsg = "Sector 2: % of Available Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    ' "25" makes Sector 2 active and sends it through every check below; "0" skips
                    ' straight to Sector 3.
                    bIsGroupActive = (CSng(txtGroup2_HedgeAllocation.Text) > 0)
                End If
            End If
            If bIsGroupActive Then
                ' Simple needs no symbol list, so control passes straight to the indicator check.
                If optGroup2_MS_Simple.Checked Then
                ElseIf optGroup2_MS_MultiPairs.Checked Then
                    If txtGroup2_MS_MultiPairs.Text.Trim.Length = 0 Then
                        ' With Multi Pairs chosen and an empty box, Sector 2 fails here before its
                        ' indicator is looked at, even if the indicator is also blank.
                        sErrorMsg = "Sector 2: Please enter ETF symbols for 'Multi Pairs'."
                        ValidateCustomData = False
                        Exit Function
                    End If

                ElseIf optGroup2_MS_MultiETFs.Checked Then
                    If txtGroup2_MS_MultiETFs.Text.Trim.Length = 0 Then
                        ' Likewise, Multi ETFs chosen with a blank box fails here before the
                        ' indicator is checked.
                        sErrorMsg = "Sector 2: Please enter ETF symbols for 'Multi ETFs'."
                        ValidateCustomData = False
                        Exit Function
                    End If
                End If

                ' Emptiness is judged on the trimmed text, but the parser below receives the
                ' untrimmed Text, so surrounding spaces reach it. Sector 1 passes its untrimmed
                ' text to the parser in the same way.
                If txtGroup2_MS_ETFSelector.Text.Trim.Length = 0 Then
                    sErrorMsg = "Sector 2: Please specify an Indicator."
                    ValidateCustomData = False
                    Exit Function
                ElseIf Not CPrivoTraMethodBase.ParseIndicatorFormula(txtGroup2_MS_ETFSelector.Text, Nothing, Nothing, sErrorMsg) Then
                    ' Unlike Sector 1, the prefix here includes the sector number. The caller sees
                    ' "Sector 2: Symbol Selection Indicator - " followed by the parser's text.
                    sErrorMsg = "Sector 2: Symbol Selection Indicator - " & sErrorMsg
                    ValidateCustomData = False
                    Exit Function
                End If

                ' Here the Max ETFs check sits after the indicator If rather than inside its Else.
                ' Both failing indicator branches exit first, though, so it still runs only for an
                ' indicator that parsed, in the same order as Sector 1.
                If txtGroup2_MS_MaxETFs.Text.Trim.Length > 0 Then
                    If Not IsNumeric(txtGroup2_MS_MaxETFs.Text.Trim) Then
                        ' "abc" fails here, while "4.2" is numeric and moves on to the CInt test.
                        sErrorMsg = "Sector 2: Please enter a valid number for Max ETFS to Select."
                        ValidateCustomData = False
                        Exit Function
                    Else
                        ' This uses the same rounding as Sector 1: "0.4" rounds to 0 and is
                        ' rejected, while "1.4" rounds to 1 and is accepted.
                        If CInt(txtGroup2_MS_MaxETFs.Text.Trim) <= 0 Then
                            ' "-1" and "0" end here, as does "0.4", which rounds to 0.
                            sErrorMsg = "Sector 2: Please enter a Postive number for Max ETFS to Select."
                            ValidateCustomData = False
                            Exit Function
                        End If
                    End If
                End If
                ' This is not called for an inactive sector, so the throttle settings of a sector
                ' with zero allocation are never validated.
                If Not ctlThrottleSettingsGroup2.ValidateData(sErrorMsg) Then
                    sErrorMsg = "Sector 2: " & sErrorMsg
                    ValidateCustomData = False
                    ' Once Sector 2 passes, Sector 3 starts with bIsGroupActive possibly still
                    ' True, but Sector 3's allocation block reassigns it before it is read.
                    Exit Function
                End If
            End If

            'validate Sector 3
            If optGroup3_MaxEquity.Checked Then
                ' For example, if Max % of Equity is chosen with "abc" in this box, the whole
                ' check stops here. Errors in Sectors 4 to 10 then stay unreported until this one
                ' is corrected.
                If Not IsNumeric(txtGroup3_MaxBP.Text) Then
                    sErrorMsg = "Sector 3: Max % of Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup3_MaxBP.Text) < 0 Then
                    ' "-3" reaches this message. Only the equity option's box counts here, so a
                    ' valid value in the hedge box does not help.
                    sErrorMsg = "Sector 3: Max % of Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    ' "12.5" gives True and "0" gives False. The value is only compared; it is not
                    ' stored or passed on.
                    bIsGroupActive = (CSng(txtGroup3_MaxBP.Text) > 0)
                End If
            Else
                If Not IsNumeric(txtGroup3_HedgeAllocation.Text) Then
                    sErrorMsg = "Sector 3: % of Available Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup3_HedgeAllocation.Text) < 0 Then
                    sErrorMsg = "Sector 3: % of Available Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    bIsGroupActive = (CSng(txtGroup3_HedgeAllocation.Text) > 0)
                End If
            End If
            If bIsGroupActive Then
                If optGroup3_MS_Simple.Checked Then
                ElseIf optGroup3_MS_MultiPairs.Checked Then
                    ' A box holding only spaces, such as "   ", has a trimmed length of zero and
                    ' fails here just like an empty one.
                    If txtGroup3_MS_MultiPairs.Text.Trim.Length = 0 Then
                        sErrorMsg = "Sector 3: Please enter ETF symbols for 'Multi Pairs'."
                        ValidateCustomData = False
                        Exit Function
                    End If

                ElseIf optGroup3_MS_MultiETFs.Checked Then
                    If txtGroup3_MS_MultiETFs.Text.Trim.Length = 0 Then
                        ' Only presence is required. Any non-blank text, even a single character,
                        ' passes this check.
                        sErrorMsg = "Sector 3: Please enter ETF symbols for 'Multi ETFs'."
                        ValidateCustomData = False
                        Exit Function
                    End If
                End If

                If txtGroup3_MS_ETFSelector.Text.Trim.Length = 0 Then
                    sErrorMsg = "Sector 3: Please specify an Indicator."
                    ValidateCustomData = False
                    Exit Function
                ElseIf Not CPrivoTraMethodBase.ParseIndicatorFormula(txtGroup3_MS_ETFSelector.Text, Nothing, Nothing, sErrorMsg) Then
                    sErrorMsg = "Sector 3: Symbol Selection Indicator - " & sErrorMsg
                    ValidateCustomData = False
                    Exit Function
                End If

                ' A blank box skips both checks. A value such as "4" passes both, which leaves the
                ' throttle control as Sector 3's last step.
                If txtGroup3_MS_MaxETFs.Text.Trim.Length > 0 Then
                    If Not IsNumeric(txtGroup3_MS_MaxETFs.Text.Trim) Then
                        sErrorMsg = "Sector 3: Please enter a valid number for Max ETFS to Select."
                        ValidateCustomData = False
                        Exit Function
                    Else
                        ' "1" is the smallest whole value accepted. "1.5" rounds to 2 and passes;
                        ' "0.49" rounds to 0 and is rejected.
                        If CInt(txtGroup3_MS_MaxETFs.Text.Trim) <= 0 Then
                            sErrorMsg = "Sector 3: Please enter a Postive number for Max ETFS to Select."
                            ValidateCustomData = False
                            Exit Function
                        End If
                    End If
                End If
                ' Each sector has its own ctlThrottleSettingsGroup control, so a failure here
                ' reflects only Sector 3's settings.
                If Not ctlThrottleSettingsGroup3.ValidateData(sErrorMsg) Then
                    sErrorMsg = "Sector 3: " & sErrorMsg
                    ValidateCustomData = False
                    Exit Function
                End If
            End If

            'validate Sector 4
            If optGroup4_MaxEquity.Checked Then
                ' Trace for an unused Sector 4: with Max % of Equity chosen and "0" entered,
                ' IsNumeric passes and the negative test passes. bIsGroupActive then becomes
                ' False, and control jumps to Sector 5.
                If Not IsNumeric(txtGroup4_MaxBP.Text) Then
                    sErrorMsg = "Sector 4: Max % of Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup4_MaxBP.Text) < 0 Then
                    sErrorMsg = "Sector 4: Max % of Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    ' A "0" here means Sector 4's ETF lists, indicator and throttle control are
                    ' never checked, whatever they contain.
                    bIsGroupActive = (CSng(txtGroup4_MaxBP.Text) > 0)
                End If
            Else
                ' With the hedge option in use and "0.0" entered, the same path marks Sector 4
                ' inactive.
                If Not IsNumeric(txtGroup4_HedgeAllocation.Text) Then
                    sErrorMsg = "Sector 4: % of Available Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup4_HedgeAllocation.Text) < 0 Then
                    sErrorMsg = "Sector 4: % of Available Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    bIsGroupActive = (CSng(txtGroup4_HedgeAllocation.Text) > 0)
                End If
            End If
            If bIsGroupActive Then
                If optGroup4_MS_Simple.Checked Then
                ElseIf optGroup4_MS_MultiPairs.Checked Then
                    If txtGroup4_MS_MultiPairs.Text.Trim.Length = 0 Then
                        sErrorMsg = "Sector 4: Please enter ETF symbols for 'Multi Pairs'."
                        ValidateCustomData = False
                        Exit Function
                    End If

                ElseIf optGroup4_MS_MultiETFs.Checked Then
                    If txtGroup4_MS_MultiETFs.Text.Trim.Length = 0 Then
                        sErrorMsg = "Sector 4: Please enter ETF symbols for 'Multi ETFs'."
                        ValidateCustomData = False
                        Exit Function
                    End If
                End If

                ' For an active Sector 4 in Simple mode, this is the first check after the
                ' allocation that can fail.
                If txtGroup4_MS_ETFSelector.Text.Trim.Length = 0 Then
                    sErrorMsg = "Sector 4: Please specify an Indicator."
                    ValidateCustomData = False
                    Exit Function
                ElseIf Not CPrivoTraMethodBase.ParseIndicatorFormula(txtGroup4_MS_ETFSelector.Text, Nothing, Nothing, sErrorMsg) Then
                    sErrorMsg = "Sector 4: Symbol Selection Indicator - " & sErrorMsg
                    ValidateCustomData = False
                    Exit Function
                End If

                If txtGroup4_MS_MaxETFs.Text.Trim.Length > 0 Then
                    If Not IsNumeric(txtGroup4_MS_MaxETFs.Text.Trim) Then
                        sErrorMsg = "Sector 4: Please enter a valid number for Max ETFS to Select."
                        ValidateCustomData = False
                        Exit Function
                    Else
                        ' Under banker's rounding, "2.5" becomes 2 and passes, while "-0.4"
                        ' becomes 0 and fails.
                        If CInt(txtGroup4_MS_MaxETFs.Text.Trim) <= 0 Then
                            sErrorMsg = "Sector 4: Please enter a Postive number for Max ETFS to Select."
                            ValidateCustomData = False
                            Exit Function
                        End If
                    End If
                End If
                If Not ctlThrottleSettingsGroup4.ValidateData(sErrorMsg) Then
                    sErrorMsg = "Sector 4: " & sErrorMsg
                    ValidateCustomData = False
                    Exit Function
                End If
            End If

            'validate Sector 5
            If optGroup5_MaxEquity.Checked Then
                ' IsNumeric and CSng both parse with the current culture, so the decimal separator
                ' accepted in this box depends on the machine's regional settings. The same holds
                ' for every allocation box in every sector.
                If Not IsNumeric(txtGroup5_MaxBP.Text) Then
                    sErrorMsg = "Sector 5: Max % of Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup5_MaxBP.Text) < 0 Then
                    sErrorMsg = "Sector 5: Max % of Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    bIsGroupActive = (CSng(txtGroup5_MaxBP.Text) > 0)
                End If
            Else
                If Not IsNumeric(txtGroup5_HedgeAllocation.Text) Then
                    sErrorMsg = "Sector 5: % of Available Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup5_HedgeAllocation.Text) < 0 Then
                    sErrorMsg = "Sector 5: % of Available Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    bIsGroupActive = (CSng(txtGroup5_HedgeAllocation.Text) > 0)
                End If
            End If
            If bIsGroupActive Then
                ' Sector 5 in Simple mode may leave both symbol boxes blank; only the indicator
                ' and the later checks apply.
                If optGroup5_MS_Simple.Checked Then
                ElseIf optGroup5_MS_MultiPairs.Checked Then
                    ' If Multi Pairs is checked for Sector 5, its box must hold something other
                    ' than whitespace. The symbols are accepted as typed.
                    If txtGroup5_MS_MultiPairs.Text.Trim.Length = 0 Then
                        sErrorMsg = "Sector 5: Please enter ETF symbols for 'Multi Pairs'."
                        ValidateCustomData = False
                        Exit Function
                    End If

                ElseIf optGroup5_MS_MultiETFs.Checked Then
                    If txtGroup5_MS_MultiETFs.Text.Trim.Length = 0 Then
                        sErrorMsg = "Sector 5: Please enter ETF symbols for 'Multi ETFs'."
                        ValidateCustomData = False
                        Exit Function
                    End If
                End If

                If txtGroup5_MS_ETFSelector.Text.Trim.Length = 0 Then
                    sErrorMsg = "Sector 5: Please specify an Indicator."
                    ValidateCustomData = False
                    Exit Function
                ElseIf Not CPrivoTraMethodBase.ParseIndicatorFormula(txtGroup5_MS_ETFSelector.Text, Nothing, Nothing, sErrorMsg) Then
                    sErrorMsg = "Sector 5: Symbol Selection Indicator - " & sErrorMsg
                    ValidateCustomData = False
                    Exit Function
                End If

                If txtGroup5_MS_MaxETFs.Text.Trim.Length > 0 Then
                    If Not IsNumeric(txtGroup5_MS_MaxETFs.Text.Trim) Then
                        sErrorMsg = "Sector 5: Please enter a valid number for Max ETFS to Select."
                        ValidateCustomData = False
                        Exit Function
                    Else
                        ' "2" passes here and Sector 5 continues to its throttle control; "0"
                        ' stops it with the positive-number message.
                        If CInt(txtGroup5_MS_MaxETFs.Text.Trim) <= 0 Then
                            sErrorMsg = "Sector 5: Please enter a Postive number for Max ETFS to Select."
                            ValidateCustomData = False
                            Exit Function
                        End If
                    End If
                End If
                If Not ctlThrottleSettingsGroup5.ValidateData(sErrorMsg) Then
                    sErrorMsg = "Sector 5: " & sErrorMsg
                    ValidateCustomData = False
                    Exit Function
                End If
            End If

            'validate Sector 6
            If optGroup6_MaxEquity.Checked Then
                ' Suppose Max % of Equity is unchecked, the hedge box holds "5" and this box holds
                ' "abc". Sector 6 still passes its allocation step, because this box is read only
                ' when its option is checked.
                If Not IsNumeric(txtGroup6_MaxBP.Text) Then
                    sErrorMsg = "Sector 6: Max % of Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup6_MaxBP.Text) < 0 Then
                    sErrorMsg = "Sector 6: Max % of Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    bIsGroupActive = (CSng(txtGroup6_MaxBP.Text) > 0)
                End If
            Else
                ' Here the hedge value decides whether Sector 6 is active, whatever the equity box
                ' holds.
                If Not IsNumeric(txtGroup6_HedgeAllocation.Text) Then
                    sErrorMsg = "Sector 6: % of Available Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup6_HedgeAllocation.Text) < 0 Then
                    sErrorMsg = "Sector 6: % of Available Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    bIsGroupActive = (CSng(txtGroup6_HedgeAllocation.Text) > 0)
                End If
            End If
            ' Being active depends only on the allocation box just validated. The selection mode,
            ' indicator and throttle control play no part in that decision.
            If bIsGroupActive Then
                If optGroup6_MS_Simple.Checked Then
                ElseIf optGroup6_MS_MultiPairs.Checked Then
                    If txtGroup6_MS_MultiPairs.Text.Trim.Length = 0 Then
                        sErrorMsg = "Sector 6: Please enter ETF symbols for 'Multi Pairs'."
                        ValidateCustomData = False
                        Exit Function
                    End If

                ElseIf optGroup6_MS_MultiETFs.Checked Then
                    If txtGroup6_MS_MultiETFs.Text.Trim.Length = 0 Then
                        sErrorMsg = "Sector 6: Please enter ETF symbols for 'Multi ETFs'."
                        ValidateCustomData = False
                        Exit Function
                    End If
                End If

                If txtGroup6_MS_ETFSelector.Text.Trim.Length = 0 Then
                    sErrorMsg = "Sector 6: Please specify an Indicator."
                    ValidateCustomData = False
                    Exit Function
                ElseIf Not CPrivoTraMethodBase.ParseIndicatorFormula(txtGroup6_MS_ETFSelector.Text, Nothing, Nothing, sErrorMsg) Then
                    sErrorMsg = "Sector 6: Symbol Selection Indicator - " & sErrorMsg
                    ValidateCustomData = False
                    Exit Function
                End If

                ' For an active Sector 6 with "  7 " in this box, the trimmed "7" is numeric, CInt
                ' gives 7 and the check passes.
                If txtGroup6_MS_MaxETFs.Text.Trim.Length > 0 Then
                    If Not IsNumeric(txtGroup6_MS_MaxETFs.Text.Trim) Then
                        sErrorMsg = "Sector 6: Please enter a valid number for Max ETFS to Select."
                        ValidateCustomData = False
                        Exit Function
                    Else
                        If CInt(txtGroup6_MS_MaxETFs.Text.Trim) <= 0 Then
                            sErrorMsg = "Sector 6: Please enter a Postive number for Max ETFS to Select."
                            ValidateCustomData = False
                            Exit Function
                        End If
                    End If
                End If
                ' Reaching this call means every field on Sector 6's panel above has passed, so
                ' the throttle control is the final gate for the sector.
                If Not ctlThrottleSettingsGroup6.ValidateData(sErrorMsg) Then
                    sErrorMsg = "Sector 6: " & sErrorMsg
                    ValidateCustomData = False
                    Exit Function
                End If
            End If

            'validate Sector 7
            If optGroup7_MaxEquity.Checked Then
                If Not IsNumeric(txtGroup7_MaxBP.Text) Then
                    sErrorMsg = "Sector 7: Max % of Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup7_MaxBP.Text) < 0 Then
                    sErrorMsg = "Sector 7: Max % of Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    bIsGroupActive = (CSng(txtGroup7_MaxBP.Text) > 0)
                End If
            Else
                If Not IsNumeric(txtGroup7_HedgeAllocation.Text) Then
                    sErrorMsg = "Sector 7: % of Available Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup7_HedgeAllocation.Text) < 0 Then
                    sErrorMsg = "Sector 7: % of Available Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    bIsGroupActive = (CSng(txtGroup7_HedgeAllocation.Text) > 0)
                End If
            End If
            ' When Sector 7 is inactive, the whole block below is skipped, including its throttle
            ' control, and Sector 8's checks begin.
            If bIsGroupActive Then
                If optGroup7_MS_Simple.Checked Then
                ElseIf optGroup7_MS_MultiPairs.Checked Then
                    If txtGroup7_MS_MultiPairs.Text.Trim.Length = 0 Then
                        sErrorMsg = "Sector 7: Please enter ETF symbols for 'Multi Pairs'."
                        ValidateCustomData = False
                        Exit Function
                    End If

                ElseIf optGroup7_MS_MultiETFs.Checked Then
                    If txtGroup7_MS_MultiETFs.Text.Trim.Length = 0 Then
                        sErrorMsg = "Sector 7: Please enter ETF symbols for 'Multi ETFs'."
                        ValidateCustomData = False
                        Exit Function
                    End If
                End If

                ' Within an active Sector 7, the checks fail in this order: ETF list, indicator
                ' presence, formula parse, Max ETFs, then throttle settings. Whichever fails first
                ' supplies the message.
                If txtGroup7_MS_ETFSelector.Text.Trim.Length = 0 Then
                    sErrorMsg = "Sector 7: Please specify an Indicator."
                    ValidateCustomData = False
                    Exit Function
                ElseIf Not CPrivoTraMethodBase.ParseIndicatorFormula(txtGroup7_MS_ETFSelector.Text, Nothing, Nothing, sErrorMsg) Then
                    sErrorMsg = "Sector 7: Symbol Selection Indicator - " & sErrorMsg
                    ValidateCustomData = False
                    Exit Function
                End If

                If txtGroup7_MS_MaxETFs.Text.Trim.Length > 0 Then
                    If Not IsNumeric(txtGroup7_MS_MaxETFs.Text.Trim) Then
                        sErrorMsg = "Sector 7: Please enter a valid number for Max ETFS to Select."
                        ValidateCustomData = False
                        Exit Function
                    Else
                        ' Only the rounded integer is compared; it is neither kept nor compared
                        ' with the number of symbols entered.
                        If CInt(txtGroup7_MS_MaxETFs.Text.Trim) <= 0 Then
                            sErrorMsg = "Sector 7: Please enter a Postive number for Max ETFS to Select."
                            ValidateCustomData = False
                            Exit Function
                        End If
                    End If
                End If
                If Not ctlThrottleSettingsGroup7.ValidateData(sErrorMsg) Then
                    sErrorMsg = "Sector 7: " & sErrorMsg
                    ValidateCustomData = False
                    Exit Function
                End If
            End If

            'validate Sector 8
            If optGroup8_MaxEquity.Checked Then
                ' A large value such as "3000000000" passes IsNumeric here, and CSng converts it
                ' to a Single without throwing. In the shown checks, only CInt in the Max ETFs
                ' boxes can raise an overflow.
                If Not IsNumeric(txtGroup8_MaxBP.Text) Then
                    sErrorMsg = "Sector 8: Max % of Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup8_MaxBP.Text) < 0 Then
                    sErrorMsg = "Sector 8: Max % of Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    bIsGroupActive = (CSng(txtGroup8_MaxBP.Text) > 0)
                End If
            Else
                If Not IsNumeric(txtGroup8_HedgeAllocation.Text) Then
                    sErrorMsg = "Sector 8: % of Available Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup8_HedgeAllocation.Text) < 0 Then
                    sErrorMsg = "Sector 8: % of Available Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    ' Even a very large hedge value makes Sector 8 active; no upper limit is
                    ' checked for either allocation box.
                    bIsGroupActive = (CSng(txtGroup8_HedgeAllocation.Text) > 0)
                End If
            End If
            If bIsGroupActive Then
                If optGroup8_MS_Simple.Checked Then
                ElseIf optGroup8_MS_MultiPairs.Checked Then
                    If txtGroup8_MS_MultiPairs.Text.Trim.Length = 0 Then
                        sErrorMsg = "Sector 8: Please enter ETF symbols for 'Multi Pairs'."
                        ValidateCustomData = False
                        Exit Function
                    End If

                ElseIf optGroup8_MS_MultiETFs.Checked Then
                    If txtGroup8_MS_MultiETFs.Text.Trim.Length = 0 Then
                        sErrorMsg = "Sector 8: Please enter ETF symbols for 'Multi ETFs'."
                        ValidateCustomData = False
                        Exit Function
                    End If
                End If

                ' Sector 8's indicator rules match Sector 2's: trimmed text must be non-empty, and
                ' the untrimmed text must parse.
                If txtGroup8_MS_ETFSelector.Text.Trim.Length = 0 Then
                    sErrorMsg = "Sector 8: Please specify an Indicator."
                    ValidateCustomData = False
                    Exit Function
                ElseIf Not CPrivoTraMethodBase.ParseIndicatorFormula(txtGroup8_MS_ETFSelector.Text, Nothing, Nothing, sErrorMsg) Then
                    sErrorMsg = "Sector 8: Symbol Selection Indicator - " & sErrorMsg
                    ValidateCustomData = False
                    Exit Function
                End If

                If txtGroup8_MS_MaxETFs.Text.Trim.Length > 0 Then
                    If Not IsNumeric(txtGroup8_MS_MaxETFs.Text.Trim) Then
                        sErrorMsg = "Sector 8: Please enter a valid number for Max ETFS to Select."
                        ValidateCustomData = False
                        Exit Function
                    Else
                        If CInt(txtGroup8_MS_MaxETFs.Text.Trim) <= 0 Then
                            sErrorMsg = "Sector 8: Please enter a Postive number for Max ETFS to Select."
                            ValidateCustomData = False
                            Exit Function
                        End If
                    End If
                End If
                ' The control validates Sector 8's settings only because the sector is active;
                ' with a zero allocation this call never happens.
                If Not ctlThrottleSettingsGroup8.ValidateData(sErrorMsg) Then
                    sErrorMsg = "Sector 8: " & sErrorMsg
                    ValidateCustomData = False
                    Exit Function
                End If
            End If

            'validate Sector 9
            If optGroup9_MaxEquity.Checked Then
                ' Any text IsNumeric rejects stops Sector 9 here, and Sector 10 is left unchecked.
                If Not IsNumeric(txtGroup9_MaxBP.Text) Then
                    sErrorMsg = "Sector 9: Max % of Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup9_MaxBP.Text) < 0 Then
                    sErrorMsg = "Sector 9: Max % of Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    bIsGroupActive = (CSng(txtGroup9_MaxBP.Text) > 0)
                End If
            Else
                If Not IsNumeric(txtGroup9_HedgeAllocation.Text) Then
                    sErrorMsg = "Sector 9: % of Available Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup9_HedgeAllocation.Text) < 0 Then
                    sErrorMsg = "Sector 9: % of Available Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    bIsGroupActive = (CSng(txtGroup9_HedgeAllocation.Text) > 0)
                End If
            End If
            ' Sector 9's allocation value has already been checked and compared at this point, so
            ' nothing below looks at it again.
            If bIsGroupActive Then
                If optGroup9_MS_Simple.Checked Then
                ElseIf optGroup9_MS_MultiPairs.Checked Then
                    If txtGroup9_MS_MultiPairs.Text.Trim.Length = 0 Then
                        sErrorMsg = "Sector 9: Please enter ETF symbols for 'Multi Pairs'."
                        ValidateCustomData = False
                        Exit Function
                    End If

                ElseIf optGroup9_MS_MultiETFs.Checked Then
                    If txtGroup9_MS_MultiETFs.Text.Trim.Length = 0 Then
                        sErrorMsg = "Sector 9: Please enter ETF symbols for 'Multi ETFs'."
                        ValidateCustomData = False
                        Exit Function
                    End If
                End If

                If txtGroup9_MS_ETFSelector.Text.Trim.Length = 0 Then
                    sErrorMsg = "Sector 9: Please specify an Indicator."
                    ValidateCustomData = False
                    Exit Function
                ElseIf Not CPrivoTraMethodBase.ParseIndicatorFormula(txtGroup9_MS_ETFSelector.Text, Nothing, Nothing, sErrorMsg) Then
                    ' The parser's message is kept because it is read into the concatenation
                    ' before sErrorMsg is overwritten.
                    sErrorMsg = "Sector 9: Symbol Selection Indicator - " & sErrorMsg
                    ValidateCustomData = False
                    Exit Function
                End If

                If txtGroup9_MS_MaxETFs.Text.Trim.Length > 0 Then
                    If Not IsNumeric(txtGroup9_MS_MaxETFs.Text.Trim) Then
                        sErrorMsg = "Sector 9: Please enter a valid number for Max ETFS to Select."
                        ValidateCustomData = False
                        Exit Function
                    Else
                        ' "3" passes, and "-3" or "0" ends the method with the positive-number
                        ' message for Sector 9.
                        If CInt(txtGroup9_MS_MaxETFs.Text.Trim) <= 0 Then
                            sErrorMsg = "Sector 9: Please enter a Postive number for Max ETFS to Select."
                            ValidateCustomData = False
                            Exit Function
                        End If
                    End If
                End If
                ' Sector 10 is examined only after this control accepts Sector 9's settings or
                ' Sector 9 is inactive.
                If Not ctlThrottleSettingsGroup9.ValidateData(sErrorMsg) Then
                    sErrorMsg = "Sector 9: " & sErrorMsg
                    ValidateCustomData = False
                    Exit Function
                End If
            End If

            'validate Sector 10
            If optGroup10_MaxEquity.Checked Then
                ' If every allocation box in use holds "0", no sector is active. The method then
                ' returns True without parsing any formula or asking any throttle control to
                ' validate.
                If Not IsNumeric(txtGroup10_MaxBP.Text) Then
                    sErrorMsg = "Sector 10: Max % of Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup10_MaxBP.Text) < 0 Then
                    sErrorMsg = "Sector 10: Max % of Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    ' A positive value makes Sector 10 active and subjects it to the same chain of
                    ' checks as the other sectors.
                    bIsGroupActive = (CSng(txtGroup10_MaxBP.Text) > 0)
                End If
            Else
                If Not IsNumeric(txtGroup10_HedgeAllocation.Text) Then
                    sErrorMsg = "Sector 10: % of Available Equity needs to be a numeric value!"
                    ValidateCustomData = False
                    Exit Function
                ElseIf CSng(txtGroup10_HedgeAllocation.Text) < 0 Then
                    sErrorMsg = "Sector 10: % of Available Equity needs to be a positive value!"
                    ValidateCustomData = False
                    Exit Function
                Else
                    bIsGroupActive = (CSng(txtGroup10_HedgeAllocation.Text) > 0)
                End If
            End If
            If bIsGroupActive Then
                If optGroup10_MS_Simple.Checked Then
                ElseIf optGroup10_MS_MultiPairs.Checked Then
                    If txtGroup10_MS_MultiPairs.Text.Trim.Length = 0 Then
                        sErrorMsg = "Sector 10: Please enter ETF symbols for 'Multi Pairs'."
                        ValidateCustomData = False
                        Exit Function
                    End If

                ElseIf optGroup10_MS_MultiETFs.Checked Then
                    If txtGroup10_MS_MultiETFs.Text.Trim.Length = 0 Then
                        sErrorMsg = "Sector 10: Please enter ETF symbols for 'Multi ETFs'."
                        ValidateCustomData = False
                        Exit Function
                    End If
                End If

                ' As with the other sectors, a whitespace-only indicator counts as missing and is
                ' reported before the parser is called.
                If txtGroup10_MS_ETFSelector.Text.Trim.Length = 0 Then
                    sErrorMsg = "Sector 10: Please specify an Indicator."
                    ValidateCustomData = False
                    Exit Function
                ElseIf Not CPrivoTraMethodBase.ParseIndicatorFormula(txtGroup10_MS_ETFSelector.Text, Nothing, Nothing, sErrorMsg) Then
                    sErrorMsg = "Sector 10: Symbol Selection Indicator - " & sErrorMsg
                    ValidateCustomData = False
                    Exit Function
                End If

                If txtGroup10_MS_MaxETFs.Text.Trim.Length > 0 Then
                    If Not IsNumeric(txtGroup10_MS_MaxETFs.Text.Trim) Then
                        sErrorMsg = "Sector 10: Please enter a valid number for Max ETFS to Select."
                        ValidateCustomData = False
                        Exit Function
                    Else
                        ' Only a value that rounds to 1 or more lets Sector 10 reach its throttle
                        ' control.
                        If CInt(txtGroup10_MS_MaxETFs.Text.Trim) <= 0 Then
                            sErrorMsg = "Sector 10: Please enter a Postive number for Max ETFS to Select."
                            ValidateCustomData = False
                            Exit Function
                        End If
                    End If
                End If
                ' Sector 10 is the last check. Passing it leads straight to the True result below.
                If Not ctlThrottleSettingsGroup10.ValidateData(sErrorMsg) Then
                    ' The "Sector 10: " prefix lets the caller tell this failure apart from the
                    ' same kind of control error reported for Sectors 1 to 9.
                    sErrorMsg = "Sector 10: " & sErrorMsg
                    ValidateCustomData = False
                    Exit Function
                End If
            End If

            ' Reached only when every active sector passed all of its checks and every inactive
            ' sector held a valid zero in its chosen allocation box.
            Return True


        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sNativeError)
            ' The When filter runs FilterNativeException before the stack unwinds, while
            ' Marshal.GetExceptionPointers still refers to the live exception. This is how native
            ' exception details get into sNativeError and are appended here after the managed
            ' stack trace.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace _
                & ControlChars.NewLine _
                & ControlChars.NewLine _
                & "NATIVE EXCEPTION INFO/STACK:" _
                & ControlChars.NewLine _
                & sNativeError, False)
            ' sErrorMsg is set to the exception's message so the caller gets a reason with False.
            sErrorMsg = "Please check the entered values: " & ex.Message
            ' The caller receives False with "Please check the entered values: " followed by the
            ' exception text. One case is the OverflowException raised when CInt receives a Max
            ' ETFs value outside the Integer range.
            Return False
        End Try
    End Function

End Class
