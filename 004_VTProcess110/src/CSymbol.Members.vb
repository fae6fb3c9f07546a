Option Strict Off
Option Explicit On

Imports ZenveLor

''' <summary>
''' The symbols database's tables, in search order, with the symbol type each holds (see
''' GetSymTable), and the rest of the symbol object's state.
''' </summary>
Partial Public Class CSymbol

    Private Const ERROR_INVALID_FIELD_TYPE As Integer = vbObjectError + 1001

    Private Shared ReadOnly manSymbolTypes() As enuSymbolType = { _
        enuSymbolType.enuSymbolTypeStock, enuSymbolType.enuSymbolTypeGroup, enuSymbolType.enuSymbolTypeComposite, _
        enuSymbolType.enuSymbolTypeIndex, enuSymbolType.enuSymbolTypeStockSpread, enuSymbolType.enuSymbolTypeCommodity, _
        enuSymbolType.enuSymbolTypeFuture, enuSymbolType.enuSymbolTypeForex, enuSymbolType.enuSymbolTypeFutureSpread, _
        enuSymbolType.enuSymbolTypeFund, enuSymbolType.enuSymbolTypeFund, enuSymbolType.enuSymbolTypeOption}
    Private Shared ReadOnly masTables() As String = { _
        "Stocks", "Industries", "CustomGroups", _
        "Indexes", "AllSpreads", "Commodities", _
        "Futures", "Futures", "AllSpreads", _
        "Funds_AL", "Funds_MZ", "Options"}
    Private Shared ReadOnly mnNumSymbolTypes As Integer = manSymbolTypes.Length

    Private mbFocusListOpen As Boolean

    ''' <summary>
    ''' Where the object was made, for CSymbolMgr's references report.
    ''' </summary>
    Friend moStackTrace As StackTrace

End Class
