' Holds the settings of a vertical-line drawing and saves them to a binary stream or loads them
' back after the base-class fields. FromBinary reads exactly the seven fields ToBinary writes, in
' the same order, so the two must change together.
Option Strict On
Imports ZenveLor

Friend Class CDrawSettingsVLine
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
    Friend bShowAcrossTimeframes As Boolean

#End Region

#Region "Constructor"
    Public Sub New()

        MyBase.New()

        ' New vertical lines start with lTag -1, an empty exchange and showing across timeframes.
        mnGraphType = enuGraphType.enuGraphTypeVLine
        mnVersion = CURRENT_VERSION
        lTag = -1
        sTPExchange = ""
        bShowAcrossTimeframes = True

    End Sub
#End Region

#Region "Methods"
    Protected Overrides Sub FromBinary(ByVal oReader As System.IO.BinaryReader)

        MyBase.FromBinary(oReader)

        ' The periodicity is one byte on disk, via ByteToPeriodicity. This matches
        ' PeriodicityToByte in ToBinary.
        nPeriod = ByteToPeriodicity(oReader.ReadByte)                                                                   'nPeriod ~ 1 byte
        nRealLine = oReader.ReadByte                                                                                    'nRealLine ~ 1 byte
        lTag = oReader.ReadInt32                                                                                        'lTag ~ 4 bytes
        nChartZone = CType(oReader.ReadInt32, enuPCDChartZone)                                                          'nChartZone ~ 4 bytes
        nCompression = oReader.ReadInt16                                                                                'nCompression ~ 2 bytes
        ' The exchange string carries a length prefix, so the record size varies with its text.
        sTPExchange = oReader.ReadString
        ' Any non-zero Int16 reads as True. ToBinary stores True as -1.
        bShowAcrossTimeframes = oReader.ReadInt16 <> 0                                                                  'bShowAcrossTimeframes ~ 2 bytes

        'Total bytes written to file = 14 bytes

    End Sub

    Protected Overrides Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter)

        MyBase.ToBinary(oWriter)

        oWriter.Write(PeriodicityToByte(nPeriod))
        oWriter.Write(nRealLine)
        oWriter.Write(lTag)
        ' The enum is widened to Integer so it fills the 4 bytes FromBinary reads.
        oWriter.Write(CType(nChartZone, Integer))
        oWriter.Write(nCompression)
        oWriter.Write(sTPExchange)
        oWriter.Write(CShort(bShowAcrossTimeframes))                                                                    '2 bytes
    End Sub

    Protected Overrides Function CheckGraphType() As Boolean
        ' Returns True only for the vertical-line graph type.
        CheckGraphType = (mnGraphType = enuGraphType.enuGraphTypeVLine)
    End Function
#End Region

End Class
