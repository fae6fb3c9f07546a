' Holds the settings of a target drawing and saves them to a binary stream or loads them back
' after the base-class fields. FromBinary and ToBinary handle the same seven fields in the same
' order, and any change must be made to both.
Option Strict On
Option Explicit On
Imports ZenveLor

Public Class CDrawSettingsTarget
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

    Public Sub New()
        mnGraphType = enuGraphType.enuGraphTypeTarget
        mnVersion = CURRENT_VERSION
        lTag = -1
        sTPExchange = ""
        bShowAcrossTimeframes = True
    End Sub
#Region "Methods"
    Protected Overrides Sub FromBinary(ByVal oReader As System.IO.BinaryReader)
        MyBase.FromBinary(oReader)
        ' The periodicity takes one byte through ByteToPeriodicity. The chart zone takes four.
        nPeriod = ByteToPeriodicity(oReader.ReadByte)
        nRealLine = oReader.ReadByte
        lTag = oReader.ReadInt32
        nChartZone = CType(oReader.ReadInt32, enuPCDChartZone)
        nCompression = oReader.ReadInt16
        ' The length-prefixed string means the flag after it sits at a variable offset.
        sTPExchange = oReader.ReadString
        ' Any non-zero Int16 reads as True. ToBinary writes CShort(True), which is -1.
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
        oWriter.Write(CShort(bShowAcrossTimeframes))                                                                    '2 bytes
    End Sub

    Protected Overrides Function CheckGraphType() As Boolean
        ' Returns True only for the target graph type.
        Return (mnGraphType = enuGraphType.enuGraphTypeTarget)
    End Function

#End Region

End Class
