' Holds a pitchfork drawing: three anchor points, each a date and a value, plus colour, style,
' width and chart placement. It writes these to a binary stream and reads them back after the
' base-class fields. The on-disk order is not the declaration order. It groups the three dates,
' then the three values, and puts compression and exchange ahead of nRealLine. FromBinary and
' ToBinary must list the fields identically.
Option Strict On

Imports ZenveLor

Public Class CDrawSettingsPitchfork
    Inherits CDrawSettingsBase

#Region "Member Declarations"
    Private Const VERSION_1 As Short = 1
    Private Const CURRENT_VERSION As Short = VERSION_1

    Friend nPeriod As enuPeriodicity
    Friend nCompression As Short
    Friend sTPExchange As String
    Friend nRealLine As Byte
    Friend nChartZone As enuPCDChartZone
    Friend lTag As Integer
    ''' <summary>
    ''' Each anchor pairs a date on the X axis with a single-precision value on the Y axis. The
    ''' three anchors are centre, high and low.
    ''' </summary>
    Friend dCenterX As Date
    Friend fCenterY As Single
    Friend dHighX As Date
    Friend fHighY As Single
    Friend dLowX As Date
    Friend fLowY As Single
    Friend nColor As Integer
    Friend nStyle As enuLineStyle
    Friend nWidth As Short
    Friend bShowAcrossTimeframes As Boolean

    ''' <summary>
    ''' Defaults are lTag -1, an empty exchange, showing across timeframes and a width of 1. The
    ''' anchors, colour and style keep their type defaults until loaded.
    ''' </summary>
    Public Sub New()
        mnGraphType = enuGraphType.enuGraphTypePitchfork
        mnVersion = CURRENT_VERSION
        lTag = -1
        sTPExchange = ""
        bShowAcrossTimeframes = True
        nWidth = 1
    End Sub

#End Region

#Region "Methods"
    Protected Overrides Sub FromBinary(ByVal oReader As System.IO.BinaryReader)

        MyBase.FromBinary(oReader)

        ' Unlike the line-based settings classes, this layout writes compression and the exchange
        ' string straight after the periodicity byte. nRealLine and the chart zone come after
        ' them.
        nPeriod = ByteToPeriodicity(oReader.ReadByte)                                                                   'Total - 1 byte
        nCompression = oReader.ReadInt16                                                                                'Total - 2 bytes
        sTPExchange = oReader.ReadString
        nRealLine = oReader.ReadByte                                                                                    'Total - 1 byte
        nChartZone = CType(oReader.ReadInt32, enuPCDChartZone)                                                          'Total - 4 bytes
        lTag = oReader.ReadInt32                                                                                        'Total - 4 bytes
        ' Dates are stored as OLE Automation doubles. FromOADate converts back what ToOADate
        ' wrote, so a DateTime round-trips to within that format's precision.
        dCenterX = Date.FromOADate(oReader.ReadDouble)                                                                  'Total - 8 bytes
        dHighX = Date.FromOADate(oReader.ReadDouble)                                                                    'Total - 8 bytes
        dLowX = Date.FromOADate(oReader.ReadDouble)                                                                     'Total - 8 bytes
        ' The Y values follow all three dates. They are read centre, high, low, matching the order
        ' ToBinary writes them.
        fCenterY = oReader.ReadSingle                                                                                   'Total - 4 bytes
        fHighY = oReader.ReadSingle                                                                                     'Total - 4 bytes
        fLowY = oReader.ReadSingle                                                                                      'Total - 4 bytes
        nColor = oReader.ReadInt32                                                                                      'Total - 4 bytes
        nStyle = CType(oReader.ReadInt32, enuLineStyle)                                                                 'Total - 4 bytes
        nWidth = oReader.ReadInt16                                                                                      'Total - 2 bytes
        ' Any non-zero Int16 counts as shown. The writer stores True as -1.
        bShowAcrossTimeframes = (oReader.ReadInt16 <> 0)
        'Total bytes read from file = 61 bytes

    End Sub

    ''' <summary>
    ''' Writes the same sequence FromBinary reads. Reordering a line here without the matching line
    ''' there shifts every later field by the size of the moved value.
    ''' </summary>
    Protected Overrides Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter)

        MyBase.ToBinary(oWriter)

        oWriter.Write(PeriodicityToByte(nPeriod))                                                                       'Total - 1 byte
        oWriter.Write(nCompression)                                                                                     'Total - 2 bytes
        oWriter.Write(sTPExchange)
        oWriter.Write(nRealLine)                                                                                        'Total - 1 byte
        oWriter.Write(CType(nChartZone, Integer))                                                                       'Total - 4 bytes
        oWriter.Write(lTag)                                                                                             'Total - 4 bytes
        ' ToOADate turns each date into an 8-byte double.
        oWriter.Write(dCenterX.ToOADate)                                                                                'Total - 8 bytes
        oWriter.Write(dHighX.ToOADate)                                                                                  'Total - 8 bytes
        oWriter.Write(dLowX.ToOADate)                                                                                   'Total - 8 bytes
        oWriter.Write(fCenterY)                                                                                         'Total - 4 bytes
        oWriter.Write(fHighY)                                                                                           'Total - 4 bytes
        oWriter.Write(fLowY)                                                                                            'Total - 4 bytes
        oWriter.Write(nColor)                                                                                           'Total - 4 bytes
        oWriter.Write(CType(nStyle, Integer))                                                                           'Total - 4 bytes
        oWriter.Write(nWidth)                                                                                           'Total - 2 bytes
        ' CShort(True) yields -1, and FromBinary's non-zero test turns it back into True.
        oWriter.Write(CShort(bShowAcrossTimeframes))                                                                    '2 bytes
        'Total bytes written to file = 61 bytes

    End Sub

    Protected Overrides Function CheckGraphType() As Boolean
        ' Returns True only when the stored graph type is the pitchfork type.
        Return (mnGraphType = enuGraphType.enuGraphTypePitchfork)
    End Function
#End Region

End Class
