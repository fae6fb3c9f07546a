''' <summary>
''' The trade scope manager the program works with: CTradeScopeManager sets itself here when it
''' is initialized, and the scopes and their dialogs register through it.
''' </summary>
Friend Module modTradeScopeMain
    Friend goTradeScopeMgr As CTradeScopeManager
End Module
