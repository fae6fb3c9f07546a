' Stores the saved settings of a cycle-lines drawing and carries them through a binary stream
' after the base line settings. ToBinary and FromBinary share one field layout. A field added to
' one must be added to the other at the same position and with the same width, or every later
' field in the stream is misread. CheckGraphType accepts only the cycle-lines type code.
Imports ZenveLor

Friend Class CDrawSettingsCycleLines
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


    Sub New()
        mnGraphType = enuGraphType.enuGraphTypeCycleLines
        mnVersion = VERSION_1
        lTag = -1
        sTPExchange = ""
        ' Defaults to visible on all timeframes; FromBinary replaces this with the saved flag.
        bShowAcrossTimeframes = True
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
        ' Four bytes are read here to match the chart zone enum written in ToBinary; a narrower
        ' read would shift the compression and exchange fields that follow.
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
        oWriter.Write(nChartZone)
        oWriter.Write(nCompression)
        oWriter.Write(sTPExchange)
        ' Written last so that FromBinary's final ReadInt16 consumes it; -1 is stored for True.
        oWriter.Write(CShort(bShowAcrossTimeframes))

    End Sub

    '==================================================================
    Protected Overrides Function CheckGraphType() As Boolean
        Return (mnGraphType = enuGraphType.enuGraphTypeCycleLines)
    End Function


End Class
