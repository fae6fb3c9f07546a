' Holds the saved settings of an outside-range drawing: context fields, one pen, two date and
' price points, and two further prices in fYR1 and fYR2. It derives from CDrawSettingsBase and
' keeps its pen in its own fields. ToBinary and FromBinary share one layout that differs from most
' other settings here: compression and the exchange string come right after the periodicity byte,
' before the line and chart zone.
Imports ZenveLor

Friend Class CDrawSettingsOutsideRange
    Inherits CDrawSettingsBase
    '==================================================================
    Private Const VERSION_1 As Short = &H1
    Private Const CURRENT_VERSION As Short = VERSION_1
    '==================================================================
    Friend nPeriod As enuPeriodicity
    Friend nCompression As Short
    Friend sTPExchange As String
    Friend nRealLine As Byte
    Friend nChartZone As enuPCDChartZone
    Friend lTag As Int32
    Friend nColor As Int32
    Friend nStyle As enuLineStyle
    Friend nWidth As Short

    Friend dX1 As Date
    Friend fY1 As Single
    Friend dX2 As Date
    Friend fY2 As Single
    Friend fYR1 As Single
    Friend fYR2 As Single
    Friend bShowAcrossTimeframes As Boolean 'Persistent
    '==================================================================


    Public Sub New()
        mnGraphType = enuGraphType.enuGraphTypeOutsideRange
        lTag = -1
        mnVersion = VERSION_1
        ' Starts with a one-unit solid pen; color stays 0 until it is set or loaded.
        nWidth = 1
        nStyle = enuLineStyle.enuLineStyleSolid
        sTPExchange = ""
        bShowAcrossTimeframes = True

    End Sub
    

    ' ===============================================================
    ' Purpose: Reads the object's data from a binary stream.
    ' In: stream from which to read the data.
    ' ===============================================================
    Protected Overrides Sub FromBinary(ByVal oReader As IO.BinaryReader)
        MyBase.FromBinary(oReader)
        nPeriod = ByteToPeriodicity(oReader.ReadByte)
        nCompression = oReader.ReadInt16()
        sTPExchange = oReader.ReadString
        nRealLine = oReader.ReadByte
        nChartZone = oReader.ReadInt32()
        lTag = oReader.ReadInt32
        nColor = oReader.ReadInt32
        ' Style is read as a four-byte value to match the enum written by ToBinary.
        nStyle = oReader.ReadInt32
        nWidth = oReader.ReadInt16

        ' Both dates come before any price, each as an OLE Automation double. fY1, fY2, fYR1 and
        ' fYR2 then follow as singles.
        dX1 = Date.FromOADate(oReader.ReadDouble)
        dX2 = Date.FromOADate(oReader.ReadDouble)
        fY1 = oReader.ReadSingle
        fY2 = oReader.ReadSingle
        fYR1 = oReader.ReadSingle
        fYR2 = oReader.ReadSingle
        ' Read last because ToBinary writes it last; -1 or any other nonzero value loads as True.
        bShowAcrossTimeframes = (oReader.ReadInt16 <> 0)
    End Sub

    ' ===============================================================
    ' Purpose: Write the object's data to a binary stream.
    ' In: stream to which to write data.
    ' ===============================================================
    Protected Overrides Sub ToBinary(ByVal oWriter As IO.BinaryWriter)
        MyBase.ToBinary(oWriter)
        oWriter.Write(PeriodicityToByte(nPeriod))
        oWriter.Write(nCompression)
        oWriter.Write(sTPExchange)
        oWriter.Write(nRealLine)
        oWriter.Write(nChartZone)
        oWriter.Write(lTag)
        oWriter.Write(nColor)
        oWriter.Write(nStyle)
        oWriter.Write(nWidth)

        oWriter.Write(dX1.ToOADate)
        oWriter.Write(dX2.ToOADate)
        oWriter.Write(fY1)
        oWriter.Write(fY2)
        ' The extra parentheses do not change the value; these singles are written in the order
        ' FromBinary reads them.
        oWriter.Write((fYR1))
        oWriter.Write((fYR2))
        oWriter.Write(CShort(bShowAcrossTimeframes))
    End Sub

    '==================================================================
    Protected Overrides Function CheckGraphType() As Boolean
        Return (mnGraphType = enuGraphType.enuGraphTypeOutsideRange)
    End Function


End Class
