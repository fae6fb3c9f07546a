' Holds the settings of a parallel-lines drawing and saves them to a binary stream or loads them
' back. Its own fields go after the fields the base class handles. FromBinary and ToBinary handle
' the same fields in the same order, so a change to one must be matched in the other. Otherwise
' every later field is misread.
Option Strict On
Option Explicit On

Imports VelnoMex
Imports ZenveLor

Friend Class CDrawSettingsParallelLines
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
    Friend fDistance As Single
    Friend bShowAcrossTimeframes As Boolean

#End Region

#Region "Constructor"
    Public Sub New()
        MyBase.New()
        mnGraphType = enuGraphType.enuGraphTypeParallelLines
        mnVersion = CURRENT_VERSION
        ' A new object starts with lTag at -1 and shows across timeframes. FromBinary replaces
        ' these values when settings are loaded.
        lTag = -1
        bShowAcrossTimeframes = True
        sTPExchange = ""
    End Sub

#End Region

#Region "Methods"
    Protected Overrides Sub FromBinary(ByVal oReader As System.IO.BinaryReader)

        MyBase.FromBinary(oReader)

        ' The periodicity takes one byte on disk. It goes through ByteToPeriodicity here and
        ' PeriodicityToByte in ToBinary, so the two conversions must stay inverse.
        nPeriod = ByteToPeriodicity(oReader.ReadByte)                                                                   'nPeriod ~ 1 byte
        nRealLine = oReader.ReadByte                                                                                    'nRealLine ~ 1 byte
        lTag = oReader.ReadInt32                                                                                        'lTag ~ 4 bytes
        nChartZone = CType(oReader.ReadInt32, enuPCDChartZone)                                                          'nChartZone ~ 4 bytes
        nCompression = oReader.ReadInt16                                                                                'nCompression ~ 2 bytes
        ' ReadString expects the length-prefixed form that BinaryWriter.Write(String) produces.
        ' The exchange text therefore takes a variable number of bytes, and the fields after it
        ' have no fixed offset.
        sTPExchange = oReader.ReadString
        fDistance = oReader.ReadSingle                                                                                  'fDistance ~ 4 bytes
        ' Any non-zero Int16 reads as True. ToBinary writes CShort(True), which is -1.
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
        oWriter.Write(fDistance)
        oWriter.Write(CShort(bShowAcrossTimeframes))                                                                    '2 bytes

    End Sub

    Protected Overrides Function CheckGraphType() As Boolean
        ' Returns True only when the stored graph type is the parallel-lines type.
        CheckGraphType = (mnGraphType = enuGraphType.enuGraphTypeParallelLines)
    End Function

#End Region

End Class
