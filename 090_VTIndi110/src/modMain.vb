' Keeps state shared across the library together with small helpers. A private CCustomDataCache
' serves close series for other symbols through GetClose, and a public CSecurity instance is
' exposed as goSecurity. The three CopyArray overloads return a new array with the same elements,
' or Nothing for Nothing.
Option Explicit On
Imports ZenveLor
Imports VelnoMex

''' <summary>
''' Module-wide state of the library; the indicator routines the library calls stand in
''' modIndicatorRoutines.
''' </summary>
Module modMain
    ''' <summary>
    ''' Private, so GetClose is the only route to this cache from outside the module.
    ''' </summary>
    Private moDataArraysCache As New CCustomDataCache
    Public goSecurity As New CSecurity

    Public Function CopyArray(ByVal afData() As Single) As Single()
        If afData Is Nothing Then Return Nothing
        Dim afOutData() As Single

        ' For an empty input, Length - 1 is -1, and ReDim to -1 yields a zero-length array, so
        ' empty in gives empty out.
        ReDim afOutData(afData.Length() - 1)
        Array.Copy(afData, afOutData, afData.Length)
        Return afOutData
    End Function

    Public Function CopyArray(ByVal anData() As Integer) As Integer()
        If anData Is Nothing Then Return Nothing
        Dim anOutData() As Integer

        ReDim anOutData(anData.Length() - 1)
        Array.Copy(anData, anOutData, anData.Length)
        Return anOutData
    End Function

    Public Function CopyArray(ByVal adData() As Date) As Date()
        If adData Is Nothing Then Return Nothing
        Dim adOutData() As Date

        ReDim adOutData(adData.Length() - 1)
        Array.Copy(adData, adOutData, adData.Length)
        Return adOutData
    End Function

    Public Function GetClose(ByVal oMainDP As CNSDPBase, ByVal sSymbol As String, ByVal sCountry As String, ByVal sExchange As String) As Single()
        ' Always asks for the Close field, passing enuSymbolTypeInvalid as the symbol type.
        Return moDataArraysCache.GetData(oMainDP, sSymbol, sCountry, sExchange, enuSymbolType.enuSymbolTypeInvalid, CCustomDataCache.enuField.Close)
    End Function
End Module
