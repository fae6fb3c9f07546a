' Describes one symbol's identity and classification (index, sector, group, subgroup), a start and
' end date, and a latest-bar snapshot of open, high, low, close, volume and previous close, all as
' Single.
Imports System.Runtime.InteropServices
<Guid("692F1E7B-12B2-468F-B67B-90486DF4964E")> _
Public Structure TypeSymbolInfo ' Used in OnUserLoadData call to insert symbols into database
    <MarshalAs(UnmanagedType.BStr)> Dim sCountry As String
    <MarshalAs(UnmanagedType.BStr)> Dim sExchange As String
    Dim nSymbolType As enuSymbolType
    <MarshalAs(UnmanagedType.BStr)> Dim sName As String
    <MarshalAs(UnmanagedType.BStr)> Dim sIndex As String
    <MarshalAs(UnmanagedType.BStr)> Dim sSector As String
    <MarshalAs(UnmanagedType.BStr)> Dim sGroup As String
    <MarshalAs(UnmanagedType.BStr)> Dim sSubGroup As String

    Dim dStartDate As Date
    Dim dEndDate As Date


    ' Latest Data for EOD Profiles
    Dim fOpen As Single
    Dim fhigh As Single
    Dim fLow As Single
    Dim fClose As Single
    Dim fVOlume As Single
    Dim fPrevClose As Single
End Structure
