' Implements the "Mean Strength" throttle method, which ranks active trading symbols and returns
' the strongest ones as long trades. For each symbol, up to three user expressions from the
' frmMeanStrength form are evaluated and averaged. The averages are pooled by symbol group,
' averaged again per group, and the group's root is resolved as a future. Results are ordered by
' score and capped by the form's maximum-symbols field. Every member wraps its body in the same
' FilterNativeException/LogError handler, so a handled failure returns the type's default value.
Imports ZenveLor
Imports VelnoMex

Public Class CThrottle_MeanStrength
    Inherits CPrivoTraMethodBase

    ''' <summary>
    ''' Name, ShortName and PathName return fixed text to the base class; the try/catch only routes
    ''' failures to LogError.
    ''' </summary>
    Public Overrides ReadOnly Property Name() As String
        Get
            Dim sNativeErrorDetails As String = String.Empty

            Try
                Return "Mean Strength"
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorDetails)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrorDetails, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property ShortName() As String
        Get
            Dim sNativeErrorDetails As String = String.Empty

            Try
                Return "MS"
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorDetails)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrorDetails, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property PathName() As String
        Get
            Dim sNativeErrorDetails As String = String.Empty

            Try
                Return "MeanStrength"
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorDetails)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrorDetails, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sNativeErrorDetails As String = String.Empty

            Try
                Return 267
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorDetails)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrorDetails, False)
            End Try
        End Get
    End Property
    Public Overrides ReadOnly Property UsesSignalsOrPatterns() As Boolean
        Get
            Dim sNativeErrorDetails As String = String.Empty

            Try
                Return False
            Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorDetails)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrorDetails, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Each call builds a fresh form. GetSymbolsToTrade later reads the text boxes through mfrmUI,
    ''' which must hold a frmMeanStrength for the assignment to oUI to succeed.
    ''' </summary>
    Public Overrides Function CreateUI() As frmThrottleBase
        Dim sNativeErrorDetails As String = String.Empty

        Try
            Return New frmMeanStrength
        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorDetails)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrorDetails, False)
        End Try
    End Function

    ''' <summary>
    ''' Appends trades to colSymbols without clearing it, resets sDebugText and fills it with the
    ''' ranked scores, and reports problems through sErrorMsg. Returns True when the run finishes
    ''' and False when there are no active symbols.
    ''' </summary>
    Public Overrides Function GetSymbolsToTrade( _
                                                        ByVal nTabID As Integer, _
                                                        ByRef colSymbols As List(Of TypeThrottleTrade), _
                                                        ByRef sDebugText As String, _
                                                        ByRef sErrorMsg As String) _
                                                    As Boolean
        Dim sNativeErrorDetails As String = String.Empty

        Try
            Dim oUI As frmMeanStrength

            Dim oTTNew As TypeThrottleTrade
            Dim oSym As tSymbol
            Dim oFuncSym As tSymbol

            Dim sSym As String

            Dim dOverallMatch As Double

            Dim bTimingResolved As Boolean
            Dim bSafetyResolved As Boolean
            Dim bTrendResolved As Boolean

            Dim dTiming As Single
            Dim dSafety As Single
            Dim dTrend As Single

            Dim oSafeCallsVT_NoUPTicks As SortedList(Of Double, tSymbol)

            Dim dListOfMatches As SortedList(Of String, Double)
            Dim nListofMatchCount As SortedList(Of String, Integer)

            Dim nMaxSymbols As Integer

            Dim colCurrentSymbols As List(Of tSymbol)

            '*************************************************
            ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
            '*************************************************

            oUI = mfrmUI
            ' Keyed by group score in ascending order. Two groups with exactly the same average
            ' collide on one key, so only the first one reached is kept.
            oSafeCallsVT_NoUPTicks = New SortedList(Of Double, tSymbol)

            ' These two lists always gain the same key together, holding a running sum and a count
            ' per group, so the later lookup of the count by that key always finds an entry.
            dListOfMatches = New SortedList(Of String, Double)
            nListofMatchCount = New SortedList(Of String, Integer)

            oSym = New tSymbol
            oFuncSym = New tSymbol

            sDebugText = ""

            '*************************************************
            ' We're only interested in ACTIVE Trading symbols...
            '   CPrivoTraMethodBase Will auto pre-select only 'active-by-datea symbols from our OTDLL dll.
            '*************************************************
            colCurrentSymbols = GetAllSymbols()

            ' Returns False before any scoring takes place.
            If colCurrentSymbols.Count = 0 Then
                sErrorMsg = "VT FL needs to be in 'Both'!"
                Return False
            End If

            '*************************************************
            ' Check if trading makesense to trade the current symbol
            '*************************************************
            For Each oSym In colCurrentSymbols
                ' An empty expression box counts as resolved without being evaluated. A failed
                ' evaluation excludes the symbol from scoring, and each evaluation may overwrite
                ' sErrorMsg, which is never cleared for the next symbol.
                bTimingResolved = If(oUI.txtVBATiming.Text.Trim.Length = 0, True, GetVBAFloat(oUI.txtVBATiming.Text.Trim, oSym, goGlobals.OT_Now(), False, dTiming, sErrorMsg))
                bSafetyResolved = If(oUI.txtVBASafety.Text.Trim.Length = 0, True, GetVBAFloat(oUI.txtVBASafety.Text.Trim, oSym, goGlobals.OT_Now(), False, dSafety, sErrorMsg))
                bTrendResolved = If(oUI.txtVBATrend.Text.Trim.Length = 0, True, GetVBAFloat(oUI.txtVBATrend.Text.Trim, oSym, goGlobals.OT_Now(), False, dTrend, sErrorMsg))

                '*************************************************
                ' Criteria Filters:
                '*************************************************
                dOverallMatch = 0.0

                ' Example: timing 0.6, safety 0.9 and trend 0.3 give dOverallMatch = 1.8 / 3 =
                ' 0.6.
                If bTimingResolved _
                        AndAlso bSafetyResolved _
                        AndAlso bTrendResolved Then


                    'Sorts all found symbols by AVERAGE of current combinatio nsetting


                    dOverallMatch = (dTiming + dSafety + dTrend) / 3


                    '*************************************************
                    ' Only take ONE symbol from each family
                    '*************************************************
                    If dListOfMatches.ContainsKey(oSym.sGroup) Then
                        ' Pools every symbol in the same group. Two members scoring 0.6 and 0.8
                        ' leave a sum of 1.4 and a count of 2.
                        dListOfMatches(oSym.sGroup) += dOverallMatch
                        nListofMatchCount(oSym.sGroup) += 1
                    Else
                        dListOfMatches.Add(oSym.sGroup, dOverallMatch)
                        nListofMatchCount.Add(oSym.sGroup, 1)
                    End If


                End If

            Next oSym


            ' Walks the groups in the SortedList's key order, which also decides which group wins
            ' a tie on score.
            For nIndex As Integer = 0 To dListOfMatches.Count - 1

                sSym = dListOfMatches.Keys.Item(nIndex)
                ' Continuing the example: 1.4 / 2 = 0.7 becomes the group's score.
                dOverallMatch = dListOfMatches.Item(sSym) / nListofMatchCount(sSym)
                ' Keeps only the text before the first space, so "XYZ ABC" is looked up as "XYZ".
                If sSym.Contains(" ") Then sSym = sSym.Substring(0, sSym.IndexOf(" "))

                ' Groups scoring zero or below never become trades.
                If dOverallMatch > 0 AndAlso Not oSafeCallsVT_NoUPTicks.ContainsKey(dOverallMatch) Then
                    oFuncSym = New tSymbol
                    oSym = New tSymbol
                    ' The group root is resolved as a future into a new tSymbol. If resolution
                    ' fails, the group is dropped without any message.
                    If goOTProcessCallback.ResolveSymbolEx(sSym, "", "", enuSymbolType.enuSymbolTypeFuture, oFuncSym, oSym) Then
                        oSafeCallsVT_NoUPTicks.Add(dOverallMatch, oSym)
                    End If
                End If
            Next nIndex


            ' Lists the candidates from highest score to lowest, one "symbol: score" line each.
            For Each dValue As Double In oSafeCallsVT_NoUPTicks.Keys.Reverse()
                sDebugText &= oSafeCallsVT_NoUPTicks(dValue).sSymbol & ": " & dValue & vbNewLine
            Next


            '________________________________________________________________________________________
            ' Truncate number of symbols to maximum allowed to trade.
            '   Remove lowest first...
            nMaxSymbols = oUI.txtMaxSymbols.Text.Trim

            '________________________________________________________________________________________
            Dim ConcatenatedSymbolsToTrade As New List(Of tSymbol)

            ' Reversing the ascending keys puts the best score first, so trimming to the limit
            ' cuts the weakest candidates.
            ConcatenatedSymbolsToTrade.AddRange(oSafeCallsVT_NoUPTicks.Values.Reverse())

            For Each oSym In ConcatenatedSymbolsToTrade
                oTTNew = New TypeThrottleTrade
                ' Every trade from this method is long.
                oTTNew.bLong = True
                oTTNew.oSymbol = oSym

                colSymbols.Add(oTTNew)

                ' nMaxSymbols comes from implicitly converting the trimmed text box value to
                ' Integer. Because the check runs after each Add and counts entries the caller
                ' already placed in colSymbols, at least one trade is added even when the limit is
                ' zero or already reached.
                If colSymbols.Count >= nMaxSymbols Then
                    Exit For
                End If
            Next

            Return True

        Catch ex As Exception When FilterNativeException(Runtime.InteropServices.Marshal.GetExceptionPointers(), sNativeErrorDetails)
            ' After logging, the function returns False, but colSymbols may already hold the
            ' trades that were added before the failure.
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & ControlChars.NewLine & ControlChars.NewLine & "NATIVE EXCEPTION INFO/STACK:" & ControlChars.NewLine & sNativeErrorDetails, False)
        End Try
    End Function
End Class
