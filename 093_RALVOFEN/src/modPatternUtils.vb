Imports System.Runtime.InteropServices
Imports ZenveLor
Imports ZenveLor.CPatternBase

Public Module modPatternUtils
#Region " COMMONLY USED STUFF "
    ''' <summary>
    ''' Pattern selector for the multi-pattern routines. Bullish members run from Hammer (0) to
    ''' StickSandwich (15) and bearish members from HangingMan (16) to ThreeMethodsBear (31). Each
    ''' detector writes its member's ordinal into afMeasurements(0), for example 17 for
    ''' DarkCloudCover. Inserting or reordering members breaks that correspondence.
    ''' </summary>
    Public Enum enuCandleType
        Hammer
        Piercing
        EngulfingBull
        HaramiBull
        InvertedHammer
        DojiStarBull
        CounterAttackBull
        KickingBull
        MorningStar
        ThreeInsideUp
        ThreeOutsideUp
        BeltHoldBull
        ThreeWhiteSoldiers
        TasukiBull
        ThreeMethodsBull
        StickSandwich
        HangingMan
        DarkCloudCover
        EngulfingBear
        HaramiBear
        ShootingStar
        DojiStarBear
        CounterAttackBear
        KickingBear
        EveningStar
        ThreeInsideDown
        ThreeOutsideDown
        BeltHoldBear
        ThreeBlackCrows
        SideBySideWhiteLines
        TasukiBear
        ThreeMethodsBear
        ''' <summary>
        ''' Wildcard: every filter in the detectors tests "specific member Or All", so passing All
        ''' runs every check in a routine and several patterns can be appended for the same bar.
        ''' </summary>
        All
    End Enum

    ''' <summary>
    ''' Computes signed bodies (close minus open) for bars n-4 to n and upper and lower shadows for
    ''' bars n-2 to n. "One" is the newest bar n, "Two" is n-1, and so on up to "Five", which is
    ''' n-4. The price arrays are only read. The outputs come back through ByRef so that one call
    ''' feeds all the detectors.
    ''' </summary>
    Public Sub CandleMeasurements( _
        ByRef afOpen() As Single, _
        ByRef afClose() As Single, _
        ByRef afHigh() As Single, _
        ByRef afLow() As Single, _
        ByRef fBodyOne As Single, _
        ByRef fBodyTwo As Single, _
        ByRef fBodyThree As Single, _
        ByRef fBodyFour As Single, _
        ByRef fBodyFive As Single, _
        ByRef fUpShadowOne As Single, _
        ByRef fUpShadowTwo As Single, _
        ByRef fUpShadowThree As Single, _
        ByRef fLoShadowOne As Single, _
        ByRef fLoShadowTwo As Single, _
        ByRef fLoShadowThree As Single, _
        ByVal n As Integer)

        Dim sTrace As String = String.Empty

        Try
            ' A positive body means the bar closed above its open and a negative one means it
            ' closed below. Index n-4 is read first, so n must be at least 4 and at most the last
            ' index. Otherwise an index exception is raised, and any outputs assigned before it
            ' keep their new values.
            fBodyFive = afClose(n - 4) - afOpen(n - 4)
            fBodyFour = afClose(n - 3) - afOpen(n - 3)
            fBodyThree = afClose(n - 2) - afOpen(n - 2)
            fBodyTwo = afClose(n - 1) - afOpen(n - 1)
            fBodyOne = afClose(n) - afOpen(n)

            ' The lower shadow runs from the body bottom, min(open, close), down to the low. The
            ' upper shadow runs from the high down to the body top, max(open, close). Example:
            ' open 10, close 8, high 11, low 7.5 gives a lower shadow of 8 - 7.5 = 0.5 and an
            ' upper shadow of 11 - 10 = 1.
            fLoShadowThree = CSng(IIf((afClose(n - 2) > afOpen(n - 2)), afOpen(n - 2), afClose(n - 2))) - afLow(n - 2)
            fUpShadowThree = afHigh(n - 2) - CSng(IIf((afClose(n - 2) < afOpen(n - 2)), afOpen(n - 2), afClose(n - 2)))

            fLoShadowTwo = CSng(IIf((afClose(n - 1) > afOpen(n - 1)), afOpen(n - 1), afClose(n - 1))) - afLow(n - 1)
            fUpShadowTwo = afHigh(n - 1) - CSng(IIf((afClose(n - 1) < afOpen(n - 1)), afOpen(n - 1), afClose(n - 1)))

            fLoShadowOne = CSng(IIf((afClose(n) > afOpen(n)), afOpen(n), afClose(n))) - afLow(n)
            fUpShadowOne = afHigh(n) - CSng(IIf((afClose(n) < afOpen(n)), afOpen(n), afClose(n)))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            ' This block runs only when FilterNativeException returns True for the exception. When
            ' it returns False, the exception propagates to the caller. The logged text appends
            ' whatever sTrace holds after the filter call to the managed stack trace. The same
            ' catch pattern recurs in most routines in this module.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Tests bar nRec for a long-lower-shadow, short-upper-shadow shape while the direction array
    ''' reads down at that bar. It appends at most one entry, with measurement code 0 and a long
    ''' signal. There is no nCandleType filter, so the check always runs when this routine is
    ''' called.
    ''' </summary>
    Public Sub OneBarBullishPatterns(ByVal nRec As Integer, ByVal oDP As CNSDPBase, ByVal anDir() As enuDirection, ByVal fBodyOne As Single, ByVal fLoShadowOne As Single, ByVal fUpShadowOne As Single, ByVal sName As String, ByVal nNumMeasurements As Integer, ByRef atPatternData() As TypePatternData, ByRef atResults() As TypePatternResult, ByRef nNumPatterns As Integer, ByVal bCPRM3 As Boolean)

        Dim sTrace As String = String.Empty
        Dim sDescription As String

        Try
            ' The lower shadow must exceed twice the absolute body and the upper shadow must stay
            ' under 0.3 times it. Example: body 1, lower shadow 2.5, upper 0.2 passes (2.5 > 2,
            ' 0.2 < 0.3). With a zero body the upper-shadow test needs a negative shadow, so such
            ' a bar passes only when its high is below the body top.
            If anDir(nRec) = enuDirection.enuDirectionDown AndAlso fLoShadowOne > 2 * Math.Abs(fBodyOne) And fUpShadowOne < 0.3 * Math.Abs(fBodyOne) Then
                ' ReDim Preserve sets the upper bound to nNumPatterns so that index nNumPatterns
                ' exists before any field is written. Earlier entries keep their contents.
                ReDim Preserve atPatternData(nNumPatterns)
                ' The pattern code must be set before AddPattern, because when bCPRM3 is False
                ' AddPattern appends the direction letter and bar count to this string. The result
                ' is "HL1" when bCPRM3 is False and "HL" (with "L1" moved into the slope code)
                ' when it is True.
                atPatternData(nNumPatterns).sPatternCode = "H" & CStr(IIf(bCPRM3, "L", "")) 'L identifies the long line signal
                ' The arguments nRec and 1 make the span a single bar. AddPattern must run before
                ' AddResult, because the key AddResult builds comes from the codes AddPattern
                ' fills.
                AddPattern(atPatternData, nNumPatterns, oDP, nRec, 1, enuSignalSign.enuLong, bCPRM3)
                sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                ' GetDescription reads the third and fourth characters of the key, so for a key
                ' like "M-HL1-3-216" it sees "H" and "L" and returns "Hammer".
                atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                atResults(nNumPatterns).sPatternName = sName
                ' nNumMeasurements is an upper bound, not a count. Indexes 0 to 3 are written
                ' next, so callers must pass at least 3. A smaller value raises an index exception
                ' after the entry has already been added to both arrays.
                ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                ' Slot 0 holds the pattern number matching the enuCandleType ordinal. Slot 1 holds
                ' the ClassifyCandle type (0-11), slot 2 the shadow-rank pair from
                ' GetRelativeBarDimensions, and slot 3 the close-to-close change rank from
                ' GetBarIncrement.
                atResults(nNumPatterns).afMeasurements(0) = 0  '1-bar pattern
                atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec)  'Candle 0
                atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                ' The count is incremented last because every helper above indexes the new entry
                ' at nNumPatterns. Moving this earlier would make them write one slot past the
                ' entry just created.
                nNumPatterns = nNumPatterns + 1
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of OneBarBullishPatterns for bars where the direction array reads up. It applies
    ''' the same shadow-to-body test and records a short signal, pattern code "H" (plus "S" when
    ''' bCPRM3), and measurement code 16.
    ''' </summary>
    Public Sub OneBarBearishPatterns( _
        ByVal nRec As Integer, _
        ByVal oDP As CNSDPBase, _
        ByVal anDir() As enuDirection, _
        ByVal fBodyOne As Single, _
        ByVal fLoShadowOne As Single, _
        ByVal fUpShadowOne As Single, _
        ByVal sName As String, _
        ByVal nNumMeasurements As Integer, _
        ByRef atPatternData() As TypePatternData, _
        ByRef atResults() As TypePatternResult, _
        ByRef nNumPatterns As Integer, _
        ByVal bCPRM3 As Boolean)

        Dim sTrace As String = String.Empty
        Dim sDescription As String

        Try
            ' This is the same shadow test as the bullish routine: lower shadow more than twice
            ' the body and upper shadow under 0.3 of it. GetDescription turns the short variant
            ' into "Hanging Man" because the fourth key character is "S".
            If anDir(nRec) = enuDirection.enuDirectionUp AndAlso fLoShadowOne > 2 * Math.Abs(fBodyOne) And fUpShadowOne < 0.3 * Math.Abs(fBodyOne) Then
                ReDim Preserve atPatternData(nNumPatterns)
                atPatternData(nNumPatterns).sPatternCode = "H" & CStr(IIf(bCPRM3, "S", "")) 'S identifies the short line signal
                AddPattern(atPatternData, nNumPatterns, oDP, nRec, 1, enuSignalSign.enuShort, bCPRM3)
                sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                atResults(nNumPatterns).sPatternName = sName
                ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                atResults(nNumPatterns).afMeasurements(0) = 16  '1-bar pattern
                atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec)  'Candle 0
                atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                nNumPatterns = nNumPatterns + 1
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the two-bar bullish checks on bar nRec against bar nRec-1. Five of them only apply when
    ''' anDir(nRec) is down; Counterattack and Kicking are tested outside that gate. Each check is
    ''' gated by nCandleType, so with All several patterns can be appended for one bar.
    ''' </summary>
    Public Sub TwoBarBullishPatterns( _
    ByVal nRec As Integer, _
    ByVal oDP As CNSDPBase, _
    ByVal anDir() As enuDirection, _
    ByVal fBodyOne As Single, _
    ByVal fLoShadowOne As Single, _
    ByVal fUpShadowOne As Single, _
    ByVal fBodyTwo As Single, _
    ByVal fLoShadowTwo As Single, _
    ByVal fUpShadowTwo As Single, _
    ByVal sName As String, _
    ByVal nNumMeasurements As Integer, _
    ByVal nCandleType As enuCandleType, _
    ByRef atPatternData() As TypePatternData, _
    ByRef atResults() As TypePatternResult, _
    ByRef nNumPatterns As Integer, _
    ByVal bCPRM3 As Boolean)

        Dim afClose() As Single
        Dim afOpen() As Single
        Dim afLow() As Single
        Dim sDescription As String
        Dim sTrace As String = String.Empty

        Try
            ' Full price arrays are fetched because several conditions compare raw prices of bars
            ' nRec and nRec-1 directly. The body and shadow arguments alone do not carry the gaps.
            afClose = oDP.ArrClose()
            afOpen = oDP.ArrOpen()
            afLow = oDP.ArrLow()

            ' Because And does not short-circuit, every array index inside these conditions is
            ' read even when an earlier term is False. nRec must therefore be at least 1 for any
            ' check here.
            If anDir(nRec) = enuDirection.enuDirectionDown Then 'Down
                ' Piercing: the prior bar falls (fBodyTwo < 0), the current bar rises, opens below
                ' the prior low and closes above the prior body midpoint but below the prior open.
                ' Example: prior open 10, close 8 gives a midpoint of 10 + (-2)/2 = 9. A bar
                ' opening 7.5 (prior low 7.8) and closing 9.5 passes if its upper shadow is under
                ' 0.3 of its body.
                If (nCandleType = enuCandleType.Piercing Or nCandleType = enuCandleType.All) _
                AndAlso (fBodyTwo < 0 And fBodyOne > 0 And _
                afOpen(nRec) < afLow(nRec - 1) And _
                afClose(nRec) > afOpen(nRec - 1) + fBodyTwo / 2 And _
                afClose(nRec) < afOpen(nRec - 1)) And _
                fUpShadowOne < 0.3 * Math.Abs(fBodyOne) Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "P" & CStr(IIf(bCPRM3, "L", "")) 'L identifies the long line signal
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 2, enuSignalSign.enuLong, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 1 'Piercing Lines
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

                ' Engulfing: a rising current body spans a falling prior body, with prior open
                ' below the current close and prior close above the current open. Example: prior
                ' 10 to 9, current 8.8 to 10.3 passes. The pattern code has no L/S suffix even
                ' when bCPRM3 is True.
                If (nCandleType = enuCandleType.EngulfingBull Or nCandleType = enuCandleType.All) _
                    AndAlso (afClose(nRec) > afOpen(nRec) And _
                    afOpen(nRec - 1) > afClose(nRec - 1) And _
                    afOpen(nRec - 1) < afClose(nRec) And _
                    afClose(nRec - 1) > afOpen(nRec)) _
                Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "E"
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 2, enuSignalSign.enuLong, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 2 'Engulfing Bullish
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

                ' Harami: the current body must be under one eighth of a falling prior body and
                ' lie strictly inside it. The IIf picks the body top and bottom from the sign of
                ' fBodyOne. Example: prior 12 to 8 (body -4) and current 9.8 to 10.2 (0.4 < 0.5,
                ' 12 > 10.2, 8 < 9.8) passes.
                If (nCandleType = enuCandleType.HaramiBull Or nCandleType = enuCandleType.All) _
                    AndAlso (fBodyTwo < 0 And _
                    Math.Abs(fBodyOne) < Math.Abs(fBodyTwo) / 8 And _
                    afOpen(nRec - 1) > CSng(IIf(fBodyOne > 0, afClose(nRec), afOpen(nRec))) And _
                    afClose(nRec - 1) < CSng(IIf(fBodyOne > 0, afOpen(nRec), afClose(nRec)))) _
                Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "R" 'Harami
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 2, enuSignalSign.enuLong, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 3 'Harami Bullish
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

                ' Inverted hammer: the prior bar falls and its close sits above the current body
                ' top. The current body is under half the prior body, with a lower shadow under
                ' half the body and an upper shadow over three bodies. Example: body 0.2 needs an
                ' upper shadow above 0.6 and a lower shadow below 0.1.
                If (nCandleType = enuCandleType.InvertedHammer Or nCandleType = enuCandleType.All) _
                    AndAlso (fBodyTwo < 0 And _
                    afClose(nRec - 1) > CSng(IIf(fBodyOne > 0, afClose(nRec), afOpen(nRec))) And _
                    Math.Abs(fBodyOne) < Math.Abs(fBodyTwo) / 2 And _
                    fLoShadowOne < Math.Abs(fBodyOne) / 2 And _
                    fUpShadowOne > 3 * Math.Abs(fBodyOne)) _
                Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "I" & CStr(IIf(bCPRM3, "L", "")) 'L identifies the long line signal
                    ' Although found in the two-bar routine, this entry is recorded as a one-bar
                    ' span, so AddPattern builds its codes from bar nRec alone and the direction
                    ' code is "L1".
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 1, enuSignalSign.enuLong, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 4 'Inverted Hammer
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

                ' Doji star: the current body must be exactly zero (no tolerance), the prior bar
                ' must rise, the close must exceed the prior close, and the prior body must exceed
                ' three times the current bar's combined shadows. Example: prior body 2 allows
                ' combined shadows below about 0.67.
                If (nCandleType = enuCandleType.DojiStarBull Or nCandleType = enuCandleType.All) _
                    AndAlso (fBodyOne = 0 And fBodyTwo > 0 And _
                    afClose(nRec) > afClose(nRec - 1) And _
                    fBodyTwo > 3 * (fLoShadowOne + fUpShadowOne)) _
                Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "J" 'Doji Star
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 2, enuSignalSign.enuLong, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 5 'Doji Star
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

            End If

            ' Counterattack: gated on the direction at nRec-1 instead of nRec. A falling bar is
            ' followed by a larger rising one whose close lands within one eighth of its own body
            ' from the prior close. Example: prior body -3, current body 4, closes 0.3 apart (<
            ' 0.5) passes.
            If (nCandleType = enuCandleType.CounterAttackBull Or nCandleType = enuCandleType.All) _
                AndAlso (anDir(nRec - 1) = enuDirection.enuDirectionDown _
                AndAlso fBodyTwo < 0 And fBodyOne > 0 And _
                System.Math.Abs(afClose(nRec) - afClose(nRec - 1)) < fBodyOne / 8 And _
                fBodyOne > System.Math.Abs(fBodyTwo)) _
            Then
                ReDim Preserve atPatternData(nNumPatterns)
                atPatternData(nNumPatterns).sPatternCode = "C" 'Counterattack
                AddPattern(atPatternData, nNumPatterns, oDP, nRec, 2, enuSignalSign.enuLong, bCPRM3)
                sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                atResults(nNumPatterns).sPatternName = sName
                ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                atResults(nNumPatterns).afMeasurements(0) = 6 'Counterattack Bullish
                atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                nNumPatterns = nNumPatterns + 1
            End If

            'Kicking Bullish
            If (nCandleType = enuCandleType.KickingBull Or nCandleType = enuCandleType.All) _
            AndAlso (fBodyTwo < 0 And _
                fBodyOne > 0 And _
                afOpen(nRec) - afOpen(nRec - 1) > 0 And _
                fUpShadowTwo < Math.Abs(fBodyTwo) And _
                fLoShadowTwo < Math.Abs(fBodyTwo) And _
                fUpShadowOne < fBodyOne / 1 And _
                fLoShadowOne < fBodyOne / 1) _
                Then
                ' Kicking: a falling bar is followed by a rising bar that opens above the prior
                ' open. Each bar's shadows must each be smaller than its own body; the "/ 1"
                ' leaves the body unchanged. This check has no direction gate.
                ReDim Preserve atPatternData(nNumPatterns)
                atPatternData(nNumPatterns).sPatternCode = "K" 'Kicking Bullish
                AddPattern(atPatternData, nNumPatterns, oDP, nRec, 2, enuSignalSign.enuLong, bCPRM3)
                sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                atResults(nNumPatterns).sPatternName = sName
                ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                atResults(nNumPatterns).afMeasurements(0) = 7 'Kicking Bullish
                atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                nNumPatterns = nNumPatterns + 1
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Mirror of TwoBarBullishPatterns for bearish shapes. Dark cloud, engulfing, harami, shooting
    ''' star and doji star are gated on anDir(nRec) reading up. Counterattack and kicking run
    ''' outside that gate. Entries get measurement codes 17 to 23 and a short signal.
    ''' </summary>
    Public Sub TwoBarBearishPatterns(ByVal nRec As Integer, _
    ByVal oDP As CNSDPBase, _
    ByVal anDir() As enuDirection, _
    ByVal fBodyOne As Single, _
    ByVal fLoShadowOne As Single, _
    ByVal fUpShadowOne As Single, _
    ByVal fBodyTwo As Single, _
    ByVal fLoShadowTwo As Single, _
    ByVal fUpShadowTwo As Single, _
    ByVal sName As String, _
    ByVal nNumMeasurements As Integer, _
    ByVal nCandleType As enuCandleType, _
    ByRef atPatternData() As TypePatternData, _
    ByRef atResults() As TypePatternResult, _
    ByRef nNumPatterns As Integer, _
    ByVal bCPRM3 As Boolean)

        Dim afClose() As Single
        Dim afOpen() As Single
        Dim afHigh() As Single
        Dim sDescription As String
        Dim sTrace As String = String.Empty

        Try
            afClose = oDP.ArrClose()
            afOpen = oDP.ArrOpen()
            afHigh = oDP.ArrHigh()

            If anDir(nRec) = enuDirection.enuDirectionUp Then 'Up
                ' Dark cloud: the prior bar rises, the current bar falls, opens above the prior
                ' high, and closes below the prior body midpoint (open + body/2) but above the
                ' prior open. The lower shadow must be under 0.3 of the body. Example: prior 8 to
                ' 10 gives a midpoint of 9, so a close of 8.5 qualifies.
                If (nCandleType = enuCandleType.DarkCloudCover Or nCandleType = enuCandleType.All) _
                    AndAlso (fBodyTwo > 0 And fBodyOne < 0 And _
                    afOpen(nRec) > afHigh(nRec - 1) And _
                    afClose(nRec) < afOpen(nRec - 1) + fBodyTwo / 2 And _
                    afClose(nRec) > afOpen(nRec - 1)) And _
                    fLoShadowOne < 0.3 * Math.Abs(fBodyOne) _
                    Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "P" & CStr(IIf(bCPRM3, "S", "")) 'S identifies the short line signal
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 2, enuSignalSign.enuShort, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 17 'Dark Cloud Cover
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

                ' Engulfing bearish: a falling current body spans a rising prior body. Example:
                ' prior 9 to 10 and current 10.3 to 8.8 passes. The code "E" carries no suffix,
                ' and GetDescription returns the same "Engulfing Lines" for both directions.
                If (nCandleType = enuCandleType.EngulfingBear Or nCandleType = enuCandleType.All) _
                    AndAlso (afClose(nRec) < afOpen(nRec) And _
                    afOpen(nRec - 1) < afClose(nRec - 1) And _
                    afOpen(nRec - 1) > afClose(nRec) And _
                    afClose(nRec - 1) < afOpen(nRec)) _
                    Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "E"
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 2, enuSignalSign.enuShort, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 18 'Engulfing Bearish
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

                ' Harami bearish: a rising prior body holds a current body less than one eighth
                ' its size. The IIf turns fBodyOne's sign into body bottom and top. Example: prior
                ' 8 to 12 and current 10.2 to 9.8 passes because 8 < 9.8 and 12 > 10.2.
                If (nCandleType = enuCandleType.HaramiBear Or nCandleType = enuCandleType.All) _
                    AndAlso (fBodyTwo > 0 And _
                    Math.Abs(fBodyOne) < Math.Abs(fBodyTwo) / 8 And _
                    afOpen(nRec - 1) < CSng(IIf(fBodyOne < 0, afClose(nRec), afOpen(nRec))) And _
                    afClose(nRec - 1) > CSng(IIf(fBodyOne < 0, afOpen(nRec), afClose(nRec)))) _
                    Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "R" 'Harami
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 2, enuSignalSign.enuShort, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 19 'Harami Bearish
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

                ' Shooting star: the prior bar rises and closes below the current body bottom, a
                ' gap up. The current body is under half the prior body, the lower shadow is under
                ' half the body, and the upper shadow is over three bodies. It is recorded as a
                ' one-bar span like the inverted hammer.
                If (nCandleType = enuCandleType.ShootingStar Or nCandleType = enuCandleType.All) _
                    AndAlso (fBodyTwo > 0 And _
                    afClose(nRec - 1) < CSng(IIf(fBodyOne < 0, afClose(nRec), afOpen(nRec))) And _
                    Math.Abs(fBodyOne) < Math.Abs(fBodyTwo) / 2 And _
                    fLoShadowOne < Math.Abs(fBodyOne) / 2 And _
                    fUpShadowOne > 3 * Math.Abs(fBodyOne)) _
                    Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "I" & CStr(IIf(bCPRM3, "S", "")) 'S identifies the short line signal
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 1, enuSignalSign.enuShort, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 20 'Shooting Star
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

                ' Bearish doji star: zero body after a falling prior bar, closing below the prior
                ' close. The absolute prior body must exceed three times the doji's combined
                ' shadows.
                If (nCandleType = enuCandleType.DojiStarBear Or nCandleType = enuCandleType.All) _
                    AndAlso (fBodyOne = 0 And fBodyTwo < 0 And _
                    afClose(nRec) < afClose(nRec - 1) And _
                    Math.Abs(fBodyTwo) > 3 * (fLoShadowOne + fUpShadowOne)) _
                    Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "J"
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 2, enuSignalSign.enuShort, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 21 'Doji Star Bear
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

            End If

            ' Counterattack bearish: gated on an up direction at nRec-1. A rising bar is followed
            ' by a larger falling bar whose close is within one eighth of its absolute body from
            ' the prior close.
            If (nCandleType = enuCandleType.CounterAttackBear Or nCandleType = enuCandleType.All) _
                AndAlso (anDir(nRec - 1) = enuDirection.enuDirectionUp _
                AndAlso fBodyTwo > 0 And fBodyOne < 0 And _
                Math.Abs(afClose(nRec) - afClose(nRec - 1)) < Math.Abs(fBodyOne) / 8 And _
                Math.Abs(fBodyOne) > fBodyTwo) _
                Then
                ReDim Preserve atPatternData(nNumPatterns)
                atPatternData(nNumPatterns).sPatternCode = "C"
                AddPattern(atPatternData, nNumPatterns, oDP, nRec, 2, enuSignalSign.enuShort, bCPRM3)
                sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                atResults(nNumPatterns).sPatternName = sName
                ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                atResults(nNumPatterns).afMeasurements(0) = 22 'Counterattack Bearish
                atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                nNumPatterns = nNumPatterns + 1
            End If

            'Kicking Bearish
            If (nCandleType = enuCandleType.KickingBear Or nCandleType = enuCandleType.All) _
            AndAlso (fBodyTwo > 0 And _
                fBodyOne < 0 And _
                afOpen(nRec) - afOpen(nRec - 1) < 0 And _
                fUpShadowTwo < fBodyTwo And _
                fLoShadowTwo < fBodyTwo And _
                fUpShadowOne < Math.Abs(fBodyOne) And _
                fLoShadowOne < Math.Abs(fBodyOne)) _
                Then
                ' Kicking bearish: a rising bar is followed by a falling bar opening below the
                ' prior open. Each bar's shadows must each be shorter than its own body. There is
                ' no direction gate.
                ReDim Preserve atPatternData(nNumPatterns)
                atPatternData(nNumPatterns).sPatternCode = "K" 'Kicking Bearish
                AddPattern(atPatternData, nNumPatterns, oDP, nRec, 2, enuSignalSign.enuShort, bCPRM3)
                sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                atResults(nNumPatterns).sPatternName = sName
                ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                atResults(nNumPatterns).afMeasurements(0) = 23  'Kicking Bearish
                atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                nNumPatterns = nNumPatterns + 1
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the three-bar bullish checks over bars nRec-2 to nRec, plus Tasuki, which also reads
    ''' nRec-3. Morning star is gated on anDir(nRec). Three inside up, three outside up and belt
    ''' hold are gated on anDir(nRec-2). Three white soldiers and Tasuki have no direction gate.
    ''' </summary>
    Public Sub ThreeBarBullishPatterns(ByVal nRec As Integer, _
    ByVal oDP As CNSDPBase, _
    ByVal anDir() As enuDirection, _
    ByVal fBodyOne As Single, _
    ByVal fLoShadowOne As Single, _
    ByVal fUpShadowOne As Single, _
    ByVal fBodyTwo As Single, _
    ByVal fUpShadowTwo As Single, _
    ByVal fBodyThree As Single, _
    ByVal fUpShadowThree As Single, _
    ByVal sName As String, _
    ByVal nNumMeasurements As Integer, _
    ByVal nCandleType As enuCandleType, _
    ByRef atPatternData() As TypePatternData, _
    ByRef atResults() As TypePatternResult, _
    ByRef nNumPatterns As Integer, _
    ByVal bCPRM3 As Boolean)

        Dim afClose() As Single
        Dim afOpen() As Single
        Dim afLow() As Single
        Dim afHigh() As Single
        Dim sDescription As String
        Dim sTrace As String = String.Empty

        Try
            afClose = oDP.ArrClose()
            afOpen = oDP.ArrOpen()
            afHigh = oDP.ArrHigh()
            afLow = oDP.ArrLow()

            If anDir(nRec) = enuDirection.enuDirectionDown Then 'Down

                ' Morning star: a falling first bar closes above the top of a small middle body,
                ' under one third of the first. A rising last bar then closes above the first
                ' bar's midpoint. Example: first 12 to 9 (body -3) needs a middle body under 1 and
                ' a final close above 9 + 1.5 = 10.5.
                If (nCandleType = enuCandleType.MorningStar Or nCandleType = enuCandleType.All) _
                   AndAlso (fBodyThree < 0 And _
                        afClose(nRec - 2) > CSng(IIf(fBodyTwo > 0, afClose(nRec - 1), afOpen(nRec - 1))) And _
                        Math.Abs(fBodyTwo) < Math.Abs(fBodyThree) / 3 And _
                        fBodyOne > 0 And _
                        afClose(nRec) > afClose(nRec - 2) + Math.Abs(fBodyThree) / 2) _
                    Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "M" & CStr(IIf(bCPRM3, "L", "")) 'L identifies the long signal
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 3, enuSignalSign.enuLong, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 8 'Morning Star
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

            End If

            ' Reading anDir(nRec-2) means nRec must be at least 2. Every pattern inside this block
            ' uses that bar's direction, not the latest bar's.
            If anDir(nRec - 2) = enuDirection.enuDirectionDown Then 'Down
                ' Three inside up: a rising second body sits inside a falling first body (first
                ' open above second close, first close below second open). A rising third bar then
                ' closes above the second close.
                If (nCandleType = enuCandleType.ThreeInsideUp Or nCandleType = enuCandleType.All) _
                   AndAlso (fBodyThree < 0 And fBodyTwo > 0 And _
                    afOpen(nRec - 2) > afClose(nRec - 1) And _
                    afClose(nRec - 2) < afOpen(nRec - 1) And _
                    fBodyOne > 0 And _
                    afClose(nRec) > afClose(nRec - 1)) _
                    Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "U" & CStr(IIf(bCPRM3, "L", "")) 'L identifies the long line signal
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 3, enuSignalSign.enuLong, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 9 'Three Inside Up
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

                ' Three outside up: the rising second body engulfs the falling first (first open
                ' below second close, first close above second open), and a rising third bar
                ' closes higher than the second.
                If (nCandleType = enuCandleType.ThreeOutsideUp Or nCandleType = enuCandleType.All) _
                    AndAlso (fBodyThree < 0 And fBodyTwo > 0 And _
                    afOpen(nRec - 2) < afClose(nRec - 1) And _
                    afClose(nRec - 2) > afOpen(nRec - 1) And _
                    fBodyOne > 0 And _
                    afClose(nRec) > afClose(nRec - 1)) _
                    Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "O" & CStr(IIf(bCPRM3, "L", "")) 'Three Outside Up
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 3, enuSignalSign.enuLong, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 10 'Three Outside Bullish
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

                ' Belt hold: the last body must rise, exceed 2.5 times the summed absolute bodies
                ' of the two bars before it, open exactly at the low (zero lower shadow) and keep
                ' some upper shadow. Example: prior bodies 0.4 and 0.6 need a body above 2.5. The
                ' entry is recorded as a one-bar span.
                If (nCandleType = enuCandleType.BeltHoldBull Or nCandleType = enuCandleType.All) _
                    AndAlso (fBodyOne > 0 And _
                    fBodyOne > 5 * (Math.Abs(fBodyTwo) + Math.Abs(fBodyThree)) / 2 And _
                    fLoShadowOne = 0 And _
                    fUpShadowOne > 0) _
                    Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "B"
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 1, enuSignalSign.enuLong, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 11 'Belt Hold bullish
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

            End If

            ' Three white soldiers: three rising bodies, each with an upper shadow under a third
            ' of its body. Closes and opens climb bar by bar, and each open stays below the prior
            ' close, so it opens inside the previous body.
            If (nCandleType = enuCandleType.ThreeWhiteSoldiers Or nCandleType = enuCandleType.All) _
                AndAlso (fBodyOne > 0 And fBodyTwo > 0 And fBodyThree > 0 And _
                fUpShadowOne < fBodyOne / 3 And _
                fUpShadowTwo < fBodyTwo / 3 And _
                fUpShadowThree < fBodyThree / 3 And _
                afClose(nRec) > afClose(nRec - 1) And _
                afClose(nRec - 1) > afClose(nRec - 2) And _
                afOpen(nRec) > afOpen(nRec - 1) And _
                afOpen(nRec - 1) > afOpen(nRec - 2) And _
                afOpen(nRec) < afClose(nRec - 1) And _
                afOpen(nRec - 1) < afClose(nRec - 2)) _
                Then
                ReDim Preserve atPatternData(nNumPatterns)
                atPatternData(nNumPatterns).sPatternCode = "3" & CStr(IIf(bCPRM3, "L", "")) 'Three White Soldiers
                AddPattern(atPatternData, nNumPatterns, oDP, nRec, 3, enuSignalSign.enuLong, bCPRM3)
                sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                atResults(nNumPatterns).sPatternName = sName
                ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                atResults(nNumPatterns).afMeasurements(0) = 12 'Three White Soldiers
                atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                nNumPatterns = nNumPatterns + 1
            End If

            ' Tasuki bullish reads bar nRec-3, so nRec must be at least 3. The AndAlso skips the
            ' rest when bar nRec-2 did not close below bar nRec-3. Then two rising bars are
            ' separated by a gap (high of nRec-2 below low of nRec-1). A falling third bar opens
            ' inside the second body and closes below the second bar's low.
            If (nCandleType = enuCandleType.TasukiBull Or nCandleType = enuCandleType.All) _
                AndAlso (afClose(nRec - 2) < afClose(nRec - 3)) _
                AndAlso (fBodyThree > 0 And fBodyTwo > 0 And _
                afHigh(nRec - 2) < afLow(nRec - 1) And _
                fBodyOne < 0 And _
                afOpen(nRec) > afOpen(nRec - 1) And _
                afOpen(nRec) < afClose(nRec - 1) And _
                afClose(nRec) < afLow(nRec - 1)) Then
                ReDim Preserve atPatternData(nNumPatterns)
                atPatternData(nNumPatterns).sPatternCode = "T"
                AddPattern(atPatternData, nNumPatterns, oDP, nRec, 3, enuSignalSign.enuLong, bCPRM3)
                sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                atResults(nNumPatterns).sPatternName = sName
                ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                atResults(nNumPatterns).afMeasurements(0) = 13 'Tasuki Bullish
                atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                nNumPatterns = nNumPatterns + 1
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Bearish counterpart of ThreeBarBullishPatterns, with codes 24 to 30. Evening star is gated
    ''' on anDir(nRec), and inside down, outside down and belt hold on anDir(nRec-2). Three black
    ''' crows is ungated, and side-by-side lines and Tasuki need bar nRec-2 to close below bar
    ''' nRec-3.
    ''' </summary>
    Public Sub ThreeBarBearishPatterns(ByVal nRec As Integer, _
    ByVal oDP As CNSDPBase, _
    ByVal anDir() As enuDirection, _
    ByVal fBodyOne As Single, _
    ByVal fLoShadowOne As Single, _
    ByVal fUpShadowOne As Single, _
    ByVal fBodyTwo As Single, _
    ByVal fLoShadowTwo As Single, _
    ByVal fBodyThree As Single, _
    ByVal fLoShadowThree As Single, _
    ByVal sName As String, _
    ByVal nNumMeasurements As Integer, _
    ByVal nCandleType As enuCandleType, _
    ByRef atPatternData() As TypePatternData, _
    ByRef atResults() As TypePatternResult, _
    ByRef nNumPatterns As Integer, _
    ByVal bCPRM3 As Boolean)

        Dim afClose() As Single
        Dim afOpen() As Single
        Dim afLow() As Single
        Dim afHigh() As Single
        Dim sDescription As String
        Dim sTrace As String = String.Empty

        Try
            afClose = oDP.ArrClose()
            afOpen = oDP.ArrOpen()
            afHigh = oDP.ArrHigh()
            afLow = oDP.ArrLow()

            If anDir(nRec) = enuDirection.enuDirectionUp Then 'UP
                ' Evening star: a rising first bar closes below the bottom of a small middle body
                ' (under a third of the first). A falling last bar then closes below the first
                ' close minus half the first body. Example: first 9 to 12 needs a final close
                ' below 12 - 1.5 = 10.5.
                If (nCandleType = enuCandleType.EveningStar Or nCandleType = enuCandleType.All) _
                   AndAlso (fBodyThree > 0 And _
                        afClose(nRec - 2) < CSng(IIf(fBodyTwo < 0, afClose(nRec - 1), afOpen(nRec - 1))) And _
                        Math.Abs(fBodyTwo) < Math.Abs(fBodyThree) / 3 And _
                        fBodyOne < 0 And _
                        afClose(nRec) < afClose(nRec - 2) - Math.Abs(fBodyThree) / 2) _
                    Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "M" & CStr(IIf(bCPRM3, "S", "")) 'S identifies the short signal
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 3, enuSignalSign.enuShort, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 24 'Evening Star
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

            End If

            If anDir(nRec - 2) = enuDirection.enuDirectionUp Then 'UP
                ' Three inside down: a falling second body lies within a rising first body, and a
                ' falling third bar closes below the second close.
                If (nCandleType = enuCandleType.ThreeInsideDown Or nCandleType = enuCandleType.All) _
                   AndAlso (fBodyThree > 0 And fBodyTwo < 0 And _
                    afOpen(nRec - 2) < afClose(nRec - 1) And _
                    afClose(nRec - 2) > afOpen(nRec - 1) And _
                    fBodyOne < 0 And _
                    afClose(nRec) < afClose(nRec - 1)) _
                    Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "U" & CStr(IIf(bCPRM3, "S", "")) 'S identifies the short signal
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 3, enuSignalSign.enuShort, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 25 'Three Inside Down
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

                ' Three outside down: the falling second body engulfs the rising first, and a
                ' falling third bar closes below the second.
                If (nCandleType = enuCandleType.ThreeOutsideDown Or nCandleType = enuCandleType.All) _
                    AndAlso (fBodyThree > 0 And fBodyTwo < 0 And _
                    afOpen(nRec - 2) > afClose(nRec - 1) And _
                    afClose(nRec - 2) < afOpen(nRec - 1) And _
                    fBodyOne < 0 And _
                    afClose(nRec) < afClose(nRec - 1)) _
                    Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "O" & CStr(IIf(bCPRM3, "S", "")) 'Three Outside Down
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 3, enuSignalSign.enuShort, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 26 'Three Outside Bearish
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

                ' Bearish belt hold: the falling last body exceeds 2.5 times the two prior
                ' absolute bodies combined. It opens exactly at the high (zero upper shadow) and
                ' keeps a positive lower shadow. It is recorded as a one-bar span.
                If (nCandleType = enuCandleType.BeltHoldBear Or nCandleType = enuCandleType.All) _
                    AndAlso (fBodyOne < 0 And _
                    Math.Abs(fBodyOne) > 5 * (Math.Abs(fBodyTwo) + Math.Abs(fBodyThree)) / 2 And _
                    fUpShadowOne = 0 And _
                    fLoShadowOne > 0) _
                    Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "B"
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 1, enuSignalSign.enuShort, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 27 'Belt Hold Bearish
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

            End If

            ' Three black crows: three falling bodies, each with a lower shadow under a third of
            ' its body. Closes and opens step down, and each open stays above the prior close,
            ' inside the previous body.
            If (nCandleType = enuCandleType.ThreeBlackCrows Or nCandleType = enuCandleType.All) _
                AndAlso (fBodyOne < 0 And fBodyTwo < 0 And fBodyThree < 0 And _
                fLoShadowOne < Math.Abs(fBodyOne) / 3 And _
                fLoShadowTwo < Math.Abs(fBodyTwo) / 3 And _
                fLoShadowThree < Math.Abs(fBodyThree) / 3 And _
                afClose(nRec) < afClose(nRec - 1) And _
                afClose(nRec - 1) < afClose(nRec - 2) And _
                afOpen(nRec) < afOpen(nRec - 1) And _
                afOpen(nRec - 1) < afOpen(nRec - 2) And _
                afOpen(nRec) > afClose(nRec - 1) And _
                afOpen(nRec - 1) > afClose(nRec - 2)) _
                Then
                ReDim Preserve atPatternData(nNumPatterns)
                atPatternData(nNumPatterns).sPatternCode = "3" & CStr(IIf(bCPRM3, "S", "")) 'Three Black Crows
                AddPattern(atPatternData, nNumPatterns, oDP, nRec, 3, enuSignalSign.enuShort, bCPRM3)
                sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                atResults(nNumPatterns).sPatternName = sName
                ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                atResults(nNumPatterns).afMeasurements(0) = 28 'Three Black Crows
                atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                nNumPatterns = nNumPatterns + 1
            End If

            ' Both patterns below read bar nRec-3, so nRec must be at least 3. They only run after
            ' bar nRec-2 closed lower than bar nRec-3.
            If afClose(nRec - 2) < afClose(nRec - 3) Then
                ' Side-by-side lines: bar nRec-2 closes above bar nRec-1. The last two bars both
                ' rise, with closes within a fifth of the larger body, and each body is less than
                ' twice the other. Example: bodies 1.0 and 1.5 allow closes up to 0.3 apart. It is
                ' coded "S" with a short signal.
                If (nCandleType = enuCandleType.SideBySideWhiteLines Or nCandleType = enuCandleType.All) _
                    AndAlso (afClose(nRec - 2) > afClose(nRec - 1) And fBodyOne > 0 And fBodyTwo > 0 And _
                    Math.Abs(afClose(nRec) - afClose(nRec - 1)) < CSng(IIf(fBodyOne > fBodyTwo, fBodyOne, fBodyTwo)) / 5 And _
                    fBodyOne < 2 * fBodyTwo And fBodyTwo < 2 * fBodyOne) _
                    Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "S" & CStr(IIf(bCPRM3, "S", "")) 'S identifies the short signal
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 3, enuSignalSign.enuShort, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 29 'Side By Side White Lines
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

                ' Tasuki bearish: two falling bars with a gap (low of nRec-2 above high of
                ' nRec-1). A rising third bar then opens inside the second body and closes above
                ' the second bar's high.
                If (nCandleType = enuCandleType.TasukiBear Or nCandleType = enuCandleType.All) _
                    AndAlso (fBodyThree < 0 And fBodyTwo < 0 And _
                    afLow(nRec - 2) > afHigh(nRec - 1) And _
                    fBodyOne > 0 And _
                    afOpen(nRec) < afOpen(nRec - 1) And _
                    afOpen(nRec) > afClose(nRec - 1) And _
                    afClose(nRec) > afHigh(nRec - 1)) Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "T"
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 3, enuSignalSign.enuShort, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 30 'Tasuki Bearish
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If

            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the five-bar bullish checks. Three methods spans bars nRec-4 to nRec, and the stick
    ''' sandwich compares closes back to nRec-4. CandleMeasurements already requires nRec of at
    ''' least 4, which every index here relies on.
    ''' </summary>
    Public Sub FiveBarBullishPatterns(ByVal nRec As Integer, _
    ByVal oDP As CNSDPBase, _
    ByVal anDir() As enuDirection, _
    ByVal fBodyOne As Single, _
    ByVal fBodyTwo As Single, _
    ByVal fBodyThree As Single, _
    ByVal fBodyFour As Single, _
    ByVal fBodyFive As Single, _
    ByVal sName As String, _
    ByVal nNumMeasurements As Integer, _
    ByVal nCandleType As enuCandleType, _
    ByRef atPatternData() As TypePatternData, _
    ByRef atResults() As TypePatternResult, _
    ByRef nNumPatterns As Integer, _
    ByVal bCPRM3 As Boolean)

        Dim afClose() As Single
        Dim afOpen() As Single
        Dim afLow() As Single
        Dim sDescription As String
        Dim sTrace As String = String.Empty

        Try
            afClose = oDP.ArrClose()
            afOpen = oDP.ArrOpen()
            afLow = oDP.ArrLow()

            ' Three methods bullish: gated on an up direction at nRec-3. A rising first bar is
            ' followed by three falling bars, each under half the first body, with the close of
            ' nRec-1 below that of nRec-3. A rising last bar closes above the open of nRec-1.
            ' Example: first body 4 allows small bodies below 2.
            If (nCandleType = enuCandleType.ThreeMethodsBull Or nCandleType = enuCandleType.All) _
                   AndAlso (anDir(nRec - 3) = enuDirection.enuDirectionUp AndAlso fBodyOne > 0 And fBodyTwo < 0 And _
                    fBodyThree < 0 And fBodyFour < 0 And fBodyFive > 0 And _
                    Math.Abs(fBodyFour) < fBodyFive / 2 And _
                    Math.Abs(fBodyThree) < fBodyFive / 2 And _
                    Math.Abs(fBodyTwo) < fBodyFive / 2 And _
                    afClose(nRec - 1) < afClose(nRec - 3) And _
                    afClose(nRec) > afOpen(nRec - 1)) Then
                ReDim Preserve atPatternData(nNumPatterns)
                atPatternData(nNumPatterns).sPatternCode = "D"
                AddPattern(atPatternData, nNumPatterns, oDP, nRec, 5, enuSignalSign.enuLong, bCPRM3)
                sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                atResults(nNumPatterns).sPatternName = sName
                ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                atResults(nNumPatterns).afMeasurements(0) = 14 'Three Methods Bullish
                atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                nNumPatterns = nNumPatterns + 1
            End If

            ' Stick sandwich: closes fall from nRec-4 through nRec-2. A falling bar nRec-2 is
            ' followed by a rising bar whose low stays above that close, then a falling last bar.
            ' The last close must land within one eighth of the larger of the two falling bodies
            ' from the close of nRec-2. Example: bodies -2 and -1.6 give a tolerance of 0.25.
            If (nCandleType = enuCandleType.StickSandwich Or nCandleType = enuCandleType.All) _
                AndAlso (afClose(nRec - 2) < afClose(nRec - 3) AndAlso afClose(nRec - 3) < afClose(nRec - 4) And _
                fBodyThree < 0 And fBodyTwo > 0 And _
                        afLow(nRec - 1) > afClose(nRec - 2) And _
                        fBodyOne < 0 And _
                        Math.Abs(afClose(nRec - 2) - afClose(nRec)) < CSng(IIf(Math.Abs(fBodyThree) > Math.Abs(fBodyOne), Math.Abs(fBodyThree), Math.Abs(fBodyOne))) / 8) Then
                ReDim Preserve atPatternData(nNumPatterns)
                atPatternData(nNumPatterns).sPatternCode = "S" & CStr(IIf(bCPRM3, "L", "")) 'L identifies the long signal
                ' The five-bar routine records this pattern as a three-bar span, so its start
                ' record and codes cover bars nRec-2 to nRec only.
                AddPattern(atPatternData, nNumPatterns, oDP, nRec, 3, enuSignalSign.enuLong, bCPRM3)
                sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                atResults(nNumPatterns).sPatternName = sName
                ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                atResults(nNumPatterns).afMeasurements(0) = 15 'Stick Sandwich
                atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                nNumPatterns = nNumPatterns + 1
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Bearish three methods check, with no nCandleType filter. It runs whenever this routine is
    ''' called and anDir(nRec-3) reads down, and appends measurement code 31 with a short signal.
    ''' </summary>
    Public Sub FiveBarBearishPatterns(ByVal nRec As Integer, ByVal oDP As CNSDPBase, ByVal anDir() As enuDirection, ByVal fBodyOne As Single, ByVal fBodyTwo As Single, ByVal fBodyThree As Single, ByVal fBodyFour As Single, ByVal fBodyFive As Single, ByVal sName As String, ByVal nNumMeasurements As Integer, ByRef atPatternData() As TypePatternData, ByRef atResults() As TypePatternResult, ByRef nNumPatterns As Integer, ByVal bCPRM3 As Boolean)

        Dim afClose() As Single
        Dim afOpen() As Single
        Dim sDescription As String
        Dim sTrace As String = String.Empty

        Try
            afClose = oDP.ArrClose()
            afOpen = oDP.ArrOpen()

            If anDir(nRec - 3) = enuDirection.enuDirectionDown Then 'Down
                ' A falling first bar (nRec-4) is followed by three rising bars, each under half
                ' its absolute body, with the close of nRec-1 above that of nRec-3. A falling last
                ' bar closes below the open of nRec-1.
                If (fBodyOne < 0 And fBodyTwo > 0 And fBodyThree > 0 And _
                    fBodyFour > 0 And fBodyFive < 0 And _
                    fBodyFour < Math.Abs(fBodyFive) / 2 And _
                    fBodyThree < Math.Abs(fBodyFive) / 2 And _
                    fBodyTwo < Math.Abs(fBodyFive) / 2 And _
                    afClose(nRec - 1) > afClose(nRec - 3) And _
                    afClose(nRec) < afOpen(nRec - 1)) Then
                    ReDim Preserve atPatternData(nNumPatterns)
                    atPatternData(nNumPatterns).sPatternCode = "D"
                    AddPattern(atPatternData, nNumPatterns, oDP, nRec, 5, enuSignalSign.enuShort, bCPRM3)
                    sDescription = AddResult(atPatternData, nNumPatterns, atResults, bCPRM3)
                    atResults(nNumPatterns).sDescription = GetDescription(sDescription)
                    atResults(nNumPatterns).sPatternName = sName
                    ReDim Preserve atResults(nNumPatterns).afMeasurements(nNumMeasurements)
                    atResults(nNumPatterns).afMeasurements(0) = 31 'Three Methods Bearish
                    atResults(nNumPatterns).afMeasurements(1) = ClassifyCandle(oDP, nRec) 'Candle 0
                    atResults(nNumPatterns).afMeasurements(2) = GetRelativeBarDimensions(oDP, nRec)
                    atResults(nNumPatterns).afMeasurements(3) = GetBarIncrement(oDP, nRec)
                    nNumPatterns = nNumPatterns + 1
                End If
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Fills span, dates, term, direction and the pattern, slope and time codes of the entry at
    ''' nNumPatterns, which the caller has just created with ReDim Preserve. The term is always set
    ''' to medium, so every key built later starts with "M".
    ''' </summary>
    Private Sub AddPattern(ByRef atPatternData() As TypePatternData, ByVal nNumPatterns As Integer, ByVal oDP As CNSDPBase, ByVal nEndRec As Integer, ByVal nBars As Integer, ByVal nDirection As enuSignalSign, ByVal bCPRM3 As Boolean)

        Dim sPatternCode As String

        With atPatternData(nNumPatterns)

            ' The span runs backwards from the end bar. Example: nEndRec 100 with nBars 3 gives
            ' nStartRec 98, and oDP.Date supplies both dates from those records.
            .nStartRec = nEndRec - (nBars - 1)
            .dStartDate = oDP.Date(.nStartRec)
            .nEndRec = nEndRec
            .dEndDate = oDP.Date(nEndRec)
            .nTerm = enuTerm.enuTermMedium
            .nDirection = nDirection

            ' The direction code is "L" or "S" followed by the bar count, for example "S3" for a
            ' three-bar short signal.
            sPatternCode = CStr(IIf(.nDirection = enuSignalSign.enuLong, "L", "S")) & nBars
            ' When bCPRM3 is True the direction code replaces sSlopeCode and the pattern code is
            ' left as the caller set it. Otherwise it is appended to the pattern code, and
            ' sSlopeCode starts from its current value, where a Nothing string concatenates as
            ' empty.
            If bCPRM3 Then
                .sSlopeCode = sPatternCode
            Else
                .sPatternCode = .sPatternCode & sPatternCode 'Lx or Sx identify the Long or Short line signal for 1 bar patterns
            End If

            ' nBars must be 1, 2, 3 or 5. Any other count leaves the slope and time codes without
            ' candle data.
            Select Case nBars

                Case 1
                    .sSlopeCode = .sSlopeCode & ClassifyCandle(oDP, nEndRec)
                    ' For one bar the time code is the shadow-rank value followed by the change
                    ' rank. Example: dimensions 21 and increment 6 give "216".
                    .sTimeCode = GetRelativeBarDimensions(oDP, nEndRec) & GetBarIncrement(oDP, nEndRec)
                Case 2
                    .sSlopeCode = .sSlopeCode & ClassifyCandle(oDP, nEndRec) & ClassifyCandle(oDP, nEndRec - 1) 'Candle 0 & 1
                    .sTimeCode = GetRelativeBarDimensions(oDP, nEndRec) & GetRelativeBarDimensions(oDP, nEndRec - 1) & GetBarIncrement(oDP, nEndRec)
                Case 3
                    .sSlopeCode = .sSlopeCode & ClassifyCandle(oDP, nEndRec) & ClassifyCandle(oDP, nEndRec - 1) & ClassifyCandle(oDP, nEndRec - 2) 'Candle 0, 1 & 2
                    .sTimeCode = GetBarIncrement(oDP, nEndRec) & GetBarIncrement(oDP, nEndRec - 1) & GetBarIncrement(oDP, nEndRec - 2)
                ' For five bars the slope code holds classifications of the last three bars only,
                ' while the time code holds change ranks for all five.
                Case 5
                    .sSlopeCode = .sSlopeCode & ClassifyCandle(oDP, nEndRec) & ClassifyCandle(oDP, nEndRec - 1) & ClassifyCandle(oDP, nEndRec - 2) 'Candle 0, 1 & 2
                    .sTimeCode = GetBarIncrement(oDP, nEndRec) & GetBarIncrement(oDP, nEndRec - 1) & GetBarIncrement(oDP, nEndRec - 2) & GetBarIncrement(oDP, nEndRec - 3) & GetBarIncrement(oDP, nEndRec - 4)
            End Select

            .nType = enuPatternType.enuPatternFormed
        End With
    End Sub

    ''' <summary>
    ''' Maps one bar to an integer 0-11 by which of open and close coincide with high or low. 0
    ''' means high equals low. 1-3 mean the open is at the high, and 4-5 the close is at the high.
    ''' 6-8 mean the high is above both with open and/or close at the low. 9-11 mean both lie
    ''' strictly inside the range: equal, falling or rising.
    ''' </summary>
    Private Function ClassifyCandle(ByVal oDP As CNSDPBase, ByVal nEndRec As Integer) As Integer

        Dim afOpen() As Single
        Dim afHigh() As Single
        Dim afLow() As Single
        Dim afClose() As Single
        Dim nType As Integer
        Dim sClass As String
        Dim bTest As Boolean

        afClose = oDP.ArrClose()
        afOpen = oDP.ArrOpen()
        afHigh = oDP.ArrHigh()
        afLow = oDP.ArrLow()

        bTest = True

        ' Comparing the Boolean results with bTest, which is True, is the same as testing each
        ' equality directly. Tests use exact Single equality, so prices that differ by rounding do
        ' not count as equal.
        If bTest = (afHigh(nEndRec) = afLow(nEndRec)) Then
            sClass = "LHOC"
            nType = 0
        ElseIf bTest = (afHigh(nEndRec) = afOpen(nEndRec)) Then
            sClass = "O"
            If afHigh(nEndRec) = afClose(nEndRec) Then
                sClass = sClass & "CHL"
                nType = 1

            Else
                sClass = sClass & "H"
                If afLow(nEndRec) = afClose(nEndRec) Then
                    sClass = sClass & "LC"
                    nType = 2
                Else
                    sClass = sClass & "CL"
                    nType = 3
                End If
            End If
        ElseIf bTest = (afHigh(nEndRec) = afClose(nEndRec)) Then
            sClass = "CH"
            If afLow(nEndRec) = afOpen(nEndRec) Then
                sClass = sClass & "LO"
                nType = 4
            Else
                sClass = sClass & "OL"
                nType = 5
            End If
        Else
            ' In this branch the high exceeds both open and close. Example: open 10, close 11,
            ' high 12, low 9.5 falls through all equalities and, since close exceeds open, returns
            ' 11.
            sClass = "H"
            If afOpen(nEndRec) = afLow(nEndRec) And _
                afClose(nEndRec) = afLow(nEndRec) Then
                sClass = sClass & "LOC"
                nType = 6
            ElseIf afOpen(nEndRec) = afLow(nEndRec) Then
                sClass = sClass & "CLO"
                nType = 7
            ElseIf afClose(nEndRec) = afLow(nEndRec) Then
                sClass = sClass & "OLC"
                nType = 8
            Else
                If afOpen(nEndRec) = afClose(nEndRec) Then
                    nType = 9
                Else
                    If afOpen(nEndRec) > afClose(nEndRec) Then
                        sClass = sClass & "OCL"
                        nType = 10
                    Else
                        sClass = sClass & "COL"
                        nType = 11
                    End If
                End If
            End If
        End If

        Return nType

    End Function


    ''' <summary>
    ''' Ranks the percentage change from the previous close to this close. Moves within ±0.05% get
    ''' 5. Rises from 0.05% map from 6 upward, and falls from -0.05% map from 4 downward. Rounding
    ''' uses CInt, which rounds halves to even.
    ''' </summary>
    Private Function GetBarIncrement(ByVal oDP As CNSDPBase, ByVal nRec As Integer) As Integer

        Dim nReturnVal As Integer
        Dim fChangePct As Single

        ' A zero previous close would make the percentage divide by zero, so rank 0 is returned
        ' instead. Index nRec-1 must exist.
        If (oDP.Close(nRec - 1)) = 0 Then Return 0

        fChangePct = (oDP.Close(nRec) - oDP.Close(nRec - 1)) / oDP.Close(nRec - 1) * 100

        Select Case True

            ' The rank is 9 minus 1.5 times log10(5 / change). Examples: +5% gives 9, +0.5% gives
            ' 7.5 which becomes 8, +0.05% gives 6, and +50% gives 10.5 which CInt rounds to 10.
            Case fChangePct >= 0.05 '(9 to 5)
                nReturnVal = CInt(9 - 1.5 * Math.Log10(Math.Abs(5 / fChangePct)))
            ' Falling bars use 1 + 1.5 times log10(5 / |change|). Examples: -0.05% gives 4, -0.5%
            ' gives 2.5 which rounds to 2, and -5% gives 1.
            Case fChangePct <= -0.05 '(1 to 5)
                nReturnVal = CInt(1 + 1.5 * Math.Log10(Math.Abs(5 / fChangePct)))
            Case Else
                nReturnVal = 5

        End Select

        Return nReturnVal

    End Function

    ''' <summary>
    ''' Ranks each shadow relative to the body and returns the two ranks as a two-digit number,
    ''' upper rank first.
    ''' </summary>
    Private Function GetRelativeBarDimensions(ByVal oDP As CNSDPBase, ByVal nRec As Integer) As Integer
        'To find out the upper and lower shadows

        Dim fUpperShadow As Single
        Dim fLowerShadow As Single
        Dim fDenom As Single

        fDenom = oDP.Open(nRec) - oDP.Close(nRec)

        ' A zero body would divide by zero, so 44 is returned. Both shadows reaching rank 4 also
        ' produces 44.
        If fDenom = 0 Then Return 44

        ' With open above close the upper shadow starts at the open and the lower at the close;
        ' otherwise the roles swap. Each shadow is measured from the body edge nearest to it.
        fUpperShadow = IIf(fDenom > 0, oDP.High(nRec) - oDP.Open(nRec), oDP.High(nRec) - oDP.Close(nRec))
        fLowerShadow = IIf(fDenom > 0, oDP.Close(nRec) - oDP.Low(nRec), oDP.Open(nRec) - oDP.Low(nRec))

        fUpperShadow = Math.Abs(fUpperShadow / fDenom)
        fLowerShadow = Math.Abs(fLowerShadow / fDenom)

        ' A ratio of at least 0.01 becomes log10(ratio) + 2, capped at 4: 0.01 gives 0, 0.1 gives
        ' 1, 1 gives 2 and 10 gives 3. Smaller ratios stay below 0.01 and round to 0. Example:
        ' open 10, close 8, high 11 gives ratio 0.5, rank 1.7, which rounds to 2.
        If fUpperShadow >= 0.01 Then fUpperShadow = CSng(Math.Min(Math.Log10(fUpperShadow) + 2, 4)) 'Create ranks
        If fLowerShadow >= 0.01 Then fLowerShadow = CSng(Math.Min(Math.Log10(fLowerShadow) + 2, 4)) 'Create ranks

        ' The ranks are joined as text and parsed back, so upper 2 and lower 1 give 21. A zero
        ' upper rank drops its digit, so "03" returns 3.
        Return CInt(CStr(CInt(fUpperShadow)) & CStr(CInt(fLowerShadow)))

    End Function

    ''' <summary>
    ''' Turns a pattern key into a display name. Only the first two characters of the pattern code
    ''' matter: the letter picks the pattern and a following "L" picks the long variant. If an
    ''' exception is handled, the function returns Nothing.
    ''' </summary>
    Public Function GetDescription(ByVal sKey As String) As String

        Dim sBar As String
        Dim bLong As Boolean

        Dim sTrace As String = String.Empty

        Try
            ' Mid is 1-based. In a key such as "M-HL1-3-216" position 3 is "H" and position 4 is
            ' "L". This relies on TermToString producing a single character before the first
            ' hyphen.
            bLong = Mid(sKey, 4, 1) = "L"
            sBar = Mid(sKey, 3, 1)
            If sBar = "H" Then
                Return CStr(IIf(bLong, "Hammer", "Hanging Man"))
            ElseIf sBar = "B" Then
                Return "Belt Hold"
            ElseIf sBar = "P" Then
                Return CStr(IIf(bLong, "Piercing Lines", "Dark Cloud Cover"))
            ElseIf sBar = "E" Then
                Return "Engulfing Lines"
            ElseIf sBar = "R" Then
                Return "Harami"
            ElseIf sBar = "I" Then
                Return CStr(IIf(bLong, "Inverted Hammer", "Shooting Star"))
            ElseIf sBar = "C" Then
                Return "Counterattack"
            ElseIf sBar = "K" Then
                Return "Kicking"
            ElseIf sBar = "J" Then
                Return "Doji Star"
            ElseIf sBar = "M" Then
                Return CStr(IIf(bLong, "Morning Star", "Evening Star"))
            ElseIf sBar = "U" Then
                Return CStr(IIf(bLong, "Three Inside Up", "Three Inside Down"))
            ElseIf sBar = "O" Then
                Return CStr(IIf(bLong, "Three Outside Up", "Three Outside Down"))
            ElseIf sBar = "3" Then
                Return CStr(IIf(bLong, "Three White Soldiers", "Three Black Crows"))
            ElseIf sBar = "S" Then
                ' The same letter serves two patterns: "SL" (long) names the stick sandwich and
                ' "SS" names side-by-side white lines.
                Return CStr(IIf(bLong, "Stick Sandwich", "Side By Side White Lines"))
            ElseIf sBar = "T" Then
                Return "Tasuki"
            ElseIf sBar = "D" Then
                Return "Three Methods"
            Else
                ' Reached for any other first character, including keys shorter than three
                ' characters, where Mid returns an empty string.
                Return "Unknown pattern!"
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Function

#End Region

#Region " APPROXIMATION "
    ''' <summary>
    ''' Scans bars nStartRec to nEndRec inclusive for the highest high and lowest low and their
    ''' indexes. Strict comparisons keep the earliest bar on ties. If nEndRec is below nStartRec,
    ''' only the start bar is used.
    ''' </summary>
    Public Sub GetExtremes( _
        ByVal oDP As CNSDPBase, _
        ByVal nStartRec As Integer, _
        ByVal nEndRec As Integer, _
        ByRef fLowValue As Single, _
        ByRef fHighValue As Single, _
        ByRef nLowValue As Integer, _
        ByRef nHighValue As Integer)

        Dim nI As Integer
        Dim sTrace As String = String.Empty

        Try
            fHighValue = oDP.High(nStartRec)
            nHighValue = nStartRec
            fLowValue = oDP.Low(nStartRec)
            nLowValue = nStartRec

            ' The first bar seeds both extremes, so the loop starts one bar later. Each later bar
            ' can replace the high, the low, or both.
            For nI = nStartRec + 1 To nEndRec
                If fHighValue < oDP.High(nI) Then
                    fHighValue = oDP.High(nI)
                    nHighValue = nI
                End If
                If fLowValue > oDP.Low(nI) Then
                    fLowValue = oDP.Low(nI)
                    nLowValue = nI
                End If
            Next nI

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try
    End Sub

    ''' <summary>
    ''' Assigns each bar a direction and box count from the box records, counts bars since the
    ''' direction last changed, and returns a value taken from one column's first box. The three
    ''' output arrays are rebuilt with upper bound nEndRec. Bars below max(nStartRec, 1) keep
    ''' default values.
    ''' </summary>
    Public Function PnFToBar(ByRef anDir() As enuDirection, ByRef anNumBoxes() As Integer, ByRef anBarsSinceReversal() As Integer, _
    ByVal atColumns() As CPNFColumn, ByVal atBoxes() As CPNFBox, ByVal nStartRec As Integer, ByVal nEndRec As Integer) As Integer

        Dim nC As Integer
        Dim nC1 As Integer
        Dim nBox As CPNFBox
        Dim nI As Integer
        Dim nMinFirstLoss As Integer = -1
        Dim sTrace As String = String.Empty

        Try
            ' ReDim without Preserve discards whatever the caller's arrays held. Only index 0 of
            ' anBarsSinceReversal is set explicitly, as the seed for the running count.
            ReDim anDir(nEndRec), anNumBoxes(nEndRec), anBarsSinceReversal(nEndRec)
            anBarsSinceReversal(0) = 0

            For nI = Math.Max(nStartRec, 1) To nEndRec

                nC1 = atColumns.Length - 1

                ' Boxes are scanned in array order. Each box starting at or before nI overwrites
                ' the bar's values, and the scan stops at the first such box whose next-box index
                ' lies beyond nI. If none stops it, the last box starting at or before nI wins.
                For nC = 0 To atBoxes.Length - 1
                    nBox = atBoxes(nC)
                    If nI >= nBox.nPriceIndex Then
                        anDir(nI) = nBox.nDirection
                        anNumBoxes(nI) = nBox.nBoxColIndex
                        If nI < nBox.nPriceIndexNextBox Then Exit For
                    End If
                Next

                ' Computed once on the first pass. It takes the column two before the last (index
                ' clamped at 0), reads its nFirstBoxIndex (clamped at 0), and keeps that box's
                ' nBox.
                If nMinFirstLoss = -1 Then
                    nMinFirstLoss = atBoxes(Math.Max(0, atColumns(Math.Max(0, nC1 - 2)).nFirstBoxIndex)).nBox
                End If

                ' The count grows by one per bar and resets to 0 when the direction differs from
                ' the previous bar. Example: directions up, up, down, down at bars 0-3 give counts
                ' 0, 1, 0, 1.
                anBarsSinceReversal(nI) = anBarsSinceReversal(nI - 1) + 1
                If (anDir(nI) <> anDir(nI - 1)) Then anBarsSinceReversal(nI) = 0

            Next

            ' The result is at least 1. If the loop never runs, nMinFirstLoss stays -1 and 1 is
            ' returned.
            Return Math.Max(1, nMinFirstLoss)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Function

#Region " PATTERN RESULTS "
    ''' <summary>
    ''' Creates or extends the result entry at nNumPatterns from the pattern data at the same index
    ''' and returns the key it built. If an exception is handled, it returns Nothing, which
    ''' GetDescription then receives.
    ''' </summary>
    Public Function AddResult(ByVal atPatternData() As TypePatternData, ByVal nNumPatterns As Integer, ByRef atResults() As TypePatternResult, ByVal bCPRM3 As Boolean) As String

        Dim sKey As String
        Dim sTrace As String = String.Empty

        Try
            ' ReDim Preserve keeps earlier results and makes index nNumPatterns available. The
            ' caller then adds description, name and measurements to the same entry.
            ReDim Preserve atResults(nNumPatterns)

            With atPatternData(nNumPatterns)

                sKey = MakePatternKey(.nTerm, .sPatternCode, .sSlopeCode, .sTimeCode)
                atResults(nNumPatterns).sPatternKey = sKey

                atResults(nNumPatterns).dStartDate = .dStartDate
                ' Form date and end date both take the pattern's end date, and every result is
                ' marked as a formed pattern.
                atResults(nNumPatterns).dFormDate = .dEndDate
                atResults(nNumPatterns).dEndDate = .dEndDate
                atResults(nNumPatterns).nDirection = .nDirection
                atResults(nNumPatterns).nType = enuPatternType.enuPatternFormed

                atResults(nNumPatterns).anBlobData = Nothing
                atResults(nNumPatterns).bCPRM3 = bCPRM3
            End With

            Return sKey

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Function

    ''' <summary>
    ''' Joins term letter, pattern code, slope code and time code with hyphens. Example: a one-bar
    ''' long hammer with bCPRM3 False, candle type 3, dimensions 21 and increment 6 gives
    ''' "M-HL1-3-216". With bCPRM3 True it gives "M-HL-L13-216".
    ''' </summary>
    Private Function MakePatternKey(ByVal nTerm As enuTerm, ByVal sPatternCode As String, ByVal sSlopeCode As String, ByVal sTimeCode As String) As String
        Dim s As String

        s = TermToString(nTerm)
        Return s & "-" & sPatternCode & "-" & sSlopeCode & "-" & sTimeCode

    End Function

    ''' <summary>
    ''' Splits a key at its first three hyphens. Everything after the third hyphen becomes the time
    ''' code. Example: "M-HL1-3-216" gives "M", "HL1", "3" and "216". With fewer than three hyphens
    ''' IndexOf returns -1 and Substring throws, and the outputs assigned before that keep their
    ''' values.
    ''' </summary>
    Public Sub ParseThePatternKey(ByVal sKey As String, ByRef sTerm As String, ByRef sPatternCode As String, ByRef sSlopeCode As String, ByRef sTimeCode As String)

        Dim nPtr As Integer
        Dim nP As Integer
        Dim sTrace As String = String.Empty

        Try
            nPtr = 0
            nP = sKey.IndexOf("-")
            ' Substring(0, nP) takes the characters before the first hyphen. From here on nPtr
            ' always points just past the last hyphen found.
            sTerm = sKey.Substring(nPtr, nP)
            nPtr = nP + 1

            nP = sKey.IndexOf("-", nPtr)
            sPatternCode = sKey.Substring(nPtr, nP - nPtr)
            nPtr = nP + 1

            nP = sKey.IndexOf("-", nPtr)
            sSlopeCode = sKey.Substring(nPtr, nP - nPtr)
            nPtr = nP + 1

            sTimeCode = sKey.Substring(nPtr)

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Converts the term to its key letter. Unlisted values, such as enuTermNone, return Nothing,
    ''' which concatenates as empty and leaves the key starting with a hyphen.
    ''' </summary>
    Private Function TermToString(ByVal nTerm As enuTerm) As String

        Select Case nTerm
            Case enuTerm.enuTermLong
                Return "L"
            Case enuTerm.enuTermMedium
                Return "M"
            Case enuTerm.enuTermShort
                Return "S"
            Case Else
                Return Nothing
        End Select

    End Function
    ''' <summary>
    ''' Sorts results by end date, start date and key, then keeps only the first result for each
    ''' distinct end date and returns a shortened array. Example: three results ending on the same
    ''' day and starting at bars 98, 99 and 100 reduce to the one starting at 98.
    ''' </summary>
    Public Function EliminateMultiplePatterns(ByVal atResults() As TypePatternResult) As TypePatternResult()

        Dim dPrevDate As Date
        Dim oComparer As clsCompareTypePatternResult
        Dim nDest As Integer
        Dim atSorted() As TypePatternResult
        Dim sTrace As String = String.Empty

        Try
            oComparer = New clsCompareTypePatternResult
            ' Array.Sort works on the array object the caller passed in, so the caller's array is
            ' reordered even though the parameter is ByVal.
            System.Array.Sort(atResults, oComparer)

            If atResults.Length > 0 Then
                ' atSorted refers to the same array as atResults. Writing at nDest is still sound
                ' because nDest never passes the element currently being read.
                atSorted = atResults
                nDest = 0
                For Each tResult As TypePatternResult In atSorted
                    If dPrevDate <> tResult.dEndDate Then
                        atResults(nDest) = tResult
                        dPrevDate = atResults(nDest).dEndDate
                        nDest += 1
                    End If
                Next
                ' Shrinking creates a new, shorter array. The caller's original array keeps its
                ' full length in sorted order, so the return value must be used.
                ReDim Preserve atResults(nDest - 1)
            End If

            Return atResults

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Function

    ''' <summary>
    ''' Returns True as soon as an entry ends at nEndRec and also meets every optional criterion.
    ''' nStartRec below 0, enuTermNone or a Nothing code each switch off that criterion. A Nothing
    ''' array returns False.
    ''' </summary>
    Public Function CheckForTypeDataDuplicates(ByRef atPatternData() As TypePatternData, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal nTerm As enuTerm, ByVal sPatternCode As String, ByVal sSlopeCode As String, ByVal sTimeCode As String) As Boolean

        Dim nI As Integer
        Dim bMatch As Boolean
        Dim sTrace As String = String.Empty

        Try
            If atPatternData Is Nothing Then Return False

            For nI = 0 To UBound(atPatternData, 1)
                ' The end record always has to match. Example: nStartRec -1 with all codes Nothing
                ' matches any entry ending at nEndRec.
                bMatch = atPatternData(nI).nEndRec = nEndRec
                If nStartRec >= 0 Then bMatch = bMatch And atPatternData(nI).nStartRec = nStartRec
                If nTerm <> enuTerm.enuTermNone Then bMatch = bMatch And atPatternData(nI).nTerm = nTerm
                If sPatternCode IsNot Nothing Then bMatch = bMatch And atPatternData(nI).sPatternCode = sPatternCode
                If sSlopeCode IsNot Nothing Then bMatch = bMatch And atPatternData(nI).sSlopeCode = sSlopeCode
                If sTimeCode IsNot Nothing Then bMatch = bMatch And atPatternData(nI).sTimeCode = sTimeCode
                If bMatch Then Return True
            Next nI

            Return False

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Function

    ''' <summary>
    ''' Comparer used by EliminateMultiplePatterns. It orders results by end date, then start date,
    ''' then pattern key, so the earliest-starting result comes first within each end date.
    ''' </summary>
    Public Class clsCompareTypePatternResult

        Implements System.Collections.IComparer

        ''' <summary>
        ''' Arguments that are not TypePatternResult raise ArgumentException inside the Try. If the
        ''' filter handles it, the function returns 0, which makes the two objects compare as equal.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

            Dim nReturnVal As Integer
            Dim p1 As TypePatternResult
            Dim p2 As TypePatternResult

            Dim sTrace As String = String.Empty

            Try
                If TypeOf x Is TypePatternResult Then
                    p1 = DirectCast(x, TypePatternResult)
                Else
                    Throw New ArgumentException("object is not a TypePatternResult")
                End If

                If TypeOf y Is TypePatternResult Then
                    p2 = DirectCast(y, TypePatternResult)
                Else
                    Throw New ArgumentException("object is not a TypePatternResult")
                End If

                ' Later criteria are only consulted on a tie, so two results ending the same day
                ' are ordered by start date and only then by key.
                nReturnVal = Date.Compare(p1.dEndDate, p2.dEndDate)

                If nReturnVal = 0 Then
                    nReturnVal = Date.Compare(p1.dStartDate, p2.dStartDate)
                End If

                If nReturnVal = 0 Then
                    nReturnVal = String.Compare(p1.sPatternKey, p2.sPatternKey)
                End If

                Return nReturnVal

            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
            End Try

        End Function
    End Class

#End Region

#End Region

#Region " FIT TRENDLINE "
    ''' <summary>
    ''' Fits a support or resistance line through the fixed pivot and one other bar, trying every
    ''' bar before nEndRec. A candidate is kept only if no other bar's body crosses the line shifted
    ''' by one tick. Among valid lines the one with the smallest total gap to the bodies wins. The
    ''' return value is the slope divided by fPivot when fPivot is positive, otherwise the raw
    ''' slope.
    ''' </summary>
    Public Function FitTrendline(ByVal afOpen() As Single, ByVal afClose() As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal nXPivot As Integer, ByVal fPivot As Single, ByVal dTickSize As Double, ByVal bSupport As Boolean, Optional ByRef fA As Single = 0, Optional ByRef fB As Single = 0, Optional ByRef fY0 As Single = 0, Optional ByRef fYF As Single = 0, Optional ByRef nXSecondPivot As Integer = 0) As Single
        'Note: this routine DOES NOT modify the afOpen and afClose arrays

        Dim Y As Single
        Dim nI As Integer
        Dim nJ As Integer
        Dim A As Single
        Dim B As Single
        Dim YPivot As Single
        Dim nX As Integer
        Dim bBreak As Boolean
        Dim bFoundLine As Boolean
        Dim fDemand As Single
        Dim fTotalOverhang As Single
        Dim fMinTotalOverhang As Single
        Dim sTrace As String = String.Empty

        Try
            ' nEndRec itself is never a candidate or a checked bar, because both loops stop one
            ' short. Skipping nXPivot keeps the slope's divisor nX - nXPivot from being zero.
            For nI = nStartRec To nEndRec - 1

                If nI <> nXPivot Then

                    nX = nI

                    If bSupport Then
                        YPivot = Math.Min(afOpen(nI), afClose(nI))
                    Else
                        YPivot = Math.Max(afOpen(nI), afClose(nI))
                    End If

                    ' Example: support pivot at bar 10, price 50, and a candidate at bar 20 with
                    ' body bottom 52 give A = 0.2 and B = 52 - 0.2·20 = 48.
                    A = (YPivot - fPivot) / (nX - nXPivot)
                    B = YPivot - A * nX

                    bBreak = False
                    fTotalOverhang = 0

                    ' Every bar except the candidate is checked, including the fixed pivot, which
                    ' passes thanks to the one-tick shift. Continuing the example, with a tick of
                    ' 0.01 the line at bar 15 is 51 - 0.01 = 50.99, and that bar's body bottom
                    ' must not lie below it.
                    For nJ = nStartRec To nEndRec - 1
                        If nJ <> nI Then
                            Y = A * nJ + B
                            If bSupport Then
                                Y = Y - CSng(dTickSize)
                                fDemand = Math.Min(afOpen(nJ), afClose(nJ))
                                bBreak = Y > fDemand
                                fTotalOverhang = fTotalOverhang + (fDemand - Y)
                            Else
                                Y = Y + CSng(dTickSize)
                                fDemand = Math.Max(afOpen(nJ), afClose(nJ))
                                bBreak = Y < fDemand
                                fTotalOverhang = fTotalOverhang + (Y - fDemand)
                            End If
                        End If
                        If bBreak Then Exit For
                    Next nJ

                    ' The first valid line is always taken, and later ones replace it only with a
                    ' strictly smaller overhang. If no candidate is valid, fA, fB and
                    ' nXSecondPivot keep the values the caller passed in.
                    If Not bBreak Then
                        If Not bFoundLine OrElse fTotalOverhang < fMinTotalOverhang Then
                            fMinTotalOverhang = fTotalOverhang
                            bFoundLine = True
                            fA = A
                            fB = B
                            nXSecondPivot = nI
                        End If
                    End If
                End If
            Next nI

            ' The end values are evaluated at nStartRec and nEndRec, even though nEndRec took no
            ' part in the fit.
            fY0 = fA * nStartRec + fB
            fYF = fA * nEndRec + fB

            ' Dividing by the pivot price gives a relative slope. Example: A = 0.5 with pivot 100
            ' returns 0.005.
            If fPivot > 0 Then
                Return fA / fPivot
            Else
                Return fA
            End If

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Function

#End Region

#Region " CALCULATE MEASUREMENTS "
    ''' <summary>
    ''' Finds the lowest body bottom and the highest body top over nStartRec to nEndRec - 1, using
    ''' open and close only, not highs or lows. The earliest bar wins on ties. The outputs are reset
    ''' first, and the start bar then seeds both extremes.
    ''' </summary>
    Public Sub FindSupportResistance(ByVal afOpen() As Single, ByVal afClose() As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByRef nXSupport As Integer, ByRef fSupport As Single, ByRef nXResistance As Integer, ByRef fResistance As Single)

        Dim nI As Integer

        Dim sTrace As String = String.Empty

        Try
            fSupport = 0
            nXSupport = 0
            fResistance = 0
            nXResistance = 0

            fSupport = Math.Min(afOpen(nStartRec), afClose(nStartRec))
            nXSupport = nStartRec
            fResistance = Math.Max(afOpen(nStartRec), afClose(nStartRec))
            nXResistance = nStartRec

            ' The loop stops before nEndRec, matching the range FitTrendline checks, so support
            ' and resistance never come from the end bar.
            For nI = nStartRec + 1 To nEndRec - 1
                If fSupport > System.Math.Min(afOpen(nI), afClose(nI)) Then
                    fSupport = System.Math.Min(afOpen(nI), afClose(nI))
                    nXSupport = nI
                End If
                If fResistance < System.Math.Max(afOpen(nI), afClose(nI)) Then
                    fResistance = System.Math.Max(afOpen(nI), afClose(nI))
                    nXResistance = nI
                End If
            Next nI

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Describes the channel between nStartRec and nEndRec in several measures. It returns pivot
    ''' positions and pivot widths as fractions of the length, both fitted slopes, and the channel
    ''' height at each end in ATR units. The support and resistance inputs are normally the outputs
    ''' of FindSupportResistance.
    ''' </summary>
    Public Sub CalculateMeasurements(ByVal oDP As CNSDPBase, ByVal afClose() As Single, ByVal afOpen() As Single, ByVal nStartRec As Integer, ByVal nEndRec As Integer, ByVal nXSupport As Integer, ByVal fSupport As Single, ByVal nXResistance As Integer, ByVal fResistance As Single, ByRef nLength As Integer, ByRef fSupportPosition As Single, ByRef fResistancePosition As Single, ByRef fLowerSlope As Single, ByRef fHigherSlope As Single, ByRef fStartHeight As Single, ByRef fEndHeight As Single, ByRef fSupportWidth As Single, ByRef fResistanceWidth As Single)

        Dim fYS0 As Single, fYRes0 As Single, fYSF As Single, fYResF As Single
        Dim nXSecondPivot As Integer

        Dim sTrace As String = String.Empty

        Try
            nLength = nEndRec - nStartRec
            ' Integer / Integer yields a Double here. Example: start 100, end 150, support at 120
            ' gives 20 / 50 = 0.4. A zero length gives Infinity or NaN rather than an exception.
            fSupportPosition = CSng((nXSupport - nStartRec) / nLength)
            fResistancePosition = CSng((nXResistance - nStartRec) / nLength)

            ' fSupportWidth must be computed before the resistance fit, because both calls write
            ' their second pivot into the same nXSecondPivot variable.
            fLowerSlope = FitTrendline(afOpen, afClose, nStartRec, nEndRec, nXSupport, fSupport, oDP.TickSize, True, 0, 0, fYS0, fYSF, nXSecondPivot)
            fSupportWidth = CSng(Math.Abs(nXSupport - nXSecondPivot) / nLength)

            fHigherSlope = FitTrendline(afOpen, afClose, nStartRec, nEndRec, nXResistance, fResistance, oDP.TickSize, False, 0, 0, fYRes0, fYResF, nXSecondPivot)
            fResistanceWidth = CSng(Math.Abs(nXResistance - nXSecondPivot) / nLength)

            fStartHeight = CSng(Math.Abs((fYRes0 - fYS0) / oDP.ATR(nStartRec)))
            fEndHeight = CSng(Math.Abs((fYResF - fYSF) / oDP.ATR(nEndRec)))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Sub

    ''' <summary>
    ''' Converts a fraction into a bucket from 0 to 10^nMagnitude - 1 after subtracting 0.05. CInt
    ''' rounds halves to even.
    ''' </summary>
    Public Function DiscretizeLength(ByVal fPosition As Single, ByVal nMagnitude As Integer) As Integer

        Dim sTrace As String = String.Empty

        Try
            ' Examples with nMagnitude 1: 0.4 gives 3.5, which rounds to 4. 0.37 gives 3.2, which
            ' becomes 3. 1.2 gives 11.5, clamped to 9. Anything at or below 0.05 gives 0.
            Return CInt(Math.Max(Math.Min((fPosition - 0.05) * 10 ^ nMagnitude, 10 ^ nMagnitude - 1), 0))

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Function

#End Region

#Region " DIVERSE "

    ''' <summary>
    ''' Solves the system aX + bY + cZ = j, dX + eY + fZ = k, gX + hY + iZ = l with Cramer's rule.
    ''' Example: the identity coefficients with j, k, l = 1, 2, 3 give X = 1, Y = 2, Z = 3.
    ''' </summary>
    Public Function Cramer(ByVal fA As Single, ByVal fB As Single, ByVal fC As Single, ByVal fD As Single, _
                           ByVal fE As Single, ByVal fF As Single, ByVal fG As Single, ByVal fH As Single, _
                           ByVal fI As Single, ByVal fJ As Single, ByVal fK As Single, ByVal fL As Single, _
                           ByRef fX As Single, ByRef fY As Single, ByRef fZ As Single) As Boolean

        Dim fDet As Single
        Dim sTrace As String = String.Empty

        Try
            ' This is the 3×3 determinant of the coefficient rows (a, b, c), (d, e, f), (g, h, i),
            ' expanded by the rule of Sarrus.
            fDet = fA * fE * fI + fB * fF * fG + fC * fD * fH - fC * fE * fG - fA * fF * fH - fB * fD * fI

            ' Only an exactly zero determinant is rejected, and then the outputs are left
            ' untouched. A nearly singular system still divides and can give very large values.
            If fDet = 0 Then Return False

            ' Each unknown is the determinant with its coefficient column replaced by (j, k, l),
            ' divided by the main determinant.
            fX = (fJ * fE * fI + fF * fB * fL + fK * fH * fC - fC * fE * fL - fF * fH * fJ - fB * fK * fI) / fDet
            fY = (fA * fK * fI + fF * fG * fJ + fD * fL * fC - fC * fG * fK - fF * fA * fL - fD * fJ * fI) / fDet
            fZ = (fA * fE * fL + fD * fH * fJ + fB * fK * fG - fE * fG * fJ - fH * fA * fK - fD * fB * fL) / fDet

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sTrace)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sTrace, False)
        End Try

    End Function

#End Region


End Module
