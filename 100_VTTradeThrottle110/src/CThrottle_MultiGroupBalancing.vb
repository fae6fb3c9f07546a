' Lets the user trade up to ten symbol groups, each as a set of long positions, with a maximum
' buying-power percentage per group read from the form. CreateUI builds frmMultiGroupBalancing,
' and the tab-indexed members cast mfrmUI to that form type and read that tab's controls, so they
' need mfrmUI to hold that form. Tab IDs run 0 to 9 and must agree with NumTabs. Every member
' wraps its body in a Try whose exception filter decides whether the error is logged here. When
' the filter lets the catch run, the member falls through and returns its type's default value.
Option Explicit On

Imports System.Runtime.InteropServices
Imports ZenveLor
Imports VTProcess110
Imports VelnoMex

''' <summary>
''' Identity properties return constants, and the per-tab members map a zero-based tab ID to the
''' matching group controls on the form.
''' </summary>
Public Class CThrottle_MultiGroupBalancing
    Inherits VelnoMex.CPrivoTraMethodBase

    Public Overrides ReadOnly Property Name() As String
        Get
            ' If FilterNativeException returns False the exception is not caught here and
            ' propagates. Otherwise the log entry appends sNativeInfo, which is passed to the
            ' filter, and the getter ends without a Return.
            Dim sNativeInfo As String = String.Empty
            Try
                Return "Multi Group Balancing"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property ShortName() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return "MGB"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property PathName() As String
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                Return "MultiGroupBalancing"
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property LibraryID() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' Fixed numeric identifier returned as is.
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
                ' Returning False reports that this method picks symbols from groups rather than
                ' from signals or patterns.
                Return False
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Public Overrides Function CreateUI() As VelnoMex.frmThrottleBase
        Dim sNativeInfo As String = String.Empty
        Try
            ' A new form is created on each call. If the constructor throws and the filter catches
            ' it, CreateUI returns Nothing.
            CreateUI = New frmMultiGroupBalancing
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    'SEE ALSO: GetSymbolsToTrade() function below when you change NumTabs here!
    Public Overrides ReadOnly Property NumTabs() As Integer
        Get
            Dim sNativeInfo As String = String.Empty
            Try
                ' This value must match the ten Case branches in TabName, GetThrottleSettings,
                ' MaxPercentToInvest and GetSymbolsToTrade. Raising it without adding branches
                ' sends the new IDs to each Case Else.
                Return 10
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property

    Default Public Overrides ReadOnly Property TabName(ByVal nTabID As Integer) As String
        Get
            Const PROCNAME As String = "[Indexer: TabName]"
            Dim sNativeInfo As String = String.Empty
            Try
                ' Labels are one-based while IDs are zero-based, so tab ID 3 yields "Group 4".
                Select Case nTabID
                    Case 0 : Return "Group 1"
                    Case 1 : Return "Group 2"
                    Case 2 : Return "Group 3"
                    Case 3 : Return "Group 4"
                    Case 4 : Return "Group 5"
                    Case 5 : Return "Group 6"
                    Case 6 : Return "Group 7"
                    Case 7 : Return "Group 8"
                    Case 8 : Return "Group 9"
                    Case 9 : Return "Group 10"
                    ' Debug.Assert only fires in debug builds. A release build quietly returns
                    ' "??" for an out-of-range ID.
                    Case Else : Debug.Assert(False, "Unknown tabID") : Return "??"
                End Select
            Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
                modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
            End Try
        End Get
    End Property
    Public Overrides Function GetThrottleSettings(ByVal nTabID As Integer) As VelnoMex.ctlThrottleSettings
        Const PROCNAME As String = "GetThrottleSettings()"
        Dim sNativeInfo As String = String.Empty
        Try
            ' CType throws if mfrmUI holds some other type. Member access throws if it is Nothing,
            ' and in both cases the filter decides whether the error is caught.
            With CType(mfrmUI, frmMultiGroupBalancing)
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
                    ' An unknown ID falls back to Group 1's settings control instead of returning
                    ' Nothing.
                    Case Else : Debug.Assert(False, "Unknown tabID") : Return .ctlThrottleSettingsGroup1
                End Select
            End With
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

    Public Overrides Function MaxPercentToInvest(ByVal nTabID As Integer) As Single
        Const PROCNAME As String = "PercentToInvest()"
        Dim sNativeInfo As String = String.Empty
        Try
            With CType(mfrmUI, frmMultiGroupBalancing)
                Select Case nTabID
                    ' The box holds a percentage that is converted to a fraction: "25" becomes 25
                    ' / 100 = 0.25. Empty or non-numeric text makes the String-to-Single
                    ' conversion throw. If the filter catches that, the function returns 0.
                    Case 0 : Return CType(.txtGroup1_MaxBP.Text, Single) / 100
                    Case 1 : Return CType(.txtGroup2_MaxBP.Text, Single) / 100
                    Case 2 : Return CType(.txtGroup3_MaxBP.Text, Single) / 100
                    Case 3 : Return CType(.txtGroup4_MaxBP.Text, Single) / 100
                    Case 4 : Return CType(.txtGroup5_MaxBP.Text, Single) / 100
                    Case 5 : Return CType(.txtGroup6_MaxBP.Text, Single) / 100
                    Case 6 : Return CType(.txtGroup7_MaxBP.Text, Single) / 100
                    Case 7 : Return CType(.txtGroup8_MaxBP.Text, Single) / 100
                    Case 8 : Return CType(.txtGroup9_MaxBP.Text, Single) / 100
                    Case 9 : Return CType(.txtGroup10_MaxBP.Text, Single) / 100
                    ' The Double literal is narrowed to Single on return.
                    Case Else : Debug.Assert(False, "Unknown tabID") : Return 0.0
                End Select
            End With
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function

#Region "GetPositionsToTrade()"
    Public Overrides Function GetSymbolsToTrade(ByVal nTabID As Integer _
                                           , ByRef colSymbols As Generic.List(Of ZenveLor.TypeThrottleTrade) _
                                           , ByRef sDebugText As String _
                                           , ByRef sErrorMsg As String _
                                           ) As Boolean
        Const PROCNAME As String = "GetSymbolsToTrade()"
        Dim sNativeInfo As String = String.Empty
        Try
            With CType(mfrmUI, frmMultiGroupBalancing)
                ' colSymbols is ByRef and only appended to, never cleared or created, so the
                ' caller must pass an existing list. sDebugText is reset on every call, including
                ' failing ones.
                Dim colSymbolsToTrade As New Generic.List(Of ZenveLor.tSymbol) : sDebugText = ""
                'BUILD colSymbols[] here for passing to the engine:
                Dim sGroup As String 'this changes based on nTabID
                ' The group name comes from the trimmed text of the tab's group box, so a name
                ' made only of spaces counts as empty.
                Select Case nTabID
                    Case 0 : sGroup = .txtGroup1_Group.Text.Trim
                    Case 1 : sGroup = .txtGroup2_Group.Text.Trim
                    Case 2 : sGroup = .txtGroup3_Group.Text.Trim
                    Case 3 : sGroup = .txtGroup4_Group.Text.Trim
                    Case 4 : sGroup = .txtGroup5_Group.Text.Trim
                    Case 5 : sGroup = .txtGroup6_Group.Text.Trim
                    Case 6 : sGroup = .txtGroup7_Group.Text.Trim
                    Case 7 : sGroup = .txtGroup8_Group.Text.Trim
                    Case 8 : sGroup = .txtGroup9_Group.Text.Trim
                    Case 9 : sGroup = .txtGroup10_Group.Text.Trim
                    Case Else : Debug.Assert(False, "Unknown tabID") : sErrorMsg = "Unknown tabID" : Return False
                End Select
                ' This check runs after the group name is chosen but before any lookup. When the
                ' UI focus is on groups only, the call fails with a message and adds nothing.
                If goUserInterface.FocusListGroupsOnly Then
                    sErrorMsg = "Please switch to 'Symbols' or 'Both'." : Return False
                End If
                ' An empty group name skips the lookup. The loop below then has nothing to wrap,
                ' so the method returns True without adding any trades.
                If sGroup.Length > 0 Then
                    colSymbolsToTrade.AddRange(GetGroupSymbols(sGroup))
                    ' Builds the debug text as one symbol per line, for example "AAA" then "BBB",
                    ' each followed by a newline.
                    For Each oSymbol As ZenveLor.tSymbol In colSymbolsToTrade
                        sDebugText &= oSymbol.sSymbol & ControlChars.NewLine
                    Next oSymbol
                    ' A named group that yields no symbols is treated as an error. colSymbols
                    ' stays untouched because the wrapping loop has not run yet.
                    If colSymbolsToTrade.Count = 0 Then sErrorMsg = "Group '" & sGroup & "' not found, or no symbols in group." : Return False
                End If
                ' Each symbol becomes one trade, always on the long side. No short trades are
                ' produced by this method.
                For Each oSymbol As ZenveLor.tSymbol In colSymbolsToTrade
                    Dim tThrottleTrade As New ZenveLor.TypeThrottleTrade
                    tThrottleTrade.bLong = True
                    tThrottleTrade.oSymbol = oSymbol
                    colSymbols.Add(tThrottleTrade)
                Next oSymbol
                ' True only means the list was built. It may still be empty when no group name was
                ' entered.
                Return True
            End With
        Catch ex As Exception When modOTError.FilterNativeException(Marshal.GetExceptionPointers(), sNativeInfo)
            ' Logged failures end the function without a Return, so it yields False. Any trades
            ' already added to colSymbols stay in the caller's list.
            modOTError.LogError(ex, Err.Number, Err.Description, ex.StackTrace & vbCrLf & vbCrLf & "NATIVE EXCEPTION INFO/STACK:" & vbCrLf & sNativeInfo, False)
        End Try
    End Function
#End Region 'GetPositionsToTrade()

End Class
