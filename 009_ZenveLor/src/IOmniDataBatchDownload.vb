' Declares the contract for batch downloading, deleting and dating market data, one symbol type at
' a time. Initialize takes the data path, the user, the password and a maintenance flag. The other
' members work per symbol type or per symbol. A symbol is always named by symbol, country,
' exchange and symbol type together.
Option Explicit On


''' <summary>
''' The Guid attribute fixes the COM interface identifier, so changing it breaks any COM client
''' bound to the old value.
''' </summary>
<System.Runtime.InteropServices.Guid("372FDB39-40E0-4F28-9779-CA1D54D72E57")> _
Public Interface IOmniDataBatchDownload
    Sub Initialize(ByVal sDataPath As String, ByVal sUser As String, ByVal sPassWord As String, ByVal bMaintenance As Boolean)
    Sub InitializeSymbolType(ByVal nSymbolType As enuSymbolType, ByVal bAutomatic As Boolean)
    Sub CheckDataInstallStatus(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, bUsingOmniDataFeed As Boolean)
    Sub Terminate()
    Sub Refresh(nSymbolType As enuSymbolType)
    Sub EditSettings(ByVal sIniPath As String)
    Function DownloadSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean
    ''' <summary>
    ''' The symbol types come as an array with nNumSymbolTypes passed alongside. abSymbolsDBUpdated
    ''' and abFieldsListUpdated are ByRef arrays, so the implementer can fill or replace them to
    ''' report per-type results back to the caller.
    ''' </summary>
    Function DownloadBatch(ByVal nWndParent As Integer, ByVal bSilent As Boolean, ByRef anSymbolType() As enuSymbolType, nNumSymbolTypes As Integer, ByVal bData As Boolean, ByVal bSelectedScansOnly As Boolean, ByVal bMoveToLeftOfFL As Boolean, ByRef abSymbolsDBUpdated As Boolean(), ByRef abFieldsListUpdated As Boolean()) As Boolean
    Function DeleteSymbolData(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType) As Boolean
    ''' <summary>
    ''' The three delete functions share the same symbol key. They differ only in the last argument:
    ''' none, a cut-off Date, or a bar count.
    ''' </summary>
    Function DeleteSymbolDataByDate(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal dDeleteAfterDate As Date) As Boolean
    Function DeleteSymbolDataByBars(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType, ByVal nNumBarsToDelete As Integer) As Boolean
    Function QuotesLastUpdated(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType) As Date
    Function SubscriptionsLastUpdated(ByVal sCountry As String, ByVal nSymbolType As enuSymbolType, bData As Boolean) As Date
    ''' <summary>
    ''' Gives two Boolean outputs: the function result and bOptionable, which is ByRef so the
    ''' implementer can set the caller's variable.
    ''' </summary>
    Function IsOptionableSymbol(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, ByRef bOptionable As Boolean) As Boolean
    Sub WaitOpenObjectsFinished()
    Sub DownloadEarningsCalendar(ByVal bForce As Boolean, ByVal sSymbol As String)
    ''' <summary> Indicates if we are using the current Omni Data feed </summary>
    ReadOnly Property IsOmniDataCurrentFeed As Boolean
End Interface
