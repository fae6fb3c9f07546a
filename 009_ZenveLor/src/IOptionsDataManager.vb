' Declares the manager that loads, updates, sorts and unloads IOptionable objects. Each object is
' keyed by symbol, country, exchange and symbol type. Updates run synchronously through
' UpdateOptionable or UpdateOptionablePartial, or asynchronously through the BeginUpdateOptionable
' and EndUpdateOptionable pair. A bulk UpdateOptionsData takes a window handle and a progress
' flag.
Option Explicit On

Imports System.Collections.Generic

<System.Runtime.InteropServices.Guid("F38332DD-B3C6-4A18-AAD4-5B82DE087056")> _
   Public Interface IOptionsDataManager
#Region " Properties "
    ReadOnly Property Busy As Boolean
#End Region

#Region " Methods "
    ''' <summary>
    ''' The delegate is nested in the interface, so its full name is
    ''' IOptionsDataManager.UpdateOptionableAsyncCallback. It receives a
    ''' CUpdateOptionableAsyncResult, the same type BeginUpdateOptionable returns.
    ''' </summary>
    Delegate Sub UpdateOptionableAsyncCallback(ByVal oResult As CUpdateOptionableAsyncResult)

    Function UpdateOptionsData(ByVal hWnd As Integer, ByVal bShowProgress As Boolean, ByVal bForce As Boolean) As Boolean
    Function LoadOptionable(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As IOptionable

    Function UnloadOptionable(ByVal oOptionable As IOptionable) As Integer 'Return the number of times oOptionable is used in other functions
    Function UpdateOptionable(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal bChain As Boolean, ByVal bModeledData As Boolean, ByVal bForce As Boolean) As Boolean
    ''' <summary>
    ''' oRefContracts is a List of IOption given with strike and month counts on each side and a
    ''' weekly flag.
    ''' </summary>
    Function UpdateOptionablePartial(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal oRefContracts As List(Of IOption), ByVal nMinusStrikes As Integer, ByVal nPlusStrikes As Integer, ByVal nMinusMonths As Integer, ByVal nPlusMonths As Integer, ByVal bIncludeWeekly As Boolean, ByVal bForce As Boolean) As Boolean
    Function OptionableLastUpdated(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Date 'Return the date of when oOptionable is last updated

    ''' <summary>
    ''' Pairs with EndUpdateOptionable in the Begin/End style. oState and oCallback are supplied
    ''' here, and the result object comes back from this call.
    ''' </summary>
    Function BeginUpdateOptionable(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal bChain As Boolean, ByVal bModeledData As Boolean, ByVal oState As Object, ByVal oCallback As UpdateOptionableAsyncCallback) As CUpdateOptionableAsyncResult
    Sub EndUpdateOptionable(ByVal oResult As IAsyncResult)

    Sub Sort(ByVal sSymbol As String, ByVal fStock As Single, ByVal oComparer As IComparer, ByVal bForceSort As Boolean)

#End Region

End Interface
