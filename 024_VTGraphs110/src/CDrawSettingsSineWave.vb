' Holds the settings of a sine-wave drawing and writes them to a binary stream or reads them back
' after the base-class fields. Besides the fields its line-based siblings share, it stores an
' amplitude, a frequency, and its own colour, style and width. FromBinary and ToBinary list the
' fields in the same order, and a change to one must be mirrored in the other.
Option Strict On

Imports VelnoMex
Imports ZenveLor

Public Class CDrawSettingsSineWave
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
    ''' <summary>
    ''' Single-precision wave parameters, both saved after the exchange string.
    ''' </summary>
    Friend fAmplitude As Single
    Friend fFrequency As Single
    ''' <summary>
    ''' Colour, line style and width are saved in this class's own record. nColor and nWidth keep
    ''' zero until set or loaded.
    ''' </summary>
    Friend nColor As Integer
    Friend nStyle As enuLineStyle
    Friend nWidth As Short
    Friend bShowAcrossTimeframes As Boolean
#End Region

    Public Sub New()
        mnGraphType = enuGraphType.enuGraphTypeSineWave
        mnVersion = CURRENT_VERSION
        lTag = -1
        sTPExchange = ""
        bShowAcrossTimeframes = True
        ' A new wave runs one cycle between its points, as high as they are apart.
        fAmplitude = 1
        fFrequency = 1
    End Sub
#Region "Methods"
    Protected Overrides Sub FromBinary(ByVal oReader As System.IO.BinaryReader)

        MyBase.FromBinary(oReader)

        ' The periodicity is one byte, converted by ByteToPeriodicity to match PeriodicityToByte
        ' on write.
        nPeriod = ByteToPeriodicity(oReader.ReadByte)                                                                   'nPeriod ~ 1 byte
        nRealLine = oReader.ReadByte                                                                                    'nRealLine ~ 1 byte
        lTag = oReader.ReadInt32                                                                                        'lTag ~ 4 bytes
        nChartZone = CType(oReader.ReadInt32, enuPCDChartZone)                                                          'nChartZone ~ 4 bytes
        nCompression = oReader.ReadInt16                                                                                'nCompression ~ 2 bytes
        ' The exchange text is length-prefixed, so the amplitude that follows starts at a variable
        ' offset.
        sTPExchange = oReader.ReadString
        fAmplitude = oReader.ReadSingle                                                                                 'fAmplitude ~ 4 bytes
        fFrequency = oReader.ReadSingle                                                                                 'fFrequency ~ 4 bytes
        nColor = oReader.ReadInt32                                                                                      'nColor ~ 4 bytes
        ' The line style is saved as a 4-byte integer and cast back to the enum without a range
        ' check.
        nStyle = CType(oReader.ReadInt32, enuLineStyle)                                                                 'nStyle ~ 4 bytes
        nWidth = oReader.ReadInt16                                                                                      'nWidth ~ 2 bytes
        ' Any non-zero Int16 reads as True. ToBinary writes -1 for True.
        bShowAcrossTimeframes = oReader.ReadInt16 <> 0                                                                  'bShowAcrossTimeframes ~ 2 bytes

    End Sub

    Protected Overrides Sub ToBinary(ByVal oWriter As System.IO.BinaryWriter)

        MyBase.ToBinary(oWriter)

        oWriter.Write(PeriodicityToByte(nPeriod))
        oWriter.Write(nRealLine)
        oWriter.Write(lTag)
        oWriter.Write(CType(nChartZone, Integer))
        oWriter.Write(nCompression)
        oWriter.Write(sTPExchange)
        ' The wave parameters are written immediately after the exchange string, as FromBinary
        ' reads them.
        oWriter.Write(fAmplitude)
        oWriter.Write(fFrequency)
        oWriter.Write(nColor)
        ' The enum is widened to Integer so it takes the 4 bytes FromBinary reads.
        oWriter.Write(CType(nStyle, Integer))
        oWriter.Write(nWidth)
        oWriter.Write(CShort(bShowAcrossTimeframes))                                                                    '2 bytes

    End Sub

    Protected Overrides Function CheckGraphType() As Boolean
        ' Returns True only for the sine-wave graph type.
        Return (mnGraphType = enuGraphType.enuGraphTypeSineWave)
    End Function
#End Region
End Class
