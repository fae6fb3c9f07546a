' Supplies a ten-tab sector ranking throttle: fixed identity properties, a form built by CreateUI,
' and per-tab lookups that read that form's controls through mfrmUI. For one tab,
' GetSymbolsToTrade reads that tab's selector text, sort direction, limit, mode and method and
' passes them to GetTabsSymbols. GetTabsSymbols builds the candidate ETFs or groups for the
' simple, custom-list or pairs mode and calls ETFSelector once, or once per pair. ETFSelector
' resolves and scores each candidate with GetVBAFloat, ranks the scores in a SortedList and
' returns the leaders, which GetSymbolsToTrade wraps as long trades. MaxPercentToInvest derives
' each tab's allocation from the same form, chaining each hedge allocation off the previous tab.
' The tab lookups cast mfrmUI to frmSectorSelector, the type CreateUI builds, and the public
' members log exceptions their filter accepts and then return the type's default.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VelnoMex

Public Class CThrottle_SectorSelector
    Inherits VelnoMex.CPrivoTraMethodBase

    ''' <summary>
    ''' Ranking method picked per tab by the SelectedIndex of its cmdGroupN_Method list, which is
    ''' cast straight to this enum, so list position 0 is top-down, 1 bottom-up and 2 symbol.
    ''' Top-down and symbol rank the listed entries themselves; bottom-up scores member symbols and
    ''' ranks their groups by average score.
    ''' </summary>
    Friend Enum enuCalcSectorMethod
        enuTopDown
        enuBottomUp
        enuSymbol
    End Enum


    Public Overrides ReadOnly Property Name() As String
        Get
            ' Declared before the Try so both the When filter and the Catch body can use it; the
            ' Catch runs only when FilterNativeException returns True, otherwise the exception
            ' keeps propagating to the caller.
            Dim sNativeInfo As String = String.Empty
            Try

                ' The public name of this Throttle.
                Return "Sector"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                ' After logging no Return is reached, so the getter yields Nothing; the same holds
                ' for every property and function below, giving 0, False or Nothing for their
                ' types.
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property ShortName() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                ' Name and PathName both give "Sector"; this is the one-letter form.
                Return "S"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property PathName() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                Return "Sector"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                Return 267
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property UsesSignalsOrPatterns() As Boolean
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                Return False
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function CreateUI() As VelnoMex.frmThrottleBase
        Dim sNativeInfo As String = String.Empty

        Try
            ' A new form is built on each call; the tab lookups below read whichever
            ' frmSectorSelector mfrmUI holds.
            CreateUI = New frmSectorSelector()


        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides ReadOnly Property NumTabs() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try

                ' Tab IDs therefore run 0 to 9, and TabName, GetThrottleSettings,
                ' MaxPercentToInvest and GetSymbolsToTrade each handle exactly those ten values.
                Return 10
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property TabName(nTabID As Integer) As String
        Get
            Dim sNativeInfo As String = String.Empty

            Try

                ' IDs are zero-based but the captions are one-based, so tab 0 shows "Sector 1".
                Select Case nTabID
                    Case 0 : Return "Sector 1"
                    Case 1 : Return "Sector 2"
                    Case 2 : Return "Sector 3"
                    Case 3 : Return "Sector 4"
                    Case 4 : Return "Sector 5"
                    Case 5 : Return "Sector 6"
                    Case 6 : Return "Sector 7"
                    Case 7 : Return "Sector 8"
                    Case 8 : Return "Sector 9"
                    Case 9 : Return "Sector 10"
                    Case Else
                        ' Debug.Assert only stops debug builds; in release an out-of-range ID just
                        ' gets the "??" caption.
                        Debug.Assert(False, "Unknown tabID")
                        Return "??"
                End Select
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function GetThrottleSettings(nTabID As Integer) As VelnoMex.ctlThrottleSettings
        Dim sNativeInfo As String = String.Empty

        Try
            ' The cast requires mfrmUI to hold a frmSectorSelector; each tab maps to the settings
            ' group with the one-based number.
            With DirectCast(mfrmUI, frmSectorSelector)
                Select Case nTabID
                    Case 0 : Return .ctlThrottleSettingsGroup1
                    Case 1 : Return .ctlThrottleSettingsGroup2
                    Case 2 : Return .ctlThrottleSettingsGroup3
                    Case 3 : Return .ctlThrottleSettingsGroup4
                    Case 4 : Return .ctlThrottleSettingsGroup5
                    Case 5 : Return .ctlThrottleSettingsGroup6
                    Case 6 : Return .ctlThrottleSettingsGroup7
                    Case 7 : Return .ctlThrottleSettingsGroup8
                    Case 8 : Return .ctlThrottleSettingsGroup9
                    Case 9 : Return .ctlThrottleSettingsGroup10
                    Case Else
                        Debug.Assert(False, "Unknown tabID")
                        ' An out-of-range ID falls back to the first tab's settings so the caller
                        ' still receives a control.
                        Return .ctlThrottleSettingsGroup1
                End Select
            End With
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Returns a fraction of 1, since each text box is divided by 100. Tab 0 takes its own max-BP
    ''' or hedge value directly; each later tab with max equity unchecked scales its hedge
    ''' allocation by what only the immediately previous tab left, clamped to 0–1. Example: hedge
    ''' allocations 40, 50, 50 give 0.4, then (1 - 0.4) × 0.5 = 0.3, then (1 - 0.3) × 0.5 = 0.35.
    ''' </summary>
    Public Overrides Function MaxPercentToInvest(ByVal nTabID As Integer) As Single
        Dim sNativeInfo As String = String.Empty

        Try
            Dim percentInvested As Single
            Dim percent As Single

            With DirectCast(mfrmUI, frmSectorSelector)

                ' Get the allocation for this strategy. Take the hedge allocation if this tab
                ' is not using the max equity option, otherwise, take max equity.
                If .optGroup1_MaxEquity.Checked Then
                    ' CSng throws on empty or non-numeric text, so every tab up to the requested
                    ' one needs numeric entries in whichever box its option selects.
                    percent = CSng(.txtGroup1_MaxBP.Text) / 100
                Else
                    percent = CSng(.txtGroup1_HedgeAllocation.Text) / 100
                End If

                ' Returning here means tab N reads only tabs 0 to N; later tabs' settings never
                ' affect it.
                If nTabID = 0 Then Return percent

                ' Get the MaxBP for the next tab ...
                If .optGroup2_MaxEquity.Checked Then
                    percent = CSng(.txtGroup2_MaxBP.Text) / 100
                Else
                    ' The clamp keeps the factor in 0–1: a previous value of 1.2 leaves 1 - 1.2 =
                    ' -0.2, clamped to 0, so this tab gets 0; a negative previous value caps the
                    ' factor at 1. With max equity checked on the previous tab, its max-BP
                    ' fraction is what this tab scales from.
                    percent = Math.Min(1, Math.Max(0, (1 - percent))) * CSng(.txtGroup2_HedgeAllocation.Text) / 100
                End If

                ' Keep track of cumulative percent.
                percentInvested += percent
                If nTabID = 1 Then Return percent

                ' Get the MaxBP for the next tab ...
                If .optGroup3_MaxEquity.Checked Then
                    percent = CSng(.txtGroup3_MaxBP.Text) / 100
                Else
                    percent = Math.Min(1, Math.Max(0, (1 - percent))) * CSng(.txtGroup3_HedgeAllocation.Text) / 100
                End If

                ' Keep track of cumulative percent.
                percentInvested += percent
                If nTabID = 2 Then Return percent

                ' Get the MaxBP for the next tab ...
                If .optGroup4_MaxEquity.Checked Then
                    percent = CSng(.txtGroup4_MaxBP.Text) / 100
                Else
                    percent = Math.Min(1, Math.Max(0, (1 - percent))) * CSng(.txtGroup4_HedgeAllocation.Text) / 100
                End If

                ' Keep track of cumulative percent.
                percentInvested += percent
                If nTabID = 3 Then Return percent


                ''''''''''''''
                ' Group 5

                ' Get the MaxBP for the next tab ...
                If .optGroup5_MaxEquity.Checked Then
                    percent = CSng(.txtGroup5_MaxBP.Text) / 100
                Else
                    percent = Math.Min(1, Math.Max(0, (1 - percent))) * CSng(.txtGroup5_HedgeAllocation.Text) / 100
                End If

                ' Keep track of cumulative percent.
                percentInvested += percent
                If nTabID = 4 Then Return percent


                ''''''''''''''
                ' Group 6

                ' Get the MaxBP for the next tab ...
                If .optGroup6_MaxEquity.Checked Then
                    percent = CSng(.txtGroup6_MaxBP.Text) / 100
                Else
                    percent = Math.Min(1, Math.Max(0, (1 - percent))) * CSng(.txtGroup6_HedgeAllocation.Text) / 100
                End If

                ' Keep track of cumulative percent.
                percentInvested += percent
                If nTabID = 5 Then Return percent


                ''''''''''''''
                ' Group 7

                ' Get the MaxBP for the next tab ...
                If .optGroup7_MaxEquity.Checked Then
                    percent = CSng(.txtGroup7_MaxBP.Text) / 100
                Else
                    percent = Math.Min(1, Math.Max(0, (1 - percent))) * CSng(.txtGroup7_HedgeAllocation.Text) / 100
                End If

                ' Keep track of cumulative percent.
                percentInvested += percent
                If nTabID = 6 Then Return percent


                ''''''''''''''
                ' Group 8

                ' Get the MaxBP for the next tab ...
                If .optGroup8_MaxEquity.Checked Then
                    percent = CSng(.txtGroup8_MaxBP.Text) / 100
                Else
                    percent = Math.Min(1, Math.Max(0, (1 - percent))) * CSng(.txtGroup8_HedgeAllocation.Text) / 100
                End If

                ' Keep track of cumulative percent.
                percentInvested += percent
                If nTabID = 7 Then Return percent


                ''''''''''''''
                ' Group 9

                ' Get the MaxBP for the next tab ...
                If .optGroup9_MaxEquity.Checked Then
                    percent = CSng(.txtGroup9_MaxBP.Text) / 100
                Else
                    percent = Math.Min(1, Math.Max(0, (1 - percent))) * CSng(.txtGroup9_HedgeAllocation.Text) / 100
                End If

                ' Keep track of cumulative percent.
                percentInvested += percent
                If nTabID = 8 Then Return percent


                ''''''''''''''
                ' Group 10

                ' Get the MaxBP for the next tab ...
                If .optGroup10_MaxEquity.Checked Then
                    percent = CSng(.txtGroup10_MaxBP.Text) / 100
                Else
                    percent = Math.Min(1, Math.Max(0, (1 - percent))) * CSng(.txtGroup10_HedgeAllocation.Text) / 100
                End If

                ' Keep track of cumulative percent.
                percentInvested += percent

            End With

            ' Tab 9 ends here, and so does any ID outside 0–8, including negatives, which all
            ' receive the tenth tab's value.
            Return percent ' All tabs have been calc'd, return the last one ...

        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function


    ''' <summary>
    ''' Appends to colSymbols, which the caller must supply already created; it is not cleared, so
    ''' entries already in it remain. Returns False with sErrorMsg set when GetAllSymbols is empty,
    ''' the tab ID is unknown or GetTabsSymbols fails; sDebugText is reset and then collects the
    ''' scoring trace.
    ''' </summary>
    Public Overrides Function GetSymbolsToTrade(ByVal nTabID As Integer, ByRef colSymbols As List(Of ZenveLor.TypeThrottleTrade), ByRef sDebugText As String, ByRef sErrorMsg As String) As Boolean
        Dim sNativeInfo As String = String.Empty

        Try

            With DirectCast(mfrmUI, frmSectorSelector)

                ' Set up the sorted lists.
                Dim srtPassList As New SortedList(Of Double, ZenveLor.tSymbol)
                Dim srtVals As New SortedList(Of String, Double)
                Dim srtCounts As New SortedList(Of String, Integer)

                Dim oTrade As ZenveLor.TypeThrottleTrade
                Dim oPairLong As New ZenveLor.tSymbol
                Dim oPairShort As New ZenveLor.tSymbol
                Dim oSymbol As New ZenveLor.tSymbol


                Dim oSymbolList As New List(Of ZenveLor.tSymbol)


                sDebugText = ""

                ' Get all of the ETFs we want to process ...
                Dim colAllSymbols As List(Of ZenveLor.tSymbol) = GetAllSymbols()

                ' Make sure VTFL is in 'Both'
                If colAllSymbols.Count = 0 Then
                    ' Only this emptiness check uses colAllSymbols; GetTabsSymbols fetches its own
                    ' lists for ranking.
                    sErrorMsg = "VT FL needs to be in 'Both'!"
                    Return False
                End If


                ' Get the correct sector tab ...
                Select Case nTabID
                    Case 0
                        ' Each case passes the same eleven arguments from its own tab's controls,
                        ' trimming all text except the pairs list. A method index outside 0–2,
                        ' such as -1 with nothing selected, matches neither ranking branch in
                        ' ETFSelector, so the tab yields no symbols yet still returns True.
                        If Not GetTabsSymbols(.txtGroup1_MS_ETFSelector.Text.Trim, .optGroup1_Ascending.Checked, .txtGroup1_MS_MaxETFs.Text.Trim, .optGroup1_MS_Simple.Checked, .optGroup1_MS_MultiETFs.Checked, .txtGroup1_MS_MultiETFs.Text.Trim, .txtGroup1_MS_MultiPairs.Text, CType(.cmdGroup1_Method.SelectedIndex, enuCalcSectorMethod), oSymbolList, sDebugText, sErrorMsg) Then Return False
                    Case 1
                        If Not GetTabsSymbols(.txtGroup2_MS_ETFSelector.Text.Trim, .optGroup2_Ascending.Checked, .txtGroup2_MS_MaxETFs.Text.Trim, .optGroup2_MS_Simple.Checked, .optGroup2_MS_MultiETFs.Checked, .txtGroup2_MS_MultiETFs.Text.Trim, .txtGroup2_MS_MultiPairs.Text, CType(.cmdGroup2_Method.SelectedIndex, enuCalcSectorMethod), oSymbolList, sDebugText, sErrorMsg) Then Return False
                    Case 2
                        If Not GetTabsSymbols(.txtGroup3_MS_ETFSelector.Text.Trim, .optGroup3_Ascending.Checked, .txtGroup3_MS_MaxETFs.Text.Trim, .optGroup3_MS_Simple.Checked, .optGroup3_MS_MultiETFs.Checked, .txtGroup3_MS_MultiETFs.Text.Trim, .txtGroup3_MS_MultiPairs.Text, CType(.cmdGroup3_Method.SelectedIndex, enuCalcSectorMethod), oSymbolList, sDebugText, sErrorMsg) Then Return False
                    Case 3
                        If Not GetTabsSymbols(.txtGroup4_MS_ETFSelector.Text.Trim, .optGroup4_Ascending.Checked, .txtGroup4_MS_MaxETFs.Text.Trim, .optGroup4_MS_Simple.Checked, .optGroup4_MS_MultiETFs.Checked, .txtGroup4_MS_MultiETFs.Text.Trim, .txtGroup4_MS_MultiPairs.Text, CType(.cmdGroup4_Method.SelectedIndex, enuCalcSectorMethod), oSymbolList, sDebugText, sErrorMsg) Then Return False

                    Case 4
                        If Not GetTabsSymbols(.txtGroup5_MS_ETFSelector.Text.Trim, .optGroup5_Ascending.Checked, .txtGroup5_MS_MaxETFs.Text.Trim, .optGroup5_MS_Simple.Checked, .optGroup5_MS_MultiETFs.Checked, .txtGroup5_MS_MultiETFs.Text.Trim, .txtGroup5_MS_MultiPairs.Text, CType(.cmdGroup5_Method.SelectedIndex, enuCalcSectorMethod), oSymbolList, sDebugText, sErrorMsg) Then Return False
                    Case 5
                        If Not GetTabsSymbols(.txtGroup6_MS_ETFSelector.Text.Trim, .optGroup6_Ascending.Checked, .txtGroup6_MS_MaxETFs.Text.Trim, .optGroup6_MS_Simple.Checked, .optGroup6_MS_MultiETFs.Checked, .txtGroup6_MS_MultiETFs.Text.Trim, .txtGroup6_MS_MultiPairs.Text, CType(.cmdGroup6_Method.SelectedIndex, enuCalcSectorMethod), oSymbolList, sDebugText, sErrorMsg) Then Return False
                    Case 6
                        If Not GetTabsSymbols(.txtGroup7_MS_ETFSelector.Text.Trim, .optGroup7_Ascending.Checked, .txtGroup7_MS_MaxETFs.Text.Trim, .optGroup7_MS_Simple.Checked, .optGroup7_MS_MultiETFs.Checked, .txtGroup7_MS_MultiETFs.Text.Trim, .txtGroup7_MS_MultiPairs.Text, CType(.cmdGroup7_Method.SelectedIndex, enuCalcSectorMethod), oSymbolList, sDebugText, sErrorMsg) Then Return False
                    Case 7
                        If Not GetTabsSymbols(.txtGroup8_MS_ETFSelector.Text.Trim, .optGroup8_Ascending.Checked, .txtGroup8_MS_MaxETFs.Text.Trim, .optGroup8_MS_Simple.Checked, .optGroup8_MS_MultiETFs.Checked, .txtGroup8_MS_MultiETFs.Text.Trim, .txtGroup8_MS_MultiPairs.Text, CType(.cmdGroup8_Method.SelectedIndex, enuCalcSectorMethod), oSymbolList, sDebugText, sErrorMsg) Then Return False
                    Case 8
                        If Not GetTabsSymbols(.txtGroup9_MS_ETFSelector.Text.Trim, .optGroup9_Ascending.Checked, .txtGroup9_MS_MaxETFs.Text.Trim, .optGroup9_MS_Simple.Checked, .optGroup9_MS_MultiETFs.Checked, .txtGroup9_MS_MultiETFs.Text.Trim, .txtGroup9_MS_MultiPairs.Text, CType(.cmdGroup9_Method.SelectedIndex, enuCalcSectorMethod), oSymbolList, sDebugText, sErrorMsg) Then Return False
                    Case 9
                        If Not GetTabsSymbols(.txtGroup10_MS_ETFSelector.Text.Trim, .optGroup10_Ascending.Checked, .txtGroup10_MS_MaxETFs.Text.Trim, .optGroup10_MS_Simple.Checked, .optGroup10_MS_MultiETFs.Checked, .txtGroup10_MS_MultiETFs.Text.Trim, .txtGroup10_MS_MultiPairs.Text, CType(.cmdGroup10_Method.SelectedIndex, enuCalcSectorMethod), oSymbolList, sDebugText, sErrorMsg) Then Return False
                    Case Else
                        ' Checked only after the symbol-list test, so an unknown ID with an empty
                        ' symbol list reports the earlier message.
                        sErrorMsg = "Unknown tabID"
                        Return False
                End Select


                ' Add to main output.
                For Each oSymbol In oSymbolList
                    ' Every selection becomes a long trade: resolved group symbols for bottom-up,
                    ' group members for top-down, and resolved symbols for the symbol method.
                    oTrade = New ZenveLor.TypeThrottleTrade
                    oTrade.bLong = True
                    oTrade.oSymbol = oSymbol
                    colSymbols.Add(oTrade)
                Next

                ' Return it.
                Return True

            End With


        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    ''' <summary>
    ''' Replaces colSymbolsToReturn with a fresh list, so anything passed in is discarded. The mode
    ''' is bSimple first, then bMultiETFs, else pairs; each builds asETFs (plus a parallel asGroups
    ''' for bottom-up) and ranks them through ETFSelector, which appends to the same sDebugText and
    ''' sErrorMsg. Returns False with sErrorMsg set when validation fails, True otherwise even if
    ''' nothing is selected.
    ''' </summary>
    Private Function GetTabsSymbols(sIndicator As String, bAscending As Boolean, sMaxETFs As String, bSimple As Boolean, bMultiETFs As Boolean, sMultiETFs As String, sMultiPairs As String, nMethod As enuCalcSectorMethod, ByRef colSymbolsToReturn As List(Of ZenveLor.tSymbol), ByRef sDebugText As String, ByRef sErrorMsg As String) As Boolean

        ' Get all of the ETFs we want to process ...
        colSymbolsToReturn = New List(Of ZenveLor.tSymbol)

        Dim asETFs As String()
        Dim asGroups As String()
        Dim colETFSymbols As List(Of ZenveLor.tSymbol)

        ' Method 1 - Simple selector.
        If bSimple Then

            Dim colAllETFSymbols As List(Of ZenveLor.tSymbol)
            ' Top-down ranks whole groups from GetAllGroups; any other method ranks every symbol
            ' from GetAllSymbols, bottom-up then averaging them by each symbol's sGroup.
            If nMethod = enuCalcSectorMethod.enuTopDown Then
                colAllETFSymbols = GetAllGroups()
            Else
                colAllETFSymbols = GetAllSymbols()
            End If

            ' An empty list gives Count - 1 = -1, which ReDim turns into zero-length arrays, so
            ' ETFSelector simply returns nothing.
            ReDim asETFs(colAllETFSymbols.Count - 1)
            ReDim asGroups(colAllETFSymbols.Count - 1)
            For ctr As Integer = 0 To colAllETFSymbols.Count - 1
                asETFs(ctr) = colAllETFSymbols(ctr).sSymbol
                asGroups(ctr) = colAllETFSymbols(ctr).sGroup
            Next
            ' The limit equals the full count, so top-down and symbol ranking return every passing
            ' entry here; only bottom-up applies sMaxETFs, through ETFSelector's sMaxSymbols.
            Dim nNumETFs As Integer = asETFs.Count
            colETFSymbols = ETFSelector(asETFs, asGroups, nNumETFs, sIndicator, bAscending, nMethod, sMaxETFs, sDebugText, sErrorMsg)
            colSymbolsToReturn.AddRange(colETFSymbols)


            ' Method 2 - Custom selector where you specify the ETFs.
        ElseIf bMultiETFs Then

            asETFs = Nothing
            asGroups = Nothing

            ' Tokens keep their surrounding spaces here; ETFSelector trims them later, and the
            ' bottom-up branch trims each before the group lookup.
            Dim asTokens As String() = sMultiETFs.Split(",")
            ' In top-down and symbol mode asGroups stays Nothing, which only the bottom-up branch
            ' of ETFSelector would read.
            If nMethod = enuCalcSectorMethod.enuTopDown Or nMethod = enuCalcSectorMethod.enuSymbol Then
                ' Just take the list as is.
                asETFs = asTokens
            Else

                Dim ctr As Integer = 0
                For cItem = 0 To asTokens.Count - 1
                    ' Each named group expands into its member symbols, with each member's group
                    ' recorded at the same index so ETFSelector can average per group; ReDim
                    ' Preserve grows both arrays by one element per member.
                    Dim oSymbols As List(Of ZenveLor.tSymbol) = GetGroupSymbols(asTokens(cItem).Trim)

                    If oSymbols IsNot Nothing Then
                        For Each oSymbol In oSymbols
                            ReDim Preserve asETFs(ctr)
                            ReDim Preserve asGroups(ctr)
                            asETFs(ctr) = oSymbol.sSymbol
                            asGroups(ctr) = oSymbol.sGroup
                            ctr += 1
                        Next

                    End If
                Next

            End If

            Dim nNumETFs As Integer
            ' A blank limit means the token count, so "A,B,C" allows 3 and every named entry can
            ' pass; otherwise CInt converts the text and throws on non-numeric input.
            If sMaxETFs.Length = 0 Then
                nNumETFs = asTokens.Count
            Else
                nNumETFs = CInt(sMaxETFs)
            End If


            ' Only the bottom-up branch can leave this Nothing, when no named group returned any
            ' members.
            If asETFs Is Nothing Then
                sErrorMsg = "No ETFs found."
                Return False
            End If

            ' Every entry must return at least one symbol from GetGroupSymbols; the first that
            ' returns none stops the whole tab, with wording that depends on the method.
            For Each sETF As String In asETFs

                If GetGroupSymbols(sETF).Count = 0 Then
                    If nMethod = enuCalcSectorMethod.enuSymbol Then
                        sErrorMsg = "Symbol '" & sETF & "' not found."
                    Else
                        sErrorMsg = "Group '" & sETF & "' not found, or no symbols in group."
                    End If

                    Return False
                End If
            Next

            colETFSymbols = ETFSelector(asETFs, asGroups, nNumETFs, sIndicator, bAscending, nMethod, sMaxETFs, sDebugText, sErrorMsg)
            colSymbolsToReturn.AddRange(colETFSymbols)

            ' Method 3 - Custom selector where you enter a pair to trade, and specify the ETFs.
        Else

            ' "A/B,C/D" yields two pairs, each split on "/" and ranked separately, and results are
            ' appended in pair order.
            Dim asETFPairList As String() = sMultiPairs.Split(",")

            Dim ETFSelectionsTemp As List(Of ZenveLor.tSymbol)
            ' A limit of 1 per pair makes top-down and symbol ranking keep only the best-placed
            ' side of each pair in the requested direction.
            Dim nNumETFs As Integer = 1
            For cGroup = 0 To asETFPairList.Length - 1
                asETFs = Nothing
                asGroups = Nothing

                Dim asETFPair As String() = asETFPairList(cGroup).Split("/")

                ' Both sides are validated before ranking, and one unknown side stops the whole
                ' tab, including pairs already ranked.
                If nMethod = enuCalcSectorMethod.enuTopDown Or nMethod = enuCalcSectorMethod.enuSymbol Then
                    ' Just take the list as is.
                    asETFs = asETFPair

                    For Each sETF As String In asETFs
                        If GetGroupSymbols(sETF).Count = 0 Then

                            If nMethod = enuCalcSectorMethod.enuSymbol Then
                                sErrorMsg = "Symbol '" & sETF & "' not found."
                            Else
                                sErrorMsg = "Group '" & sETF & "' not found, or no symbols in group."
                            End If

                            Return False
                        End If
                    Next

                Else

                    Dim ctr As Integer = 0
                    For c = 0 To asETFPair.Count - 1
                        ' Bottom-up expands both sides into members so ETFSelector compares the
                        ' two groups' average scores; its cap there comes from sMaxETFs, not the
                        ' limit of 1.
                        Dim oETFSymbols As List(Of ZenveLor.tSymbol) = GetGroupSymbols(asETFPair(c))
                        If oETFSymbols IsNot Nothing Then
                            For Each oSymbol In oETFSymbols
                                ReDim Preserve asETFs(ctr)
                                ReDim Preserve asGroups(ctr)
                                asETFs(ctr) = oSymbol.sSymbol
                                asGroups(ctr) = oSymbol.sGroup
                                ctr += 1
                            Next

                        End If

                        ' A side whose group has no members stops the tab with the group named.
                        If oETFSymbols.Count = 0 Then
                            sErrorMsg = "Group '" & asETFPair(c) & "' not found, or no symbols in group."
                            Return False
                        End If

                    Next

                End If
                ' Winners accumulate across pairs, so a symbol that wins in two pairs appears
                ' twice.
                ETFSelectionsTemp = ETFSelector(asETFs, asGroups, nNumETFs, sIndicator, bAscending, nMethod, sMaxETFs, sDebugText, sErrorMsg)
                colSymbolsToReturn.AddRange(ETFSelectionsTemp)
            Next
        End If
        Return True
    End Function

    ' Selects the ETFs ranked by the selector value.
    Private Function ETFSelector(asETFs() As String, asGroups() As String, ByVal nNumETFs As Integer, sVBAETFSelector As String, bAscending As Boolean, nMethod As enuCalcSectorMethod, sMaxSymbols As String, ByRef sDebugText As String, ByRef sErrorMsg As String) As List(Of ZenveLor.tSymbol)

        ' Returns a new list that is never Nothing, empty when nothing passes. Entries of asETFs
        ' are trimmed in place, and since arrays are references the caller's array sees the
        ' trimmed text.
        Dim bResult As Boolean

        ' Score to name for top-down and symbol ranking; SortedList keys must be unique, which is
        ' why tied scores are nudged.
        Dim srtPassList As New SortedList(Of Single, String)
        ' Average score to resolved group symbol for bottom-up ranking, under the same uniqueness
        ' rule.
        Dim srtPassList2 As New SortedList(Of Double, ZenveLor.tSymbol)
        Dim colPassedTrades As New List(Of ZenveLor.tSymbol)
        Dim sETF As String
        Dim oPairLong As New ZenveLor.tSymbol
        Dim nVal As Single
        Dim oSymbol As New ZenveLor.tSymbol

        ' Per-group running sum and count of member scores, keyed by the group text as supplied,
        ' before any trimming at a space.
        Dim srtVals As New SortedList(Of String, Double)
        Dim srtCounts As New SortedList(Of String, Integer)
        Dim colTempList As New List(Of ZenveLor.tSymbol)
        Dim nCount As Integer = 0
        Dim dblValue As Double

        ' Loop through each of the ETFs ...
        Select Case nMethod
            Case enuCalcSectorMethod.enuTopDown, enuCalcSectorMethod.enuSymbol
                For cETF As Integer = 0 To asETFs.Length - 1

                    ' Need to trim spaces off the ends of the symbol (if any exist or it might not resolve the symbol).
                    asETFs(cETF) = asETFs(cETF).Trim

                    ' Get symbols ready to pass to ResolveSymbolEx().
                    oSymbol = New ZenveLor.tSymbol

                    ' Process through OT to get the symbol evaluated.
                    bResult = goOTProcessCallback.ResolveSymbolEx(asETFs(cETF), "", "", ZenveLor.enuSymbolType.enuSymbolTypeFuture Or ZenveLor.enuSymbolType.enuSymbolTypeStock Or ZenveLor.enuSymbolType.enuSymbolTypeOption, oPairLong, oSymbol)
                    ' An entry that does not resolve is skipped, and sErrorMsg is appended to the
                    ' trace as it stands.
                    If bResult Then


                        ' GetVBAFloat evaluates the selector text for this symbol at
                        ' goGlobals.OT_Now into nVal; when it returns False the entry is left out
                        ' and its message is traced.
                        If GetVBAFloat(sVBAETFSelector, oSymbol, goGlobals.OT_Now, False, nVal, sErrorMsg) Then
                            ' Make sure that we haven't used this value before.
                            Do While srtPassList.ContainsKey(nVal)
                                ' SortedList rejects duplicate keys, so a tied score is nudged up
                                ' by 0.0001, or by a millionth of its size when that is larger,
                                ' until its key is free. Example: two entries scoring
                                ' 1.5 are stored as 1.5 and 1.5001, so the later one in input
                                ' order sorts after the earlier one.
                                nVal += Math.Max(0.0001F, Math.Abs(nVal) * 0.000001F)
                            Loop

                            ' After the nudge loop the key is free, so this check always passes.
                            If Not srtPassList.ContainsKey(nVal) Then
                                srtPassList.Add(nVal, asETFs(cETF))
                                sDebugText &= asETFs(cETF) & ": " & nVal & vbCrLf
                            End If
                        Else
                            sDebugText &= sErrorMsg & vbCrLf
                        End If

                    Else
                        sDebugText &= sErrorMsg & vbCrLf
                    End If
                Next

                ' We now have a sorted list of symbols that pass.
                ' Loop over the symbols in the requested order.
                For Each sETF In If(bAscending, srtPassList.Values, srtPassList.Values.Reverse)
                    ' Ascending walks lowest score first; otherwise the order is reversed.
                    ' Example: scores A=3, B=1, C=2 with a limit of 2 descending give A then C.
                    sDebugText &= sETF & ": PASS" & vbCrLf
                    ' The symbol method re-resolves the name into a tSymbol; top-down adds every
                    ' member of the winning group.
                    If nMethod = enuCalcSectorMethod.enuSymbol Then
                        oSymbol = New ZenveLor.tSymbol
                        If goOTProcessCallback.ResolveSymbolEx(sETF, "", "", ZenveLor.enuSymbolType.enuSymbolTypeFuture Or ZenveLor.enuSymbolType.enuSymbolTypeStock Or ZenveLor.enuSymbolType.enuSymbolTypeOption, oPairLong, oSymbol) Then
                            colPassedTrades.Add(oSymbol)
                        End If
                    Else
                        colPassedTrades.AddRange(GetGroupSymbols(sETF))
                    End If

                    ' If we have all we need, drop out of for loop.
                    nCount = nCount + 1
                    ' The limit counts ranked entries, not symbols added: a top-down group of five
                    ' members counts once, and a symbol that fails to re-resolve still uses up a
                    ' place.
                    If nCount >= nNumETFs Then
                        Exit For
                    End If

                Next
                sDebugText &= vbCrLf
            Case enuCalcSectorMethod.enuBottomUp
                For cETF As Integer = 0 To asETFs.Length - 1

                    ' Need to trim spaces off the ends of the symbol (if any exist or it might not resolve the symbol).
                    asETFs(cETF) = asETFs(cETF).Trim

                    ' Get symbols ready to pass to ResolveSymbolEx().
                    oSymbol = New ZenveLor.tSymbol

                    ' Process through OT to get the symbol evaluated.
                    Dim sGroup = ""
                    bResult = goOTProcessCallback.ResolveSymbolEx(asETFs(cETF), "", "", ZenveLor.enuSymbolType.enuSymbolTypeFuture Or ZenveLor.enuSymbolType.enuSymbolTypeStock Or ZenveLor.enuSymbolType.enuSymbolTypeOption, oPairLong, oSymbol)
                    ' The group comes from asGroups at the same index, so asGroups must run
                    ' parallel to asETFs; it is set even when resolution fails, but only resolved
                    ' and scored symbols are summed.
                    oSymbol.sGroup = asGroups(cETF)
                    If bResult Then
                        If GetVBAFloat(sVBAETFSelector, oSymbol, goGlobals.OT_Now, False, nVal, sErrorMsg) Then

                            ' Want to keep a total of the double value of all founds, and a total of all the number of founds.
                            ' So 1.65 + 1.25 + 1.34 divided by 3 = 1.41.
                            If srtVals.ContainsKey(oSymbol.sGroup) Then
                                srtVals(oSymbol.sGroup) += nVal
                                srtCounts(oSymbol.sGroup) += 1
                            Else
                                srtVals.Add(oSymbol.sGroup, nVal)
                                srtCounts.Add(oSymbol.sGroup, 1)
                            End If

                        Else
                            sDebugText &= sErrorMsg & vbCrLf
                        End If

                    Else
                        sDebugText &= sErrorMsg & vbCrLf
                    End If
                Next

                ' Loop through and get the average.
                For cETF As Integer = 0 To srtVals.Count - 1
                    ' Keys come back in sorted group-name order, and the same key reads both the
                    ' sum and the count.
                    sETF = srtVals.Keys(cETF)
                    ' A group whose members scored 2 and 4 averages (2 + 4) / 2 = 3.
                    nVal = CSng(srtVals(sETF) / srtCounts(sETF))


                    ' Get the group from what is passed in (ex: 'QID 4000' becomes QID).
                    If sETF.Contains(" ") Then sETF = sETF.Substring(0, sETF.IndexOf(" "))

                    ' Nudge a tied average up until its key is free, as in top-down ranking.
                    Do While srtPassList2.ContainsKey(nVal)
                        nVal += Math.Max(0.0001F, Math.Abs(nVal) * 0.000001F)
                    Loop

                    ' Add it to the list.
                    If nVal > 0 AndAlso Not srtPassList2.ContainsKey(nVal) Then
                        ' Reached only for a positive average, so zero and negative averages are
                        ' dropped whichever order is asked for. The trimmed name is resolved as a
                        ' group symbol, and a group that fails to resolve is left out.
                        oPairLong = New ZenveLor.tSymbol
                        oSymbol = New ZenveLor.tSymbol
                        If goOTProcessCallback.ResolveSymbolEx(sETF, "", "", ZenveLor.enuSymbolType.enuSymbolTypeGroup, oPairLong, oSymbol) Then
                            oSymbol.sGroup = sETF
                            srtPassList2.Add(nVal, oSymbol)
                        End If
                    End If

                Next

                ' The trace lists groups highest average first, regardless of bAscending.
                For Each dblValue In srtPassList2.Keys.Reverse
                    sDebugText &= srtPassList2(dblValue).sSymbol & ": " & dblValue & vbCrLf
                Next

                ' Ascending takes the lowest positive average first; descending takes the highest
                ' first.
                If bAscending Then
                    colTempList.AddRange(srtPassList2.Values)
                Else
                    colTempList.AddRange(srtPassList2.Values.Reverse)
                End If

                For Each oSymbol In colTempList
                    ' The cap counts groups added in this call; a blank sMaxSymbols means no cap,
                    ' and non-numeric text makes CInt throw.
                    colPassedTrades.Add(oSymbol)
                    ' If we have all we need, drop out of for loop.
                    If sMaxSymbols.Trim.Length <> 0 AndAlso colPassedTrades.Count >= CInt(sMaxSymbols) Then
                        Exit For
                    End If
                Next

        End Select


        ' Holds member or resolved symbols for top-down and symbol ranking, and resolved group
        ' symbols for bottom-up.
        Return colPassedTrades
    End Function


End Class
