Option Strict Off
Option Explicit On

''' <summary>
''' The kinds of signal an alert on strategy signals watches (IAlert.AlertSignalType is a mask of
''' them). The values are those of the SIG_ALERT_* flags of modBrokerageEngine, so a stored SigType
''' reads the same through the older CAlertManager (enuSignalAlertType) and CVTAlertManager:
''' Flip is a new (entry) signal, Enter a reinforcing one, ExitLong an exit, Bias a pending signal;
''' TrendLong (trading long or short) has a bit of its own.
''' </summary>
Friend Enum enuSignalTypes
    Flip = 1
    Enter = 2
    ExitLong = 8
    Bias = 16
    TrendLong = 32
End Enum

''' <summary>
''' The same mask as the older CAlertManager names it.
''' </summary>
Friend Enum enuSignalAlertType
    satRegularSignal = 1
    satReinforcedSignal = 2
    satPendingExit = 4
    satRegularExit = 8
    satPendingSignal = 16
End Enum

''' <summary>
''' The position state COTUtility writes into a symbol's "Pos" field (004 CAnalyze reads any
''' non-zero value as a position held): positive long, negative short, 0 none.
''' </summary>
Friend Enum enuSigns
    No_Position = 0
    [Long] = 1
    [Short] = -1
    Long_PendingPosition = 2
    Short_PendingPosition = -2
End Enum
