' Holds the settings of a levels drawing and saves them to a binary stream or reads them back,
' after the base-class fields. The seven fields are written in one fixed order that FromBinary
' repeats exactly. Moving or resizing any field without changing both methods misreads everything
' after it.
Option Strict On
Option Explicit On
Imports ZenveLor

Friend Class CDrawSettingsTironeLevels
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
        mnGraphType = enuGraphType.enuGraphTypeTironeLevels
        mnVersion = CURRENT_VERSION
        ' A new object has lTag -1, an empty exchange and shows across timeframes until FromBinary
        ' replaces them.
        lTag = -1
        sTPExchange = ""
        bShowAcrossTimeframes = True
    End Sub

#End Region
#Region "Methods"
    Protected Overrides Sub FromBinary(ByVal oReader As System.IO.BinaryReader)

        MyBase.FromBinary(oReader)

        ' One byte on disk. ByteToPeriodicity must invert PeriodicityToByte in ToBinary.
        nPeriod = ByteToPeriodicity(oReader.ReadByte)                                                                   'nPeriod ~ 1 byte
        nRealLine = oReader.ReadByte                                                                                    'nRealLine ~ 1 byte
        lTag = oReader.ReadInt32                                                                                        'lTag ~ 4 bytes
        nChartZone = CType(oReader.ReadInt32, enuPCDChartZone)                                                          'nChartZone ~ 4 bytes
        nCompression = oReader.ReadInt16                                                                                'nCompression ~ 2 bytes
        ' ReadString consumes the length prefix and text that Write(String) produced.
        sTPExchange = oReader.ReadString
        ' Any non-zero value means True. The writer stores True as -1.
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
        oWriter.Write(CShort(bShowAcrossTimeframes))                                                                    '2 bytes

    End Sub

    Protected Overrides Function CheckGraphType() As Boolean
        ' Returns True only for this levels graph type.
        CheckGraphType = (mnGraphType = enuGraphType.enuGraphTypeTironeLevels)
    End Function

#End Region

End Class
