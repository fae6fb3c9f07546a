' Keeps the saved settings of an arrow drawing and writes them to a stream after the line settings
' handled by CDrawSettingsLineBase. FromBinary must read exactly the types and order that ToBinary
' writes. Unlike the alert settings, this layout has no enabled flag, so the two streams are not
' interchangeable even though most fields match.
Imports ZenveLor

Friend Class CDrawSettingsArrow
    Inherits CDrawSettingsLineBase
    '==================================================================
    Private Const VERSION_1 As Short = &H1
    Private Const CURRENT_VERSION As Short = VERSION_1
    '==================================================================
    Friend nPeriod As enuPeriodicity
    Friend nCompression As Short
    Friend nRealLine As Byte
    Friend lTag As Int32
    Friend nChartZone As enuPCDChartZone
    Friend sTPExchange As String
    Friend bShowAcrossTimeframes As Boolean 'Persistent
    '==================================================================

    Sub New()
        mnGraphType = enuGraphType.enuGraphTypeArrow
        mnVersion = VERSION_1
        lTag = -1
        sTPExchange = ""
        ' New arrows show on every timeframe until FromBinary overwrites this flag with the saved
        ' value.
        bShowAcrossTimeframes = True
    End Sub

    ' ===============================================================
    ' Purpose: Reads the object's data from a binary stream.
    ' In: stream from which to read the data.
    ' ===============================================================
    Protected Overrides Sub FromBinary(ByVal oReader As IO.BinaryReader)
        MyBase.FromBinary(oReader)
        ' Periodicity is stored in one byte through ByteToPeriodicity and PeriodicityToByte. Both
        ' conversions must stay inverses of each other for a saved value to load back unchanged.
        nPeriod = ByteToPeriodicity(oReader.ReadByte())
        nRealLine = oReader.ReadByte
        lTag = oReader.ReadInt32()
        nChartZone = oReader.ReadInt32
        nCompression = oReader.ReadInt16()
        sTPExchange = oReader.ReadString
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
        oWriter.Write(CShort(bShowAcrossTimeframes))
    End Sub

    '==================================================================
    Protected Overrides Function CheckGraphType() As Boolean
        Return (mnGraphType = enuGraphType.enuGraphTypeArrow)
    End Function


End Class
