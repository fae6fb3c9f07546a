' Declares the contract for scan lists and fund data over a profile database. Initialize takes the
' database path, a symbol type and a maintenance flag. Several methods return SQL text or a filter
' string for lists. ETF and fundamental lookups fill ByRef arrays or return arrays. IOmniScansList
' describes one list by name, id, script, an always-analyzed flag and its type.
Option Explicit On

Imports System.Collections.Generic
Imports System.Drawing

<System.Runtime.InteropServices.Guid("1D8DBB01-3A6D-4592-B7EC-81445EDF1D46")> _
Public Interface IOmniScans

#Region " Properties "
    ReadOnly Property IsInitialized As Boolean 'Indicates if properly initialized
#End Region

    Sub Initialize(sProfileDatabase As String, nSymbolType As enuSymbolType, bMaintenance As Boolean)
    Function GetStaticListsAnalyzedSQL(ByVal dbProfile As DAO.Database) As String 'Returns an SQL statment to supply the SymbolID's of symbols that are analyzed on the list
    Function GetScanListsAnalyzedSQL(ByVal dbProfile As DAO.Database) As String
    Function GetPositionsAnalyzedSQL() As String
    ''' <summary>
    ''' Returns a filter string and reports through the ByRef flags whether the list is static and
    ''' whether it exists.
    ''' </summary>
    Function GetListFilter(ByVal sListID As String, ByVal bAnalyzedOnly As Boolean, ByRef bStaticList As Boolean, ByRef bListExists As Boolean) As String
    ReadOnly Property ETFDataReady As Boolean
    ''' <summary>
    ''' Both ETF lookups fill a pair of parallel ByRef arrays, IDs and names, and return an Integer.
    ''' </summary>
    Function GetETFFamilies(ByRef anETFFamilyIDs() As Integer, ByRef asETFFamilyNames() As String) As Integer
    Function GetETFCategories(ByRef anETFCategoryIDs() As Integer, ByRef asETFCategoryNames() As String) As Integer
    ''' <summary>
    ''' The two fundamentals functions take identical arguments. One returns the field as a Single
    ''' array, the other as a Date array.
    ''' </summary>
    Function GetFundamentalsSingle(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, nFundamental As enuFundamentalHistoricalField, adDates() As Date, nNumRec As Integer) As Single()
    Function GetFundamentalsDate(sSymbol As String, sCountry As String, sExchange As String, nSymbolType As enuSymbolType, nFundamental As enuFundamentalHistoricalField, adDates() As Date, nNumRec As Integer) As Date()
    Function ListIdFromListName(ByVal sListName As String) As String
    Function GetOmniScansLists(bSelectedOnly As Boolean) As List(Of IOmniScansList)
End Interface

<System.Runtime.InteropServices.Guid("84678965-515E-4787-BF30-DC17666B98C1")> _
Public Interface IOmniScansList

#Region " Properties "
    Property Name As String
    Property Id As String
    Property Script As String
    Property IsAlwaysAnalyzed As Boolean
    Property ListType() As enuListType


    ''' <summary>
    ''' The enum is nested in the interface, so callers name it IOmniScansList.enuListType. Its
    ''' members take the values 0 to 6 in declaration order, enuSystemList being 0 and enuOmniVest
    ''' 6.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("F3B13A82-D4B8-4066-AEAE-2A5DCC8CFF3B")> Enum enuListType
        enuSystemList
        enuCustomList
        enuIndustryGroupList
        enuStaticSymbolList
        enuCustomGroup
        enuPairTrader
        enuOmniVest
    End Enum

#End Region


End Interface
