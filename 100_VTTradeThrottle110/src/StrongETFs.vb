' Two trade-throttle methods choose which symbols to buy long. Each reads its settings from its
' own form, which it takes from mfrmUI, and appends TypeThrottleTrade entries to the list the
' caller passes in. The StrongETFs method scores funds with a user-written expression, keeps the
' top scorers for the chosen mode, and expands each winner into the symbols of the group it names.
' The Timing and Safety method scores every symbol with up to three expressions and keeps those
' that meet all of the form's thresholds. Each public member wraps its work in a filtered catch
' that logs native-exception details and then returns its type's default value.
Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex
Imports VTProcess110
Imports SyvaNo

''' <summary>
''' Picks the highest-scoring funds and returns the members of each winner's group as long trades.
''' </summary>
Public Class CThrottle_StrongETFs
    Inherits CPrivoTraMethodBase

    ''' <summary>
    ''' Only exceptions that FilterNativeException accepts are caught here. The log entry adds
    ''' whatever text the filter leaves in sErr, and the getter then returns Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property Name As String
        Get
            Dim sErr As String = String.Empty

            Try
                Return "StrongETFs"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property ShortName As String
        Get
            Dim sErr As String = String.Empty

            Try
                Return "SE"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property PathName As String
        Get
            Dim sErr As String = String.Empty

            Try
                Return "StrongETFs"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Both throttle classes in this file report the same library ID.
    ''' </summary>
    Public Overrides ReadOnly Property LibraryID As Integer
        Get
            Dim sErr As String = String.Empty

            Try
                Return 267
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property UsesSignalsOrPatterns As Boolean
        Get
            Dim sErr As String = String.Empty

            Try
                Return False
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property

    ''' <summary>
    ''' GetSymbolsToTrade casts mfrmUI to frmStrongETFs, so that field must hold a form of this type
    ''' when symbols are requested.
    ''' </summary>
    Public Overrides Function CreateUI() As frmThrottleBase
        Dim sErr As String = String.Empty

        Try
            Return New frmStrongETFs
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    Friend Enum enuCalcMethod
        enuSimple = 0
        enuMultiPairs = 1
        enuMultETFs = 2
    End Enum

    ''' <summary>
    ''' Builds one list of fund names per UI mode and passes it to ETFSelector with the number of
    ''' winners to keep. It merges every winner's group members and appends them to colSymbols as
    ''' long trades. Earlier contents of colSymbols and sDebugText are kept, not cleared. A caught
    ''' exception makes the result False.
    ''' </summary>
    Public Overrides Function GetSymbolsToTrade(nTabID As Integer, ByRef colSymbols As List(Of TypeThrottleTrade), ByRef sDebugText As String, ByRef sErrorMsg As String) As Boolean
        Dim sErr As String = String.Empty

        Try
            Dim sETFs() As String
            Dim oUI As frmStrongETFs = DirectCast(Me.mfrmUI, frmStrongETFs)
            Dim colGroupSymbols As List(Of tSymbol)
            Dim colSortedETFs As New SortedList(Of Single, String)
            Dim nNumETFs As Integer

            Dim oThrottleTrade As TypeThrottleTrade
            Dim bEndMessage As String = ""

            Dim colAllSymbols As New List(Of tSymbol)

            ' The same scoring expression ranks the funds in every mode.
            Dim sVBAETFSelector As String = oUI.txtETFSelector.Text

            If oUI.optSimple.Checked = True Then
                Dim s(1) As String
                s(0) = oUI.txtGroupSymbol1.Text
                s(1) = oUI.txtGroupSymbol2.Text
                sETFs = s
                ' Simple mode compares the two typed funds and keeps only the higher scorer.
                nNumETFs = 1

                colGroupSymbols = ETFSelector(sETFs, nNumETFs, sVBAETFSelector, sDebugText, sErrorMsg)
                colAllSymbols.AddRange(colGroupSymbols)

            ElseIf oUI.optMultiETFs.Checked = True Then
                sETFs = oUI.txtMultiETFs.Text.Split(","c)
                ' Keeps the top txtMaxETFs funds from the comma list; text that is not a whole
                ' number throws here.
                nNumETFs = CType(oUI.txtMaxETFs.Text.Trim(), Integer)

                colGroupSymbols = ETFSelector(sETFs, nNumETFs, sVBAETFSelector, sDebugText, sErrorMsg)
                colAllSymbols.AddRange(colGroupSymbols)

            Else ' multi-pairs
                Dim sPairs() As String = oUI.txtMultiPairs.Text.Split(","c)
                ' Each comma-separated "A/B" pair is ranked on its own with one winner. nNumETFs
                ' is passed ByVal, so the count ETFSelector lowers for one pair does not carry
                ' over to the next.
                nNumETFs = 1
                For nIndex As Integer = 0 To sPairs.Length - 1
                    Dim s As String = sPairs(nIndex)
                    sETFs = s.Split("/"c)
                    colGroupSymbols = ETFSelector(sETFs, nNumETFs, sVBAETFSelector, sDebugText, sErrorMsg)
                    colAllSymbols.AddRange(colGroupSymbols)
                Next
            End If

            sDebugText &= vbCrLf

            ' Joins the symbol names for the debug line, for example "AAA, BBB".
            For Each oSymbol As tSymbol In colAllSymbols
                bEndMessage &= If(bEndMessage.Length > 0, ", ", "") & oSymbol.sSymbol
            Next

            sDebugText &= "Selected Symbols: " & bEndMessage & vbCrLf

            For Each oSymbol In colAllSymbols
                oThrottleTrade = New TypeThrottleTrade
                oThrottleTrade.bLong = True
                oThrottleTrade.oSymbol = oSymbol
                colSymbols.Add(oThrottleTrade)
            Next

            ' An empty result is reported as a failure with a message, whereas the Timing and
            ' Safety method returns True even when it selects nothing.
            If colSymbols.Count = 0 Then
                sErrorMsg = "No symbols in the selected group(s)!"
                Return False
            End If

            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    ''' <summary>
    ''' Trims and resolves each fund name as a stock, then scores it with sVBAETFSelector at the
    ''' current time. It returns the group members of the best min(nNumETFs, scored) funds, highest
    ''' score first. Each fund that fails to resolve or score lowers nNumETFs by one. With three
    ''' wanted and one failure, at most two are returned; in simple mode, one failure leaves zero.
    ''' </summary>
    Private Function ETFSelector(ByVal asETFs As String(), ByVal nNumETFs As Integer, ByVal sVBAETFSelector As String, ByRef sDebugText As String, ByRef sErrorMsg As String) As List(Of tSymbol)
        Dim bOK As Boolean
        Dim colSortedETFs As New SortedList(Of Single, String)
        Dim colGroupSymbols As New List(Of tSymbol)
        Dim nRunningValue As Single

        Dim sKey As String
        Dim oCompleteSymbol As tSymbol = New tSymbol
        Dim oResolvedSymbol As tSymbol = New tSymbol

        For nIndex As Integer = 0 To asETFs.Length - 1
            ' Trimming writes back into the caller's array, so the names used later as keys and
            ' group names have no surrounding spaces.
            asETFs(nIndex) = asETFs(nIndex).Trim()

            oCompleteSymbol = New tSymbol
            bOK = goOTProcessCallback.ResolveSymbolEx(asETFs(nIndex), "", "", enuSymbolType.enuSymbolTypeStock, oResolvedSymbol, oCompleteSymbol)
            ' AndAlso skips scoring when resolution fails; in that case sErrorMsg may still hold
            ' an earlier message, and that text is what goes to the debug log.
            If bOK = True AndAlso GetVBAFloat(sVBAETFSelector, oCompleteSymbol, goGlobals.OT_Now(), False, nRunningValue, sErrorMsg) = True Then
                ' Funds are keyed by score in a sorted list, which rejects duplicate keys. A
                ' tied score is nudged up by 0.0001, or by a millionth of the score when that
                ' is larger, until it is free, so both funds stay
                ' listed. With two funds scoring 1.5, the later one becomes 1.5001 and ranks
                ' above the first.
                While colSortedETFs.ContainsKey(nRunningValue) = True
                    nRunningValue += Math.Max(0.0001F, Math.Abs(nRunningValue) * 0.000001F)
                End While
                If colSortedETFs.ContainsKey(nRunningValue) = False Then
                    colSortedETFs.Add(nRunningValue, asETFs(nIndex))
                    sDebugText &= asETFs(nIndex) & ": " & nRunningValue & vbCrLf
                End If
            Else
                sDebugText &= sErrorMsg & vbCrLf
                nNumETFs -= 1
            End If
        Next
        If colSortedETFs Is Nothing = False AndAlso colSortedETFs.Count > 0 Then
            ' SortedList keeps keys in ascending order, so reversing them puts the best score
            ' first. With scores A 2.0, B 1.5, C 3.1 and nNumETFs 2, C and then A are taken.
            For nIndex As Integer = 0 To Math.Min(nNumETFs, colSortedETFs.Count) - 1
                sKey = colSortedETFs(colSortedETFs.Keys.Reverse()(nIndex))
                sDebugText &= sKey & ": PASS" & vbCrLf
                ' The winning fund's symbol is used as a group name, and every member of that
                ' group is added.
                colGroupSymbols.AddRange(GetGroupSymbols(sKey))
            Next
        End If

        sDebugText &= vbCrLf

        Return colGroupSymbols
    End Function
End Class

Public Class CThrottle_TimingAndSafety
    Inherits CPrivoTraMethodBase

    Public Overrides ReadOnly Property Name As String
        Get
            Dim sErr As String = String.Empty

            Try
                Return "Timing and Safety"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property ShortName As String
        Get
            Dim sErr As String = String.Empty

            Try
                Return "TS"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property PathName As String
        Get
            Dim sErr As String = String.Empty

            Try
                Return "TimingAndSafety"
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property LibraryID As Integer
        Get
            Dim sErr As String = String.Empty

            Try
                Return 267
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property UsesSignalsOrPatterns As Boolean
        Get
            Dim sErr As String = String.Empty

            Try
                Return False
            Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
                LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
            End Try
        End Get
    End Property

    Public Overrides Function CreateUI() As frmThrottleBase
        Dim sErr As String = String.Empty

        Try
            Return New frmTimingAndSafety
        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

    ''' <summary>
    ''' Scores every symbol with up to three user expressions and keeps those that pass all of them,
    ''' adding them to colSymbols as long trades. Unlike StrongETFs, this method resets sDebugText
    ''' but still appends to the caller's colSymbols.
    ''' </summary>
    Public Overrides Function GetSymbolsToTrade(nTabID As Integer, ByRef colSymbols As List(Of TypeThrottleTrade), ByRef sDebugText As String, ByRef sErrorMsg As String) As Boolean
        Dim sErr As String = String.Empty

        Dim oUI As frmTimingAndSafety
        Dim colSelectedSymbols As List(Of tSymbol)
        Dim oThrottleGroup As TypeThrottleTrade

        Dim bPassTiming As Boolean
        Dim bPassSafety As Boolean
        Dim bPassTrend As Boolean

        Dim nTimingThreshold As Single
        Dim nSafetyThreshold As Single
        Dim nTimingCalc As Single
        Dim nSafetyCalc As Single
        Dim nTrendThreshold As Single
        Dim nTrendCalc As Single

        Try
            oUI = DirectCast(Me.mfrmUI, frmTimingAndSafety)
            colSelectedSymbols = New List(Of tSymbol)
            sDebugText = ""

            ' Scroll-bar positions become the minimum score each test must reach.
            nSafetyThreshold = CType(oUI.hscSafety.Value, Single)
            nTimingThreshold = CType(oUI.hscTiming.Value, Single)
            nTrendThreshold = CType(oUI.hscTrend.Value, Single)
            Dim colSymbols1 As List(Of tSymbol) = GetAllSymbols()
            For Each oSymbol As tSymbol In colSymbols1
                ' Skips any symbol whose group name begins with the symbol itself; for example,
                ' "XYZ" in group "XYZ Holdings" is not scored.
                If oSymbol.sGroup.StartsWith(oSymbol.sSymbol) = False Then
                    nTimingCalc = 0
                    nSafetyCalc = 0
                    nTrendCalc = 0

                    ' A blank expression counts as a pass and its score stays 0, and AndAlso keeps
                    ' it from being evaluated. Otherwise the test fails if evaluation fails or the
                    ' score is below the threshold. With threshold 50, a score of 50 passes and
                    ' 49.9 fails. Writing Not (>=) also fails a score that is NaN. Each evaluation
                    ' may overwrite sErrorMsg.
                    If oUI.txtVBATiming.Text.Trim.Length > 0 AndAlso ((GetVBAFloat(oUI.txtVBATiming.Text.Trim, oSymbol, goGlobals.OT_Now(), False, nTimingCalc, sErrorMsg) = False) OrElse Not (nTimingCalc >= nTimingThreshold)) Then
                        bPassTiming = False
                    Else
                        bPassTiming = True
                    End If

                    If oUI.txtVBASafety.Text.Trim.Length > 0 AndAlso ((GetVBAFloat(oUI.txtVBASafety.Text.Trim, oSymbol, goGlobals.OT_Now(), False, nSafetyCalc, sErrorMsg) = False) OrElse Not (nSafetyCalc >= nSafetyThreshold)) Then
                        bPassSafety = False
                    Else
                        bPassSafety = True
                    End If

                    If oUI.txtVBATrend.Text.Trim.Length > 0 AndAlso ((GetVBAFloat(oUI.txtVBATrend.Text.Trim, oSymbol, goGlobals.OT_Now(), False, nTrendCalc, sErrorMsg) = False) OrElse Not (nTrendCalc >= nTrendThreshold)) Then
                        bPassTrend = False
                    Else
                        bPassTrend = True
                    End If

                    ' A symbol is kept only when all three tests pass.
                    If (bPassTiming = True) Then
                        If (bPassSafety = True) Then
                            If (bPassTrend = True) Then
                                colSelectedSymbols.Add(oSymbol)
                            End If
                        End If
                    End If

                    ' Writes one debug line per scored symbol, showing the overall result and a
                    ' score and verdict only for the tests whose expression is not blank.
                    sDebugText &= oSymbol.sSymbol & " (" & If((bPassTiming = True AndAlso bPassSafety = True AndAlso bPassTrend = True), "Pass", "Fail") & ") " &
                        If(oUI.txtVBATiming.Text.Trim.Length > 0, "Timing: " & nTimingCalc & " " & If(bPassTiming = True, "Pass", "Fail") & " ", "") &
                        If(oUI.txtVBASafety.Text.Trim.Length > 0, "Safety: " & nSafetyCalc & " " &
                        If(bPassSafety = True, "Pass", "Fail") & " ", "") &
                        If(oUI.txtVBATrend.Text.Trim.Length > 0, "Trend: " & nTrendCalc & " " & If(bPassTrend = True, "Pass", "Fail"), "") & vbCrLf
                End If
            Next

            For Each oSymbol As tSymbol In colSelectedSymbols
                oThrottleGroup = New TypeThrottleTrade
                oThrottleGroup.bLong = True
                oThrottleGroup.oSymbol = oSymbol
                colSymbols.Add(oThrottleGroup)
            Next
            ' Returns True even when no symbol passes, leaving colSymbols unchanged.
            Return True

        Catch ex As Exception When FilterNativeException(Marshal.GetExceptionPointers(), sErr)
            LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sErr, False)
        End Try
    End Function

End Class
