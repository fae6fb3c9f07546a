' Holds the saved settings of a fulcrum drawing: a midpoint date and price, drawing context, and
' three pens for the trading cushion, the fulcrum cushion and the fulcrum line. Its stream layout
' differs from the other drawing settings here. The midpoint comes first, the chart zone is a
' single byte, and periodicity is a raw Int16. Each pen is stored as width, color and then style,
' with the style narrowed to Int16. No across-timeframes flag is kept.
Imports ZenveLor
Imports VelnoMex

Friend Class CDrawSettingsFulcrum
    Inherits CDrawSettingsLineBase
    '==================================================================
    Private Const VERSION_1 As Short = &H1
    Private Const CURRENT_VERSION As Short = VERSION_1

    Friend nRealLine As Byte
    ''' <summary>
    ''' Declared as Byte here, so it is written and read as one byte instead of the four bytes the
    ''' other settings use.
    ''' </summary>
    Friend nChartZone As Byte
    Friend lTag As Int32
    Friend nPeriod As enuPeriodicity
    Friend bEnabled As Boolean
    Friend nCompression As Short
    Friend sTPExchange As String

    Friend nTradingCushionWidth As Short
    Friend nTradingCushionStyle As enuLineStyle
    Friend nTradingCushionColor As Integer
    Friend nFulcrumCushionWidth As Short
    Friend nFulcrumCushionStyle As enuLineStyle
    Friend nFulcrumCushionColor As Integer
    Friend nFulcrumWidth As Short
    Friend nFulcrumStyle As enuLineStyle
    Friend nFulcrumColor As Integer

    Friend dDateMid As Date
    Friend fPriceMid As Single
    '==================================================================

    Sub New()
        mnGraphType = enuGraphType.enuGraphTypeFulcrum
        lTag = -1
        mnVersion = VERSION_1
        'default values
        nTradingCushionWidth = 2
        nFulcrumCushionWidth = 2
        nFulcrumWidth = 2
        ' Both cushions start dotted and the fulcrum line solid; all three pens have width 2 and
        ' Goldenrod passed through CGDIPlus.ReverseColor.
        nTradingCushionStyle = enuLineStyle.enuLineStyleDot
        nTradingCushionColor = CGDIPlus.ReverseColor(System.Drawing.Color.Goldenrod.ToArgb)
        nFulcrumCushionStyle = enuLineStyle.enuLineStyleDot
        nFulcrumCushionColor = CGDIPlus.ReverseColor(System.Drawing.Color.Goldenrod.ToArgb)
        nFulcrumStyle = enuLineStyle.enuLineStyleSolid
        nFulcrumColor = CGDIPlus.ReverseColor(System.Drawing.Color.Goldenrod.ToArgb)
        sTPExchange = ""
    End Sub


    ' ===============================================================
    ' Purpose: Reads the object's data from a binary stream.
    ' In: stream from which to read the data.
    ' ===============================================================
    Protected Overrides Sub FromBinary(ByVal oReader As IO.BinaryReader)
        MyBase.FromBinary(oReader)

        ' The midpoint is read first after the base fields, as a double converted by
        ' Date.FromOADate, followed by a four-byte price.
        dDateMid = Date.FromOADate(oReader.ReadDouble)
        fPriceMid = oReader.ReadSingle()

        nRealLine = oReader.ReadByte()
        nChartZone = oReader.ReadByte
        lTag = oReader.ReadInt32
        ' Periodicity is stored as a raw Int16 with no ByteToPeriodicity conversion, to match the
        ' CShort write in ToBinary.
        nPeriod = oReader.ReadInt16
        bEnabled = (oReader.ReadInt16 <> 0)
        nCompression = oReader.ReadInt16
        sTPExchange = oReader.ReadString

        ' Each pen is read as width, color, style. The style comes back from an Int16 because
        ' ToBinary narrows it with CShort.
        nTradingCushionWidth = oReader.ReadInt16
        nTradingCushionColor = oReader.ReadInt32()
        nTradingCushionStyle = oReader.ReadInt16()
        nFulcrumCushionWidth = oReader.ReadInt16()
        nFulcrumCushionColor = oReader.ReadInt32()
        nFulcrumCushionStyle = oReader.ReadInt16()
        nFulcrumWidth = oReader.ReadInt16()
        nFulcrumColor = oReader.ReadInt32()
        nFulcrumStyle = oReader.ReadInt16()
    End Sub

    ''' <summary>
    ''' Writes the fields in the order FromBinary reads them.
    ''' </summary>
    Protected Overrides Sub ToBinary(ByVal oWriter As IO.BinaryWriter)
        MyBase.ToBinary(oWriter)
        oWriter.Write(dDateMid.ToOADate)
        oWriter.Write(fPriceMid)
        oWriter.Write(nRealLine)
        oWriter.Write(nChartZone)
        oWriter.Write(lTag)
        ' CShort narrows the enum to two bytes so that it lines up with ReadInt16 in FromBinary.
        oWriter.Write(CShort(nPeriod))
        oWriter.Write(CShort(bEnabled))
        oWriter.Write(nCompression)
        oWriter.Write(sTPExchange)
        oWriter.Write(nTradingCushionWidth)
        oWriter.Write(nTradingCushionColor)
        oWriter.Write(CShort(nTradingCushionStyle))
        oWriter.Write(nFulcrumCushionWidth)
        oWriter.Write(nFulcrumCushionColor)
        oWriter.Write(CShort(nFulcrumCushionStyle))
        oWriter.Write(nFulcrumWidth)
        oWriter.Write(nFulcrumColor)
        oWriter.Write(CShort(nFulcrumStyle))
    End Sub


    '==================================================================
    Protected Overrides Function CheckGraphType() As Boolean
        Return (mnGraphType = enuGraphType.enuGraphTypeFulcrum)
    End Function


End Class
