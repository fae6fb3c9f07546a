' Abstract base for one commodity's data behind IOTCOTCommodityData. Derived classes supply the
' commodity, description and exchange names, a record count, and for each record a date and long
' and short counts for the commercial, non-commercial and unreportable groups.
Option Strict Off
Option Explicit On


Public MustInherit Class CCOTCommodityDataBase
    Implements IOTCOTCommodityData

#Region "Public methods"

    Public MustOverride ReadOnly Property Commodity() As String Implements IOTCOTCommodityData.Commodity

    Public MustOverride ReadOnly Property CommercialLong(ByVal nIndex As Integer) As Integer

    Public MustOverride ReadOnly Property CommercialShort(ByVal nIndex As Integer) As Integer

    Public MustOverride ReadOnly Property Description() As String Implements IOTCOTCommodityData.Description

    Public MustOverride ReadOnly Property Exchange() As String Implements IOTCOTCommodityData.Exchange

    Public MustOverride ReadOnly Property NonCommercialLong(ByVal nIndex As Integer) As Integer

    Public MustOverride ReadOnly Property NonCommercialShort(ByVal nIndex As Integer) As Integer

    ''' <summary>
    ''' NumRecs is the only count exposed, so callers rely on it to bound the indexes they pass to
    ''' the per-record properties.
    ''' </summary>
    Public MustOverride ReadOnly Property NumRecs() As Integer

    Public MustOverride ReadOnly Property UnreportableLong(ByVal nIndex As Integer) As Integer

    Public MustOverride ReadOnly Property UnreportableShort(ByVal nIndex As Integer) As Integer

    ''' <summary>
    ''' Because this is the default property, indexing an instance directly, as oData(n), returns
    ''' the date of record n.
    ''' </summary>
    Default Public MustOverride ReadOnly Property [Date](ByVal nIndex As Integer) As Date

#End Region
End Class
