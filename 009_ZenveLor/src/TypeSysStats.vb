Imports System.Runtime.InteropServices


'---------------------------------------------------------------------------------------
' structure : TypeSysStats
' Purpose   : A collection of stats that represent one or EquityAll runs at the System leve
'---------------------------------------------------------------------------------------
'
<Guid("137305A6-DA4D-4DA4-9D97-571A28865E83")> _
Public Structure TypeSysStats
    ''' <summary>
    ''' resParm is Nothing until assigned and is shared between copies of the structure.
    ''' </summary>
    Dim resParm As Single()
    Dim nl As Integer
    Dim pl As Integer
    Dim lpp As Single
    Dim ns As Integer
    Dim ps As Integer
    Dim spp As Single
    Dim fNet As Single
    Dim fAPR As Single
    Dim nDaysInMarket As Integer
    Dim fAvgPerTrade As Single
    Dim nHitRate As Short
    ''' <summary>
    ''' nSigRate is Single despite its prefix, while nHitRate is Short.
    ''' </summary>
    Dim nSigRate As Single
    Dim dBTEndDate As Date
End Structure
