' Keeps the saved settings of a Gann fan drawing and writes them after the base line settings.
' FromBinary reads back exactly the sequence that ToBinary writes, so the two must stay in
' lockstep. CheckGraphType accepts only the Gann fan type code.
Imports ZenveLor

Public Class CDrawSettingsGannFan
    Inherits CDrawSettingsLineBase
    '==================================================================
    Private Const VERSION_1 As Short = &H1
    Private Const CURRENT_VERSION As Short = VERSION_1
    '==================================================================
    Friend nPeriod As enuPeriodicity
    Friend nRealLine As Byte
    Friend lTag As Int32
    Friend nChartZone As enuPCDChartZone
    Friend nCompression As Short
    Friend sTPExchange As String
    Friend bShowAcrossTimeframes As Boolean 'Persistent
    '==================================================================

    Public Sub New()
        mnGraphType = enuGraphType.enuGraphTypeGannFan
        mnVersion = CURRENT_VERSION
        lTag = -1
        sTPExchange = ""
        ' Drawings default to showing on every timeframe until a stream supplies the saved flag.
        bShowAcrossTimeframes = True
    End Sub


    ' ===============================================================
    ' Purpose: Reads the object's data from a binary stream.
    ' In: stream from which to read the data.
    ' ===============================================================
    Protected Overrides Sub FromBinary(ByVal oReader As IO.BinaryReader)
        MyBase.FromBinary(oReader)
        ' The periodicity byte is converted through ByteToPeriodicity, the inverse of
        ' PeriodicityToByte used in ToBinary.
        nPeriod = ByteToPeriodicity(oReader.ReadByte)
        nRealLine = oReader.ReadByte
        lTag = oReader.ReadInt32
        nChartZone = oReader.ReadInt32
        nCompression = oReader.ReadInt16
        sTPExchange = oReader.ReadString
        ' Any nonzero value reads as True, since CShort(True) wrote -1.
        bShowAcrossTimeframes = (oReader.ReadInt16 <> 0)
    End Sub

    ' ===============================================================
    ' Purpose: Write the object's data to a binary stream.
    ' In: stream to which to write data.
    ' ===============================================================
    Protected Overrides Sub ToBinary(ByVal oWriter As IO.BinaryWriter)
        MyBase.ToBinary(oWriter)
        oWriter.Write(PeriodicityToByte(nPeriod))
        oWriter.Write(nRealLine)
        oWriter.Write(lTag)
        oWriter.Write(nChartZone)
        oWriter.Write(nCompression)
        oWriter.Write(sTPExchange)
        ' Written as the last field, so FromBinary must read it last.
        oWriter.Write(CShort(bShowAcrossTimeframes))
    End Sub

    '==================================================================
    Protected Overrides Function CheckGraphType() As Boolean
        Return (mnGraphType = enuGraphType.enuGraphTypeGannFan)
    End Function


End Class
