' Holds the settings of a reward/risk drawing and saves them to a binary stream or loads them
' back, after the base-class fields. Booleans, the periodicity and nRealLine are stored as 2-byte
' Int16 values here. Most line-based siblings use single bytes for periodicity and nRealLine, so
' this layout is specific to this type. FromBinary and ToBinary must keep the same field order.
Option Strict On
Option Explicit On
Imports ZenveLor

Friend Class CDrawSettingsRewardRisk
    Inherits CDrawSettingsLineBase

#Region "Member Declarations"
    Private Const VERSION_1 As Short = 1
    Private Const CURRENT_VERSION As Short = VERSION_1

    Friend bExtendLines As Boolean
    Friend bPriceLabels As Boolean
    Friend fWidth As Single
    Friend nPeriod As enuPeriodicity
    Friend nRealLine As Byte
    Friend lTag As Integer
    Friend nChartZone As enuPCDChartZone
    Friend nCompression As Short
    Friend sTPExchange As String
    Friend nDecimals As Short
    Friend fRatio As Single
    Friend nScaleType As Integer
    Friend bShowAcrossTimeframes As Boolean
#End Region

#Region "Constructor"
    Public Sub New()

        MyBase.New()

        ' The starting values are: no extended lines, price labels on, fWidth 14, fRatio 3,
        ' nScaleType 11 and lTag -1. nDecimals keeps zero until loaded.
        mnGraphType = enuGraphType.enuGraphTypeRewardRisk
        lTag = -1
        bExtendLines = False
        bPriceLabels = True
        nScaleType = 11
        mnVersion = CURRENT_VERSION
        fWidth = 14
        fRatio = 3
        sTPExchange = ""
        bShowAcrossTimeframes = True

    End Sub

#End Region
#Region "Methods"
    Protected Overrides Sub FromBinary(ByVal oReader As System.IO.BinaryReader)

        MyBase.FromBinary(oReader)

        ' Each flag takes two bytes, and any non-zero value reads as True.
        bExtendLines = (oReader.ReadInt16 <> 0)                                                                         'bExtendLines ~ 2 bytes
        bPriceLabels = (oReader.ReadInt16 <> 0)                                                                         'bPriceLabels ~ 2 bytes
        fWidth = oReader.ReadSingle                                                                                     'fWidth ~ 4 bytes
        ' The periodicity is a plain Int16 cast to the enum, not ByteToPeriodicity. It must match
        ' CShort(nPeriod) in ToBinary.
        nPeriod = CType(oReader.ReadInt16, enuPeriodicity)                                                              'nPeriod ~ 2 bytes
        ' nRealLine takes two bytes on disk. CByte converts back and fails on a stored value
        ' outside 0 to 255.
        nRealLine = CByte(oReader.ReadInt16)                                                                            'nRealLine ~ 2 bytes
        lTag = oReader.ReadInt32                                                                                        'lTag ~ 4 bytes
        nChartZone = CType(oReader.ReadInt32, enuPCDChartZone)                                                          'nChartZone ~ 4 bytes
        nCompression = oReader.ReadInt16
        ' The exchange text is length-prefixed, so the fields after it start at a variable offset.
        sTPExchange = oReader.ReadString
        nDecimals = oReader.ReadInt16                                                                                   'nDecimals ~ 2 bytes
        fRatio = oReader.ReadSingle                                                                                     'fRatio ~ 4 bytes
        nScaleType = oReader.ReadInt32                                                                                  'nScaleType ~ 4 bytes
        bShowAcrossTimeframes = oReader.ReadInt16 <> 0                                                                  'bShowAcrossTimeframes ~ 2 bytes

    End Sub

    ''' <summary>
    ''' Writes the fields in the order FromBinary reads them.
    ''' </summary>
    Protected Overrides Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter)
        MyBase.ToBinary(oWriter)
        ' CShort(True) is -1, which FromBinary's non-zero test reads back as True.
        oWriter.Write(CShort(bExtendLines))
        oWriter.Write(CShort(bPriceLabels))
        oWriter.Write(fWidth)
        oWriter.Write(CShort(nPeriod))
        ' nRealLine is widened to Int16 so it fills the two bytes FromBinary expects.
        oWriter.Write(CShort(nRealLine))
        oWriter.Write(lTag)
        oWriter.Write(CInt(nChartZone))
        oWriter.Write(nCompression)
        oWriter.Write(sTPExchange)
        oWriter.Write(nDecimals)
        oWriter.Write(fRatio)
        oWriter.Write(nScaleType)
        oWriter.Write(CShort(bShowAcrossTimeframes))
    End Sub

    Protected Overrides Function CheckGraphType() As Boolean
        ' Returns True only for the reward/risk graph type.
        Return (mnGraphType = enuGraphType.enuGraphTypeRewardRisk)
    End Function

#End Region

End Class
