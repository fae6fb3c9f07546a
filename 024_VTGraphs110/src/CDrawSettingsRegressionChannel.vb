' Holds the settings for a regression-channel drawing and writes them to a binary stream or reads
' them back after the base-class fields. Besides the fields its line-based siblings share, it
' saves whether the channel extends left and right. Read and write must list the fields in the
' same order.
Option Strict On
Option Explicit On
Imports ZenveLor

Friend Class CDrawSettingsRegressionChannel
    Inherits CDrawSettingsLineBase

#Region "Member Declarations"
    Private Const VERSION_1 As Short = 1
    Private Const CURRENT_VERSION As Short = VERSION_1

    Friend nPeriod As enuPeriodicity
    Friend nRealLine As Byte
    Friend lTag As Integer
    Friend nChartZone As enuPCDChartZone
    Friend nCompression As Short
    Friend sTPExchange As String
    Friend bExtendLeft As Boolean
    Friend bExtendRight As Boolean
    Friend bShowAcrossTimeframes As Boolean

#End Region

#Region "Constructor"

    Public Sub New()

        MyBase.New()

        mnGraphType = enuGraphType.enuGraphTypeRegressionChannel
        mnVersion = CURRENT_VERSION
        ' A new channel shows across timeframes, has lTag -1 and an empty exchange. It does not
        ' extend in either direction until set or loaded.
        bShowAcrossTimeframes = True
        lTag = -1
        sTPExchange = ""

    End Sub

#End Region
#Region "Methods"
    Protected Overrides Sub FromBinary(ByVal oReader As System.IO.BinaryReader)

        MyBase.FromBinary(oReader)

        ' The periodicity is packed into one byte. ByteToPeriodicity must invert PeriodicityToByte
        ' in ToBinary.
        nPeriod = ByteToPeriodicity(oReader.ReadByte)                                                                   'nPeriod ~ 1 byte
        nRealLine = oReader.ReadByte                                                                                    'nRealLine ~ 1 byte
        lTag = oReader.ReadInt32                                                                                        'lTag ~ 4 bytes
        nChartZone = CType(oReader.ReadInt32, enuPCDChartZone)                                                          'nChartZone ~ 4 bytes
        nCompression = oReader.ReadInt16                                                                                'nCompression ~ 2 bytes
        sTPExchange = oReader.ReadString
        ' The two extend flags use ReadBoolean, one byte each. bShowAcrossTimeframes uses a 2-byte
        ' Int16, so the flags cannot be switched to the other form without changing the layout.
        bExtendLeft = oReader.ReadBoolean                                                                               'bExtendLeft ~ 1 byte
        bExtendRight = oReader.ReadBoolean                                                                              'bExtendRight ~ 1 byte
        bShowAcrossTimeframes = oReader.ReadInt16 <> 0

    End Sub

    Protected Overrides Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter)

        MyBase.ToBinary(oWriter)

        oWriter.Write(PeriodicityToByte(nPeriod))
        oWriter.Write(nRealLine)
        oWriter.Write(lTag)
        oWriter.Write(CType(nChartZone, Integer))
        oWriter.Write(nCompression)
        oWriter.Write(sTPExchange)
        ' Write(Boolean) emits a single byte, matching ReadBoolean in FromBinary.
        oWriter.Write(bExtendLeft)
        oWriter.Write(bExtendRight)
        oWriter.Write(CShort(bShowAcrossTimeframes))                                                                    '2 bytes

    End Sub

    Protected Overrides Function CheckGraphType() As Boolean
        ' Returns True only for the regression-channel graph type.
        CheckGraphType = (mnGraphType = enuGraphType.enuGraphTypeRegressionChannel)
    End Function

#End Region

End Class
