' Holds the saved settings of an alert drawing on top of the line settings from
' CDrawSettingsLineBase, and moves them through a binary stream. The base class writes and reads
' its own fields first. ToBinary and FromBinary then append and consume this class's fields in one
' fixed order and width, so the two methods must change together. CheckGraphType lets the base
' confirm that the stored type code is the alert type.
Imports ZenveLor

Friend Class CDrawSettingsAlert
    Inherits CDrawSettingsLineBase
    '==================================================================
    Private Const VERSION_1 As Short = &H1
    Private Const CURRENT_VERSION As Short = VERSION_1
    '==================================================================
    Friend nPeriod As enuPeriodicity
    Friend nRealLine As Byte
    Friend lTag As Int32
    Friend bEnabled As Boolean     'persistent
    Friend nChartZone As enuPCDChartZone
    Friend nCompression As Short
    Friend sTPExchange As String
    Friend bShowAcrossTimeframes As Boolean 'Persistent
    '==================================================================

    Sub New()
        mnGraphType = enuGraphType.enuGraphTypeAlert
        lTag = -1
        mnVersion = VERSION_1
        ' Starts as an empty string because BinaryWriter.Write throws on a Nothing string, and
        ' ToBinary writes this field every time.
        sTPExchange = ""
    End Sub


    ' ===============================================================
    ' Purpose: Reads the object's data from a binary stream.
    ' In: stream from which to read the data.
    ' ===============================================================
    Protected Overrides Sub FromBinary(ByVal oReader As IO.BinaryReader)
        MyBase.FromBinary(oReader)
        nPeriod = ByteToPeriodicity(oReader.ReadByte)
        nRealLine = oReader.ReadByte
        lTag = oReader.ReadInt32
        ' Booleans are stored as two-byte values. CShort(True) writes -1, and any nonzero value
        ' reads back as True, so -1 loads as True and 0 as False.
        bEnabled = (oReader.ReadInt16 <> 0)
        nChartZone = oReader.ReadInt32
        nCompression = oReader.ReadInt16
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
        oWriter.Write(CShort(bEnabled))
        oWriter.Write(nChartZone)
        oWriter.Write(nCompression)
        oWriter.Write(sTPExchange)
        oWriter.Write(CShort(bShowAcrossTimeframes))
    End Sub

    '==================================================================
    Protected Overrides Function CheckGraphType() As Boolean
        Return (mnGraphType = enuGraphType.enuGraphTypeAlert)
    End Function


End Class
