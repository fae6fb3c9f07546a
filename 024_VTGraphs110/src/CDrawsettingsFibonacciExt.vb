' Holds the saved settings of a Fibonacci extension drawing: drawing context, one pen (color,
' style and width) and three anchor points as date and price pairs. It derives from
' CDrawSettingsBase rather than the line base and keeps its pen in its own fields. ToBinary and
' FromBinary write and read these after the base fields in one shared order, with dates stored as
' OLE Automation doubles.
Imports ZenveLor

Public Class CDrawSettingsFibonacciExt
    Inherits CDrawSettingsBase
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
    Friend lColor As Int32
    Friend lLineWidth As Short
    Friend lLineStyle As enuLineStyle
    Friend dX1 As Date
    Friend dX2 As Date
    Friend dX3 As Date
    Friend fY1 As Single
    Friend fY2 As Single
    Friend fY3 As Single
    Friend bShowAcrossTimeframes As Boolean 'Persistent
    '==================================================================

    Public Sub New()
        mnGraphType = enuGraphType.enuGraphTypeFibonacciExt
        mnVersion = CURRENT_VERSION
        lTag = -1
        sTPExchange = ""
        bShowAcrossTimeframes = True
        ' Width starts at 1, while color and style keep their zero defaults until they are set or
        ' loaded.
        lLineWidth = 1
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
        nChartZone = oReader.ReadInt32
        nCompression = oReader.ReadInt16
        sTPExchange = oReader.ReadString
        lColor = oReader.ReadInt32
        ' Style is read as Int32 and then width as Int16, matching ToBinary's order even though
        ' the fields are declared the other way round.
        lLineStyle = oReader.ReadInt32
        lLineWidth = oReader.ReadInt16
        ' Each date is read as an eight-byte double and converted with Date.FromOADate; ToOADate
        ' on the write side makes this a round trip.
        dX1 = Date.FromOADate(oReader.ReadDouble)
        dX2 = Date.FromOADate(oReader.ReadDouble)
        dX3 = Date.FromOADate(oReader.ReadDouble)
        ' The three prices follow all three dates rather than being interleaved with them, so this
        ' order must match ToBinary exactly.
        fY1 = oReader.ReadSingle()
        fY2 = oReader.ReadSingle()
        fY3 = oReader.ReadSingle()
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
        oWriter.Write(lColor)
        oWriter.Write(lLineStyle)
        oWriter.Write(lLineWidth)
        oWriter.Write(dX1.ToOADate)
        oWriter.Write(dX2.ToOADate)
        oWriter.Write(dX3.ToOADate)
        oWriter.Write(fY1)
        oWriter.Write(fY2)
        oWriter.Write(fY3)
        oWriter.Write(CShort(bShowAcrossTimeframes))
    End Sub

    '==================================================================
    Protected Overrides Function CheckGraphType() As Boolean
        Return (mnGraphType = enuGraphType.enuGraphTypeFibonacciExt)
    End Function


End Class
