''' <summary>What the formula builder holds when one of its buttons is pressed.</summary>
Public Class FormulaBuilderEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' All fields are read-only and set only by the constructor, so a handler sees the builder's
    ''' state as it stood when the button was pressed.
    ''' </summary>
    Public ReadOnly FormulaText As String
    Public ReadOnly Description As String
    Public ReadOnly IsDirty As Boolean
    Public ReadOnly Symbol As String
    Public ReadOnly Timeframe As CPeriod
    Public ReadOnly UseCurrentSessionOnly As Boolean
    Public ReadOnly TradingSession As enuTradingSession

    ''' <summary>
    ''' Each argument is stored in the field of the same meaning, in declaration order, with no
    ''' checks.
    ''' </summary>
    Public Sub New(ByVal sFormulaText As String, ByVal sDescription As String, ByVal bIsDirty As Boolean, ByVal sSymbol As String, ByVal oTimeframe As CPeriod, ByVal bUseCurrentSessionOnly As Boolean, ByVal nTradingSession As enuTradingSession)
        FormulaText = sFormulaText
        Description = sDescription
        IsDirty = bIsDirty
        Symbol = sSymbol
        Timeframe = oTimeframe
        UseCurrentSessionOnly = bUseCurrentSessionOnly
        TradingSession = nTradingSession
    End Sub

End Class
