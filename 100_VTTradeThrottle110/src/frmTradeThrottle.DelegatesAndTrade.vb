' Gates and starts a trade throttle run, and declares the event signatures the form raises. Trade
' validates the form and, outside production mode, checks the focus-list settings. It then stores
' the buying power per trade from the spinner and raises OnTradeThrottle with the auto flag.
Imports ZenveLor
Imports VTProcess110
Imports VelnoMex

Partial Public Class frmTradeThrottle
    Inherits VelnoMex.frmThrottleBase

#Region " Windows Form Designer generated code "

#End Region

#Region "Events"
    ''' <summary>
    ''' Because bOption is ByRef, a handler can write its answer back to the code raising the event.
    ''' </summary>
    Public Delegate Sub IsOptionTradePlanEventHandler(ByRef bOption As Boolean)
    Public Delegate Sub OnChartSymbolEventHandler(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType)
    Public Delegate Sub OnChokeThrottleEventHandler()
    Public Delegate Sub OnCloseThrottleEventHandler()
    ''' <summary>
    ''' Because bCancel is ByRef, a handler can set it and the raiser sees the change.
    ''' </summary>
    Public Delegate Sub OnExitThrottleEventHandler(ByRef bCancel As Boolean)
    Public Delegate Sub OnSubmitOrdersEventHandler(ByVal colTrades As SortedList(Of String, TypeThrottleTrade), ByVal bCloseTrades As Boolean)
    Public Delegate Sub OnTradeThrottleEventHandler(ByVal bAutoPlay As Boolean)

    Public Delegate Sub OnUpdateThrottleStatusEventHandler()
    Public Delegate Sub OnUpdateTradeThrottlePotentialEventHandler(ByVal bUseAllBP As Boolean)
#End Region

#Region "Member Variables"
    ' The hotkeys' slider positions, stepped in fiftieths of the slider's range (frmTradeThrottle.ButtonsAndHotkeys KeyDown).
    Private mfCurrentSliderLS As Single
    Private mfCurrentSliderTotal As Single
    Private mfCurrentSliderChoke As Single

#End Region

#Region "Properties"

    Friend ReadOnly Property Priority() As String
        Get
            Return msPriority
        End Get
    End Property

    Friend Property DontWarnOnClose() As Boolean
        Get
            Return mbDontWarnOnClose
        End Get
        Set(ByVal Value As Boolean)
            mbDontWarnOnClose = Value
        End Set
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Every failed check returns early, so OnTradeThrottle is raised only when all checks pass.
    ''' </summary>
    Private Sub Trade(ByVal bAuto As Boolean)

        'Validate before trading.
        Dim sMessage As String = ""
        ' A failed validation ends the request before mnBPPerTrade changes.
        If Not ValidateUI(sMessage) Then Return

        ' Only a slider sitting at its maximum counts as long-only; for a maximum of 100, a value
        ' of 99 means shorts are included, so the second-list checks apply.
        Dim bLongOnly As Boolean = trkLSRatio.Value = trkLSRatio.Maximum 'All longs

        If goGlobals.Mode <> enuMode.ModeProduction Then
            If goUserInterface.FocusListGroupsOnly Then
                MsgBox(TL("Trade Throttle cannot trade in 'Groups' mode.\nPlease switch to 'Symbols' or 'Both'."), MsgBoxStyle.OkOnly, TL("Main list"))
                Return
            End If
            If bLongOnly = False Then
                If goUserInterface.FocusList2Visible = False Then
                    MsgBox(TL("Trade Throttle cannot trade shorts when the second list is not visible.\nPlease view both lists."), MsgBoxStyle.OkOnly, TL("Invalid settings"))
                    Return
                End If
                If goUserInterface.FocusList2GroupsOnly Then
                    MsgBox(TL("Trade Throttle cannot trade in 'Groups' mode.\nPlease switch to 'Symbols' or 'Both'."), MsgBoxStyle.OkOnly, TL("Second list"))
                    Return
                End If
            End If
        End If

        ' CInt rounds a decimal half to even, so 2.5 becomes 2 and 3.5 becomes 4. The value is
        ' stored before the event, so handlers read the new figure.
        mnBPPerTrade = CInt(nudBPperTrade.Value)

        RaiseEvent OnTradeThrottle(bAuto)

    End Sub

#End Region

End Class
