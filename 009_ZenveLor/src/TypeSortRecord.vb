' Identifies a symbol by its symbol, country, exchange and type, and adds a record number plus one
' Single, one Integer and one String payload slot.
Imports System.Runtime.InteropServices

<Guid("EFD49A72-8F63-478E-8A71-ABDCEECF67C4")> _
Public Structure TypeSortRecord
    <MarshalAs(UnmanagedType.BStr)> Dim sSymbol As String
    <MarshalAs(UnmanagedType.BStr)> Dim sCountry As String
    <MarshalAs(UnmanagedType.BStr)> Dim sExchange As String
    Dim nSymbolType As enuSymbolType

    Dim nRecord As Integer
    Dim fDataSingle As Single
    Dim nDataInteger As Integer
    <MarshalAs(UnmanagedType.BStr)> Dim sDataString As String
End Structure
