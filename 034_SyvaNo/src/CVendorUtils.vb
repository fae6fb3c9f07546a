Option Strict On
Option Explicit On

Imports System.Collections
Imports ZenveLor
Imports VTVendorUtils110

''' <summary>
''' Symbol translation for the broker clients, on the vendors database (Dlls\Vendors.otd) through
''' 017's CVendorsUtils: futures go through the vendor named by the futures translation ID, other
''' symbols through the one named by the index translation ID (a vendor number or a vendor name).
''' </summary>
Public Class CVendorUtils
    Implements IDisposable

    ''' <summary>The forward code of a spot rate, and the vendor's own default contributor (empty).</summary>
    Public Const DefaultForexSpotCode As String = "A0"
    Public Const DefaultForexContributor As String = ""

    Private moVendors As CVendorsUtils

    Public Sub New()
        moVendors = CVendorsUtils.GetInstance()
        moVendors.InitDatabase(VelnoMex.modAppUtils.AppPath & "\Dlls\Vendors.otd")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If moVendors IsNot Nothing Then moVendors.Dispose()
        moVendors = Nothing
    End Sub

    ''' <summary>
    ''' The broker's symbol for a program symbol. sForexContributor is not used: the vendor's default
    ''' contributor applies.
    ''' </summary>
    Public Function VendorSymbol(ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String, ByVal nSymbolType As enuSymbolType,
                                 ByVal sFuturesTranslationID As String, ByVal sIndexTranslationID As String, ByVal sForexContributor As String) As String
        Dim nVendorID As Integer, sVendor As String
        Vendor(nSymbolType, sFuturesTranslationID, sIndexTranslationID, nVendorID, sVendor)
        Return moVendors.VendorSymbol(nVendorID, sVendor, sSymbol, sCountry, sExchange, nSymbolType)
    End Function

    ''' <summary>
    ''' The program's symbol for a broker's symbol; forex pairs take the given forward code and
    ''' contributor where the broker's symbol names none.
    ''' </summary>
    Public Function NirvSymbol(ByVal sTranslationID As String, ByVal sVendorSymbol As String, ByVal sCountry As String, ByVal nSymbolType As enuSymbolType,
                               ByVal sForexSpotCode As String, ByVal sForexContributor As String) As String
        Dim nVendorID As Integer, sVendor As String
        Vendor(nSymbolType, sTranslationID, sTranslationID, nVendorID, sVendor)
        If nSymbolType = enuSymbolType.enuSymbolTypeForex Then
            Return moVendors.NirvSymbol_Forex(nVendorID, sVendor, sVendorSymbol, sForexContributor, sForexSpotCode)
        End If
        Return moVendors.NirvSymbol(nVendorID, sVendor, sVendorSymbol, sCountry, "", nSymbolType)
    End Function

    ''' <summary>The forward codes of forex rates, code to description.</summary>
    Public Function GetForexSpotForwardRateCodes() As SortedList
        Dim asCodes() As String = Nothing, asDescriptions() As String = Nothing
        Return ToList(moVendors.GetForexSpotForwardRateCodes(asCodes, asDescriptions), asCodes, asDescriptions)
    End Function

    ''' <summary>The forex contributors, code to description.</summary>
    Public Function GetForexContributors() As SortedList
        Dim asCodes() As String = Nothing, asDescriptions() As String = Nothing
        Return ToList(moVendors.GetForexContributors(asCodes, asDescriptions), asCodes, asDescriptions)
    End Function

    Private Shared Function ToList(ByVal nCount As Integer, ByVal asCodes() As String, ByVal asDescriptions() As String) As SortedList
        Dim colList As New SortedList
        For i As Integer = 0 To nCount - 1
            colList(asCodes(i)) = asDescriptions(i)
        Next
        Return colList
    End Function

    ''' <summary>A translation ID that is a number is a vendor's number, else its name.</summary>
    Private Shared Sub Vendor(ByVal nSymbolType As enuSymbolType, ByVal sFuturesTranslationID As String, ByVal sIndexTranslationID As String,
                              ByRef nVendorID As Integer, ByRef sVendor As String)
        Dim sID As String = If(nSymbolType = enuSymbolType.enuSymbolTypeFuture OrElse nSymbolType = enuSymbolType.enuSymbolTypeFutureOption, sFuturesTranslationID, sIndexTranslationID)
        If Integer.TryParse(sID, nVendorID) Then
            sVendor = ""
        Else
            nVendorID = -1
            sVendor = sID
        End If
    End Sub

End Class
